''' <summary>
''' The HFS+ (5), ext (6) and F2FS (8) stages in the recovery scan, on images that the file
''' systems' own tools make here.
''' </summary>
Public Class Stages568Tests

    <Fact>
    Public Sub ExtScanListsFoldersFilesAndTheDeletedOneAndPassesOverABadChecksum()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim tree As String = MakeTree(folder, 70000)
        File.WriteAllBytes(Path.Combine(tree, "gone.bin"), ScanEngineTests.Data(3, 9000))
        Dim photo As Byte() = ScanEngineTests.Jpeg(4, 8192)
        File.WriteAllBytes(Path.Combine(tree, "photo.jpg"), photo)
        Dim image As String = Path.Combine(folder, "ext4.img")
        ScanEngineTests.Run("mkfs.ext4", String.Format("-q -b 4096 -d {0} {1} 4M", tree, image))
        ScanEngineTests.Run("debugfs", String.Format("-w -R ""rm /gone.bin"" {0}", image))

        Dim host As HostContext = ScanEngineTests.Scan(image)
        Dim files As Dictionary(Of String, Views.ArchiveFolder) = ScanEngineTests.FilesByName(host.Stages(6)(0).GetRoot())
        Assert.Equal("deep", files("notes.bin").GetParent().GetName())
        ' The photo's start is claimed, so RAW does not carve it again.
        Assert.Equal(photo, ScanEngineTests.ReadAll(files("photo.jpg")))
        Assert.Empty(ScanEngineTests.FilesByName(host.Stages(10)(0).GetRoot()))
        Assert.Equal("docs", files("notes.bin").GetParent().GetParent().GetName())
        Assert.Equal(ScanEngineTests.Data(1, 70000), ScanEngineTests.ReadAll(files("notes.bin")))
        Assert.Equal(ScanEngineTests.Data(2, 300), ScanEngineTests.ReadAll(files("small.txt")))
        Assert.False(files("small.txt").IsDeleted())
        Assert.True(files("gone.bin").IsDeleted())
        Assert.Equal(ScanEngineTests.Data(3, 9000), ScanEngineTests.ReadAll(files("gone.bin")))

        ' A saved scan reopens with the files' ranges and the volumes found.
        Dim reopened As HostContext = ScanEngineTests.Reopen(host, FillPattern.OpenImage(image))
        Assert.Equal(ScanEngineTests.Data(1, 70000), ScanEngineTests.ReadAll(ScanEngineTests.FilesByName(reopened.Stages(6)(0).GetRoot())("notes.bin")))
        reopened.Stages(6)(0).SetIdle(True)
        Assert.True(ScanEngineTests.FilesByName(reopened.Stages(6)(0).GetRoot()).ContainsKey("notes.bin"))

        ' The volume name changes under the superblock's checksum: no volume is found.
        Dim bytes As Byte() = File.ReadAllBytes(image)
        bytes(1024 + &H78) = CByte(bytes(1024 + &H78) Xor 1)
        File.WriteAllBytes(image, bytes)
        Assert.Empty(ScanEngineTests.Scan(image).Stages(6)(0).GetRoot().Subdirs)
    End Sub

    ''' <summary>
    ''' Two volumes on one drive take the volume names the other stages give, and names are made
    ''' safe for files as theirs are.
    ''' </summary>
    <Fact>
    Public Sub Ext2FilesReadThroughTheirBlockMapsInNamedVolumes()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim image As String = Path.Combine(folder, "ext2.img")
        Dim tree As String = MakeTree(folder, 300000)
        File.WriteAllBytes(Path.Combine(tree, "tab" & vbTab & "name.txt"), ScanEngineTests.Data(5, 10))
        ScanEngineTests.Run("mkfs.ext2", String.Format("-q -b 1024 -d {0} {1} 4M", tree, image))
        Dim bytes As Byte() = File.ReadAllBytes(image)
        File.WriteAllBytes(image, bytes.Concat(bytes).ToArray())

        ' 300000 bytes in 1 KiB blocks run through the double indirect block.
        Dim root As Views.FolderNode = ScanEngineTests.Scan(image).Stages(6)(0).GetRoot()
        Assert.Equal({String.Format(StringResolver.Lookup(-2108094785), 0), String.Format(StringResolver.Lookup(-2108094785), 1)}, root.Subdirs.Select(Function(volume) volume.GetName()))
        Dim files As Dictionary(Of String, Views.ArchiveFolder) = ScanEngineTests.FilesByName(root.Subdirs(1))
        Assert.Equal(ScanEngineTests.Data(1, 300000), ScanEngineTests.ReadAll(files("notes.bin")))
        Assert.Equal(ScanEngineTests.Data(2, 300), ScanEngineTests.ReadAll(files("small.txt")))
        Assert.Equal(ScanEngineTests.Data(5, 10), ScanEngineTests.ReadAll(files("tab_name.txt")))
    End Sub

    <Fact>
    Public Sub F2fsScanListsFoldersAndFilesAndUsesTheSecondSuperblockWhenTheFirstIsBad()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim tree As String = MakeTree(folder, 5000000)
        ' Names hold no digits: under the hidden-string stand-in, SanitizeFileName's extra invalid
        ' characters are those of a placeholder made of digits.
        For i As Integer = 1 To 30
            File.WriteAllBytes(Path.Combine(tree, "docs", String.Format("name {0} with a long name.txt", New String("x"c, i))), ScanEngineTests.Data(i, 5000))
        Next
        Dim image As String = Path.Combine(folder, "f2fs.img")
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(128 * 1048576)
        End Using
        ScanEngineTests.Run("mkfs.f2fs", "-q " & image)
        ScanEngineTests.Run("sload.f2fs", String.Format("-f {0} {1}", tree, image))
        Dim bytes As Byte() = File.ReadAllBytes(image)
        bytes(1024) = CByte(bytes(1024) Xor 1)
        File.WriteAllBytes(image, bytes)

        Dim files As Dictionary(Of String, Views.ArchiveFolder) = ScanEngineTests.FilesByName(ScanEngineTests.Scan(image).Stages(8)(0).GetRoot())
        Assert.Equal(32, files.Count)
        Assert.Equal("deep", files("notes.bin").GetParent().GetName())
        Dim longName As String = String.Format("name {0} with a long name.txt", New String("x"c, 30))
        Assert.Equal("docs", files(longName).GetParent().GetName())
        Assert.Equal(ScanEngineTests.Data(1, 5000000), ScanEngineTests.ReadAll(files("notes.bin")))
        Assert.Equal(ScanEngineTests.Data(2, 300), ScanEngineTests.ReadAll(files("small.txt")))
        Assert.Equal(ScanEngineTests.Data(30, 5000), ScanEngineTests.ReadAll(files(longName)))

        ' With the second copy's magic broken too, no volume is found.
        bytes(1024 + 4096) = CByte(bytes(1024 + 4096) Xor 1)
        File.WriteAllBytes(image, bytes)
        Assert.Empty(ScanEngineTests.Scan(image).Stages(8)(0).GetRoot().Subdirs)
    End Sub

    ''' <summary>
    ''' xorriso's HFS+ tree of an ISO image (mkfs.hfsplus has no package here): a volume that
    ''' starts inside the drive, its alternate header at the end not read as a second volume.
    ''' </summary>
    <Fact>
    Public Sub HfsPlusScanFindsTheVolumeWithItsRootFolderAndReadsData()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim image As String = Path.Combine(folder, "hfsplus.iso")
        ScanEngineTests.Run("xorriso", String.Format("-as mkisofs -hfsplus -o {0} {1}", image, MakeTree(folder, 70000)))

        Dim root As Views.FolderNode = ScanEngineTests.Scan(image).Stages(5)(0).GetRoot()
        Assert.Equal("docs", root.Subdirs.Single().GetName())
        Dim files As Dictionary(Of String, Views.ArchiveFolder) = ScanEngineTests.FilesByName(root)
        Assert.Same(root, files("small.txt").GetParent())
        Assert.Equal("deep", files("notes.bin").GetParent().GetName())
        Assert.Equal(ScanEngineTests.Data(1, 70000), ScanEngineTests.ReadAll(files("notes.bin")))
        Assert.Equal(ScanEngineTests.Data(2, 300), ScanEngineTests.ReadAll(files("small.txt")))

        ' With the volume's own header broken, the volume is read through the alternate one.
        Dim bytes As Byte() = File.ReadAllBytes(image)
        bytes(Enumerable.Range(0, bytes.Length \ 512).First(Function(i) bytes(i * 512) = &H48 AndAlso bytes(i * 512 + 1) = &H2B) * 512) = 0
        File.WriteAllBytes(image, bytes)
        Assert.Equal(ScanEngineTests.Data(1, 70000), ScanEngineTests.ReadAll(ScanEngineTests.FilesByName(ScanEngineTests.Scan(image).Stages(5)(0).GetRoot())("notes.bin")))
    End Sub

    ''' <summary>
    ''' docs/deep/notes.bin of the given length and small.txt.
    ''' </summary>
    Private Shared Function MakeTree(folder As String, notesLength As Integer) As String
        Dim tree As String = Path.Combine(folder, "tree")
        Directory.CreateDirectory(Path.Combine(tree, "docs", "deep"))
        File.WriteAllBytes(Path.Combine(tree, "docs", "deep", "notes.bin"), ScanEngineTests.Data(1, notesLength))
        File.WriteAllBytes(Path.Combine(tree, "small.txt"), ScanEngineTests.Data(2, 300))
        Return tree
    End Function

End Class
