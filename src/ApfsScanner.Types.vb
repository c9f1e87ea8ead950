Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' The APFS stage's state and its types, written from their uses in ApfsScanner.vb and its
''' other pieces and the APFS on-disk format (objects, B-tree nodes, file-system records).
''' </summary>
Partial Friend NotInheritable Class ApfsScanner
    Inherits AnalysisBase

    ' Nanoseconds since 1970 become 100-ns ticks since 1601.
    Private Const _timeBase As Long = 116444736000000000L

    Friend ReadOnly _digests As New List(Of FileDigest)
    Private _scanBuffer As PinnedScanBuffer
    Private ReadOnly _nodeState As New ThreadLocal(Of ObjectSlot)(Function() New ObjectSlot())
    Private ReadOnly _state As New ThreadLocal(Of NodeSlot)(Function() New NodeSlot())
    Private ReadOnly _blockSizeVotes As New MapSerializer()
    Private ReadOnly _offsetVotes As New MapSerializer()
    Private ReadOnly _nodes As New Dictionary(Of Long, NodeInfo)
    Private ReadOnly _rootKeys As New HashSet(Of Long)
    Friend Contexts As BuildContext() = New BuildContext() {}

    Private _objectMap As New OrderedBucketIndex(Of ULong, Cell)(New KeyedRegistry(Of Cell))
    Private _stringIndex As New SortedIndex(Of ULong, InternedString)()
    Private _fragmentIndex As New SortedIndex(Of FragmentKey, FragmentValue)()
    Private _fragmentEntryIndex As New SortedIndex(Of ULong, FragmentIndexEntry)()
    Private _recordIndex As New SortedIndex(Of ULong, CacheRecord)()
    Private _referenceIndex As New SortedIndex(Of ULong, EntryReference)()

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer)
        MyBase.New(host, device, index)
    End Sub

    Friend Overrides Function GetLeafItem() As Views.ArchiveFolder
        Return New NodeBase(Me, 0, 0UL)
    End Function

    Friend Overrides Function GetItemInfo(folder As Views.ArchiveFolder) As Views.FileEntry
        Return New NodeData(DirectCast(folder, NodeBase))
    End Function

    ''' <summary>
    ''' The block size that most checksummed physical objects agreed on.
    ''' </summary>
    Friend ReadOnly Property BlockSize As Long
        Get
            Return _blockSizeVotes.Checksum
        End Get
    End Property

    ''' <summary>
    ''' The device offset of block 0, as most physical objects placed it.
    ''' </summary>
    Friend ReadOnly Property BaseOffset As Long
        Get
            Return _offsetVotes.Checksum
        End Get
    End Property

    ''' <summary>
    ''' Drops what only the tree build needed, once the folders stand.
    ''' </summary>
    Private Sub ReleaseMemory()
        _nodes.Clear()
        _rootKeys.Clear()
        _objectMap = New OrderedBucketIndex(Of ULong, Cell)(New KeyedRegistry(Of Cell))
        _stringIndex = New SortedIndex(Of ULong, InternedString)()
        _fragmentIndex = New SortedIndex(Of FragmentKey, FragmentValue)()
        _fragmentEntryIndex = New SortedIndex(Of ULong, FragmentIndexEntry)()
        _recordIndex = New SortedIndex(Of ULong, CacheRecord)()
        _referenceIndex = New SortedIndex(Of ULong, EntryReference)()
    End Sub

    ''' <summary>
    ''' Reads the keybag blocks that a container superblock points to (nx_keylocker), decrypts
    ''' them (AES-XTS in 512-byte units, the container's UUID as both keys), and returns its key
    ''' records (kb_locker_t entries: UUID, tag, key data).
    ''' </summary>
    Private Function ReadExtents(start As Long, count As Long, blockSize As UInteger) As ExtentResult
        Dim data As Byte() = New Byte(CInt(count * blockSize) - 1) {}
        _scope.TryReadCached(BaseOffset + start * blockSize, data, data.Length, 0, 0)
        Dim uuid As Byte() = BitConverter.GetBytes(_nodeState.Value.Superblock.UuidLow).Concat(BitConverter.GetBytes(_nodeState.Value.Superblock.UuidHigh)).ToArray()
        Dim context As Byte() = New Byte(NativeCrypto.AesContextSize() - 1) {}
        NativeCrypto.AesInit(context, True, uuid, 16)
        For unit As Integer = 0 To data.Length \ 512 - 1
            NativeCrypto.AesXtsDecryptSector(128, data, unit * 512, data, unit * 512, context, context, CULng(start * blockSize \ 512 + unit))
        Next
        Dim result As New ExtentResult()
        Dim items As New List(Of FileDigest)
        ' kb_locker_t after the 32-byte object header: version u16, nkeys u16, nbytes u32, 8 pad.
        Dim keyCount As Integer = BitConverter.ToUInt16(data, 34)
        Dim position As Integer = 48
        For index As Integer = 0 To keyCount - 1
            If position + 24 > data.Length Then Exit For
            Dim item As New FileDigest()
            Array.Copy(data, position, item.key, 0, 16)
            item.code = BitConverter.ToUInt16(data, position + 16)
            Dim length As Integer = BitConverter.ToUInt16(data, position + 18)
            If position + 24 + length > data.Length Then Exit For
            item.payload = New Byte(length - 1) {}
            Array.Copy(data, position + 24, item.payload, 0, length)
            items.Add(item)
            position += CInt(SizeFormatter.AlignUp(24 + length, 16))
        Next
        result.Items = items.ToArray()
        Return result
    End Function

    ''' <summary>
    ''' Keeps the key records of a container found at this device offset, so that a volume whose
    ''' key is given can be read through them.
    ''' </summary>
    Private Sub RegisterContainer(offset As Long, extents As ExtentResult)
        SyncLock _digests
            For Each item As FileDigest In extents.Items
                item.revision = CULng(offset)
                Dim known As Boolean = False
                For Each other As FileDigest In _digests
                    If other.IsSameAs(item) Then known = True
                Next
                If Not known Then _digests.Add(item)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' A decmpfs attribute stored in the record itself: the header gives type and size, and the
    ''' compressed bytes follow it in the node at this device offset.
    ''' </summary>
    Private Sub AddInlineData(key As CacheKey, position As Long, version As ULong, data As Byte(), offset As Integer, length As Integer, objectId As ULong)
        If length < 16 Then Return
        Dim record As New CacheRecord()
        If BitConverter.ToUInt32(data, offset) <> 1668116582UI Then Return
        record.CompressionType = BitConverter.ToUInt32(data, offset + 4)
        record.UncompressedSize = BitConverter.ToInt64(data, offset + 8)
        record.BlockIndex = position
        record.DataOffset = offset + 16
        record.DataLength = length - 16
        AddEntry(_recordIndex, key, position, version, objectId, record)
    End Sub

    Private Shared Sub AddEntry(Of TKey, TEntry)(index As SortedIndex(Of TKey, TEntry), owner As CacheKey, position As Long, version As ULong, id As TKey, item As TEntry)
        Dim entry As SortedIndex(Of TKey, TEntry).IndexEntry
        entry.Key = id
        entry.Value = index._resolver.Register(item)
        Dim indexKey As SortedIndex(Of TKey, TEntry).IndexKey
        indexKey.Offset = position
        indexKey.Version = version
        SyncLock index.SyncRoot
            Dim groups As SortedDictionary(Of SortedIndex(Of TKey, TEntry).IndexKey, List(Of SortedIndex(Of TKey, TEntry).IndexEntry)) = Nothing
            If Not index.Groups.TryGetValue(owner, groups) Then
                groups = New SortedDictionary(Of SortedIndex(Of TKey, TEntry).IndexKey, List(Of SortedIndex(Of TKey, TEntry).IndexEntry))()
                index.Groups.Add(owner, groups)
            End If
            Dim entries As List(Of SortedIndex(Of TKey, TEntry).IndexEntry) = Nothing
            If Not groups.TryGetValue(indexKey, entries) Then
                entries = New List(Of SortedIndex(Of TKey, TEntry).IndexEntry)()
                groups.Add(indexKey, entries)
            End If
            entries.Add(entry)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Puts one index entry into a version's bucket index: the entry's id is the bucket, the
    ''' record's transaction the position, the value registered with the index's resolver.
    ''' </summary>
    Private Shared Sub AddBinding(Of TKey As IEquatable(Of TKey), TEntry As CacheEntryBase)(target As OrderedBucketIndex(Of TKey, TEntry), version As ULong, id As TKey, value As TEntry)
        Dim valueKey As CacheKey = target._resolver.Register(value)
        SyncLock target._allocator
            Dim bucket As SortedList(Of ULong, CacheKey) = Nothing
            If Not target._buckets.TryGetValue(id, bucket) Then
                bucket = New SortedList(Of ULong, CacheKey)()
                target._buckets.Add(id, bucket)
            End If
            bucket(version) = valueKey
        End SyncLock
    End Sub

    Friend NotInheritable Class ObjectSlot
        Friend Header As ObjectHeader
        Friend Superblock As ContainerSuperblock
    End Class

    Friend NotInheritable Class NodeSlot
        Friend Header As TreeHeader
        Friend BlockAddress As Long
    End Class

    ''' <summary>
    ''' One Submit call: the stage and the chunk it scans.
    ''' </summary>
    Friend NotInheritable Class ScanContext
        Friend Owner As ApfsScanner
        Friend Buffer As PinnedScanBuffer

        Public Sub New(previous As ScanContext)
            If previous IsNot Nothing Then
                Owner = previous.Owner
                Buffer = previous.Buffer
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One encrypted container within a scanned chunk; ProcessChunk decrypts one AES-XTS unit
    ''' of the chunk into the stage's scan buffer.
    ''' </summary>
    Friend NotInheritable Class ContainerEntry
        Friend Context As ScanContext
        Friend Digest As FileDigest
        Friend FirstChunk As Long

        Public Sub New(previous As ContainerEntry)
            If previous IsNot Nothing Then
                Context = previous.Context
                Digest = previous.Digest
                FirstChunk = previous.FirstChunk
            End If
        End Sub

        Friend Sub ProcessChunk(index As Long)
            Dim size As Integer = CInt(Digest.checksum)
            Dim offset As Integer = CInt(index * size)
            NativeCrypto.AesXtsDecryptSector(128, Context.Buffer.Buffer, offset, Context.Owner._scanBuffer.Buffer, offset, Digest.header, Digest.footer, CULng(FirstChunk + index))
        End Sub
    End Class

    ''' <summary>
    ''' Copies the index entries of one encrypted container into its own build context.
    ''' </summary>
    Friend NotInheritable Class ClusterBuffer
        Friend Context As BuildContext

        Public Sub New(previous As ClusterBuffer)
            If previous IsNot Nothing Then Context = previous.Context
        End Sub

        Friend Sub OnString(node As SortedIndex(Of ULong, InternedString).IndexKey, id As ULong, value As InternedString)
            AddBinding(Context.tileIndex, node.Version, id, value)
        End Sub

        Friend Sub OnFragment(node As SortedIndex(Of FragmentKey, FragmentValue).IndexKey, id As FragmentKey, value As FragmentValue)
            AddBinding(Context.tileData, node.Version, id, value)
        End Sub

        Friend Sub OnFragmentEntry(node As SortedIndex(Of ULong, FragmentIndexEntry).IndexKey, id As ULong, value As FragmentIndexEntry)
            AddBinding(Context.tileHints, node.Version, id, value)
        End Sub

        Friend Sub OnRecord(node As SortedIndex(Of ULong, CacheRecord).IndexKey, id As ULong, value As CacheRecord)
            AddBinding(Context.stateMap, node.Version, id, value)
        End Sub

        Friend Sub OnReference(node As SortedIndex(Of ULong, EntryReference).IndexKey, id As ULong, value As EntryReference)
            AddBinding(Context.patchMap, node.Version, id, value)
        End Sub
    End Class

    ''' <summary>
    ''' Groups the nodes that hold the same value, per index, so that nodes sharing values count
    ''' as similar.
    ''' </summary>
    Friend NotInheritable Class GroupContext
        Friend Stats As Dictionary(Of Long, NodeStats)
        Friend StringGroups As Dictionary(Of CacheKey, List(Of Long))
        Friend FragmentGroups As Dictionary(Of CacheKey, List(Of Long))
        Friend EntryGroups As Dictionary(Of CacheKey, List(Of Long))
        Friend RecordGroups As Dictionary(Of CacheKey, List(Of Long))
        Friend ReferenceGroups As Dictionary(Of CacheKey, List(Of Long))

        Public Sub New(previous As GroupContext)
            If previous IsNot Nothing Then
                Stats = previous.Stats
                StringGroups = previous.StringGroups
                FragmentGroups = previous.FragmentGroups
                EntryGroups = previous.EntryGroups
                RecordGroups = previous.RecordGroups
                ReferenceGroups = previous.ReferenceGroups
            End If
        End Sub

        Private Shared Sub Add(groups As Dictionary(Of CacheKey, List(Of Long)), value As CacheKey, node As Long)
            Dim members As List(Of Long) = Nothing
            If Not groups.TryGetValue(value, members) Then
                members = New List(Of Long)()
                groups.Add(value, members)
            End If
            If Not members.Contains(node) Then members.Add(node)
        End Sub

        Friend Sub OnString(node As SortedIndex(Of ULong, InternedString).IndexKey, id As ULong, value As InternedString)
            Add(StringGroups, value.ToUnsignedHandle(), node.Offset)
        End Sub

        Friend Sub OnFragment(node As SortedIndex(Of FragmentKey, FragmentValue).IndexKey, id As FragmentKey, valueKey As CacheKey)
            Add(FragmentGroups, valueKey, node.Offset)
        End Sub

        Friend Sub OnFragmentEntry(node As SortedIndex(Of ULong, FragmentIndexEntry).IndexKey, id As ULong, valueKey As CacheKey)
            Add(EntryGroups, valueKey, node.Offset)
        End Sub

        Friend Sub OnRecord(node As SortedIndex(Of ULong, CacheRecord).IndexKey, id As ULong, valueKey As CacheKey)
            Add(RecordGroups, valueKey, node.Offset)
        End Sub

        Friend Sub OnReference(node As SortedIndex(Of ULong, EntryReference).IndexKey, id As ULong, valueKey As CacheKey)
            Add(ReferenceGroups, valueKey, node.Offset)
        End Sub
    End Class

    ''' <summary>
    ''' Hands each unencrypted index entry to the build contexts of the clusters that its node
    ''' belongs to.
    ''' </summary>
    Friend NotInheritable Class ScanState
        Friend OffsetGroups As SortedList(Of Long, Integer())
        Friend Contexts As SortedList(Of Integer, BuildContext)
        Friend MatchedCount As Integer
        Friend UnmatchedCount As Integer
        Friend LinkedCount As Integer
        Friend UnlinkedCount As Integer

        Public Sub New(previous As ScanState)
            If previous IsNot Nothing Then
                OffsetGroups = previous.OffsetGroups
                Contexts = previous.Contexts
            End If
        End Sub

        Private Function GetClusters(node As Long) As Integer()
            Dim clusters As Integer() = Nothing
            If OffsetGroups.TryGetValue(node, clusters) Then
                LinkedCount += 1
            Else
                UnlinkedCount += 1
                clusters = New Integer() {}
            End If
            If clusters.Length > 0 Then MatchedCount += 1 Else UnmatchedCount += 1
            Return clusters
        End Function

        Friend Sub OnString(node As SortedIndex(Of ULong, InternedString).IndexKey, id As ULong, value As InternedString)
            For Each cluster As Integer In GetClusters(node.Offset)
                AddBinding(Contexts(cluster).tileIndex, node.Version, id, value)
            Next
        End Sub

        Friend Sub OnFragment(node As SortedIndex(Of FragmentKey, FragmentValue).IndexKey, id As FragmentKey, value As FragmentValue)
            For Each cluster As Integer In GetClusters(node.Offset)
                AddBinding(Contexts(cluster).tileData, node.Version, id, value)
            Next
        End Sub

        Friend Sub OnFragmentEntry(node As SortedIndex(Of ULong, FragmentIndexEntry).IndexKey, id As ULong, value As FragmentIndexEntry)
            For Each cluster As Integer In GetClusters(node.Offset)
                AddBinding(Contexts(cluster).tileHints, node.Version, id, value)
            Next
        End Sub

        Friend Sub OnRecord(node As SortedIndex(Of ULong, CacheRecord).IndexKey, id As ULong, value As CacheRecord)
            For Each cluster As Integer In GetClusters(node.Offset)
                AddBinding(Contexts(cluster).stateMap, node.Version, id, value)
            Next
        End Sub

        Friend Sub OnReference(node As SortedIndex(Of ULong, EntryReference).IndexKey, id As ULong, value As EntryReference)
            For Each cluster As Integer In GetClusters(node.Offset)
                AddBinding(Contexts(cluster).patchMap, node.Version, id, value)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A file-system tree node found on the disk, keyed by its device offset in _nodes.
    ''' CellKeys are the object ids an index node points to; Children and ParentIds the nodes
    ''' linked to it through the object map.
    ''' </summary>
    Friend NotInheritable Class NodeInfo
        Friend TransactionId As ULong
        Friend Level As Integer
        Friend CellKeys As New List(Of ULong)
        Friend Children As New List(Of Long)
        Friend ParentIds As List(Of Long)
        Friend Clusters As New HashSet(Of Integer)
        Friend Similarity As New Dictionary(Of Long, Double)
    End Class

    ''' <summary>
    ''' How many values a node shares with each other node (Matches), out of Total.
    ''' </summary>
    Friend NotInheritable Class NodeStats
        Friend Matches As Dictionary(Of Long, Integer)
        Friend Total As Integer
    End Class

    ''' <summary>
    ''' Counts, for each group of nodes that hold one value, every pair of them.
    ''' </summary>
    Friend NotInheritable Class ParallelWorker
        Friend _FileRemMap As Dictionary(Of Long, NodeStats)

        Friend Sub EnumerateExtents(members As List(Of Long))
            For Each node As Long In members
                Dim stats As NodeStats = Nothing
                If Not _FileRemMap.TryGetValue(node, stats) Then Continue For
                SyncLock stats
                    stats.Total += 1
                    If stats.Matches Is Nothing Then stats.Matches = New Dictionary(Of Long, Integer)()
                    For Each other As Long In members
                        If other <> node Then
                            Dim count As Integer = 0
                            stats.Matches.TryGetValue(other, count)
                            stats.Matches(other) = count + 1
                        End If
                    Next
                End SyncLock
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A found file: one item per version (NodeData), read through its build context.
    ''' </summary>
    Friend NotInheritable Class NodeBase
        Inherits VersionedGroup

        Private _version As Integer
        Private _objectId As ULong

        Public Sub New(owner As ApfsScanner, version As Integer, objectId As ULong)
            MyBase.New(owner)
            _version = version
            _objectId = objectId
        End Sub

        Private Function GetContext() As BuildContext
            Return DirectCast(GetTag(), ApfsScanner).Contexts(_version)
        End Function

        ''' <summary>
        ''' The name is the interned name id of the record.
        ''' </summary>
        Friend Sub SetKind(nameId As Integer)
            SetName(StringInterner.Resolve(nameId))
        End Sub

        ''' <summary>
        ''' A file has a type once its name has an extension.
        ''' </summary>
        Friend Function GetTypeCount() As Integer
            Return GetExtension().Length
        End Function

        Protected Overrides Sub OpenCore(owner As Object, index As Integer)
        End Sub

        Protected Overrides Sub LoadCore(owner As Object, index As Integer)
        End Sub

        Protected Overrides Sub ReadCore(owner As Object, position As Long, count As Long, buffer As Byte(), offset As Long, index As Integer)
            Dim data As NodeData = DirectCast(GetEntry(index), NodeData)
            If Not ClipRange(data.GetSize(), position, count, offset, buffer) Then Return
            Dim context As BuildContext = GetContext()
            If data.Compression Is Nothing Then
                ReadData(context, context.GetRanges(data.Extents), position, count, buffer, offset)
                Return
            End If
            Dim packed As Byte()
            If data.Compression.DataLength > 0 Then
                packed = New Byte(CInt(data.Compression.DataLength) - 1) {}
                context.owner._scope.TryReadCached(data.Compression.BlockIndex + data.Compression.DataOffset, packed, packed.Length, 0, 0)
            Else
                packed = New Byte(CInt(data.ReferenceSize) - 1) {}
                ReadData(context, context.GetRanges(data.ReferenceExtents), 0L, packed.Length, packed, 0L)
            End If
            Dim plain As Byte() = Decompress(data.Compression, packed)
            Array.Copy(plain, position, buffer, offset, Math.Min(count, plain.Length - position))
        End Sub

        Protected Overrides Sub CloseCore(owner As Object, index As Integer)
        End Sub

        ''' <summary>
        ''' decmpfs types 1 and 3 (inline, stored or zlib) and 4 (zlib in the resource fork, a
        ''' table of 64 KiB chunks after a 256-byte header).
        ''' </summary>
        Private Shared Function Decompress(record As CacheRecord, packed As Byte()) As Byte()
            Dim output As New IO.MemoryStream()
            Select Case record.CompressionType
                Case 3UI
                    Inflate(packed, 0, packed.Length, output)
                Case 4UI
                    Dim table As Integer = 256 + 4
                    Dim chunks As Integer = BitConverter.ToInt32(packed, table)
                    For chunk As Integer = 0 To chunks - 1
                        Dim start As Integer = BitConverter.ToInt32(packed, table + 4 + chunk * 8)
                        Dim length As Integer = BitConverter.ToInt32(packed, table + 8 + chunk * 8)
                        Inflate(packed, table + start, length, output)
                    Next
                Case Else
                    output.Write(packed, 0, packed.Length)
            End Select
            Return output.ToArray()
        End Function

        ' A zlib block starts with a 2-byte header; a first byte with low nibble 15 marks bytes
        ' stored as they are after it.
        Private Shared Sub Inflate(data As Byte(), offset As Integer, length As Integer, output As IO.Stream)
            If (data(offset) And 15) = 15 Then
                output.Write(data, offset + 1, length - 1)
                Return
            End If
            Using inflater As New IO.Compression.DeflateStream(New IO.MemoryStream(data, offset + 2, length - 2), IO.Compression.CompressionMode.Decompress)
                inflater.CopyTo(output)
            End Using
        End Sub

        ''' <summary>
        ''' Reads through a file's extents from the stage's device.
        ''' </summary>
        Friend Overloads Shared Sub ReadData(context As BuildContext, extents As EntryList, position As Long, count As Long, buffer As Byte(), offset As Long)
            CopyRanges(extents, context.owner._scope, context.owner.BlockSize, context.owner.BaseOffset, position, count, buffer, offset, New EntryList.RangeEntry(), Nothing)
        End Sub

        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            BinaryIo.Output.Write(BitConverter.GetBytes(_version), 0, 4)
            BinaryIo.Output.Write(BitConverter.GetBytes(_objectId), 0, 8)
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 12)
            _version = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            _objectId = BitConverter.ToUInt64(BinaryIo.Buffer, 4)
        End Sub
    End Class

    ''' <summary>
    ''' One version of a found file: its size and times, its extents (keys into the build
    ''' context's block pool), and the decmpfs record with its resource-fork extents.
    ''' </summary>
    Friend NotInheritable Class NodeData
        Inherits Views.FileEntry

        Friend Extents As CacheKey()
        Friend ReferenceSize As Long
        Friend ReferenceExtents As CacheKey()
        Friend Compression As CacheRecord

        Public Sub New(group As NodeBase)
            MyBase.New(group)
        End Sub

        ''' <summary>
        ''' After the base record: the extents, the resource fork's size and extents (a count,
        ''' -1 for none, then the keys), and the decmpfs record behind a flag byte.
        ''' </summary>
        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            WriteKeys(Extents)
            BinaryIo.Output.Write(BitConverter.GetBytes(ReferenceSize), 0, 8)
            WriteKeys(ReferenceExtents)
            BinaryIo.Output.WriteByte(If(Compression Is Nothing, CByte(0), CByte(1)))
            If Compression Is Nothing Then Return
            For Each value As Long In {CLng(Compression.SourceObject), Compression.CompressionType, Compression.UncompressedSize, Compression.DataOffset, Compression.DataLength, Compression.BlockIndex}
                BinaryIo.Output.Write(BitConverter.GetBytes(value), 0, 8)
            Next
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            Extents = ReadKeys()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            ReferenceSize = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            ReferenceExtents = ReadKeys()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
            If BinaryIo.Buffer(0) = 0 Then Return
            Dim values As Long() = New Long(5) {}
            For i As Integer = 0 To 5
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                values(i) = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            Next
            Compression = New CacheRecord() With {.SourceObject = CULng(values(0)), .CompressionType = CUInt(values(1)), .UncompressedSize = values(2), .DataOffset = values(3), .DataLength = values(4), .BlockIndex = values(5)}
        End Sub

        Private Shared Sub WriteKeys(keys As CacheKey())
            BinaryIo.Output.Write(BitConverter.GetBytes(If(keys Is Nothing, -1, keys.Length)), 0, 4)
            If keys Is Nothing Then Return
            For Each key As CacheKey In keys
                key.Write()
            Next
        End Sub

        Private Shared Function ReadKeys() As CacheKey()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Dim count As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            If count < 0 Then Return Nothing
            Dim keys As CacheKey() = New CacheKey(count - 1) {}
            For i As Integer = 0 To count - 1
                keys(i) = CacheKey.Read()
            Next
            Return keys
        End Function
    End Class

    ''' <summary>
    ''' A run of blocks of one object: logical block, physical block, count and extent flags.
    ''' </summary>
    Friend NotInheritable Class Record
        Inherits CacheEntryBase

        Friend LogicalBlock As Long
        Friend PhysicalBlock As Long
        Friend BlockCount As Long
        Friend Flags As Byte

        Public Sub New(logicalBlock As Long, physicalBlock As Long, blockCount As Long, flags As Byte)
            Me.LogicalBlock = logicalBlock
            Me.PhysicalBlock = physicalBlock
            Me.BlockCount = blockCount
            Me.Flags = flags
        End Sub

        Friend ReadOnly Property EndBlock As Long
            Get
                Return LogicalBlock + BlockCount
            End Get
        End Property

        Friend Sub Write()
            BinaryIo.Output.Write(BitConverter.GetBytes(LogicalBlock), 0, 8)
            BinaryIo.Output.Write(BitConverter.GetBytes(PhysicalBlock), 0, 8)
            BinaryIo.Output.Write(BitConverter.GetBytes(BlockCount), 0, 8)
            BinaryIo.Output.WriteByte(Flags)
        End Sub

        Friend Shared Function Read() As Record
            Dim data As Byte() = New Byte(24) {}
            BinaryIo.ReadExact(data, 0, 25)
            Return New Record(BitConverter.ToInt64(data, 0), BitConverter.ToInt64(data, 8), BitConverter.ToInt64(data, 16), data(24))
        End Function
    End Class

    ''' <summary>
    ''' An extent of one version (ObjectId is the transaction) in blocks.
    ''' </summary>
    Friend NotInheritable Class Sample
        Friend ObjectId As ULong
        Friend LogicalBlock As Long
        Friend PhysicalBlock As Long
        Friend BlockCount As Long
        Friend Flags As Byte

        Public Sub New(objectId As ULong, logicalBlock As Long, physicalBlock As Long, blockCount As Long, flags As Byte)
            Me.ObjectId = objectId
            Me.LogicalBlock = logicalBlock
            Me.PhysicalBlock = physicalBlock
            Me.BlockCount = blockCount
            Me.Flags = flags
        End Sub

        Friend ReadOnly Property EndBlock As Long
            Get
                Return LogicalBlock + BlockCount
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A folder entry in the link graph: its parent's id and its name id.
    ''' </summary>
    Friend NotInheritable Class Link
        Friend ParentKey As ULong
        Friend NameId As Integer
    End Class

    Friend Structure EntryKey
        Friend GroupKey As ULong
        Friend ParentKey As ULong
        Friend NameId As Integer
    End Structure

    Friend NotInheritable Class ChunkRange
        Inherits EntryList.RangeEntry
        Friend Flags As Byte
    End Class

    ''' <summary>
    ''' The data stream of a resource fork: its object, size and allocated size.
    ''' </summary>
    Friend NotInheritable Class EntryReference
        Inherits CacheEntryBase

        Friend TargetObject As ULong
        Friend TargetSize As ULong
        Friend AllocatedSize As ULong

        Public Sub New(targetObject As ULong, targetSize As ULong, allocatedSize As ULong)
            Me.TargetObject = targetObject
            Me.TargetSize = targetSize
            Me.AllocatedSize = allocatedSize
        End Sub
    End Class

    ''' <summary>
    ''' Key of a file extent record (j_file_extent_key_t): the object and the logical offset.
    ''' </summary>
    Friend Structure FragmentKey
        Implements IEquatable(Of FragmentKey), IComparable(Of FragmentKey)

        Friend ObjectId As ULong
        Friend LogicalOffset As Long

        Public Overloads Function Equals(other As FragmentKey) As Boolean Implements IEquatable(Of FragmentKey).Equals
            Return ObjectId = other.ObjectId AndAlso LogicalOffset = other.LogicalOffset
        End Function

        Public Function CompareTo(other As FragmentKey) As Integer Implements IComparable(Of FragmentKey).CompareTo
            If ObjectId <> other.ObjectId Then Return ObjectId.CompareTo(other.ObjectId)
            Return LogicalOffset.CompareTo(other.LogicalOffset)
        End Function
    End Structure

    ''' <summary>
    ''' Value of a file extent record (j_file_extent_val_t): length and flags, physical block,
    ''' crypto id.
    ''' </summary>
    Friend NotInheritable Class FragmentValue
        Inherits CacheEntryBase

        Friend ByteLength As Long
        Friend Flags As Byte
        Friend PhysicalBlock As ULong
        Friend CryptoId As ULong

        Public Sub New(data As Byte(), offset As Integer)
            Dim lengthAndFlags As ULong = BitConverter.ToUInt64(data, offset)
            ByteLength = CLng(lengthAndFlags And &HFFFFFFFFFFFFFFUL)
            Flags = CByte(lengthAndFlags >> 56)
            PhysicalBlock = BitConverter.ToUInt64(data, offset + 8)
            CryptoId = BitConverter.ToUInt64(data, offset + 16)
        End Sub
    End Class

    ''' <summary>
    ''' Value of an object map record (omap_val_t): flags, size and physical block.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Friend NotInheritable Class Cell
        Inherits CacheEntryBase

        Friend Flags As UInteger
        Friend Size As UInteger
        Friend Block As Long
    End Class

    ''' <summary>
    ''' Key of an object map record (omap_key_t).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure LeafHeader
        Private _objectId As ULong
        Private _transactionId As ULong

        Friend Function GetObjectId() As ULong
            Return _objectId
        End Function

        Friend Function GetTransactionId() As ULong
            Return _transactionId
        End Function
    End Structure

    ''' <summary>
    ''' Object header (obj_phys_t).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Friend Structure ObjectHeader
        Friend Checksum As ULong
        Friend ObjectId As ULong
        Friend TransactionId As ULong
        Friend ObjectType As IndexFormat
        Friend Flags As ObjectFlags
        Friend Subtype As IndexFormat
        Private _subtypeHigh As UShort
    End Structure

    ''' <summary>
    ''' An offset and a length inside a node (nloc_t, kvloc_t halves).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure Location
        Friend Offset As UShort
        Friend Length As UShort
    End Structure

    ''' <summary>
    ''' B-tree node header (btree_node_phys_t), 56 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Friend Structure TreeHeader
        Friend ObjectInfo As ObjectHeader
        Friend Flags As HeaderFlags
        Friend Level As UShort
        Friend KeyCount As UInteger
        Friend TableSpace As Location
        Friend FreeSpace As Location
        Friend KeyFreeList As Location
        Friend ValueFreeList As Location
    End Structure

    ''' <summary>
    ''' A prange_t: first block and block count.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Friend Structure BlockRange
        Friend Start As Long
        Friend BlockCount As ULong
    End Structure

    ''' <summary>
    ''' Container superblock (nx_superblock_t), the fields the scan reads.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Size:=1312)>
    Friend Structure ContainerSuperblock
        <FieldOffset(0)> Friend ObjectInfo As ObjectHeader
        <FieldOffset(32)> Friend Magic As UInteger
        <FieldOffset(36)> Friend BlockSize As UInteger
        <FieldOffset(40)> Friend BlockCount As ULong
        <FieldOffset(72)> Friend UuidLow As ULong
        <FieldOffset(80)> Friend UuidHigh As ULong
        <FieldOffset(1296)> Friend Range As BlockRange
    End Structure

    ''' <summary>
    ''' Table of contents entry of a node with variable-size keys and values (kvloc_t).
    ''' </summary>
    Friend Structure BlockOffsets
        Implements IComparable(Of BlockOffsets)

        Friend Key As Location
        Friend Value As Location

        Friend Sub Read(data As Byte(), offset As Integer)
            Key.Offset = BitConverter.ToUInt16(data, offset)
            Key.Length = BitConverter.ToUInt16(data, offset + 2)
            Value.Offset = BitConverter.ToUInt16(data, offset + 4)
            Value.Length = BitConverter.ToUInt16(data, offset + 6)
        End Sub

        Public Function CompareTo(other As BlockOffsets) As Integer Implements IComparable(Of BlockOffsets).CompareTo
            Return Key.Offset.CompareTo(other.Key.Offset)
        End Function
    End Structure

    ''' <summary>
    ''' Table of contents entry of a node with fixed-size keys and values (kvoff_t).
    ''' </summary>
    Friend Structure EntryRange
        Friend KeyOffset As UShort
        Friend ValueOffset As UShort

        Friend Sub Read(data As Byte(), offset As Integer)
            KeyOffset = BitConverter.ToUInt16(data, offset)
            ValueOffset = BitConverter.ToUInt16(data, offset + 2)
        End Sub
    End Structure

    ''' <summary>
    ''' Inode record value (j_inode_val_t) up to its extended fields, 92 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Friend Structure EntryHeader
        Friend ParentId As ULong
        Friend ObjectId As ULong
        Friend CreateTime As ULong
        Friend ModifyTime As ULong
        Friend ChangeTime As ULong
        Friend AccessTime As ULong
        Friend Kind As FileKind
        Friend LinkCount As Integer
        Friend ProtectionClass As UInteger
        Friend WriteGeneration As UInteger
        Friend BsdFlags As UInteger
        Friend Owner As UInteger
        Friend Group As UInteger
        Friend Mode As UShort
        Private _pad As UShort
        Friend Size As ULong
    End Structure

    ''' <summary>
    ''' Data stream (j_dstream_t).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure ExtraHeader
        Friend Size As ULong
        Friend AllocatedSize As ULong
        Friend CryptoId As ULong
        Friend BytesWritten As ULong
        Friend BytesRead As ULong
    End Structure

    Friend NotInheritable Class ExtentResult
        Friend Items As FileDigest()
    End Class

    Friend Enum IndexFormat As UShort
        Superblock = 1
        OMap = 11
        FsTree = 14
    End Enum

    <Flags>
    Friend Enum HeaderFlags As UShort
        Root = 1
        Leaf = 2
        FixedKeyValueSize = 4
    End Enum

    <Flags>
    Friend Enum ObjectFlags As UShort
        Physical = &H4000
    End Enum

    Friend Enum RecordType As Byte
        Inode = 3
        ExtendedAttribute = 4
        FileExtent = 8
        DirectoryRecord = 9
    End Enum

    Friend Enum EntryKind As Byte
        DataStream = 8
        FilesystemUuid = 11
    End Enum

    <Flags>
    Friend Enum MessageFlags As UShort
        DataStream = 1
        Embedded = 2
    End Enum

    ''' <summary>
    ''' The inode's internal flags (j_inode_val_t.internal_flags).
    ''' </summary>
    <Flags>
    Friend Enum FileKind As ULong
        None = 0
    End Enum

    Friend NotInheritable Class LayoutHelper
        ''' <summary>
        ''' Size of the btree_info_t at the end of a root node.
        ''' </summary>
        Friend Shared Function TreeInfoSize() As Integer
            Return 40
        End Function
    End Class

    Friend NotInheritable Class ScanHelpers
        ''' <summary>
        ''' Fletcher-64 of APFS over 32-bit little-endian words, continued from sum1 and sum2;
        ''' returns the check value of everything summed so far.
        ''' </summary>
        Friend Shared Function Fletcher64(data As Byte(), offset As Integer, length As Integer, ByRef sum1 As ULong, ByRef sum2 As ULong) As ULong
            For position As Integer = offset To offset + length - 4 Step 4
                sum1 = (sum1 + BitConverter.ToUInt32(data, position)) Mod &HFFFFFFFFUL
                sum2 = (sum2 + sum1) Mod &HFFFFFFFFUL
            Next
            Dim check1 As ULong = &HFFFFFFFFUL - ((sum1 + sum2) Mod &HFFFFFFFFUL)
            Dim check2 As ULong = &HFFFFFFFFUL - ((sum1 + check1) Mod &HFFFFFFFFUL)
            Return (check2 << 32) Or check1
        End Function
    End Class

    ''' <summary>
    ''' A growing byte buffer per thread, hashed into a CacheKey.
    ''' </summary>
    Friend NotInheritable Class ByteBuffer
        Friend Shared ReadOnly Cached As New ThreadLocal(Of ByteBuffer)(Function() New ByteBuffer())
        Friend Data As Byte() = New Byte(63) {}
        Friend Length As Integer
        Friend Capacity As Integer = 64

        Friend Sub Clear()
            Length = 0
        End Sub

        Friend Sub AppendUInt64(value As ULong)
            Append(BitConverter.GetBytes(value))
        End Sub

        Friend Sub AppendInt64(value As Long)
            Append(BitConverter.GetBytes(value))
        End Sub

        Private Sub Append(bytes As Byte())
            If Length + bytes.Length > Capacity Then
                Capacity *= 2
                ReDim Preserve Data(Capacity - 1)
            End If
            Array.Copy(bytes, 0, Data, Length, bytes.Length)
            Length += bytes.Length
        End Sub

        Friend Function ToCacheKey() As CacheKey
            Dim key As CacheKey
            ChecksumSelfTest.NativeHash(Data, 0L, CLng(Length), key.Low, key.High)
            Return key
        End Function
    End Class
End Class

Partial Friend NotInheritable Class ApfsScanner
    Partial Friend NotInheritable Class BuildContext
        Friend owner As ApfsScanner
        Friend digest As FileDigest
        Private pendingRanges As List(Of Sample)
        Friend blockPool As KeyedRegistry(Of Record)
        Private dirtyFlags As PartitionedHashSet(Of ULong)
        Private levelsByKey As Dictionary(Of ULong, SortedList(Of ULong, LongPairRecord))
        Private groupsByKey As SplitDictionary(Of ULong, SortedList(Of ULong, CacheKey()))
        Private groupLookup As Dictionary(Of CacheKey, NodeBase)
        Private rootNode As LongPairRecord
        Private fallbackNode As LongPairRecord
        Friend tileIndex As OrderedBucketIndex(Of ULong, InternedString)
        Friend tileData As OrderedBucketIndex(Of FragmentKey, FragmentValue)
        Friend tileHints As OrderedBucketIndex(Of ULong, FragmentIndexEntry)
        Friend stateMap As OrderedBucketIndex(Of ULong, AnalysisBase.CacheRecord)
        Friend patchMap As OrderedBucketIndex(Of ULong, EntryReference)
        ' The object whose ranges are pending; ULong.MaxValue while there is none.
        Private currentObject As ULong = ULong.MaxValue

        ''' <summary>
        ''' The extents behind a version's block keys, as ranges for CopyRanges.
        ''' </summary>
        Friend Function GetRanges(keys As CacheKey()) As EntryList
            Dim ranges As New EntryList()
            If keys Is Nothing Then Return ranges
            For Each key As CacheKey In keys
                Dim block As Record = Nothing
                If key <> CacheKey.Empty AndAlso blockPool.TryGetItem(key, block) Then
                    Dim range As New ChunkRange()
                    range.Offset = block.LogicalBlock
                    range.Address = block.PhysicalBlock
                    range.Flags = block.Flags
                    range.SetLength(block.BlockCount)
                    ranges.Add(range)
                End If
            Next
            Return ranges
        End Function

        Partial Friend NotInheritable Class ScanState
            Friend ReferenceExtents As SortedList(Of ULong, CacheKey())
            Friend CompressionRecords As SortedList(Of ULong, AnalysisBase.CacheRecord)
            Friend KeyList As List(Of ULong)
            Friend KeySet As HashSet(Of ULong)
            Friend SortedKeys As ULong()
            Friend Records As SortedList(Of ULong, NodeRecord)
            Friend DistinctRecords As SortedList(Of ULong, NodeRecord)
        End Class
    End Class

    ''' <summary>
    ''' What is known of one object at one transaction; a negative Size, Kind 0, ParentId 0, zero
    ''' times and Nothing stand for unknown.
    ''' </summary>
    Partial Friend NotInheritable Class NodeRecord
        Friend Size As Long
        Friend ParentId As ULong
        Friend Kind As Integer
        Friend AccessTime As Long
        Friend ModifyTime As Long
        Friend Compression As AnalysisBase.CacheRecord
        Friend Extents As CacheKey()
        Friend ReferenceExtents As CacheKey()
        Friend Reference As EntryReference

        ''' <summary>
        ''' A key of the record's content, so equal neighbours can be dropped.
        ''' </summary>
        Friend Function ComputeKey() As CacheKey
            Dim buffer As ByteBuffer = ByteBuffer.Cached.Value
            buffer.Clear()
            buffer.AppendInt64(Size)
            buffer.AppendUInt64(ParentId)
            buffer.AppendInt64(Kind)
            buffer.AppendInt64(AccessTime)
            buffer.AppendInt64(ModifyTime)
            buffer.AppendInt64(If(Compression Is Nothing, 0, Compression.GetHashCode()))
            buffer.AppendInt64(If(Extents Is Nothing, 0, Extents.GetHashCode()))
            buffer.AppendInt64(If(ReferenceExtents Is Nothing, 0, ReferenceExtents.GetHashCode()))
            buffer.AppendInt64(If(Reference Is Nothing, 0, Reference.GetHashCode()))
            Return buffer.ToCacheKey()
        End Function
    End Class

    Partial Friend NotInheritable Class FileDigest
        ''' <summary>
        ''' Reads one record in the layout WriteFields writes.
        ''' </summary>
        Friend Shared Function Read() As FileDigest
            Dim item As New FileDigest()
            item.code = CULng(BlockTreeReader.ReadLong())
            item.key = ReadBytes()
            item.revision = CULng(BlockTreeReader.ReadLong())
            item.payload = ReadBytes()
            item.counter = BlockTreeReader.ReadLong()
            item.extra = ReadBytes()
            item.header = ReadBytes()
            item.footer = ReadBytes()
            item.counter = BlockTreeReader.ReadLong()
            item.nonce = ReadBytes()
            item.checksum = CUInt(BlockTreeReader.ReadLong())
            item.flags = CShort(BlockTreeReader.ReadLong())
            Return item
        End Function

        Private Shared Function ReadBytes() As Byte()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Dim length As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            If length < 0 Then Return Nothing
            Dim bytes As Byte() = New Byte(length - 1) {}
            BinaryIo.ReadExact(bytes, 0, length)
            Return bytes
        End Function
    End Class
End Class
