Imports Views

''' <summary>
''' The Btrfs stage (BlockMerger) in HostContext's scan, on images made here with mkfs.btrfs
''' --rootdir, which fills a volume from a folder without mounting it.
''' </summary>
Public Class BtrfsStageTests

    <Fact>
    Public Sub BtrfsScanListsFoldersAndFilesAndReadsThem()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim content As Dictionary(Of String, Byte()) = FillFolder(Path.Combine(folder, "root"))
        Dim image As String = Path.Combine(folder, "btrfs.img")
        MakeImage(image, 128)
        ScanEngineTests.Run("mkfs.btrfs", "-q -r " & Path.Combine(folder, "root") & " " & image)

        Dim host As HostContext = ScanEngineTests.Scan(image)
        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(host.Stages(9)(0).GetRoot())
        For Each pair In content
            Assert.Equal(pair.Value, ScanEngineTests.ReadAll(files(pair.Key)))
        Next
        Assert.Equal("docs", files("notes.txt").GetParent().GetName())
    End Sub

    Private Shared Sub MakeImage(image As String, megabytes As Integer)
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(megabytes * 1048576L)
        End Using
    End Sub

    ''' <summary>A small file kept inline in its leaf, a large one in extents, in folders.</summary>
    Private Shared Function FillFolder(root As String) As Dictionary(Of String, Byte())
        Dim content As New Dictionary(Of String, Byte()) From {
            {"notes.txt", Text.Encoding.ASCII.GetBytes("kept inline in the leaf")},
            {"photo.jpg", ScanEngineTests.Jpeg(7, 300000)},
            {"big.bin", ScanEngineTests.Jpeg(8, 1000000)}}
        Directory.CreateDirectory(Path.Combine(root, "docs"))
        Directory.CreateDirectory(Path.Combine(root, "media", "2024"))
        File.WriteAllBytes(Path.Combine(root, "docs", "notes.txt"), content("notes.txt"))
        File.WriteAllBytes(Path.Combine(root, "media", "2024", "photo.jpg"), content("photo.jpg"))
        File.WriteAllBytes(Path.Combine(root, "big.bin"), content("big.bin"))
        Return content
    End Function

End Class
