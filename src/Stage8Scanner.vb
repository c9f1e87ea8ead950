Imports Views

''' <summary>
''' Stage 8, F2FS: the superblock (either copy) gives the volume; the newer valid checkpoint gives
''' the NAT's version bitmap and journal, through which node ids become node blocks; folders are
''' read from the root inode down through their dentry blocks or inline dentries, files through
''' their inode's addresses and direct and indirect nodes, or inline data.
''' </summary>
Friend NotInheritable Class Stage8Scanner
    Inherits VolumeStage

    Private Const BlockSize As Integer = 4096

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer)
        MyBase.New(host, device, index, TimeConversion.FileSystemType.F2FS, TimeConversion.FileSystemType.F2FS.ToString())
    End Sub

    ''' <summary>
    ''' F2FS's CRC-32: the reflected polynomial seeded with the magic and without final inversion.
    ''' </summary>
    Private Shared Function Checksum(data As Byte(), at As Integer, count As Integer) As UInteger
        Using crc As New Helpers.Crc32Algorithm(&HEDB88320, &HF2F52010)
            Return Not BitConverter.ToUInt32(crc.ComputeHash(data, at, count), 0)
        End Using
    End Function

    ''' <summary>
    ''' The magic, 4 KiB blocks and, when the superblock carries one, its checksum.
    ''' </summary>
    Private Shared Function IsValid(data As Byte(), at As Integer) As Boolean
        If BitConverter.ToUInt32(data, at) <> &HF2F52010UI OrElse BitConverter.ToUInt32(data, at + &H10) <> 12 Then Return False
        If (BitConverter.ToUInt32(data, at + &H884) And &H800UI) = 0 Then Return True
        Dim offset As Integer = CInt(Math.Min(BitConverter.ToUInt32(data, at + &H20), 3068UI))
        Return Checksum(data, at, offset) = BitConverter.ToUInt32(data, at + offset)
    End Function

    Protected Overrides Function FindVolume(data As Byte(), position As Integer) As Long
        If Not IsValid(data, position) Then Return -1
        ' The second copy, a block after the first, is passed over when the first is whole.
        If position >= BlockSize AndAlso IsValid(data, position - BlockSize) Then Return -1
        Return 1024
    End Function

    Protected Overrides Sub ReadVolume(start As Long, folder As FolderNode)
        Dim volume As F2fsVolume
        Try
            volume = New F2fsVolume(Me, start)
        Catch ex As IO.InvalidDataException When start >= BlockSize
            ' A copy found alone may be the second one, a block after the volume's start.
            volume = New F2fsVolume(Me, start - BlockSize)
        End Try
        volume.Walk(folder, volume.RootInode)
    End Sub

    Private NotInheritable Class F2fsVolume
        Private ReadOnly _stage As Stage8Scanner
        Private ReadOnly _start As Long
        Private ReadOnly _natStart As Long
        Private ReadOnly _blocksPerSegmentLog As Integer
        Private ReadOnly _natBitmap As Byte()
        Private ReadOnly _journal As New Dictionary(Of Long, Long)
        Private ReadOnly _visited As New HashSet(Of Long)
        Friend ReadOnly RootInode As Long

        Public Sub New(stage As Stage8Scanner, start As Long)
            _stage = stage
            _start = start
            Dim sb As Byte() = stage.ReadAt(start + 1024, 3072)
            If Not IsValid(sb, 0) Then sb = stage.ReadAt(start + 1024 + BlockSize, 3072)
            If Not IsValid(sb, 0) Then Throw New IO.InvalidDataException()
            _blocksPerSegmentLog = BitConverter.ToInt32(sb, &H14)
            _natStart = BitConverter.ToUInt32(sb, &H54)
            RootInode = BitConverter.ToUInt32(sb, &H60)
            ' Of the two checkpoint packs, the valid one with the higher version.
            Dim checkpoint As Byte() = Nothing
            Dim pack As Long = 0
            For Each candidate As Long In {BitConverter.ToUInt32(sb, &H4C), BitConverter.ToUInt32(sb, &H4C) + (1L << _blocksPerSegmentLog)}
                Dim block As Byte() = ReadBlock(candidate)
                Dim offset As Integer = CInt(Math.Min(BitConverter.ToUInt32(block, &HA4), BlockSize - 4UI))
                If Checksum(block, 0, offset) <> BitConverter.ToUInt32(block, offset) Then Continue For
                If checkpoint Is Nothing OrElse BitConverter.ToUInt64(block, 0) > BitConverter.ToUInt64(checkpoint, 0) Then
                    checkpoint = block
                    pack = candidate
                End If
            Next
            If checkpoint Is Nothing Then Throw New IO.InvalidDataException()
            Dim natBitmapSize As Integer = BitConverter.ToInt32(checkpoint, &HA0)
            _natBitmap = New Byte(natBitmapSize - 1) {}
            Dim bitmapAt As Integer = &HC0 + If(BitConverter.ToUInt32(sb, &H680) > 0, 0, BitConverter.ToInt32(checkpoint, &H9C))
            Array.Copy(checkpoint, bitmapAt, _natBitmap, 0, natBitmapSize)
            ' The NAT entries not yet written back sit in the hot data summary's journal, at its
            ' start when summaries are compacted, after the 512 summary entries when not.
            Dim summary As Byte() = ReadBlock(pack + BitConverter.ToUInt32(checkpoint, &H8C))
            Dim journalAt As Integer = If((BitConverter.ToUInt32(checkpoint, &H84) And 4UI) <> 0, 0, 3584)
            For i As Integer = 0 To BitConverter.ToUInt16(summary, journalAt) - 1
                _journal(BitConverter.ToUInt32(summary, journalAt + 2 + i * 13)) = BitConverter.ToUInt32(summary, journalAt + 2 + i * 13 + 9)
            Next
        End Sub

        Private Function ReadBlock(address As Long) As Byte()
            Return _stage.ReadAt(_start + address * BlockSize, BlockSize)
        End Function

        ''' <summary>
        ''' The block of a node id: from the journal, else from whichever of the NAT block's two
        ''' copies the checkpoint's bitmap names. A NAT block holds 455 entries of 9 bytes.
        ''' </summary>
        Private Function NodeAddress(nid As Long) As Long
            Dim address As Long
            If _journal.TryGetValue(nid, address) Then Return address
            Dim natBlock As Long = nid \ 455
            address = _natStart + ((natBlock >> _blocksPerSegmentLog) << (_blocksPerSegmentLog + 1)) + (natBlock And ((1L << _blocksPerSegmentLog) - 1))
            If (_natBitmap(CInt(natBlock >> 3)) And (&H80 >> CInt(natBlock And 7))) <> 0 Then address += 1L << _blocksPerSegmentLog
            Return BitConverter.ToUInt32(ReadBlock(address), CInt(nid Mod 455) * 9 + 5)
        End Function

        ''' <summary>
        ''' Where the inode's addresses (or inline data) begin and how many it holds: 923 words, less
        ''' the extra attributes and the inline extended attributes.
        ''' </summary>
        Private Shared Sub GetAddresses(inode As Byte(), ByRef first As Integer, ByRef count As Integer)
            Dim extra As Integer = If((inode(3) And &H20) <> 0, BitConverter.ToUInt16(inode, &H168) \ 4, 0)
            first = &H168 + extra * 4
            count = 923 - extra - If((inode(3) And 1) <> 0, 50, 0)
        End Sub

        Private Function DataRanges(inode As Byte(), inodeAddress As Long) As EntryList
            Dim ranges As New EntryList()
            Dim size As Long = CLng(BitConverter.ToUInt64(inode, &H10))
            Dim first, count As Integer
            GetAddresses(inode, first, count)
            If (inode(3) And 2) <> 0 Then
                ranges.AppendRange(_start + inodeAddress * BlockSize + first + 4, size)
                Return ranges
            End If
            Dim needed As Long = (size + BlockSize - 1) \ BlockSize
            Dim blocks As New List(Of Long)
            For i As Integer = 0 To CInt(Math.Min(count, needed)) - 1
                blocks.Add(BitConverter.ToUInt32(inode, first + i * 4))
            Next
            For i As Integer = 0 To 4
                CollectNode(BitConverter.ToUInt32(inode, &HFD4 + i * 4), If(i < 2, 0, If(i < 4, 1, 2)), blocks, needed)
            Next
            For Each block As Long In blocks
                ranges.AppendRange(If(block = 0 OrElse block = UInteger.MaxValue, -1, _start + block * BlockSize), BlockSize)
            Next
            Return ranges
        End Function

        ''' <summary>
        ''' A direct node holds 1018 data addresses, an indirect one 1018 node ids.
        ''' </summary>
        Private Sub CollectNode(nid As Long, level As Integer, blocks As List(Of Long), needed As Long)
            If blocks.Count >= needed Then Return
            Dim node As Byte() = If(nid = 0, New Byte(BlockSize - 1) {}, ReadBlock(NodeAddress(nid)))
            For i As Integer = 0 To 1017
                If level = 0 Then
                    If blocks.Count >= needed Then Return
                    blocks.Add(BitConverter.ToUInt32(node, i * 4))
                Else
                    CollectNode(BitConverter.ToUInt32(node, i * 4), level - 1, blocks, needed)
                End If
            Next
        End Sub

        Friend Sub Walk(folder As FolderNode, number As Long)
            Dim address As Long = NodeAddress(number)
            Dim inode As Byte() = ReadBlock(address)
            If (inode(3) And 4) <> 0 Then
                ' Inline dentries: bitmap, reserved bytes, entries and names fill the inline area.
                Dim first, count As Integer
                GetAddresses(inode, first, count)
                Dim size As Integer = 4 * (count - 1)
                Dim slots As Integer = size * 8 \ (19 * 8 + 1)
                Dim entriesAt As Integer = first + 4 + size - 19 * slots
                ReadDentries(folder, inode, first + 4, slots, entriesAt, entriesAt + 11 * slots)
                Return
            End If
            Dim data As Byte() = _stage.ReadRanges(DataRanges(inode, address), CLng(BitConverter.ToUInt64(inode, &H10)))
            For block As Integer = 0 To data.Length - BlockSize Step BlockSize
                ReadDentries(folder, data, block, 214, block + 30, block + 30 + 214 * 11)
            Next
        End Sub

        ''' <summary>
        ''' Entries are 11 bytes (hash, inode, name length, type); a name takes one 8-byte slot per
        ''' 8 bytes.
        ''' </summary>
        Private Sub ReadDentries(folder As FolderNode, data As Byte(), bitmapAt As Integer, slots As Integer, entriesAt As Integer, namesAt As Integer)
            Dim slot As Integer = 0
            While slot < slots
                If (data(bitmapAt + slot \ 8) And (1 << (slot Mod 8))) = 0 Then
                    slot += 1
                    Continue While
                End If
                Dim entry As Integer = entriesAt + slot * 11
                Dim length As Integer = BitConverter.ToUInt16(data, entry + 8)
                Dim name As String = Text.Encoding.UTF8.GetString(data, namesAt + slot * 8, Math.Min(length, (slots - slot) * 8))
                Dim number As Long = BitConverter.ToUInt32(data, entry + 4)
                If name <> "." AndAlso name <> ".." AndAlso _visited.Add(number) Then
                    If data(entry + 10) = 2 Then
                        Walk(_stage.AddFolder(folder, name), number)
                    ElseIf data(entry + 10) = 1 Then
                        Dim address As Long = NodeAddress(number)
                        Dim inode As Byte() = ReadBlock(address)
                        _stage.AddFile(folder, name, CLng(BitConverter.ToUInt64(inode, &H10)), DataRanges(inode, address), CLng(BitConverter.ToUInt64(inode, &H30)))
                    End If
                End If
                slot += Math.Max(1, (length + 7) \ 8)
            End While
        End Sub
    End Class
End Class
