Imports Views

''' <summary>
''' Stage 6, ext2/3/4: the superblock gives the volume, the group descriptors the inode tables;
''' folders are read from the root inode down, file data through extents or block maps. Inodes
''' that no folder reaches but whose blocks remain go to the lost folder, deleted ones marked so
''' and named from what is left of their directory entries.
''' </summary>
Friend NotInheritable Class Stage6Scanner
    Inherits VolumeStage

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer)
        MyBase.New(host, device, index, TimeConversion.FileSystemType.EXT, TimeConversion.FileSystemType.EXT.ToString())
    End Sub

    ''' <summary>
    ''' The magic 0xEF53, a sane geometry and, with metadata checksums on, the CRC-32C of the
    ''' superblock.
    ''' </summary>
    Private Shared Function IsValid(data As Byte(), at As Integer) As Boolean
        If BitConverter.ToUInt16(data, at + &H38) <> &HEF53 Then Return False
        If BitConverter.ToUInt32(data, at + &H18) > 6 OrElse BitConverter.ToUInt32(data, at + &H20) = 0 OrElse BitConverter.ToUInt32(data, at + &H28) = 0 Then Return False
        If (BitConverter.ToUInt32(data, at + &H64) And &H400UI) = 0 Then Return True
        Return (Not NativeCrc.Crc32cAppend(0UI, data, at, 1020)) = BitConverter.ToUInt32(data, at + &H3FC)
    End Function

    Protected Overrides Function FindVolume(data As Byte(), position As Integer) As Long
        Return If(IsValid(data, position) AndAlso BitConverter.ToUInt16(data, position + &H5A) = 0, 1024, -1)
    End Function

    Protected Overrides Sub ReadVolume(start As Long, folder As FolderNode)
        Dim volume As New ExtVolume(Me, start)
        volume.Walk(folder, 2)
        volume.AddLost(folder)
    End Sub

    ''' <summary>
    ''' One volume's geometry and what the walk has seen of it.
    ''' </summary>
    Private NotInheritable Class ExtVolume
        Private ReadOnly _stage As Stage6Scanner
        Private ReadOnly _start As Long
        Private ReadOnly _blockSize As Long
        Private ReadOnly _inodesPerGroup As Long
        Private ReadOnly _inodeSize As Integer
        Private ReadOnly _firstInode As Long
        Private ReadOnly _tables As Long()
        Private ReadOnly _visited As New HashSet(Of Long)
        Private ReadOnly _deletedNames As New Dictionary(Of Long, String)

        Public Sub New(stage As Stage6Scanner, start As Long)
            _stage = stage
            _start = start
            Dim sb As Byte() = stage.ReadAt(start + 1024, 1024)
            If Not IsValid(sb, 0) Then Throw New IO.InvalidDataException()
            _blockSize = 1024L << BitConverter.ToInt32(sb, &H18)
            _inodesPerGroup = BitConverter.ToUInt32(sb, &H28)
            _inodeSize = If(BitConverter.ToUInt32(sb, &H4C) = 0, 128, BitConverter.ToUInt16(sb, &H58))
            _firstInode = If(BitConverter.ToUInt32(sb, &H4C) = 0, 11, BitConverter.ToUInt32(sb, &H54))
            Dim is64 As Boolean = (BitConverter.ToUInt32(sb, &H60) And &H80UI) <> 0
            Dim descSize As Integer = If(is64, BitConverter.ToUInt16(sb, &HFE), 32)
            Dim firstBlock As Long = BitConverter.ToUInt32(sb, &H14)
            Dim blocks As Long = BitConverter.ToUInt32(sb, &H4) Or If(is64, CLng(BitConverter.ToUInt32(sb, &H150)) << 32, 0L)
            Dim groups As Long = (blocks - firstBlock + BitConverter.ToUInt32(sb, &H20) - 1) \ BitConverter.ToUInt32(sb, &H20)
            Dim table As Byte() = stage.ReadAt(start + (firstBlock + 1) * _blockSize, CInt(groups * descSize))
            _tables = New Long(CInt(groups) - 1) {}
            For g As Integer = 0 To _tables.Length - 1
                _tables(g) = BitConverter.ToUInt32(table, g * descSize + 8)
                If descSize >= 64 Then _tables(g) = _tables(g) Or CLng(BitConverter.ToUInt32(table, g * descSize + &H28)) << 32
            Next
            _visited.Add(2)
        End Sub

        Private Function ReadInode(number As Long) As Byte()
            Dim group As Long = (number - 1) \ _inodesPerGroup
            Return _stage.ReadAt(_start + _tables(CInt(group)) * _blockSize + ((number - 1) Mod _inodesPerGroup) * _inodeSize, _inodeSize)
        End Function

        Private Shared Function Size(inode As Byte()) As Long
            Return BitConverter.ToUInt32(inode, 4) Or CLng(BitConverter.ToUInt32(inode, &H6C)) << 32
        End Function

        ''' <summary>
        ''' The inode's data as byte ranges of the drive in file order; holes and unwritten extents
        ''' read as zeros.
        ''' </summary>
        Private Function DataRanges(inode As Byte()) As EntryList
            Dim ranges As New EntryList()
            Dim needed As Long = (Size(inode) + _blockSize - 1) \ _blockSize
            If (BitConverter.ToUInt32(inode, &H20) And &H80000UI) <> 0 Then
                Dim extents As New SortedList(Of Long, Long())
                CollectExtents(inode, &H28, extents, 0)
                Dim cursor As Long = 0
                For Each extent As KeyValuePair(Of Long, Long()) In extents
                    If extent.Key > cursor Then ranges.AppendRange(-1, (extent.Key - cursor) * _blockSize)
                    ranges.AppendRange(extent.Value(0), extent.Value(1) * _blockSize)
                    cursor = extent.Key + extent.Value(1)
                Next
            Else
                Dim blocks As New List(Of Long)
                For i As Integer = 0 To 14
                    CollectBlocks(BitConverter.ToUInt32(inode, &H28 + i * 4), If(i < 12, 0, i - 11), blocks, needed)
                Next
                For Each block As Long In blocks
                    ranges.AppendRange(If(block = 0, -1, _start + block * _blockSize), _blockSize)
                Next
            End If
            Return ranges
        End Function

        Private Sub CollectExtents(node As Byte(), at As Integer, extents As SortedList(Of Long, Long()), depth As Integer)
            If BitConverter.ToUInt16(node, at) <> &HF30A OrElse depth > 5 Then Return
            Dim leaf As Boolean = BitConverter.ToUInt16(node, at + 6) = 0
            For i As Integer = 0 To BitConverter.ToUInt16(node, at + 2) - 1
                Dim entry As Integer = at + 12 + i * 12
                If leaf Then
                    Dim length As Long = BitConverter.ToUInt16(node, entry + 4)
                    Dim address As Long = _start + (BitConverter.ToUInt32(node, entry + 8) Or CLng(BitConverter.ToUInt16(node, entry + 6)) << 32) * _blockSize
                    If length > 32768 Then
                        length -= 32768
                        address = -1
                    End If
                    extents(BitConverter.ToUInt32(node, entry)) = New Long() {address, length}
                Else
                    Dim child As Long = BitConverter.ToUInt32(node, entry + 4) Or CLng(BitConverter.ToUInt16(node, entry + 8)) << 32
                    CollectExtents(_stage.ReadAt(_start + child * _blockSize, CInt(_blockSize)), 0, extents, depth + 1)
                End If
            Next
        End Sub

        Private Sub CollectBlocks(block As Long, level As Integer, blocks As List(Of Long), needed As Long)
            If blocks.Count >= needed Then Return
            If level = 0 Then
                blocks.Add(block)
                Return
            End If
            Dim perBlock As Integer = CInt(_blockSize \ 4)
            Dim pointers As Byte() = If(block = 0, New Byte(CInt(_blockSize) - 1) {}, _stage.ReadAt(_start + block * _blockSize, CInt(_blockSize)))
            For i As Integer = 0 To perBlock - 1
                CollectBlocks(BitConverter.ToUInt32(pointers, i * 4), level - 1, blocks, needed)
            Next
        End Sub

        ''' <summary>
        ''' Lists a folder's entries; the room an entry leaves after its name may still hold deleted
        ''' entries, whose names are kept for the lost inodes.
        ''' </summary>
        Friend Sub Walk(folder As FolderNode, number As Long)
            Dim inode As Byte() = ReadInode(number)
            Dim data As Byte() = _stage.ReadRanges(DataRanges(inode), Size(inode))
            Dim position As Integer = 0
            While position + 8 <= data.Length
                Dim length As Integer = BitConverter.ToUInt16(data, position + 4)
                If length < 8 Then
                    position = CInt((position \ _blockSize + 1) * _blockSize)
                    Continue While
                End If
                Dim child As Long = BitConverter.ToUInt32(data, position)
                Dim name As String = Text.Encoding.UTF8.GetString(data, position + 8, Math.Min(data(position + 6), data.Length - position - 8))
                If child <> 0 AndAlso name <> "." AndAlso name <> ".." Then AddEntry(folder, child, name)
                Dim slack As Integer = position + ((8 + data(position + 6) + 3) And Not 3)
                While slack + 8 <= position + length AndAlso data(slack + 6) > 0 AndAlso slack + 8 + data(slack + 6) <= position + length
                    _deletedNames(BitConverter.ToUInt32(data, slack)) = Text.Encoding.UTF8.GetString(data, slack + 8, data(slack + 6))
                    slack += (8 + data(slack + 6) + 3) And Not 3
                End While
                position += length
            End While
        End Sub

        Private Sub AddEntry(folder As FolderNode, number As Long, name As String)
            If Not _visited.Add(number) Then Return
            Dim inode As Byte() = ReadInode(number)
            Select Case BitConverter.ToUInt16(inode, 0) And &HF000
                Case &H4000
                    Walk(_stage.AddFolder(folder, name), number)
                Case &H8000
                    _stage.AddFile(folder, name, Size(inode), DataRanges(inode), BitConverter.ToUInt32(inode, &H10))
            End Select
        End Sub

        ''' <summary>
        ''' Regular-file inodes that the walk did not reach and that still map data: deleted ones
        ''' (a deletion time or no links) and orphans.
        ''' </summary>
        Friend Sub AddLost(folder As FolderNode)
            Dim lost As FolderNode = Nothing
            For group As Integer = 0 To _tables.Length - 1
                Dim table As Byte() = _stage.ReadAt(_start + _tables(group) * _blockSize, CInt(_inodesPerGroup * _inodeSize))
                For index As Integer = 0 To CInt(_inodesPerGroup) - 1
                    Dim number As Long = group * _inodesPerGroup + index + 1
                    If number < _firstInode OrElse _visited.Contains(number) OrElse (BitConverter.ToUInt16(table, index * _inodeSize) And &HF000) <> &H8000 Then Continue For
                    Dim inode As Byte() = New Byte(_inodeSize - 1) {}
                    Array.Copy(table, index * _inodeSize, inode, 0, _inodeSize)
                    AddLostInode(folder, lost, number, inode)
                Next
            Next
        End Sub

        Private Sub AddLostInode(folder As FolderNode, ByRef lost As FolderNode, number As Long, inode As Byte())
            If Size(inode) = 0 Then Return
            Dim ranges As EntryList = DataRanges(inode)
            If Not ranges.Any(Function(range) range.Address >= 0) Then Return
            If lost Is Nothing Then lost = _stage.AddFolder(folder, StringResolver.Lookup(-2108121609))
            Dim name As String = Nothing
            If Not _deletedNames.TryGetValue(number, name) Then name = number.ToString(Globalization.CultureInfo.InvariantCulture)
            Dim file As RangeFile = _stage.AddFile(lost, name, Size(inode), ranges, BitConverter.ToUInt32(inode, &H10))
            file.SetDeleted(BitConverter.ToUInt32(inode, &H14) <> 0 OrElse BitConverter.ToUInt16(inode, &H1A) = 0)
        End Sub
    End Class
End Class
