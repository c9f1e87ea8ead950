Imports Views

''' <summary>
''' The APFS stage (stage 4) in HostContext's scan, on images made here.
''' </summary>
Public Class ApfsStageTests

    ''' <summary>
    ''' mkapfs makes a container with one volume whose root folder is empty: the scan finds the
    ''' container (block size and partition start voted from its objects) and shows the volume's folder.
    ''' </summary>
    <Fact>
    Public Sub ScanFindsContainerAndVolume()
        Dim image As String = Path.Combine(Path.GetTempPath(), "apfs-" & Guid.NewGuid().ToString("N") & ".img")
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(128 * 1048576)
        End Using
        ScanEngineTests.Run("mkapfs", image)
        ' The container starts 1 MiB into the disk, as in a partition.
        ScanEngineTests.Run("dd", String.Format("if={0} of={0}.disk bs=1M seek=1 conv=sparse status=none", image))
        Dim host As HostContext = ScanEngineTests.Scan(image & ".disk")
        Dim stage As ApfsScanner = DirectCast(host.Stages(4)(0), ApfsScanner)
        Assert.Equal(4096L, stage.BlockSize)
        Assert.Equal(1048576L, stage.BaseOffset)
        Assert.Single(stage.GetRoot().Subdirs)
    End Sub

    ''' <summary>
    ''' A leaf of a volume's tree made here as the format defines it (a folder "docs" holding
    ''' "hello.txt" with one extent), and an object map node that places it: the stage lists the
    ''' file in its folder and reads its bytes.
    ''' </summary>
    <Fact>
    Public Sub StageListsFileOfLeafNodeAndReadsIt()
        Dim host As HostContext = ScanEngineTests.Scan(MakeImage(False))
        Dim volume As FolderNode = Assert.Single(host.Stages(4)(0).GetRoot().Subdirs)
        Dim docs As FolderNode = Assert.Single(volume.Subdirs)
        Assert.Equal("docs", docs.GetName())
        Dim file As ArchiveFolder = Assert.Single(docs.Files)
        Assert.Equal("hello.txt", file.GetName())
        Assert.Equal(CLng(Content.Length), file.GetEntry(0).GetSize())
        Assert.Equal(Content, ScanEngineTests.ReadAll(file))
        ' The recovery page shows it, and no folder name takes handle 0, which stands for no name.
        Assert.Same(file, ScanEngineTests.FilesByName(host.GetHostReference())("hello.txt"))
        Assert.Equal(String.Empty, StringInterner.Resolve(0))
    End Sub

    ''' <summary>
    ''' The same leaf with one byte changed after its checksum was taken is passed over.
    ''' </summary>
    <Fact>
    Public Sub NodeWithBadChecksumIsPassedOver()
        Dim host As HostContext = ScanEngineTests.Scan(MakeImage(True))
        Assert.Empty(host.Stages(4)(0).GetRoot().Subdirs)
    End Sub

    ''' <summary>
    ''' The folder's inode has no extended fields (its fixed 92 bytes alone), and the folder holds a
    ''' symbolic link, whose type code shares a bit with a regular file's: the folder still stands
    ''' under the volume, and the link is no file.
    ''' </summary>
    <Fact>
    Public Sub FolderInodeWithoutExtendedFieldsIsPlacedAndLinkIsNoFile()
        Dim host As HostContext = ScanEngineTests.Scan(MakeImage(False, bare:=True))
        Dim docs As FolderNode = Assert.Single(Assert.Single(host.Stages(4)(0).GetRoot().Subdirs).Subdirs)
        Assert.Equal("docs", docs.GetName())
        Assert.Equal("hello.txt", Assert.Single(docs.Files).GetName())
    End Sub

    ''' <summary>
    ''' Two states of the volume's leaf remain: the file shows both versions, each with its size.
    ''' </summary>
    <Fact>
    Public Sub FileKeepsEveryStateAsVersion()
        Dim older As Byte() = Text.Encoding.ASCII.GetBytes("an older state")
        Dim host As HostContext = ScanEngineTests.Scan(MakeImage(False, older))
        Dim docs As FolderNode = Assert.Single(Assert.Single(host.Stages(4)(0).GetRoot().Subdirs).Subdirs)
        Dim file As ArchiveFolder = Assert.Single(docs.Files)
        Assert.Equal({CLng(older.Length), CLng(Content.Length)}, Enumerable.Range(0, file.GetEntryCount()).Select(Function(i) file.GetEntry(i).GetSize()).OrderBy(Function(size) size))
    End Sub

    ''' <summary>
    ''' The volume's tree has an index node over its leaf, both placed by the object map; a stale
    ''' root leaf of an earlier transaction is reached by no index node. The index node's tree and
    ''' the stale leaf, which shares no names with it, stand as two versions of the volume.
    ''' </summary>
    <Fact>
    Public Sub IndexNodeLinksItsLeafIntoOneVersion()
        Dim disk As Byte() = New Byte(4 * 1048576 - 1) {}
        Dim omap As New List(Of Byte())
        For Each mapping As Long() In {New Long() {1026, 11}, New Long() {1027, 12}}
            omap.Add(Concat(BitConverter.GetBytes(mapping(0)), BitConverter.GetBytes(5UL)))
            omap.Add(Concat(BitConverter.GetBytes(0UI), BitConverter.GetBytes(4096UI), BitConverter.GetBytes(mapping(1))))
        Next
        Node(disk, 10, 10UL, 5UL, &H4000US, 11UI, 7US, omap, corrupt:=False)
        Node(disk, 11, 1026UL, 5UL, 0US, 14UI, 1US, New List(Of Byte())() From {Key(3, 2UL), BitConverter.GetBytes(1027UL)}, False, level:=1US)
        Leaf(disk, 12, 5UL, Content, 20, False, 1027UL, 2US)
        Dim older As Byte() = Text.Encoding.ASCII.GetBytes("an older state")
        Leaf(disk, 13, 4UL, older, 21, False, folder:="old", name:="old.txt")
        Dim image As String = Path.Combine(Path.GetTempPath(), "apfs-" & Guid.NewGuid().ToString("N") & ".img")
        File.WriteAllBytes(image, disk)

        Dim versions As List(Of FolderNode) = ScanEngineTests.Scan(image).Stages(4)(0).GetRoot().Subdirs
        Assert.Equal(2, versions.Count)
        Assert.Equal({CLng(older.Length), CLng(Content.Length)}, versions.Select(Function(version) Assert.Single(Assert.Single(version.Subdirs).Files).GetEntry(0).GetSize()).OrderBy(Function(size) size))
    End Sub

    ''' <summary>
    ''' A saved scan reopens with the file in its folder, still readable.
    ''' </summary>
    <Fact>
    Public Sub SavedScanReopensAndReadsFile()
        Dim image As String = MakeImage(False)
        Dim reopened As HostContext = ScanEngineTests.Reopen(ScanEngineTests.Scan(image), FillPattern.OpenImage(image))

        Assert.Equal(BinaryIo.Output.Length, BinaryIo.Output.Position)
        Dim docs As FolderNode = Assert.Single(Assert.Single(reopened.Stages(4)(0).GetRoot().Subdirs).Subdirs)
        Assert.Equal("docs", docs.GetName())
        Assert.Equal(Content, ScanEngineTests.ReadAll(Assert.Single(docs.Files)))
    End Sub

    ''' <summary>
    ''' A container superblock whose key locker points to a keybag encrypted as the format
    ''' defines it (AES-XTS, the container's UUID as key): its key record is read.
    ''' </summary>
    <Fact>
    Public Sub ContainerKeyRecordsAreDecryptedAndRead()
        Dim disk As Byte() = New Byte(1048576 - 1) {}
        Dim uuid As Byte() = Enumerable.Range(1, 16).Select(Function(i) CByte(i * 7)).ToArray()
        Dim superblock As Byte() = New Byte(4095) {}
        Array.Copy(Concat(BitConverter.GetBytes(1UL), BitConverter.GetBytes(3UL), BitConverter.GetBytes(&H80000001UI), BitConverter.GetBytes(0UI), Text.Encoding.ASCII.GetBytes("NXSB"), BitConverter.GetBytes(4096UI), BitConverter.GetBytes(256UL)), 0, superblock, 8, 40)
        Array.Copy(uuid, 0, superblock, 72, 16)
        Array.Copy(Concat(BitConverter.GetBytes(30L), BitConverter.GetBytes(1UL)), 0, superblock, 1296, 16)
        Dim sum1, sum2 As ULong
        Array.Copy(BitConverter.GetBytes(ApfsScanner.ScanHelpers.Fletcher64(superblock, 8, 4088, sum1, sum2)), 0, superblock, 0, 8)
        Array.Copy(superblock, disk, 4096)

        Dim volumeKey As Byte() = Enumerable.Range(0, 40).Select(Function(i) CByte(i)).ToArray()
        Dim keybag As Byte() = New Byte(4095) {}
        Array.Copy(Concat(BitConverter.GetBytes(2US), BitConverter.GetBytes(1US), BitConverter.GetBytes(64UI)), 0, keybag, 32, 8)
        Array.Copy(Concat(uuid, BitConverter.GetBytes(2US), BitConverter.GetBytes(CUShort(volumeKey.Length)), New Byte(3) {}, volumeKey), 0, keybag, 48, 64)
        For unit As Integer = 0 To 7
            EncryptXts(keybag, unit * 512, uuid, CULng(30 * 8 + unit))
        Next
        Array.Copy(keybag, 0, disk, 30 * 4096, 4096)
        Dim image As String = Path.Combine(Path.GetTempPath(), "apfs-" & Guid.NewGuid().ToString("N") & ".img")
        File.WriteAllBytes(image, disk)

        Dim stage As ApfsScanner = DirectCast(ScanEngineTests.Scan(image).Stages(4)(0), ApfsScanner)
        Dim record As ApfsScanner.FileDigest = Assert.Single(stage._digests)
        Assert.Equal(uuid, record.key)
        Assert.Equal(2UL, record.code)
        Assert.Equal(volumeKey, record.payload)
    End Sub

    ''' <summary>
    ''' AES-XTS encryption of one 512-byte unit in place, with the same key for data and tweak.
    ''' </summary>
    Private Shared Sub EncryptXts(data As Byte(), offset As Integer, key As Byte(), unit As ULong)
        Using aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            aes.Mode = Security.Cryptography.CipherMode.ECB
            aes.Padding = Security.Cryptography.PaddingMode.None
            aes.Key = key
            Dim encryptor As Security.Cryptography.ICryptoTransform = aes.CreateEncryptor()
            Dim tweak As Byte() = encryptor.TransformFinalBlock(Concat(BitConverter.GetBytes(unit), New Byte(7) {}), 0, 16)
            For block As Integer = offset To offset + 511 Step 16
                Dim plain As Byte() = Enumerable.Range(0, 16).Select(Function(i) data(block + i) Xor tweak(i)).ToArray()
                Dim cipher As Byte() = encryptor.TransformFinalBlock(plain, 0, 16)
                For i As Integer = 0 To 15
                    data(block + i) = cipher(i) Xor tweak(i)
                Next
                Dim carry As Boolean = (tweak(15) And &H80) <> 0
                For i As Integer = 15 To 1 Step -1
                    tweak(i) = CByte(((tweak(i) << 1) And 255) Or (tweak(i - 1) >> 7))
                Next
                tweak(0) = CByte(((tweak(0) << 1) And 255) Xor If(carry, &H87, 0))
            Next
        End Using
    End Sub

    Private Shared ReadOnly Content As Byte() = Text.Encoding.ASCII.GetBytes(String.Join(" ", Enumerable.Range(0, 300)))

    ''' <summary>
    ''' 4 MiB with 4096-byte blocks: the object map leaf at block 10 (physical), the volume's
    ''' leaf at block 11 (virtual object 1026, transaction 5), the file's data at block 20; an
    ''' older state of the leaf (transaction 4) with other data at blocks 12 and 21. bare leaves
    ''' the folder's inode without extended fields and puts a symbolic link beside the file.
    ''' </summary>
    Private Shared Function MakeImage(corrupt As Boolean, Optional older As Byte() = Nothing, Optional bare As Boolean = False) As String
        Dim disk As Byte() = New Byte(4 * 1048576 - 1) {}
        Dim omap As New List(Of Byte())
        omap.Add(Concat(BitConverter.GetBytes(1026UL), BitConverter.GetBytes(5UL)))
        omap.Add(Concat(BitConverter.GetBytes(0UI), BitConverter.GetBytes(4096UI), BitConverter.GetBytes(11L)))
        Node(disk, 10, 10UL, 5UL, &H4000US, 11UI, 7US, omap, corrupt:=False)
        Leaf(disk, 11, 5UL, Content, 20, corrupt, bare:=bare)
        If older IsNot Nothing Then Leaf(disk, 12, 4UL, older, 21, False)

        Dim image As String = Path.Combine(Path.GetTempPath(), "apfs-" & Guid.NewGuid().ToString("N") & ".img")
        File.WriteAllBytes(image, disk)
        Return image
    End Function

    Private Shared Sub Leaf(disk As Byte(), block As Integer, transaction As ULong, data As Byte(), dataBlock As Integer, corrupt As Boolean, Optional objectId As ULong = 1026UL, Optional nodeFlags As UShort = 3US, Optional folder As String = "docs", Optional name As String = "hello.txt", Optional bare As Boolean = False)
        Dim records As New List(Of Byte())
        records.AddRange({Key(3, 2UL), Inode(1UL, 2UL, &H41EDUS, "root", 0)})
        records.AddRange({Concat(Key(9, 2UL), BitConverter.GetBytes(CUInt(folder.Length + 1)), Text.Encoding.UTF8.GetBytes(folder & vbNullChar)), Concat(BitConverter.GetBytes(16UL), New Byte(7) {}, BitConverter.GetBytes(4US))})
        Dim folderInode As Byte() = Inode(2UL, 16UL, &H41EDUS, folder, 0)
        records.AddRange({Key(3, 16UL), If(bare, folderInode.Take(92).ToArray(), folderInode)})
        records.AddRange({Concat(Key(9, 16UL), BitConverter.GetBytes(CUInt(name.Length + 1)), Text.Encoding.UTF8.GetBytes(name & vbNullChar)), Concat(BitConverter.GetBytes(17UL), New Byte(7) {}, BitConverter.GetBytes(8US))})
        records.AddRange({Key(3, 17UL), Inode(16UL, 17UL, &H81A4US, name, data.Length)})
        records.AddRange({Concat(Key(8, 17UL), BitConverter.GetBytes(0UL)), Concat(BitConverter.GetBytes(4096UL), BitConverter.GetBytes(CULng(dataBlock)), BitConverter.GetBytes(0UL))})
        If bare Then records.AddRange({Concat(Key(9, 16UL), BitConverter.GetBytes(5UI), Text.Encoding.UTF8.GetBytes("link" & vbNullChar)), Concat(BitConverter.GetBytes(18UL), New Byte(7) {}, BitConverter.GetBytes(10US)), Key(3, 18UL), Inode(16UL, 18UL, &HA1FFUS, "link", 0)})
        Node(disk, block, objectId, transaction, 0US, 14UI, nodeFlags, records, corrupt)
        Array.Copy(data, 0, disk, dataBlock * 4096, data.Length)
    End Sub

    ''' <summary>
    ''' A B-tree node (btree_node_phys_t) at a block: header, table of contents, keys from the
    ''' front, values from the end (before btree_info_t in a root), Fletcher-64 in front.
    ''' </summary>
    Private Shared Sub Node(disk As Byte(), block As Integer, objectId As ULong, transaction As ULong, objectFlags As UShort, subtype As UInteger, nodeFlags As UShort, records As List(Of Byte()), corrupt As Boolean, Optional level As UShort = 0US)
        Dim node As Byte() = New Byte(4095) {}
        Dim count As Integer = records.Count \ 2
        Dim fixedSize As Boolean = (nodeFlags And 4US) <> 0
        Dim tableLength As Integer = count * If(fixedSize, 4, 8)
        Array.Copy(Concat(BitConverter.GetBytes(objectId), BitConverter.GetBytes(transaction), BitConverter.GetBytes(2US), BitConverter.GetBytes(objectFlags), BitConverter.GetBytes(subtype), BitConverter.GetBytes(nodeFlags), BitConverter.GetBytes(level), BitConverter.GetBytes(CUInt(count)), BitConverter.GetBytes(0US), BitConverter.GetBytes(CUShort(tableLength))), 0, node, 8, 36)
        Dim keyOffset As Integer = 0
        Dim valueOffset As Integer = 0
        For i As Integer = 0 To count - 1
            Dim key As Byte() = records(2 * i)
            Dim value As Byte() = records(2 * i + 1)
            valueOffset += value.Length
            Array.Copy(key, 0, node, 56 + tableLength + keyOffset, key.Length)
            Array.Copy(value, 0, node, If((nodeFlags And 1US) <> 0, 4096 - 40, 4096) - valueOffset, value.Length)
            Dim toc As Byte() = If(fixedSize, Concat(BitConverter.GetBytes(CUShort(keyOffset)), BitConverter.GetBytes(CUShort(valueOffset))), Concat(BitConverter.GetBytes(CUShort(keyOffset)), BitConverter.GetBytes(CUShort(key.Length)), BitConverter.GetBytes(CUShort(valueOffset)), BitConverter.GetBytes(CUShort(value.Length))))
            Array.Copy(toc, 0, node, 56 + toc.Length * i, toc.Length)
            keyOffset += key.Length
        Next
        Dim sum1, sum2 As ULong
        Array.Copy(BitConverter.GetBytes(ApfsScanner.ScanHelpers.Fletcher64(node, 8, 4088, sum1, sum2)), 0, node, 0, 8)
        If corrupt Then node(100) = node(100) Xor CByte(1)
        Array.Copy(node, 0, disk, block * 4096, 4096)
    End Sub

    Private Shared Function Key(type As Integer, objectId As ULong) As Byte()
        Return BitConverter.GetBytes(objectId Or (CULng(type) << 60))
    End Function

    ''' <summary>
    ''' j_inode_val_t with a name field and, for a file, a data stream field.
    ''' </summary>
    Private Shared Function Inode(parent As ULong, id As ULong, mode As UShort, name As String, size As Integer) As Byte()
        Dim time As Byte() = BitConverter.GetBytes(1600000000000000000UL)
        Dim fixedPart As Byte() = Concat(BitConverter.GetBytes(parent), BitConverter.GetBytes(id), time, time, time, time, New Byte(31) {}, BitConverter.GetBytes(mode), New Byte(9) {})
        Dim nameData As Byte() = Text.Encoding.UTF8.GetBytes(name & vbNullChar)
        Dim padded As Byte() = New Byte(CInt(Math.Ceiling(nameData.Length / 8) * 8) - 1) {}
        Array.Copy(nameData, padded, nameData.Length)
        If size = 0 Then
            Return Concat(fixedPart, BitConverter.GetBytes(1US), BitConverter.GetBytes(CUShort(padded.Length)), {4, 2}, BitConverter.GetBytes(CUShort(nameData.Length)), padded)
        End If
        Dim stream As Byte() = Concat(BitConverter.GetBytes(CULng(size)), BitConverter.GetBytes(4096UL), New Byte(23) {})
        Return Concat(fixedPart, BitConverter.GetBytes(2US), BitConverter.GetBytes(CUShort(padded.Length + 40)), {4, 2}, BitConverter.GetBytes(CUShort(nameData.Length)), {8, 0}, BitConverter.GetBytes(40US), padded, stream)
    End Function

    Private Shared Function Concat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(part) part).ToArray()
    End Function
End Class
