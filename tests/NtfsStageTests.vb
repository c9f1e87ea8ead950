Imports System.Text
Imports Views

''' <summary>
''' The NTFS stage (BlockTreeReader) in HostContext's scan, on an image made here with mkntfs and
''' ntfscp. ntfs-3g's tools make no folders and delete nothing without a mount, so the files sit in
''' the root folder, and the image is then changed record by record as NTFS leaves it: one record
''' is marked not in use (a deleted file), one gets a wrong record number and one a torn sector
''' (damaged records).
''' The stage tells the $MFT record by a hidden string, which the stand-in gives as its id; the
''' record's name is set to that text, as the real table's name stands in a real volume.
''' </summary>
Public Class NtfsStageTests

    Private Shared ReadOnly Small As Byte() = Encoding.ASCII.GetBytes("kept inside its MFT record")

    <Fact>
    Public Sub NtfsScanListsFilesReadsThemAndFindsTheDeletedOne()
        Dim image As String = MakeImage()
        Dim host As HostContext = ScanEngineTests.Scan(image)
        Dim volume As FolderNode = host.Stages(2)(0).GetRoot().Subdirs.Single()
        Dim files As Dictionary(Of String, ArchiveFolder) = volume.Files.ToDictionary(Function(file) file.GetName())

        Assert.Equal(ScanEngineTests.Data(3, 200000), ScanEngineTests.ReadAll(files("big.bin")))
        Assert.Equal(ScanEngineTests.Data(2, 65536), ScanEngineTests.ReadAll(files("b.bin")))
        Assert.Equal(Small, ScanEngineTests.ReadAll(files("small.txt")))
        Assert.Equal(0L, files("a.bin").GetEntry(0).GetSize())
        Assert.True(files("gone.txt").IsDeleted())
        Assert.False(files("big.bin").IsDeleted())
        Assert.Equal(ScanEngineTests.Data(4, 20000), ScanEngineTests.ReadAll(files("gone.txt")))
        Assert.False(files.ContainsKey("damaged.txt"))
        Assert.False(files.ContainsKey("torn.txt"))
        Assert.True(files("big.bin").GetTimestamp() > New Date(2020, 1, 1).Ticks)
    End Sub

    <Fact>
    Public Sub SavedNtfsScanReopensAndReads()
        Dim image As String = MakeImage()
        Dim host As HostContext = ScanEngineTests.Scan(image)
        Dim reopened As HostContext = ScanEngineTests.Reopen(host, FillPattern.OpenImage(image))

        Assert.Equal(BinaryIo.Output.Length, BinaryIo.Output.Position)
        Dim files As List(Of ArchiveFolder) = reopened.Stages(2)(0).GetRoot().Subdirs.Single().Files
        Assert.Equal(ScanEngineTests.Data(3, 200000), ScanEngineTests.ReadAll(files.Single(Function(file) file.GetName() = "big.bin")))
        Assert.Equal(Small, ScanEngineTests.ReadAll(files.Single(Function(file) file.GetName() = "small.txt")))
    End Sub

    ''' <summary>
    ''' a, b and c take 64 KiB each, a filler takes all but 30 clusters, then a and c are cut to
    ''' nothing, so big.bin (200,000 bytes) lands in their holes and the space after: three runs.
    ''' </summary>
    Private Shared Function MakeImage() As String
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim image As String = Path.Combine(folder, "ntfs.img")
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(16 * 1048576)
        End Using
        ScanEngineTests.Run("mkntfs", "-F -f -q " & image)
        Dim names As String() = {"a.bin", "b.bin", "c.bin", "small.txt", "gone.txt", "damaged.txt", "torn.txt"}
        Dim contents As Byte()() = {ScanEngineTests.Data(1, 65536), ScanEngineTests.Data(2, 65536), ScanEngineTests.Data(1, 65536), Small, ScanEngineTests.Data(4, 20000), ScanEngineTests.Data(5, 3000), Small}
        For i As Integer = 0 To names.Length - 1
            Copy(folder, image, names(i), contents(i))
        Next
        Dim free As String = ScanEngineTests.Run("ntfsinfo", "-m " & image)
        Dim clusters As Long = Long.Parse(free.Substring(free.IndexOf("Free Clusters:") + 14).Trim().Split(" "c)(0))
        Copy(folder, image, "filler.bin", New Byte(CInt((clusters - 30) * 4096) - 1) {})
        ScanEngineTests.Run("ntfstruncate", image & " 64 0")
        ScanEngineTests.Run("ntfstruncate", image & " 66 0")
        Copy(folder, image, "big.bin", ScanEngineTests.Data(3, 200000))

        Using stream As New FileStream(image, FileMode.Open)
            Dim boot(511) As Byte
            stream.Read(boot, 0, 512)
            Dim clusterSize As Long = BitConverter.ToUInt16(boot, 11) * CLng(boot(13))
            For Each table As Integer In {48, 56}
                ChangeRecord(stream, BitConverter.ToInt64(boot, table) * clusterSize, AddressOf NameAsLookedFor)
            Next
            Dim mft As Long = BitConverter.ToInt64(boot, 48) * clusterSize
            ChangeRecord(stream, mft + 68 * 1024, Sub(record) record(22) = CByte(record(22) And &HFE))
            ChangeRecord(stream, mft + 69 * 1024, Sub(record) record(44) = 99)
            ' A torn write: the second sector no longer ends with the update sequence number.
            stream.Position = mft + 70 * 1024 + 1022
            Dim tail As Integer = stream.ReadByte()
            stream.Position -= 1
            stream.WriteByte(CByte(tail Xor 255))
        End Using
        Return image
    End Function

    ''' <summary>
    ''' Reads a 1 KiB record, puts back the bytes its update sequence holds, changes it, and writes
    ''' it back with the sequence in place again.
    ''' </summary>
    Private Shared Sub ChangeRecord(stream As FileStream, offset As Long, change As Action(Of Byte()))
        Dim record(1023) As Byte
        stream.Position = offset
        stream.Read(record, 0, 1024)
        Dim sequence As Integer = BitConverter.ToUInt16(record, 4)
        For i As Integer = 1 To 2
            record(i * 512 - 2) = record(sequence + 2 * i)
            record(i * 512 - 1) = record(sequence + 2 * i + 1)
        Next
        change(record)
        For i As Integer = 1 To 2
            record(sequence + 2 * i) = record(i * 512 - 2)
            record(sequence + 2 * i + 1) = record(i * 512 - 1)
            record(i * 512 - 2) = record(sequence)
            record(i * 512 - 1) = record(sequence + 1)
        Next
        stream.Position = offset
        stream.Write(record, 0, 1024)
    End Sub

    ''' <summary>
    ''' Gives the $FILE_NAME attribute the stand-in's text for the hidden name, moving the
    ''' attributes after it to make room.
    ''' </summary>
    Private Shared Sub NameAsLookedFor(record As Byte())
        Dim name As Byte() = Encoding.Unicode.GetBytes(StringResolver.Lookup(-2108041105))
        Dim position As Integer = BitConverter.ToUInt16(record, 20)
        While BitConverter.ToUInt32(record, position) <> &H30UI
            position += BitConverter.ToInt32(record, position + 4)
        End While
        Dim value As Integer = position + BitConverter.ToUInt16(record, position + 20)
        Dim length As Integer = (value - position + 66 + name.Length + 7) And Not 7
        Dim grow As Integer = length - BitConverter.ToInt32(record, position + 4)
        Dim used As Integer = BitConverter.ToInt32(record, 24)
        Dim after As Integer = position + BitConverter.ToInt32(record, position + 4)
        Array.Copy(record, after, record, after + grow, used - after)
        BitConverter.GetBytes(length).CopyTo(record, position + 4)
        BitConverter.GetBytes(66 + name.Length).CopyTo(record, position + 16)
        record(value + 64) = CByte(name.Length \ 2)
        name.CopyTo(record, value + 66)
        BitConverter.GetBytes(used + grow).CopyTo(record, 24)
    End Sub

    ' The stage keeps found records by byte offset in one list per 2^24 blocks; a disk whose end
    ' falls inside a list has a list for its last records too.
    <Fact>
    Public Sub RecordStoreTakesARecordNearTheEndOfADisk()
        Dim store As New SparseTable(Of Long)(512L, 12884901888L)
        store.Add3(12884900864L, 1L)
        Assert.Equal(1L, store(12884900864L))
    End Sub

    Private Shared Sub Copy(folder As String, image As String, name As String, data As Byte())
        Dim source As String = Path.Combine(folder, name)
        File.WriteAllBytes(source, data)
        ScanEngineTests.Run("ntfscp", String.Format("-q {0} {1} /{2}", image, source, name))
    End Sub
End Class
