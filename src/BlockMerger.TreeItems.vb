Imports System.Runtime.InteropServices
Imports System.Text

Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    ''' <summary>
    ''' Parses a directory index item and records the named entry for its inode
    ''' </summary>
    Private Sub ReadDirIndex(ByVal geometry As ArrayGeometry, ByVal buffer As Byte(), ByVal header As ItemHeader)
        ' make sure the record is large enough
        If (header.DataSize >= Marshal.SizeOf(Of DirIndexHeader)(_dirIndexHeader)) Then
            Dim handle As GCHandle
            Trace.Assert(buffer.Length >= CLng(header.DataOffset) + Marshal.SizeOf(Of DirIndexHeader)(_dirIndexHeader))
            handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Marshal.PtrToStructure(Of DirIndexHeader)(New IntPtr(handle.AddrOfPinnedObject().ToInt64() + header.DataOffset), _dirIndexHeader)
            handle.Free()
            If (_dirIndexHeader.IsValid() AndAlso _dirIndexHeader.NameLength <> 0 AndAlso
                header.DataSize = Marshal.SizeOf(Of DirIndexHeader)(_dirIndexHeader) + _dirIndexHeader.NameLength) Then
                Dim nameOffset As Integer = header.DataOffset + Marshal.SizeOf(Of DirIndexHeader)(_dirIndexHeader)
                Dim path As String = Helpers.SanitizeFileName(Encoding.UTF8.GetString(buffer, nameOffset, _dirIndexHeader.NameLength))
                Dim childId As Long = _dirIndexHeader.ChildId
                Dim parentId As Long = header.ObjectId
                Dim entry As New DirEntry(_runTable.Generation, path, parentId)
                Dim kind As UpdateKind = UpdateKind.Normal
                Dim entries As SplitDictionary(Of Long, DirEntry) = Nothing
                Dim existing As DirEntry = Nothing
                If Not geometry.DirTables.TryGetValue(_runTable.TreeId, entries) Then
                    entries = New SplitDictionary(Of Long, DirEntry)()
                    geometry.DirTables.Add(_runTable.TreeId, entries)
                End If
                ' keep the newest entry unless an update is forced
                If entries.TryGetValue(childId, existing) Then
                    If kind <> UpdateKind.Force AndAlso existing.Generation >= entry.Generation Then
                    Else
                        entries(childId) = entry
                    End If
                Else
                    entries(childId) = entry
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses an inode item and tracks the file it describes
    ''' </summary>
    Private Sub ReadInodeItem(ByVal geometry As ArrayGeometry, ByVal buffer As Byte(), ByVal header As ItemHeader)
        Dim existing As ExtentRange = Nothing
        If (header.DataSize = Marshal.SizeOf(Of BlockLayout)(_blockLayout)) Then
            Dim handle As GCHandle
            Trace.Assert(buffer.Length >= CLng(header.DataOffset) + Marshal.SizeOf(Of BlockLayout)(_blockLayout))
            handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Marshal.PtrToStructure(Of BlockLayout)(New IntPtr(handle.AddrOfPinnedObject().ToInt64() + header.DataOffset), _blockLayout)
            handle.Free()
            If (_blockLayout.IsValid()) Then
                Dim inode As Long = header.ObjectId
                If (_blockLayout.Mode And &HF000UI) = TimeConversion.UnixFileMode.S_IFREG Then
                    Dim range As New ExtentRange(inode, _runTable.Generation, _blockLayout.Size, _blockLayout.ModifiedTime.Ticks, _blockLayout.ChangedTime.Ticks)
                    Dim kind As UpdateKind = UpdateKind.Normal
                    Dim table As SplitDictionary(Of Long, ExtentRange) = Nothing
                    Dim found As Boolean
                    If Not geometry.InodeTables.TryGetValue(_runTable.TreeId, table) Then
                        found = False
                    Else
                        found = table.TryGetValue(inode, existing)
                    End If
                    ' same generation: only a newer modification replaces the entry
                    If found AndAlso existing.Generation = range.Generation Then
                        If range.ModifiedTime <= existing.ModifiedTime Then
                            Return
                        End If
                        kind = UpdateKind.Force
                    End If
                    Dim ranges As SplitDictionary(Of Long, ExtentRange) = Nothing
                    Dim current As ExtentRange = Nothing
                    Dim added As Boolean = False
                    If Not geometry.InodeTables.TryGetValue(_runTable.TreeId, ranges) Then
                        ranges = New SplitDictionary(Of Long, ExtentRange)()
                        geometry.InodeTables.Add(_runTable.TreeId, ranges)
                    End If
                    If ranges.TryGetValue(inode, current) Then
                        If kind <> UpdateKind.Force AndAlso current.Generation >= range.Generation Then
                            added = False
                        Else
                            ranges(inode) = range
                            added = False
                        End If
                    Else
                        ranges(inode) = range
                        added = True
                    End If
                    If added Then
                        SetBusyCount(GetBusyCount() + 1)
                    End If
                ElseIf (_blockLayout.Mode And &HF000UI) = TimeConversion.UnixFileMode.S_IFDIR Then
                    SetDirCount(GetDirCount() + 1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Excavates details of an extent and adds it to the collection of extents
    ''' </summary>
    Private Sub ReadExtentItem(ByVal deviceIndex As Long, ByVal position As Long, ByVal geometry As ArrayGeometry, ByVal buffer As Byte(), ByVal header As ItemHeader)
        ' make sure the record is large enough
        If header.DataSize >= Marshal.SizeOf(Of ExtentItemHeader)(_extentItemHeader) Then
            Dim handle As GCHandle
            Trace.Assert(buffer.Length >= CLng(header.DataOffset) + Marshal.SizeOf(Of ExtentItemHeader)(_extentItemHeader))
            handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Marshal.PtrToStructure(Of ExtentItemHeader)(New IntPtr(handle.AddrOfPinnedObject().ToInt64() + header.DataOffset), _extentItemHeader)
            handle.Free()
            If (_extentItemHeader.IsValid()) Then
                Dim inode As Long = header.ObjectId
                Dim record As New ExtentRecord(header.Generation, _extentItemHeader.Kind)
                record.Begin2 = header.KeyOffset
                Dim dataStart As Integer = header.DataOffset + Marshal.SizeOf(Of ExtentItemHeader)()
                Dim kind As BlockFlag = _extentItemHeader.Kind
                ' determine the extent kind
                If kind <> BlockFlag.Inline Then
                    If kind <> BlockFlag.Regular OrElse header.DataSize < Marshal.SizeOf(Of ExtentItemHeader)() + 32 Then
                        Return
                    End If
                    record.Offset = BitConverter.ToInt64(buffer, dataStart + 0)
                    record.Mask = BitConverter.ToInt64(buffer, dataStart + 8)
                    record.Physical = BitConverter.ToInt64(buffer, dataStart + 16)
                    record.Length = BitConverter.ToInt64(buffer, dataStart + 24)
                Else
                    ' data is held in buffer
                    record.Offset = position + dataStart
                    record.Origin = CShort(deviceIndex)
                    record.Mask = header.DataSize - Marshal.SizeOf(Of ExtentItemHeader)()
                    record.Length = CLng(_extentItemHeader.DecodedSize)
                End If
                record.Codec = CType(_extentItemHeader.Compression, CodecKind)
                ' track entry
                Dim extentMap As SplitDictionary(Of Long, List(Of ExtentRecord)) = Nothing
                If Not geometry.Index.Map.TryGetValue(_runTable.TreeId, extentMap) Then
                    extentMap = New SplitDictionary(Of Long, List(Of ExtentRecord))()
                    geometry.Index.Map.Add(_runTable.TreeId, extentMap)
                End If
                Dim records As List(Of ExtentRecord) = Nothing
                If Not extentMap.TryGetValue(inode, records) Then
                    records = New List(Of ExtentRecord)()
                    extentMap.Add(inode, records)
                End If
                records.Add(record)
                _extentRecordSets.Add(records)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses a chunk item with its stripes and adds it to the chunk collection
    ''' </summary>
    Private Sub ReadChunkItem(ByVal deviceIndex As Integer, ByVal position As Long, ByVal geometry As ArrayGeometry, ByVal buffer As Byte(), ByVal header As ItemHeader)
        ' make sure the record is large enough
        If header.DataSize >= Marshal.SizeOf(Of ChunkItemHeader)(_chunkItemHeader) Then
            Dim handle As GCHandle
            Trace.Assert(buffer.Length >= CLng(header.DataOffset) + Marshal.SizeOf(Of ChunkItemHeader)(_chunkItemHeader))
            handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Marshal.PtrToStructure(Of ChunkItemHeader)(New IntPtr(handle.AddrOfPinnedObject().ToInt64() + header.DataOffset), _chunkItemHeader)
            handle.Free()
            If _chunkItemHeader.IsValid() AndAlso _chunkItemHeader.IsValid() Then
                Dim chunk As New Block(_runTable.Generation, Block.ChunkOwnerKind.Filesystem)
                chunk.Begin2 = header.KeyOffset
                chunk.Length = CLng(_chunkItemHeader.Length)
                If (_chunkItemHeader.TypeFlags And 8UL) <> 0 Then
                    chunk.Raid = RaidLevel.RAID0
                ElseIf (_chunkItemHeader.TypeFlags And 16UL) <> 0 Then
                    chunk.Raid = RaidLevel.RAID1
                ElseIf (_chunkItemHeader.TypeFlags And 32UL) <> 0 Then
                    chunk.Raid = RaidLevel.Dup
                ElseIf (_chunkItemHeader.TypeFlags And 64UL) <> 0 Then
                    chunk.Raid = RaidLevel.RAID10
                ElseIf (_chunkItemHeader.TypeFlags And 128UL) <> 0 Then
                    chunk.Raid = RaidLevel.RAID5
                ElseIf (_chunkItemHeader.TypeFlags And 256UL) <> 0 Then
                    chunk.Raid = RaidLevel.RAID6
                ElseIf (_chunkItemHeader.TypeFlags And 512UL) <> 0 Then
                    chunk.Raid = RaidLevel.RAID1C3
                ElseIf (_chunkItemHeader.TypeFlags And 1024UL) <> 0 Then
                    chunk.Raid = RaidLevel.RAID1C4
                Else
                    chunk.Raid = RaidLevel.Simple
                End If
                chunk.StripeLength = CLng(_chunkItemHeader.StripeLength)
                chunk.SubStripes = _chunkItemHeader.SubStripes
                chunk.Stripes = New ChunkRef(_chunkItemHeader.StripeCount - 1) {}
                Dim stripeBase As Integer = header.DataOffset + Marshal.SizeOf(Of ChunkItemHeader)()
                For i As Integer = 0 To _chunkItemHeader.StripeCount - 1
                    ' extract stripe data
                    Dim stripeOffset As Integer = stripeBase + Marshal.SizeOf(Of MoveStats)() * i
                    If stripeOffset + Marshal.SizeOf(Of MoveStats)() > 65536L OrElse CLng(stripeOffset) + Marshal.SizeOf(Of MoveStats)() > buffer.Length Then
                        Return
                    End If
                    Dim stripeHandle As GCHandle
                    Trace.Assert(buffer.Length >= CLng(stripeOffset) + Marshal.SizeOf(Of MoveStats)(_moveStats))
                    stripeHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                    Marshal.PtrToStructure(Of MoveStats)(New IntPtr(stripeHandle.AddrOfPinnedObject().ToInt64() + stripeOffset), _moveStats)
                    stripeHandle.Free()
                    If Not _moveStats.IsValid() Then
                        Return
                    End If
                    chunk.Stripes(i) = New ChunkRef(_moveStats.DeviceId, CLng(_moveStats.Offset))
                Next
                ' add to collection
                geometry.Blocks.Add(chunk)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the allocator data of a root item
    ''' </summary>
    Private Sub ReadRootItem(ByVal position As Long, ByVal geometry As ArrayGeometry, ByVal buffer As Byte(), ByVal header As ItemHeader)
        If header.DataSize >= 160 + Marshal.SizeOf(Of Allocator)(_allocator) Then
            Dim itemOffset As Long = header.DataOffset + 160
            Dim handle As GCHandle
            Trace.Assert(buffer.Length >= itemOffset + Marshal.SizeOf(Of Allocator)(_allocator))
            handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Marshal.PtrToStructure(Of Allocator)(New IntPtr(handle.AddrOfPinnedObject().ToInt64() + itemOffset), _allocator)
            handle.Free()
        End If
    End Sub

    ''' <summary>
    ''' Indexes the checksums held in a checksum item
    ''' </summary>
    Private Sub IndexChecksums(ByVal geometry As ArrayGeometry, ByVal buffer As Byte(), ByVal header As ItemHeader)
        If header.DataSize >= 4 Then
            If (header.DataSize And 3) <> 0 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108096490), header.ObjectId, header.KeyType, header.KeyOffset, header.DataSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            SyncLock geometry.SyncRoot
                If header.DataSize >= 4 Then
                    Dim checksum As UInteger = BitConverter.ToUInt32(buffer, header.DataOffset)
                    Dim blockPosition As Long = header.KeyOffset
                    Dim generation As Long = _runTable.Generation
                    Dim record As BlockRecord = Nothing
                    Dim existing As BlockRecord = Nothing
                    If checksum <> 0 AndAlso checksum <> 2464050792UI AndAlso checksum <> 2496799518UI AndAlso
                       checksum <> 853064667UI AndAlso checksum <> 1115828767UI AndAlso checksum <> 2997649325UI AndAlso
                       checksum <> 3280894708UI AndAlso checksum <> 2566472073UI AndAlso checksum <> 633470483UI Then
                        record.Position = blockPosition
                        record.Generation = generation
                        If Not geometry.Checksums.TryGetValue(checksum, existing) OrElse existing.Generation < generation Then
                            geometry.Checksums(checksum) = record
                        End If
                        ' keep the table bounded by dropping a random half
                        If geometry.Checksums.Count >= 5000000 Then
                            Dim rnd As New Random(CInt(Helpers.NextRandomLong(2147483647L)))
                            Dim kept As New Dictionary(Of UInteger, BlockRecord)(5000000)
                            For Each pair As KeyValuePair(Of UInteger, BlockRecord) In geometry.Checksums
                                If rnd.Next(2) = 0 Then
                                    kept.Add(pair.Key, pair.Value)
                                End If
                            Next
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108092036), geometry.Checksums.Count, kept.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            geometry.Checksums = kept
                        End If
                    End If
                End If
            End SyncLock
            If _trackChecksums Then
                Dim count As Long = header.DataSize \ 4
                If _blockHeaders.Length < count Then
                    _blockHeaders = New BlockHeader(CInt(count - 1L)) {}
                End If
                Dim startBlock As Long = header.KeyOffset \ 4096L
                Dim generation As Long = _runTable.Generation
                Dim changed As Boolean = False
                geometry.HeaderStore.ReadRange(startBlock, _blockHeaders, count)
                For i As Long = 0 To header.DataSize \ 4 - 1
                    If _blockHeaders(CInt(i)).Gen4 < generation Then
                        _blockHeaders(CInt(i)).Sum4 = BitConverter.ToUInt32(buffer, CInt(header.DataOffset + i * 4L))
                        _blockHeaders(CInt(i)).Gen4 = generation
                        changed = True
                    End If
                Next
                If header.DataSize Mod 8 = 0 Then
                    For i As Long = 0 To header.DataSize \ 8 - 1
                        If _blockHeaders(CInt(i)).Gen8 < generation Then
                            _blockHeaders(CInt(i)).Sum8 = BitConverter.ToUInt32(buffer, CInt(header.DataOffset + i * 8L))
                            _blockHeaders(CInt(i)).Gen8 = generation
                            changed = True
                        End If
                    Next
                End If
                If header.DataSize Mod 32 = 0 Then
                    For i As Long = 0 To header.DataSize \ 32 - 1
                        If _blockHeaders(CInt(i)).Gen32 < generation Then
                            _blockHeaders(CInt(i)).Sum32 = BitConverter.ToUInt32(buffer, CInt(header.DataOffset + i * 32L))
                            _blockHeaders(CInt(i)).Gen32 = generation
                            changed = True
                        End If
                    Next
                End If
                If changed Then
                    geometry.HeaderStore.WriteRange(startBlock, _blockHeaders, count)
                    If _trackChecksums Then
                        geometry.AllocatedSpace.AddInterval(startBlock, count)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns true if the checksum matches the block of the given length with any supported algorithm
    ''' </summary>
    Private Shared Function MatchChecksumAt(ByVal buffer As Byte(), ByVal length As Integer, ByVal expected As UInteger) As Boolean
        Dim result As Boolean
        If expected = NativeCrc.Crc32cAppend(0UI, buffer, 32, length - 32) Then
            result = True
        ElseIf expected = CUInt(NativeCrypto.Xxh64(buffer, 32, length - 32, 0UL) And 4294967295UL) Then
            result = True
        ElseIf expected = CUInt(Sha256Native.SHA256LoLe(buffer, CUInt(32), CUInt(length - 32)) And 4294967295UL) Then
            result = True
        ElseIf expected = Checksum64.Compute(buffer, 32, length - 32) Then
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns true if the block checksum matches for any supported node size
    ''' </summary>
    Private Shared Function VerifyBlockChecksum(ByVal buffer As Byte()) As Boolean
        Dim expected As UInteger = BitConverter.ToUInt32(buffer, 0)
        Dim size As Integer = 4096
        Do While size <= 65536L
            If MatchChecksumAt(buffer, size, expected) Then
                Return True
            End If
            size *= 2
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Reads the node header and registers the node with its array geometry
    ''' </summary>
    Private Function RegisterSuperblock(ByVal deviceIndex As Integer, ByVal position As Long, ByVal buffer As Byte()) As Boolean
        Dim geometry As ArrayGeometry
        Dim handle As GCHandle
        If buffer.Length < Marshal.SizeOf(Of RunTable)(_runTable) Then
            Return False
        End If
        Trace.Assert(buffer.Length >= Marshal.SizeOf(Of RunTable)(_runTable))
        handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        Marshal.PtrToStructure(Of RunTable)(handle.AddrOfPinnedObject(), _runTable)
        handle.Free()
        geometry = Nothing
        If _geometries.TryGetValue(_runTable.FsId, geometry) Then
            Dim byteNr As Long = _runTable.ByteNr
            If deviceIndex >= 0 Then
                Dim seen As PartitionedHashSet(Of Long) = geometry.Visited
                Dim slot As Integer = CInt(byteNr.GetHashCode() And ThreadSlot.SlotMask)
                SyncLock seen._partitions(slot)
                    seen._partitions(slot).Add(byteNr)
                End SyncLock
                Dim record As BlockRecord = Nothing
                record.Position = _runTable.ByteNr
                record.Generation = _runTable.Generation
                geometry.LogEntry(record, deviceIndex, position)
            End If
        Else
            TraceLog.WriteToFile(StringResolver.Lookup(-2108096296), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _runTable.Reset()
        End If
        Return True
    End Function

    ''' <summary>
    ''' The file system with this fsid, added when first seen.
    ''' </summary>
    Private Function GetGeometry(fsId As Guid) As ArrayGeometry
        SyncLock _geometries
            Dim found As ArrayGeometry = Nothing
            If Not _geometries.TryGetValue(fsId, found) Then
                found = New ArrayGeometry(fsId, Me)
                _geometries.TryAdd(fsId, found)
            End If
            Return found
        End SyncLock
    End Function

    ''' <summary>
    ''' Collects the item headers of a leaf node and dispatches each item to its reader
    ''' </summary>
    Private Sub ParseItems(ByVal deviceIndex As Integer, ByVal position As Long, ByVal buffer As Byte())
        If RegisterSuperblock(deviceIndex, position, buffer) Then
            _itemHeaders.Clear()
            For i As Integer = 0 To _runTable.ItemCount - 1
                Dim itemPos As Integer = 101 + 25 * i
                If CLng(itemPos) + 25L > buffer.Length Then
                    Exit For
                End If
                Dim item As New ItemHeader(_runTable.Generation)
                item.ObjectId = BitConverter.ToInt64(buffer, itemPos)
                item.KeyType = CType(buffer(itemPos + 8), ItemKeyType)
                Select Case item.KeyType
                    Case ItemKeyType.BTRFS_INODE_ITEM_KEY, ItemKeyType.BTRFS_DIR_ITEM_KEY, ItemKeyType.BTRFS_EXTENT_DATA_KEY,
                         ItemKeyType.BTRFS_EXTENT_CSUM_KEY, ItemKeyType.BTRFS_ROOT_ITEM_KEY, ItemKeyType.BTRFS_CHUNK_ITEM_KEY
                    Case Else
                        Continue For
                End Select
                item.KeyOffset = BitConverter.ToInt64(buffer, itemPos + 8 + 1)
                item.DataOffset = BitConverter.ToInt32(buffer, itemPos + 8 + 1 + 8)
                If item.DataOffset = 0 Then
                    Exit For
                End If
                item.DataOffset += 101
                item.DataSize = BitConverter.ToInt32(buffer, itemPos + 8 + 1 + 8 + 4)
                ' reject items that fall outside the node
                If item.DataOffset <= 0 Or item.DataOffset > 65536L OrElse item.DataSize < 0 Or item.DataSize > 65536L OrElse item.DataOffset + item.DataSize > 65536L OrElse CLng(item.DataOffset) + item.DataSize > buffer.Length Then
                    Return
                End If
                _itemHeaders.Add(item)
            Next
            If _itemHeaders.Count <> 0 Then
                Dim geometry As ArrayGeometry = GetGeometry(_runTable.FsId)
                For i As Integer = 0 To _itemHeaders.Count - 1
                    Dim item As ItemHeader = _itemHeaders(i)
                    Select Case item.KeyType
                        Case ItemKeyType.BTRFS_DIR_ITEM_KEY
                            ReadDirIndex(geometry, buffer, item)
                        Case ItemKeyType.BTRFS_INODE_ITEM_KEY
                            ReadInodeItem(geometry, buffer, item)
                        Case ItemKeyType.BTRFS_EXTENT_DATA_KEY
                            ReadExtentItem(deviceIndex, position, geometry, buffer, item)
                        Case ItemKeyType.BTRFS_CHUNK_ITEM_KEY
                            ReadChunkItem(deviceIndex, position, geometry, buffer, item)
                        Case ItemKeyType.BTRFS_ROOT_ITEM_KEY
                            ReadRootItem(position, geometry, buffer, item)
                        Case ItemKeyType.BTRFS_EXTENT_CSUM_KEY
                            IndexChecksums(geometry, buffer, item)
                    End Select
                Next
            End If
        End If
    End Sub

End Class
