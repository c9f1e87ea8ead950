Imports Views

''' <summary>
''' The Btrfs stage (BlockMerger) in HostContext's scan, on images made here: one device that
''' mkfs.btrfs --rootdir fills from a folder, and a raid1 set filled through a loop mount.
''' </summary>
Public Class BtrfsStageTests

    <Fact>
    Public Sub BtrfsScanListsFoldersAndFilesAndReadsThem()
        Dim content As Dictionary(Of String, Byte()) = Nothing
        Dim image As String = MakeFilledImage(content)

        Dim host As HostContext = ScanEngineTests.Scan(image)
        ' As the recovery page shows them.
        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(host.GetHostReference())
        For Each pair In content
            Assert.Equal(pair.Value, ScanEngineTests.ReadAll(files(pair.Key)))
        Next
        Assert.Equal("docs", files("notes.txt").GetParent().GetName())
        ' The unlicensed copy cannot save them.
        Assert.False(New ExtractWindow.ExtractJob(Nothing).CanSave(host.Stages(9)(0).GetRoot()))
    End Sub

    <Fact>
    Public Sub BtrfsLeafWithAFailingChecksumIsPassedOver()
        Dim content As Dictionary(Of String, Byte()) = Nothing
        Dim image As String = MakeFilledImage(content)
        ' The names in the first copy of the leaf (metadata is kept twice) are changed, so that
        ' copy no longer matches its checksum; the second copy is left whole.
        Dim bytes As Byte() = File.ReadAllBytes(image)
        Dim name As Byte() = Text.Encoding.ASCII.GetBytes("notes.txt")
        Dim first As Integer = IndexOf(bytes, name, 0)
        Dim leaf As Integer = first - first Mod 16384
        Dim at As Integer = first
        While at >= 0 AndAlso at < leaf + 16384
            bytes(at + 6) = AscW("T"c)
            at = IndexOf(bytes, name, at + 1)
        End While
        File.WriteAllBytes(image, bytes)

        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(ScanEngineTests.Scan(image).Stages(9)(0).GetRoot())
        Assert.False(files.ContainsKey("notes.Txt"))
        Assert.Equal(content("notes.txt"), ScanEngineTests.ReadAll(files("notes.txt")))
    End Sub

    Private Shared Function IndexOf(bytes As Byte(), pattern As Byte(), start As Integer) As Integer
        For index As Integer = start To bytes.Length - pattern.Length
            If bytes(index) = pattern(0) AndAlso bytes.Skip(index).Take(pattern.Length).SequenceEqual(pattern) Then Return index
        Next
        Return -1
    End Function

    <Fact>
    Public Sub SavedBtrfsScanReopensAndReads()
        Dim content As Dictionary(Of String, Byte()) = Nothing
        Dim image As String = MakeFilledImage(content)
        ' The saved volume names its drive by the drive's place in the opened-devices list.
        Dim drive As StorageDevice2 = FillPattern.OpenImage(image)
        PageGroups.PendingPages.Clear()
        PageGroups.PendingPages.Add(drive)
        BinaryIo.DeviceMap.Clear()
        BinaryIo.DeviceMap(0) = 0
        Dim host As HostContext = ScanDrives({drive})
        Dim reopened As HostContext = ScanEngineTests.Reopen(host, drive)
        PageGroups.PendingPages.Clear()

        Assert.Equal(BinaryIo.Output.Length, BinaryIo.Output.Position)
        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(reopened.Stages(9)(0).GetRoot())
        For Each pair In content
            Assert.Equal(pair.Value, ScanEngineTests.ReadAll(files(pair.Key)))
        Next
    End Sub

    <Fact>
    Public Sub BtrfsRaid1SetReadsCompressedFilesAlsoWithAMemberMissing()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim images As String() = {Path.Combine(folder, "a.img"), Path.Combine(folder, "b.img")}
        Dim content As Dictionary(Of String, Byte()) = MakeSet(folder, images, "raid1")

        For Each drives As String() In New String()() {images, New String() {images(0)}, New String() {images(1)}}
            Dim host As HostContext = ScanDrives(drives.Select(Function(image) FillPattern.OpenImage(image)).ToArray())
            Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(host.Stages(9)(0).GetRoot())
            For Each pair In content
                Assert.Equal(pair.Value, ScanEngineTests.ReadAll(files(pair.Key)))
            Next
        Next
    End Sub

    <Fact>
    Public Sub BtrfsRaid5SetWithAMemberMissingReadsFromParity()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim images As String() = {Path.Combine(folder, "a.img"), Path.Combine(folder, "b.img"), Path.Combine(folder, "c.img")}
        Dim content As Dictionary(Of String, Byte()) = MakeSet(folder, images, "raid5")

        ' The middle member is missing: the stripes it held are read as the XOR of their rows.
        Dim host As HostContext = ScanDrives({FillPattern.OpenImage(images(0)), FillPattern.OpenImage(images(2))})
        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(host.Stages(9)(0).GetRoot())
        For Each pair In content
            Assert.Equal(pair.Value, ScanEngineTests.ReadAll(files(pair.Key)))
        Next
    End Sub

    ''' <summary>
    ''' Data raid0 and metadata raid1, as mkfs.btrfs lays out two devices: the metadata copies lie
    ''' 20 MiB lower on the second member than on the first, so the second drive's leaves would also
    ''' place the first member 20 MiB before its start. Each drive is matched to its own member and
    ''' the striped files read back whole.
    ''' </summary>
    <Fact>
    Public Sub BtrfsSetWithStripedDataAndMirroredMetadataReadsBack()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim images As String() = {Path.Combine(folder, "a.img"), Path.Combine(folder, "b.img")}
        Dim content As Dictionary(Of String, Byte()) = MakeSet(folder, images, "raid0", "raid1")

        Dim host As HostContext = ScanDrives(images.Select(Function(image) FillPattern.OpenImage(image)).ToArray())
        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(host.Stages(9)(0).GetRoot())
        For Each pair In content
            Assert.Equal(pair.Value, ScanEngineTests.ReadAll(files(pair.Key)))
        Next
    End Sub

    ''' <summary>
    ''' A multi-device set (data in the given profile, metadata in it too or in the one given)
    ''' filled through a loop mount, as --rootdir takes one device only: a file per codec (LZO,
    ''' zlib, zstd), one that does not compress, and enough small files that the leaves, which tell
    ''' each drive's device by where they lie, outnumber the copies of them that RAID5 parity holds
    ''' in half-empty rows.
    ''' </summary>
    Private Shared Function MakeSet(folder As String, images As String(), profile As String, Optional metadata As String = Nothing) As Dictionary(Of String, Byte())
        Dim content As New Dictionary(Of String, Byte())
        For Each image As String In images
            MakeImage(image, 160)
        Next
        ScanEngineTests.Run("mkfs.btrfs", "-q -d " & profile & " -m " & If(metadata, profile) & " " & String.Join(" ", images))
        Dim loops As String() = images.Select(Function(image) ScanEngineTests.Run("losetup", "-f --show " & image).Trim()).ToArray()
        Dim mount As String = Path.Combine(folder, "mnt")
        Directory.CreateDirectory(mount)
        Try
            ScanEngineTests.Run("mount", "-o " & String.Join(",", loops.Skip(1).Select(Function(device) "device=" & device)) & " " & loops(0) & " " & mount)
            Try
                For Each codec As String In {"lzo", "zlib", "zstd"}
                    ' A folder's compression property passes to the files made in it.
                    Directory.CreateDirectory(Path.Combine(mount, codec))
                    ScanEngineTests.Run("btrfs", "property set " & Path.Combine(mount, codec) & " compression " & codec)
                    content(codec & ".txt") = Text.Encoding.ASCII.GetBytes(String.Concat(Enumerable.Range(0, 20000).Select(Function(row) String.Format("row {0} of {1}" & vbLf, row, codec))))
                    File.WriteAllBytes(Path.Combine(mount, codec, codec & ".txt"), content(codec & ".txt"))
                    ' Small files that compress are stored compressed inside the leaves.
                    For Each letter As Char In "abcdefghijklmnopqrstuvwxyz"
                        content(codec & letter & ".txt") = Text.Encoding.ASCII.GetBytes(String.Concat(Enumerable.Repeat(codec & " row" & vbLf, 100)))
                        File.WriteAllBytes(Path.Combine(mount, codec, codec & letter & ".txt"), content(codec & letter & ".txt"))
                    Next
                Next
                content("random.bin") = ScanEngineTests.Jpeg(9, 500000)
                File.WriteAllBytes(Path.Combine(mount, "random.bin"), content("random.bin"))
                Directory.CreateDirectory(Path.Combine(mount, "many"))
                For index As Integer = 0 To 1999
                    File.WriteAllText(Path.Combine(mount, "many", index & ".txt"), "small file " & index)
                Next
            Finally
                ScanEngineTests.Run("umount", mount)
            End Try
        Finally
            ScanEngineTests.Run("losetup", "-d " & String.Join(" ", loops))
        End Try
        Return content
    End Function

    ''' <summary>HostContext's scan of the drives for Btrfs alone, then the stage's report.</summary>
    Private Shared Function ScanDrives(drives As StorageDevice2()) As HostContext
        TimeConversion._seenFlags(9) = True
        Dim host As New HostContext(Nothing, drives, New KernelItem(drives.Length - 1) {})
        host.ScanPass(False)
        host.Stages(9)(0).ReportStatus(TimeConversion.ScanStatus.ScanDone)
        Return host
    End Function

    Private Shared Sub MakeImage(image As String, megabytes As Integer)
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(megabytes * 1048576L)
        End Using
    End Sub

    ''' <summary>A single-device image that mkfs.btrfs fills from a folder made by FillFolder.</summary>
    Private Shared Function MakeFilledImage(ByRef content As Dictionary(Of String, Byte())) As String
        Dim folder As String = ScanEngineTests.NewFolder()
        content = FillFolder(Path.Combine(folder, "root"))
        Dim image As String = Path.Combine(folder, "btrfs.img")
        MakeImage(image, 128)
        ScanEngineTests.Run("mkfs.btrfs", "-q -r " & Path.Combine(folder, "root") & " " & image)
        Return image
    End Function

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
