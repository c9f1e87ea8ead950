Imports System.Text
Imports System.Text.RegularExpressions
Imports Views

''' <summary>
''' The XFS stage (7) and the ReFS stage (3), run through HostContext's scan as the recovery page
''' runs it, on images made here.
''' </summary>
Public Class XfsRefsStageTests

    Private Shared ReadOnly Notes As Byte() = Encoding.ASCII.GetBytes("notes kept in a folder")
    Private Shared ReadOnly Big As Byte() = ScanEngineTests.Data(1, 300000)

    ''' <summary>
    ''' mkfs.xfs fills the image from a protofile, each file in one extent; xfs_db then splits
    ''' three.bin's extent in two around a hole, so that the file reads its first and last blocks
    ''' from the disk and zeros between them.
    ''' </summary>
    <Fact>
    Public Sub XfsScanListsFoldersAndFilesAndReadsTheirData()
        Dim three As Byte() = ScanEngineTests.Data(2, 12288)
        Dim image As String = XfsImage(three)
        Dim extent As Match = Regex.Match(ScanEngineTests.Run("xfs_db", String.Format("-r -c ""path /three.bin"" -c ""p u3.bmx"" {0}", image)), "0:\[0,(\d+),3,0\]")
        Assert.True(extent.Success)
        ScanEngineTests.Run("xfs_db", String.Format("-x -c ""path /three.bin"" -c ""write core.nextents 2"" -c ""write u3.bmx[0].blockcount 1"" -c ""write u3.bmx[1].startoff 2"" -c ""write u3.bmx[1].startblock {0}"" -c ""write u3.bmx[1].blockcount 1"" {1}", CLng(extent.Groups(1).Value) + 2, image))
        Array.Clear(three, 4096, 4096)

        Dim host As HostContext = ScanEngineTests.Scan(image)
        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(host.Stages(7)(0).GetRoot())

        Assert.Equal("deeper", files("big.bin").GetParent().GetName())
        Assert.Equal("docs", files("big.bin").GetParent().GetParent().GetName())
        Assert.Equal("docs", files("notes.txt").GetParent().GetName())
        Assert.Equal(CLng(Big.Length), files("big.bin").GetEntry(0).GetSize())
        Assert.Equal(Notes, ScanEngineTests.ReadAll(files("notes.txt")))
        Assert.Equal(Big, ScanEngineTests.ReadAll(files("big.bin")))
        Assert.Equal(three, ScanEngineTests.ReadAll(files("three.bin")))
        Assert.Equal(three, ScanEngineTests.ReadAll(ScanEngineTests.FilesByName(ScanEngineTests.Reopen(host, FillPattern.OpenImage(image)).Stages(7)(0).GetRoot())("three.bin")))
    End Sub

    ''' <summary>
    ''' With the inode of docs damaged, its entry notes.txt is named by no directory: the file goes
    ''' into the lost folder (beside the volume's unnamed metadata files) and still reads back. docs
    ''' itself stays, named by the root.
    ''' </summary>
    <Fact>
    Public Sub XfsFileOfADamagedFolderGoesToTheLostFolder()
        Dim image As String = XfsImage(ScanEngineTests.Data(2, 12288))
        ScanEngineTests.Run("xfs_db", String.Format("-x -c ""path /docs"" -c ""write -d core.magic 0"" {0}", image))

        Dim root As FolderNode = ScanEngineTests.Scan(image).Stages(7)(0).GetRoot()

        Dim lost As FolderNode = root.Subdirs.Single(Function(folder) folder.GetName() = StringResolver.Lookup(-2108121609))
        Assert.Equal(Notes, ScanEngineTests.ReadAll(lost.Files.Single(Function(file) file.GetEntry(0).GetSize() = Notes.Length)))
        Assert.Equal(Big, ScanEngineTests.ReadAll(ScanEngineTests.FilesByName(root)("big.bin")))
        Assert.Contains(root.Subdirs, Function(folder) folder.GetName() = "docs")
    End Sub

    ''' <summary>
    ''' A 64 MiB XFS image with docs/notes.txt, docs/deeper/big.bin and three.bin.
    ''' </summary>
    Private Shared Function XfsImage(three As Byte()) As String
        Dim folder As String = ScanEngineTests.NewFolder()
        File.WriteAllBytes(Path.Combine(folder, "notes"), Notes)
        File.WriteAllBytes(Path.Combine(folder, "big"), Big)
        File.WriteAllBytes(Path.Combine(folder, "three"), three)
        Dim proto As String = Path.Combine(folder, "proto")
        File.WriteAllText(proto, String.Join(vbLf, "/dev/null", "0 0", "d--755 0 0",
            "docs d--755 0 0", "notes.txt ---644 0 0 " & Path.Combine(folder, "notes"),
            "deeper d--755 0 0", "big.bin ---644 0 0 " & Path.Combine(folder, "big"), "$", "$",
            "three.bin ---644 0 0 " & Path.Combine(folder, "three"), "$", ""))
        Dim image As String = Path.Combine(folder, "xfs.img")
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(64 * 1048576)
        End Using
        ScanEngineTests.Run("mkfs.xfs", String.Format("-q -p {0} {1}", proto, image))
        Return image
    End Function

    ''' <summary>
    ''' No tool here writes ReFS, so the image holds what RefsScanner reads of a version 3 volume
    ''' with 16 KiB blocks. Block 10 is a node ("MSB+") of generation 5 of the folder 1792: its rows
    ''' name the folder "Documents", link it under the volume's root 1536 and hold report.txt; block
    ''' 11 is an object table; block 12, of generation 4, names the folder otherwise and holds an
    ''' older report.txt; block 13 names stale.txt, but its own block numbers disagree with where it
    ''' lies, so it is passed over. Block 9, whose folder id is too large for a Long, is dropped and
    ''' the blocks after it are still read.
    ''' </summary>
    <Fact>
    Public Sub RefsScanFindsTheVolumeItsFileAndAnOlderVersionAndPassesOverABadBlock()
        Dim text As Byte() = Encoding.ASCII.GetBytes(String.Join(" ", Enumerable.Range(0, 1000)))
        Dim older As Byte() = Encoding.ASCII.GetBytes("the report as it was")
        Dim disk As Byte() = New Byte(2 * 1048576 - 1) {}
        Array.Copy(text, 0, disk, 100 * 16384, text.Length)
        Array.Copy(older, 0, disk, 101 * 16384, older.Length)
        Dim link As Byte() = New Byte(27) {}
        BitConverter.GetBytes(1536L).CopyTo(link, 20)
        Node(disk, 10, 0, 5, FolderName("Documents"),
             Keyed(16, "", Join(Row(4, New Byte(7) {}), Row(4, New Byte(7) {}), Row(4, New Byte(7) {}), Row(4, link))),
             FileRow("report.txt", text.Length, 100))
        Dim objectRow As Byte() = New Byte(159) {}
        BitConverter.GetBytes(2L).CopyTo(objectRow, 0)
        BitConverter.GetBytes(4096L).CopyTo(objectRow, 144)
        BitConverter.GetBytes(65536L).CopyTo(objectRow, 152)
        Node(disk, 11, 0, 5, RowWithKey(objectRow.Take(16).ToArray(), objectRow))
        Node(disk, 12, 0, 4, FolderName("Old name"), FileRow("report.txt", older.Length, 101))
        Node(disk, 13, 99, 5, FileRow("stale.txt", text.Length, 100))
        Node(disk, 9, 0, 5, FileRow("huge.txt", text.Length, 100))
        BitConverter.GetBytes(-1L).CopyTo(disk, 9 * 16384 + 72)
        Dim image As String = Path.Combine(ScanEngineTests.NewFolder(), "refs.img")
        File.WriteAllBytes(image, disk)

        Dim host As HostContext = ScanEngineTests.Scan(image)
        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(host.Stages(3)(0).GetRoot())

        Dim report As ArchiveFolder = files("report.txt")
        Assert.Equal({"report.txt"}, files.Keys.ToArray())
        Assert.Equal("Documents", report.GetParent().GetName())
        Assert.Equal(CLng(text.Length), report.GetEntry(0).GetSize())
        Assert.Equal(text, ScanEngineTests.ReadAll(report))
        Assert.Equal(2, report.GetEntryCount())
        Dim first As Byte() = New Byte(older.Length - 1) {}
        report.BeginRead(report.GetTag(), 1)
        report.PrepareRead(report.GetTag(), 1)
        report.ReadData(report.GetTag(), 0, first.Length, first, 0, 1)
        report.EndRead(report.GetTag(), 1)
        Assert.Equal(older, first)
        Assert.Equal(text, ScanEngineTests.ReadAll(ScanEngineTests.FilesByName(ScanEngineTests.Reopen(host, FillPattern.OpenImage(image)).Stages(3)(0).GetRoot())("report.txt")))
    End Sub

    ''' <summary>
    ''' A version 3 volume with 4 KiB blocks: the node at disk block 10 names itself block 40
    ''' and holds all three slices, and report.txt's data lies at block 400.
    ''' </summary>
    <Fact>
    Public Sub RefsFileOfAVolumeWith4KiBBlocksReadsItsData()
        Dim text As Byte() = Encoding.ASCII.GetBytes(String.Join(" ", Enumerable.Range(0, 900)))
        Dim disk As Byte() = New Byte(2 * 1048576 - 1) {}
        Array.Copy(text, 0, disk, 400 * 4096, text.Length)
        Node(disk, 10, 0, 5, FolderName("Documents"), FileRow("report.txt", text.Length, 400))
        For i As Integer = 0 To 3
            BitConverter.GetBytes(40L + i).CopyTo(disk, 10 * 16384 + 32 + 8 * i)
        Next
        Dim image As String = Path.Combine(ScanEngineTests.NewFolder(), "refs4k.img")
        File.WriteAllBytes(image, disk)

        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(ScanEngineTests.Scan(image).Stages(3)(0).GetRoot())

        Assert.Equal(text, ScanEngineTests.ReadAll(files("report.txt")))
    End Sub

    ''' <summary>
    ''' A node of the folder 1792 at block: its header, then the row table that starts 32 bytes
    ''' after the 80-byte header, its rows and the index of their offsets. slice is the first of
    ''' the three block numbers after the node's own; 0 leaves them out.
    ''' </summary>
    Private Shared Sub Node(disk As Byte(), block As Long, slice As Long, generation As Long, ParamArray rows As Byte()())
        Dim start As Integer = CInt(block * 16384)
        Encoding.ASCII.GetBytes("MSB+").CopyTo(disk, start)
        BitConverter.GetBytes(1).CopyTo(disk, start + 12)
        BitConverter.GetBytes(generation).CopyTo(disk, start + 16)
        BitConverter.GetBytes(block).CopyTo(disk, start + 32)
        BitConverter.GetBytes(slice).CopyTo(disk, start + 40)
        BitConverter.GetBytes(1792L).CopyTo(disk, start + 72)
        BitConverter.GetBytes(32).CopyTo(disk, start + 80)
        Dim table As Integer = start + 112
        Dim position As Integer = 32
        Dim offsets As New List(Of Integer)
        For Each item As Byte() In rows
            offsets.Add(position)
            item.CopyTo(disk, table + position)
            position += item.Length
        Next
        BitConverter.GetBytes(position).CopyTo(disk, table + 16)
        BitConverter.GetBytes(offsets.Count).CopyTo(disk, table + 20)
        For i As Integer = 0 To offsets.Count - 1
            BitConverter.GetBytes(offsets(i)).CopyTo(disk, table + position + 4 * i)
        Next
    End Sub

    ''' <summary>
    ''' A file row: a header row with the times, then the stream row, whose first row holds the
    ''' allocated and the file size at 52 and 60 and whose second row maps block 0 of the file
    ''' onto dataBlock.
    ''' </summary>
    Private Shared Function FileRow(name As String, size As Long, dataBlock As Long) As Byte()
        Dim header As Byte() = New Byte(15) {}
        BitConverter.GetBytes(131000000000000000L).CopyTo(header, 0)
        BitConverter.GetBytes(132000000000000000L).CopyTo(header, 8)
        Dim sizes As Byte() = Row(4, New Byte(27) {}, 72)
        BitConverter.GetBytes(16384L).CopyTo(sizes, 52)
        BitConverter.GetBytes(size).CopyTo(sizes, 60)
        Dim range As Byte() = New Byte(31) {}
        BitConverter.GetBytes(1L).CopyTo(range, 8)
        BitConverter.GetBytes(dataBlock).CopyTo(range, 16)
        Return Keyed(&H10030, name, Join(Row(4, header), Row(4, Join(sizes, Row(8, range)))))
    End Function

    ''' <summary>
    ''' A row naming the folder 1792.
    ''' </summary>
    Private Shared Function FolderName(name As String) As Byte()
        Dim value As Byte() = New Byte(15) {}
        BitConverter.GetBytes(1792L).CopyTo(value, 8)
        Return Keyed(&H20030, name, value)
    End Function

    ''' <summary>
    ''' A row whose key is the 4-byte key type followed by the name in UTF-16.
    ''' </summary>
    Private Shared Function Keyed(keyType As Integer, name As String, value As Byte()) As Byte()
        Return RowWithKey(Join(BitConverter.GetBytes(keyType), Encoding.Unicode.GetBytes(name)), value)
    End Function

    Private Shared Function Row(keyLength As Integer, value As Byte(), Optional length As Integer = 0) As Byte()
        Return RowWithKey(New Byte(keyLength - 1) {}, value, length)
    End Function

    ''' <summary>
    ''' A row: its length, the key's offset and length, flags, the value's offset and length, then
    ''' the key at 16 and the value after it.
    ''' </summary>
    Private Shared Function RowWithKey(key As Byte(), value As Byte(), Optional length As Integer = 0) As Byte()
        Dim result As Byte() = New Byte(Math.Max(length, 16 + key.Length + value.Length) - 1) {}
        BitConverter.GetBytes(result.Length).CopyTo(result, 0)
        BitConverter.GetBytes(CUShort(16)).CopyTo(result, 4)
        BitConverter.GetBytes(CUShort(key.Length)).CopyTo(result, 6)
        BitConverter.GetBytes(CUShort(16 + key.Length)).CopyTo(result, 10)
        BitConverter.GetBytes(CUShort(value.Length)).CopyTo(result, 12)
        key.CopyTo(result, 16)
        value.CopyTo(result, 16 + key.Length)
        Return result
    End Function

    Private Shared Function Join(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(part) part).ToArray()
    End Function
End Class
