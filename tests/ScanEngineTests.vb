Imports System.Diagnostics
Imports System.Text
Imports Views

''' <summary>
''' The recovery scan run as the recovery page runs it (HostContext over opened images, then the
''' stages' reports), on FAT and exFAT images made here. Scan hands the stages no boot sector, so
''' they learn the layout from the JPEG files that the RAW stage finds, as on a damaged disk;
''' ScanListed hands on the boot sector that the hub's open-files path detects.
''' </summary>
Public Class ScanEngineTests

    Friend Shared ReadOnly Notes As Byte() = Encoding.ASCII.GetBytes(String.Join(",", Enumerable.Range(0, 2000)))

    <Theory>
    <InlineData(16)>
    <InlineData(32)>
    Public Sub FatScanListsFoldersFilesAndDeletedOnesAndReadsData(bits As Integer)
        Dim folder As String = NewFolder()
        Dim image As String = Path.Combine(folder, "fat.img")
        Run("mkfs.vfat", String.Format("-F {0} -C {1} {2}", bits, image, If(bits = 16, 32768, 65536)))
        WriteFile(folder, image, "My documents/Meeting notes.txt", Notes)
        WriteFile(folder, image, "A long file name.txt", Encoding.ASCII.GetBytes("long"))
        WriteFile(folder, image, "+", Encoding.ASCII.GetBytes("one"))
        For i As Integer = 1 To 5
            WriteFile(folder, image, String.Format("Photo number {0}.jpg", i), Jpeg(i, 65536))
        Next
        WriteFile(folder, image, "Gone away.txt", Encoding.ASCII.GetBytes("deleted after it was written"))
        Run("mdel", String.Format("-i {0} ""::/Gone away.txt""", image))

        Dim host As HostContext = Scan(image)
        Dim root As FolderNode = host.Stages(0)(0).GetRoot()
        Dim files As Dictionary(Of String, ArchiveFolder) = FilesByName(root)

        ' The folder's name is read from its "." entry, which is told apart by a hidden string.
        Assert.Same(root, files("Meeting notes.txt").GetParent().GetParent())
        Assert.Equal(CLng(Notes.Length), files("Meeting notes.txt").GetEntry(0).GetSize())
        Assert.Equal(4L, files("A long file name.txt").GetEntry(0).GetSize())
        ' A long name of one character is kept, not replaced by its short name.
        Assert.Equal(3L, files("+").GetEntry(0).GetSize())
        Assert.True(files("Gone away.txt").IsDeleted())
        Assert.False(files("Meeting notes.txt").IsDeleted())
        Assert.Equal(Notes, ReadAll(files("Meeting notes.txt")))
        Assert.Equal(Jpeg(3, 65536), ReadAll(files("Photo number 3.jpg")))
    End Sub

    <Fact>
    Public Sub ExFatScanListsEntrySetsAndReadsData()
        Dim image As String = NewExFatImage()
        Dim writer As New ExFatWriter(image)
        For i As Integer = 1 To 5
            writer.Add(String.Format("Photo number {0}.jpg", i), Jpeg(i, 40000), True)
        Next
        writer.Add("notes with a name longer than fifteen.txt", Notes, True)
        writer.Add("gone.txt", Encoding.ASCII.GetBytes("deleted"), False)
        writer.AddSplit("split across clusters.txt", Notes)

        Dim host As HostContext = Scan(image)
        Dim files As Dictionary(Of String, ArchiveFolder) = FilesByName(host.Stages(1)(0).GetRoot())

        Dim notesFile As ArchiveFolder = files("notes with a name longer than fifteen.txt")
        Assert.Equal(CLng(Notes.Length), notesFile.GetEntry(0).GetSize())
        Assert.False(notesFile.IsDeleted())
        Assert.True(files("gone.txt").IsDeleted())
        Assert.Equal(Notes, ReadAll(notesFile))
        Assert.Equal(Notes, ReadAll(files("split across clusters.txt")))
    End Sub

    ''' <summary>
    ''' Volumes holding documents only, opened through the hub's open-files path and scanned with
    ''' the boot sector that the hub hands to the recovery page: with no photos to learn the layout
    ''' from, the stages take it from that boot sector, and a file whose clusters do not follow one
    ''' another reads back whole through the allocation table. mtools fills the gap that a deleted
    ''' file leaves when FAT32's hint of the next free cluster says it does not know one.
    ''' </summary>
    <Theory>
    <InlineData(16)>
    <InlineData(32)>
    Public Sub FatVolumeWithDocumentsOnlyIsReadFromItsDetectedBootSector(bits As Integer)
        Dim folder As String = NewFolder()
        Dim image As String = Path.Combine(folder, "fat.img")
        Run("mkfs.vfat", String.Format("-F {0} -C {1} {2}", bits, image, If(bits = 16, 32768, 65536)))
        WriteFile(folder, image, "My documents/Meeting notes.txt", Notes)
        WriteFile(folder, image, "Gap.txt", Data(1, 3000))
        WriteFile(folder, image, "After the gap.txt", Data(2, 3000))
        Run("mdel", String.Format("-i {0} ::/Gap.txt", image))
        If bits = 32 Then
            Using stream As New FileStream(image, FileMode.Open)
                stream.Position = 512 + 492
                stream.Write(BitConverter.GetBytes(UInteger.MaxValue), 0, 4)
            End Using
        End If
        WriteFile(folder, image, "Fragmented.txt", Data(3, 20000))

        Dim files As Dictionary(Of String, ArchiveFolder) = FilesByName(ScanListed(image).Stages(0)(0).GetRoot())
        Assert.Equal(Notes, ReadAll(files("Meeting notes.txt")))
        Assert.Equal(Data(3, 20000), ReadAll(files("Fragmented.txt")))
    End Sub

    <Fact>
    Public Sub ExFatVolumeWithDocumentsOnlyIsReadFromItsDetectedBootSector()
        Dim image As String = NewExFatImage()
        Dim writer As New ExFatWriter(image)
        writer.Add("notes with a name longer than fifteen.txt", Notes, True)
        writer.Add("fragmented.txt", Data(3, 20000), True, 2)

        Dim files As Dictionary(Of String, ArchiveFolder) = FilesByName(ScanListed(image).Stages(1)(0).GetRoot())
        Assert.Equal(Notes, ReadAll(files("notes with a name longer than fifteen.txt")))
        Assert.Equal(Data(3, 20000), ReadAll(files("fragmented.txt")))
    End Sub

    ''' <summary>
    ''' Two JPEG files on a disk with no file system are found by their signatures alone, each up to
    ''' where the next begins; a disk of zeros yields no volume at all.
    ''' </summary>
    <Fact>
    Public Sub RawDiskYieldsCarvedFilesAndEmptyDiskYieldsNoVolume()
        Dim folder As String = NewFolder()
        Dim raw As String = Path.Combine(folder, "raw.img")
        Dim data As Byte() = New Byte(4 * 1048576 - 1) {}
        Array.Copy(Jpeg(1, 8192), 0, data, 1048576, 8192)
        Array.Copy(Jpeg(2, 8192), 0, data, 2097152, 8192)
        File.WriteAllBytes(raw, data)
        Dim empty As String = Path.Combine(folder, "empty.img")
        File.WriteAllBytes(empty, New Byte(4 * 1048576 - 1) {})

        Dim files As Dictionary(Of String, ArchiveFolder) = FilesByName(Scan(raw).Stages(10)(0).GetRoot())
        Assert.Equal(2, files.Count)
        Dim first As ArchiveFolder = files("1048576.jpg")
        Assert.Equal(1048576L, first.GetEntry(0).GetSize())
        Assert.Equal(Jpeg(1, 8192), ReadAll(first).Take(8192).ToArray())

        Assert.Empty(Scan(empty).GetHostReference().Subdirs)
    End Sub

    ''' <summary>
    ''' The scan's tidying of a volume's tree drops every empty file that bears a subfolder's name
    ''' and keeps the other files.
    ''' </summary>
    <Fact>
    Public Sub EmptyFilesNamedLikeASubfolderAreDroppedAndOthersKept()
        Dim root As New FolderNode(Nothing)
        Dim docs As New FolderNode(Nothing)
        docs.SetName("docs")
        root.Subdirs.Add(docs)
        For Each name As String In {"docs", "docs", "notes.txt"}
            Dim found As New VolumeStage.RangeFile(Nothing)
            found.SetName(name)
            found.SetVersionId(If(name = "notes.txt", 4L, 0L))
            root.Files.Add(found)
        Next

        root.RemoveDuplicates(True)
        Assert.Equal({"notes.txt"}, root.Files.Select(Function(file) file.GetName()))
    End Sub

    <Fact>
    Public Sub SavedScanReopensToTheSameTree()
        Dim folder As String = NewFolder()
        Dim image As String = Path.Combine(folder, "fat.img")
        Run("mkfs.vfat", String.Format("-F 16 -C {0} 32768", image))
        WriteFile(folder, image, "My documents/Meeting notes.txt", Notes)
        For i As Integer = 1 To 5
            WriteFile(folder, image, String.Format("Photo number {0}.jpg", i), Jpeg(i, 65536))
        Next
        Dim host As HostContext = Scan(image)

        Dim reopened As HostContext = Reopen(host, FillPattern.OpenImage(image))
        Dim saved As Stream = BinaryIo.Output
        Assert.Equal(saved.Length, saved.Position)
        Assert.Equal(Describe(host.GetHostReference()), Describe(reopened.GetHostReference()))
        Assert.Equal(Notes, ReadAll(FilesByName(reopened.Stages(0)(0).GetRoot())("Meeting notes.txt")))

        ' A damaged save is refused rather than read as another tree.
        Dim damaged As Byte() = CType(saved, MemoryStream).ToArray()
        damaged(damaged.Length - 1) = CByte(damaged(damaged.Length - 1) Xor 1)
        BinaryIo.Output = New MemoryStream(damaged)
        BinaryIo.Sequence = 0
        Dim broken As New HostContext(Nothing, {FillPattern.OpenImage(image)}, {Nothing})
        Assert.Throws(Of InvalidOperationException)(Sub() broken.ReadStateSnapshot())
    End Sub

    Private Shared Function NewExFatImage() As String
        Dim image As String = Path.Combine(NewFolder(), "exfat.img")
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(16 * 1048576)
        End Using
        Run("mkfs.exfat", String.Format("-c 4096 {0}", image))
        Return image
    End Function

    Friend Shared Function Scan(image As String) As HostContext
        Return Scan(FillPattern.OpenImage(image), Nothing)
    End Function

    ''' <summary>
    ''' The image opened and its file system found as the hub's open-files loop does (the WPF
    ''' handler itself cannot run under Mono), and its whole-disk partition scanned with the boot
    ''' sector that the hub's scan button hands on with it.
    ''' </summary>
    Friend Shared Function ScanListed(image As String) As HostContext
        Dim drive As StorageDevice2 = FillPattern.OpenImage(image)
        Tracer.WriteEvent(drive)
        Dim partition As StorageDevice2 = drive.Partitions(0)
        Return Scan(partition, partition._detectedBootSector)
    End Function

    Friend Shared Function Scan(drive As StorageDevice2, bootSector As KernelItem) As HostContext
        ' The settings page marks the file-system types to look for; here every type takes part.
        For x As Integer = 0 To TimeConversion._seenFlags.Length - 1
            TimeConversion._seenFlags(x) = True
        Next
        Dim host As New HostContext(Nothing, {drive}, {bootSector})
        host.ScanPass(False)
        ' RunScan's stage loop, without the progress shown on the page: RAW (10) reports last.
        For Each kind As StorageDevice() In host.Stages
            For Each stage As StorageDevice In kind
                stage.ReportStatus(TimeConversion.ScanStatus.ScanDone)
            Next
        Next
        Return host
    End Function

    Friend Shared Function FilesByName(root As FolderNode) As Dictionary(Of String, ArchiveFolder)
        Dim result As New Dictionary(Of String, ArchiveFolder)
        For Each subdir As FolderNode In root.Subdirs
            For Each pair In FilesByName(subdir)
                result(pair.Key) = pair.Value
            Next
        Next
        For Each file As ArchiveFolder In root.Files
            result(file.GetName()) = file
        Next
        Return result
    End Function

    Private Shared Function Describe(folder As FolderNode) As String
        Dim text As New StringBuilder(folder.GetName() & "(")
        For Each subdir As FolderNode In folder.Subdirs
            text.Append(Describe(subdir))
        Next
        For Each file As ArchiveFolder In folder.Files
            text.AppendFormat("{0}:{1}:{2};", file.GetName(), file.GetEntry(0).GetSize(), file.IsDeleted())
        Next
        Return text.Append(")").ToString()
    End Function

    ''' <summary>
    ''' Saves the scan as the recovery page does and reads it back into a new HostContext.
    ''' </summary>
    Friend Shared Function Reopen(host As HostContext, drive As StorageDevice2) As HostContext
        BinaryIo.Output = New MemoryStream()
        BinaryIo.Sequence = 0
        host.WriteStateSnapshot()
        BinaryIo.Output.Position = 0
        BinaryIo.Sequence = 0
        Dim reopened As New HostContext(Nothing, {drive}, {Nothing})
        reopened.ReadStateSnapshot()
        Return reopened
    End Function

    Friend Shared Function Data(seed As Integer, length As Integer) As Byte()
        Dim bytes As Byte() = New Byte(length - 1) {}
        Dim random As New Random(seed)
        random.NextBytes(bytes)
        Return bytes
    End Function

    Friend Shared Function ReadAll(file As ArchiveFolder) As Byte()
        Dim data As Byte() = New Byte(CInt(file.GetEntry(0).GetSize()) - 1) {}
        file.BeginRead(file.GetTag(), 0)
        file.PrepareRead(file.GetTag(), 0)
        file.ReadData(file.GetTag(), 0, data.Length, data, 0, 0)
        file.EndRead(file.GetTag(), 0)
        Return data
    End Function

    ''' <summary>
    ''' A JPEG start (FF D8 FF E0) followed by bytes that differ per seed.
    ''' </summary>
    Friend Shared Function Jpeg(seed As Integer, length As Integer) As Byte()
        Dim data As Byte() = ScanEngineTests.Data(seed, length)
        data(0) = &HFF : data(1) = &HD8 : data(2) = &HFF : data(3) = &HE0
        Return data
    End Function

    Friend Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "scan-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Friend Shared Sub WriteFile(folder As String, image As String, name As String, data As Byte())
        Dim source As String = Path.Combine(folder, "source.bin")
        File.WriteAllBytes(source, data)
        If name.Contains("/") Then Run("mmd", String.Format("-D s -i {0} ""::/{1}""", image, name.Substring(0, name.IndexOf("/"c))))
        Run("mcopy", String.Format("-i {0} {1} ""::/{2}""", image, source, name))
    End Sub

    Friend Shared Function Run(tool As String, arguments As String) As String
        Dim info As New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MTOOLS_SKIP_CHECK") = "1"
        ' mkfs.xfs refuses volumes under 300 MB unless it is told that it runs for tests.
        info.EnvironmentVariables("TEST_DIR") = "1"
        info.EnvironmentVariables("TEST_DEV") = "1"
        info.EnvironmentVariables("QA_CHECK_FS") = "1"
        Using process As Process = Process.Start(info)
            Dim output As String = process.StandardOutput.ReadToEnd()
            Dim errors As String = process.StandardError.ReadToEnd()
            process.WaitForExit()
            Assert.True(process.ExitCode = 0, tool & ": " & errors & output)
            Return output
        End Using
    End Function

    ''' <summary>
    ''' exfatprogs makes an empty volume and has no tool that adds files, so this puts entry sets
    ''' (file, stream extension, names, with their checksum) into the root directory and the data
    ''' into free clusters that follow one another, marked as needing no allocation chain; with a
    ''' stride above 1 the clusters leave gaps and are linked in the allocation table instead.
    ''' AddSplit puts the file entry in the root cluster's last slot and the rest of its set at the
    ''' start of another cluster.
    ''' </summary>
    Private NotInheritable Class ExFatWriter
        Private ReadOnly _image As String
        Private ReadOnly _heap As Long
        Private ReadOnly _clusterSize As Long
        Private ReadOnly _root As Long
        Private ReadOnly _table As Long
        Private _nextCluster As Long
        Private _slot As Long

        Public Sub New(image As String)
            _image = image
            Dim boot As Byte() = Read(0, 512)
            Dim sectorSize As Long = 1L << boot(108)
            _clusterSize = sectorSize << boot(109)
            _heap = BitConverter.ToUInt32(boot, 88) * sectorSize
            _table = BitConverter.ToUInt32(boot, 80) * sectorSize
            _root = ClusterPosition(BitConverter.ToUInt32(boot, 96))
            _nextCluster = BitConverter.ToUInt32(boot, 92) \ 2 + 2
            Dim directory As Byte() = Read(_root, CInt(_clusterSize))
            While directory(CInt(_slot)) <> 0
                _slot += 32
            End While
        End Sub

        Private Function ClusterPosition(cluster As Long) As Long
            Return _heap + (cluster - 2) * _clusterSize
        End Function

        Friend Sub Add(name As String, data As Byte(), inUse As Boolean, Optional stride As Long = 1)
            Dim entrySet As Byte() = MakeSet(name, data, inUse, stride)
            Write(_root + _slot, entrySet)
            _slot += entrySet.Length
        End Sub

        Friend Sub AddSplit(name As String, data As Byte())
            Dim entrySet As Byte() = MakeSet(name, data, True, 1)
            Dim last As Long = _root + _clusterSize - 32
            Dim fillers As Byte() = New Byte(15 * 32 - 1) {}
            For i As Integer = 0 To fillers.Length - 1 Step 32
                fillers(i) = &HFF
            Next
            Write(last - fillers.Length, fillers)
            Write(last, entrySet.Take(32).ToArray())
            Write(ClusterPosition(_nextCluster), entrySet.Skip(32).ToArray())
            _nextCluster += 1
        End Sub

        Private Function MakeSet(name As String, data As Byte(), inUse As Boolean, stride As Long) As Byte()
            Dim nameEntries As Integer = (name.Length + 14) \ 15
            Dim entrySet As Byte() = New Byte((2 + nameEntries) * 32 - 1) {}
            entrySet(0) = &H85 : entrySet(1) = CByte(1 + nameEntries) : entrySet(4) = &H20
            Dim stamp As UInteger = (45UI << 25) Or (6UI << 21) Or (15UI << 16) Or (12UI << 11)
            BitConverter.GetBytes(stamp).CopyTo(entrySet, 8)
            BitConverter.GetBytes(stamp).CopyTo(entrySet, 12)
            entrySet(32) = &HC0 : entrySet(33) = CByte(If(stride = 1, 3, 1)) : entrySet(35) = CByte(name.Length)
            BitConverter.GetBytes(CLng(data.Length)).CopyTo(entrySet, 40)
            BitConverter.GetBytes(CUInt(_nextCluster)).CopyTo(entrySet, 52)
            BitConverter.GetBytes(CLng(data.Length)).CopyTo(entrySet, 56)
            For i As Integer = 0 To nameEntries - 1
                entrySet(64 + i * 32) = &HC1
                Dim part As String = name.Substring(i * 15, Math.Min(15, name.Length - i * 15))
                Encoding.Unicode.GetBytes(part).CopyTo(entrySet, 66 + i * 32)
            Next
            Dim checksum As UShort = 0
            For i As Integer = 0 To entrySet.Length - 1
                If i <> 2 AndAlso i <> 3 Then checksum = CUShort((If((checksum And 1) <> 0, 32768, 0) + (checksum >> 1) + entrySet(i)) And 65535)
            Next
            BitConverter.GetBytes(checksum).CopyTo(entrySet, 2)
            If Not inUse Then
                For i As Integer = 0 To entrySet.Length - 1 Step 32
                    entrySet(i) = CByte(entrySet(i) And 127)
                Next
            End If
            For offset As Integer = 0 To data.Length - 1 Step CInt(_clusterSize)
                Write(ClusterPosition(_nextCluster), data.Skip(offset).Take(CInt(_clusterSize)).ToArray())
                Dim following As UInteger = If(offset + _clusterSize < data.Length, CUInt(_nextCluster + stride), UInteger.MaxValue)
                If stride > 1 Then Write(_table + 4 * _nextCluster, BitConverter.GetBytes(following))
                _nextCluster += stride
            Next
            Return entrySet
        End Function

        Private Function Read(position As Long, count As Integer) As Byte()
            Dim data As Byte() = New Byte(count - 1) {}
            Using stream As New FileStream(_image, FileMode.Open, FileAccess.Read)
                stream.Position = position
                stream.Read(data, 0, count)
            End Using
            Return data
        End Function

        Private Sub Write(position As Long, data As Byte())
            Using stream As New FileStream(_image, FileMode.Open, FileAccess.Write)
                stream.Position = position
                stream.Write(data, 0, data.Length)
            End Using
        End Sub
    End Class

End Class
