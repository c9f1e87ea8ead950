''' <summary>
''' Keeps cached items in hashed segments, each with its own lock. Each segment has a read list for
''' items seen again after insertion, a write list for items seen once, and two ghost lists that
''' remember only the keys and sizes of items evicted from each. TryGet and Put pick a segment from
''' the key and change lists only inside that segment's lock. A write-list hit moves the item to the
''' read list, and a ghost hit shifts byte budget between the two limits. Eviction from a list's
''' tail runs only when MemoryPressureMonitor reports a mode other than 0; in mode 0 the limits grow
''' instead, and they start at 0 until Reset or Resize sets them.
''' </summary>
Friend NotInheritable Class BoundedLruCache
    Implements ICacheStatistics


    Private mDeviceName As String
    ''' <summary>
    ''' Per-segment byte budget: Reset splits it between the write and read limits of every segment,
    ''' and Resize recomputes it from the current limits.
    ''' </summary>
    Private cacheSize As Long

    ''' <summary>
    ''' Cap on entries in each segment's read or write list; reaching it forces an eviction under
    ''' memory pressure even when the byte total is within the limit.
    ''' </summary>
    Private maxIndexSizeInSegment As Integer
    ''' <summary>
    ''' Cap on keys kept in each ghost list; the oldest ghost is dropped when a new one would exceed
    ''' it.
    ''' </summary>
    Private maxLockSizeInSegment As Integer


    ''' <summary>
    ''' Read side: the dictionary maps a key to its list node so the node can be moved or removed
    ''' without a search, and the list head is the most recently used entry.
    ''' </summary>
    Private readCachePointer() As Dictionary(Of CacheKey, LinkedListNode(Of CacheNode))
    Private readRecentList() As LinkedList(Of CacheNode)
    Private readCacheUsage() As Long


    ''' <summary>
    ''' Ghosts of items evicted from the read list, holding key and size only, newest at the head.
    ''' </summary>
    Private readLockSize() As Dictionary(Of CacheKey, LinkedListNode(Of GhostEntry))
    Private readRecentListSize() As LinkedList(Of GhostEntry)

    ''' <summary>
    ''' Write side for items inserted once and not yet read back, with the same dictionary-plus-list
    ''' layout as the read side.
    ''' </summary>
    Private writeCachePointer() As Dictionary(Of CacheKey, LinkedListNode(Of CacheNode))
    Private writeRecentList() As LinkedList(Of CacheNode)
    Private writeCacheUsage() As Long

    ''' <summary>
    ''' Ghosts of items evicted from the write list, newest at the head.
    ''' </summary>
    Private writeLockSize() As Dictionary(Of CacheKey, LinkedListNode(Of GhostEntry))
    Private writeRecentListSize() As LinkedList(Of GhostEntry)

    ''' <summary>
    ''' Byte limits per segment; both stay 0 until Reset or Resize assigns them, and TryGet moves
    ''' budget between them on ghost hits.
    ''' </summary>
    Private readSegmentMaxSize() As Long
    Private writeSegmentMaxSize() As Long

    ''' <summary>
    ''' One lock per segment; the lists, usage and counters of segment i are changed only under
    ''' segmentLock(i), in TryGet, Put, Reset and Resize.
    ''' </summary>
    Private segmentLock() As SizeFormatter.LockHandle

    ''' <summary>
    ''' TryGet counts each request, with major hits from the read list and minor hits from the write
    ''' list; Put counts nothing.
    ''' </summary>
    Private segmentCacheRequest() As Long
    Private segmentCacheHitMajor() As Long
    Private segmentCacheHitMinor() As Long

    ''' <summary>
    ''' Last time passed to RecordUsage while clock was set; GetLastUsage returns it.
    ''' </summary>
    Private diskTime As Long


    ''' <summary>
    ''' Set by every TryGet and Put and cleared when RecordUsage stores a time, so only the first
    ''' time recorded after some activity is kept.
    ''' </summary>
    Private clock As Boolean

    Friend Sub New(ByVal aciDeviceName As String, ByVal cacheSize As Long)
        Me.mDeviceName = aciDeviceName
        Me.cacheSize = cacheSize

        Me.maxIndexSizeInSegment = 512
        Me.maxLockSizeInSegment = 512

        ReDim Me.readCachePointer(ThreadSlot.SlotCount - 1)
        ReDim Me.readRecentList(ThreadSlot.SlotCount - 1)
        ReDim Me.readCacheUsage(ThreadSlot.SlotCount - 1)

        ReDim Me.readLockSize(ThreadSlot.SlotCount - 1)
        ReDim Me.readRecentListSize(ThreadSlot.SlotCount - 1)

        ReDim Me.writeCachePointer(ThreadSlot.SlotCount - 1)
        ReDim Me.writeRecentList(ThreadSlot.SlotCount - 1)
        ReDim Me.writeCacheUsage(ThreadSlot.SlotCount - 1)

        ReDim Me.writeLockSize(ThreadSlot.SlotCount - 1)
        ReDim Me.writeRecentListSize(ThreadSlot.SlotCount - 1)

        ReDim Me.readSegmentMaxSize(ThreadSlot.SlotCount - 1)
        ReDim Me.writeSegmentMaxSize(ThreadSlot.SlotCount - 1)

        ReDim Me.segmentCacheRequest(ThreadSlot.SlotCount - 1)
        ReDim Me.segmentCacheHitMajor(ThreadSlot.SlotCount - 1)
        ReDim Me.segmentCacheHitMinor(ThreadSlot.SlotCount - 1)

        ReDim Me.segmentLock(ThreadSlot.SlotCount - 1)

        Me.clock = False

        Dim ii As Integer

        ' Each slot gets its own empty containers and lock object, so segments share no mutable
        ' state.
        For ii = 0 To ThreadSlot.SlotCount - 1

            Me.writeCachePointer(ii) = New Dictionary(Of CacheKey, LinkedListNode(Of CacheNode))()
            Me.writeRecentList(ii) = New LinkedList(Of CacheNode)()
            Me.writeLockSize(ii) = New Dictionary(Of CacheKey, LinkedListNode(Of GhostEntry))()
            Me.writeRecentListSize(ii) = New LinkedList(Of GhostEntry)()
            Me.readCachePointer(ii) = New Dictionary(Of CacheKey, LinkedListNode(Of CacheNode))()
            Me.readRecentList(ii) = New LinkedList(Of CacheNode)()
            Me.readLockSize(ii) = New Dictionary(Of CacheKey, LinkedListNode(Of GhostEntry))()
            Me.readRecentListSize(ii) = New LinkedList(Of GhostEntry)()

            Me.segmentLock(ii) = New SizeFormatter.LockHandle()

        Next


    End Sub

    ''' <summary>
    ''' Sums bytes in both lists across all segments without taking any segment lock.
    ''' </summary>
    Public ReadOnly Property TotalSize As Long
        Get
            Return Me.writeCacheUsage.Sum() + Me.readCacheUsage.Sum()
        End Get
    End Property

    ''' <summary>
    ''' On a read-list hit the node moves to the head, so it becomes the last candidate for
    ''' eviction. The caller must hold the segment lock.
    ''' </summary>
    Private Function IsHitMajor(ByVal index As CacheKey, ByRef readData As CacheItem, ByVal segment As Integer) As Boolean

        Dim node As LinkedListNode(Of CacheNode) = Nothing

        If Me.readCachePointer(segment).TryGetValue(index, node) Then


            Me.readRecentList(segment).Remove(node)

            Me.readRecentList(segment).AddFirst(node)
            readData = node.Value._item
            Return True
        Else
            readData = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' On a write-list hit the node and its bytes leave the write side entirely, so the caller must
    ''' place an item on the read side.
    ''' </summary>
    Private Function IsHitMinor(ByVal index As CacheKey, ByRef readData As CacheItem, ByVal segment As Integer) As Boolean

        Dim node As LinkedListNode(Of CacheNode) = Nothing

        If Me.writeCachePointer(segment).TryGetValue(index, node) Then
            Me.writeRecentList(segment).Remove(node)
            Me.writeCachePointer(segment).Remove(index)
            readData = node.Value._item
            Me.writeCacheUsage(segment) -= node.Value._itemSize
            Return True
        Else
            readData = Nothing
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns the ghost's recorded size through usage on a hit; on a miss usage is left unchanged.
    ''' </summary>
    Private Function IsHitInLockList(ByVal index As CacheKey, ByVal locklist As Dictionary(Of CacheKey, LinkedListNode(Of GhostEntry)), ByRef usage As Long) As Boolean
        Dim node As LinkedListNode(Of GhostEntry) = Nothing

        If locklist.TryGetValue(index, node) Then
            usage = node.Value._size
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Evicts first so the new item fits, then inserts at the read list head. The key must not
    ''' already be in the read dictionary, since Dictionary.Add throws on a duplicate; both callers
    ''' check IsHitMajor first.
    ''' </summary>
    Private Sub ReadCacheAdd(ByVal index As CacheKey, ByVal readData As CacheItem, ByVal segment As Integer)

        AddReadCachePointToQueue(segment, readData.GetByteSize())


        Dim entry As New CacheNode With {._key = index, ._item = readData, ._itemSize = readData.GetByteSize()}

        Dim rNode As New LinkedListNode(Of CacheNode)(entry)

        Me.readRecentList(segment).AddFirst(rNode)
        Me.readCachePointer(segment).Add(index, rNode)

        Me.readCacheUsage(segment) += readData.GetByteSize()
    End Sub


    ''' <summary>
    ''' In mode 0 nothing is evicted and the limit grows to fit: usage 700, limit 800 and a 300-byte
    ''' item raise the limit to 1000. Otherwise tail nodes become read ghosts until usage plus
    ''' ulSize fits or the list is empty.
    ''' </summary>
    Private Sub AddReadCachePointToQueue(ByVal segment As Integer, ByVal ulSize As Long)

        If MemoryPressureMonitor.GetCurrentMode() = 0 Then

            Me.readSegmentMaxSize(segment) = Math.Max(Me.readSegmentMaxSize(segment), Me.readCacheUsage(segment) + ulSize)

            Return
        End If

        ' The Or term keeps evicting while the entry count is at or above the cap, leaving room
        ' for one more entry even when the byte test already passes.
        While ((Me.readCacheUsage(segment) + ulSize) > Me.readSegmentMaxSize(segment) AndAlso Me.readCachePointer(segment).Count > 0) Or (Me.readCachePointer(segment).Count >= Me.maxIndexSizeInSegment)

            Dim node As LinkedListNode(Of CacheNode) = Me.readRecentList(segment).Last
            Me.readRecentList(segment).RemoveLast()
            Me.readCachePointer(segment).Remove(node.Value._key)
            Me.readCacheUsage(segment) -= node.Value._itemSize

            Me.ReadCacheAddLockSize(node.Value._key, node.Value._itemSize, Me.readLockSize(segment), Me.readRecentListSize(segment))

        End While


    End Sub
    ''' <summary>
    ''' Same steps as ReadCacheAdd, applied to the write list.
    ''' </summary>
    Private Sub WriteCacheAdd(ByVal index As CacheKey, ByVal writeData As CacheItem, ByVal segment As Integer)

        AddWriteCachePointToQueue(segment, writeData.GetByteSize())

        Dim entry As New CacheNode With {._key = index, ._item = writeData, ._itemSize = writeData.GetByteSize()}

        Dim node As New LinkedListNode(Of CacheNode)(entry)
        Me.writeRecentList(segment).AddFirst(node)
        Me.writeCachePointer(segment).Add(index, node)

        Me.writeCacheUsage(segment) += writeData.GetByteSize()

    End Sub


    ''' <summary>
    ''' Mirror of AddReadCachePointToQueue for the write side; evicted write entries become ghosts
    ''' in the write ghost list.
    ''' </summary>
    Private Sub AddWriteCachePointToQueue(ByVal segment As Integer, ByVal ulSize As Long)

        If MemoryPressureMonitor.GetCurrentMode() = 0 Then

            Me.writeSegmentMaxSize(segment) = Math.Max(Me.writeSegmentMaxSize(segment), Me.writeCacheUsage(segment) + ulSize)

            Return
        End If

        While ((Me.writeCacheUsage(segment) + ulSize) > Me.writeSegmentMaxSize(segment) AndAlso Me.writeCachePointer(segment).Count > 0) Or (Me.writeCachePointer(segment).Count >= Me.maxIndexSizeInSegment)

            Dim node As LinkedListNode(Of CacheNode) = Me.writeRecentList(segment).Last
            Me.writeRecentList(segment).RemoveLast()
            Me.writeCachePointer(segment).Remove(node.Value._key)
            Me.writeCacheUsage(segment) -= node.Value._itemSize


            Me.ReadCacheAddLockSize(node.Value._key, node.Value._itemSize, Me.writeLockSize(segment), Me.writeRecentListSize(segment))
        End While


    End Sub

    ''' <summary>
    ''' A key that is already a ghost keeps its old position and size. When the list already holds
    ''' maxLockSizeInSegment keys, the tail ghost is dropped before the new one is added at the
    ''' head, so the count never exceeds the cap.
    ''' </summary>
    Private Sub ReadCacheAddLockSize(ByVal index As CacheKey, ByVal ulSize As Long, ByVal lockList As Dictionary(Of CacheKey, LinkedListNode(Of GhostEntry)), ByVal lockRecentQueue As LinkedList(Of GhostEntry))
        If lockList.ContainsKey(index) Then
            Return
        End If

        If lockList.Count >= Me.maxLockSizeInSegment Then

            Dim node4 As LinkedListNode(Of GhostEntry) = lockRecentQueue.Last
            lockRecentQueue.RemoveLast()
            lockList.Remove(node4.Value._key)

        End If
        Dim ghost As GhostEntry
        ghost._key = index
        ghost._size = ulSize
        Dim node3 As New LinkedListNode(Of GhostEntry)(ghost)
        lockRecentQueue.AddFirst(node3)
        lockList.Add(index, node3)

    End Sub
    ''' <summary>
    ''' The segment is (Low Xor High) masked by ThreadSlot.SlotMask. A read-list hit returns the
    ''' item, and a write-list hit returns it and promotes it to the read list. Ghost hits return
    ''' False but move budget toward the side whose ghost was hit, then remove the ghost.
    ''' </summary>
    Friend Function TryGet(ByVal index As CacheKey, ByRef readData As CacheItem) As Boolean
        Me.clock = True
        Dim segment As Integer = CInt((index.Low Xor index.High) And ThreadSlot.SlotMask)
        SyncLock Me.segmentLock(segment)

            readData = Nothing
            Me.segmentCacheRequest(segment) += 1L

            If (Me.IsHitMajor(index, readData, segment)) Then


                Me.segmentCacheHitMajor(segment) += 1L
                Return True
            End If

            If (Me.IsHitMinor(index, readData, segment)) Then

                Me.segmentCacheHitMinor(segment) += 1L

                Me.ReadCacheAdd(index, readData, segment)
                Return True
            End If

            Dim ghostSize As Long

            If Me.IsHitInLockList(index, Me.writeLockSize(segment), ghostSize) Then

                ' Budget moves only when the donor limit exceeds the ghost size: read 1000, write
                ' 1000 and ghost 300 give write 1300 and read 700, while read 200 moves nothing.
                If Me.readSegmentMaxSize(segment) > ghostSize Then
                    Me.writeSegmentMaxSize(segment) += ghostSize
                    Me.readSegmentMaxSize(segment) -= ghostSize
                End If

                Me.UpdateCacheQueue(index, Me.writeLockSize(segment), Me.writeRecentListSize(segment))

                Return False
            End If

            If Me.IsHitInLockList(index, Me.readLockSize(segment), ghostSize) Then

                ' Reverse transfer, with the write limit as donor.
                If Me.writeSegmentMaxSize(segment) > ghostSize Then
                    Me.writeSegmentMaxSize(segment) -= ghostSize
                    Me.readSegmentMaxSize(segment) += ghostSize
                End If

                Me.UpdateCacheQueue(index, Me.readLockSize(segment), Me.readRecentListSize(segment))

                Return False
            End If

            Return False

        End SyncLock
    End Function

    ''' <summary>
    ''' A key already in the read list only moves to the head, and the new item is discarded. A key
    ''' in the write list is taken out, and the new item goes to the read list. Otherwise the item
    ''' enters the write list, and any ghost of the key is removed from both ghost lists.
    ''' </summary>
    Friend Sub Put(index As CacheKey, item As CacheItem)

        Me.clock = True

        Dim segment As Integer = CInt((index.Low Xor index.High) And ThreadSlot.SlotMask)

        SyncLock Me.segmentLock(segment)

            Dim writePlaceHolder As CacheItem = Nothing

            If Me.IsHitMajor(index, writePlaceHolder, segment) Then
                Return
            End If

            If (Me.IsHitMinor(index, writePlaceHolder, segment)) Then
                Me.ReadCacheAdd(index, item, segment)
                Return

            End If

            Me.WriteCacheAdd(index, item, segment)

            Me.UpdateCacheQueue(index, Me.writeLockSize(segment), Me.writeRecentListSize(segment))
            Me.UpdateCacheQueue(index, Me.readLockSize(segment), Me.readRecentListSize(segment))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the ghost from the dictionary and its recency list together so the two stay in step;
    ''' a missing key is ignored.
    ''' </summary>
    Private Sub UpdateCacheQueue(ByVal index As CacheKey, ByVal listDictionary As Dictionary(Of CacheKey, LinkedListNode(Of GhostEntry)), ByVal lockRecentQueue As LinkedList(Of GhostEntry))

        Dim node2 As LinkedListNode(Of GhostEntry) = Nothing

        If listDictionary.TryGetValue(index, node2) Then
            lockRecentQueue.Remove(node2)
            listDictionary.Remove(index)
        End If

    End Sub

    Friend Sub LogStatistics()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), Me.GetCacheStats(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Statistics are logged before the counters are cleared, so the last figures are kept. Each
    ''' segment is cleared under its own lock.
    ''' </summary>
    Friend Sub Reset() Implements ICacheStatistics.Clear


        Me.LogStatistics()
        Dim ii As Integer

        For ii = 0 To ThreadSlot.SlotCount - 1

            SyncLock Me.segmentLock(ii)

                Me.writeCachePointer(ii).Clear()

                Me.writeRecentList(ii).Clear()

                Me.writeCacheUsage(ii) = 0

                Me.writeLockSize(ii).Clear()

                Me.writeRecentListSize(ii).Clear()

                Me.readCachePointer(ii).Clear()

                Me.readRecentList(ii).Clear()

                Me.readCacheUsage(ii) = 0

                Me.readLockSize(ii).Clear()

                Me.readRecentListSize(ii).Clear()

                Me.segmentCacheRequest(ii) = 0

                Me.segmentCacheHitMinor(ii) = 0

                Me.segmentCacheHitMajor(ii) = 0

            End SyncLock

        Next

        ' Every segment gets the whole cacheSize, so total capacity is SlotCount times cacheSize.
        ' Example: cacheSize 9 gives write 4 and read 5. These limits are written under each
        ' segment lock after the clearing loop.
        For ii = 0 To ThreadSlot.SlotCount - 1
            SyncLock Me.segmentLock(ii)
                Me.writeSegmentMaxSize(ii) = Me.cacheSize \ 2
                Me.readSegmentMaxSize(ii) = Me.cacheSize - Me.writeSegmentMaxSize(ii)
            End SyncLock
        Next
    End Sub

    ''' <summary>
    ''' Returns the bytes freed. The new cacheSize is the largest combined per-segment limit minus
    ''' replaceDistance, but at least 2 MiB. For example, 10 MiB with replaceDistance 4 MiB gives 6
    ''' MiB, so 3 MiB per side; replaceDistance 9 MiB gives 1 MiB, raised to 2 MiB.
    ''' </summary>
    Friend Function Resize(replaceDistance As Long) As Long Implements ICacheStatistics.ReleaseMemory

        Dim ii As Integer
        Dim num As Long
        Dim num2 As Long = Me.writeCacheUsage.Sum() + Me.readCacheUsage.Sum()
        num = 0
        For ii = 0 To ThreadSlot.SlotCount - 1

            num = Math.Max(num, Me.writeSegmentMaxSize(ii) + Me.readSegmentMaxSize(ii))

        Next

        Me.cacheSize = Math.Max(2097152L, num - replaceDistance)

        For ii = 0 To ThreadSlot.SlotCount - 1
            SyncLock Me.segmentLock(ii)
                Me.writeSegmentMaxSize(ii) = Math.Max(1048576L, Me.cacheSize \ 2)
                Me.readSegmentMaxSize(ii) = Math.Max(1048576L, Me.cacheSize - Me.writeSegmentMaxSize(ii))

                Me.cacheSize = Math.Max(Me.cacheSize, Me.writeSegmentMaxSize(ii) + Me.readSegmentMaxSize(ii))

                ' Size 0 trims each list to its new limit under memory pressure; in mode 0 nothing
                ' is evicted, and each limit is raised back up to at least its current usage.
                Me.AddWriteCachePointToQueue(ii, 0L)
                Me.AddReadCachePointToQueue(ii, 0L)

            End SyncLock
        Next

        Dim cacheUsage As Long = Me.writeCacheUsage.Sum() + Me.readCacheUsage.Sum()
        ' Freed bytes are usage before minus usage after, floored at 0.
        Return Math.Max(num2 - cacheUsage, 0L)
    End Function

    ''' <summary>
    ''' Rates are fractions of all TryGet requests, and VB's / yields Double even for Long operands.
    ''' For example, 10 requests with 3 major and 2 minor hits give 0.5 total, 0.2 minor and 0.3
    ''' major. With no requests a fixed looked-up text is returned, which also avoids dividing by
    ''' zero.
    ''' </summary>
    Private Function GetCacheStats() As String

        Dim usage As Long = segmentCacheRequest.Sum()
        If usage = 0 Then Return StringResolver.Lookup(-2108083490)
        Dim totalHit As Double = (segmentCacheHitMinor.Sum() + segmentCacheHitMajor.Sum()) / usage
        Dim minorHitRate As Double = segmentCacheHitMinor.Sum() / usage
        Dim majorHitRate As Double = segmentCacheHitMajor.Sum() / usage

        Return String.Format(StringResolver.Lookup(-2108083544),
                             Me.mDeviceName, usage, totalHit, minorHitRate, majorHitRate, SizeFormatter.FormatSize(Me.writeCacheUsage.Sum() + Me.readCacheUsage.Sum()),
                             SizeFormatter.FormatSize(Me.writeCacheUsage.Sum()), SizeFormatter.FormatSize(Me.writeSegmentMaxSize.Sum()), SizeFormatter.FormatSize(Me.readCacheUsage.Sum()), SizeFormatter.FormatSize(Me.readSegmentMaxSize.Sum()))
    End Function

    Private Function GetStatistics() As String Implements ICacheStatistics.GetStatusText
        Return Me.GetCacheStats()
    End Function

    ''' <summary>
    ''' Only the first call after a TryGet or Put stores the time; later calls are ignored until
    ''' activity sets clock again.
    ''' </summary>
    Private Sub UpdateAccessTime(ByVal time As Long) Implements ICacheStatistics.RecordUsage
        If Me.clock Then
            Me.diskTime = time
            Me.clock = False
        End If
    End Sub

    Private Function GetAccessTime() As Long Implements ICacheStatistics.GetLastUsage
        Return Me.diskTime
    End Function

    Private Function GetCachedBytes() As Long Implements ICacheStatistics.GetCachedBytes
        Return Me.TotalSize
    End Function


    Friend NotInheritable Class ByteArrayEntry
        Implements CacheItem

        Friend _data As Byte()

        ''' <summary>
        ''' Counts 24 bytes of fixed overhead plus the array length: a 100-byte array counts as 124,
        ''' and a missing array as 24.
        ''' </summary>
        Public Function Size() As Long Implements CacheItem.GetByteSize
            Return If(_data Is Nothing, 24, 24 + _data.Length)
        End Function
    End Class

    ''' <summary>
    ''' Key and byte size of an evicted item, without the item itself.
    ''' </summary>
    Private Structure GhostEntry
        Friend _key As CacheKey
        Friend _size As Long
    End Structure

    ''' <summary>
    ''' Keeps the key so tail eviction can also remove the dictionary entry, and keeps the size
    ''' taken at insertion so usage drops by the same amount it rose.
    ''' </summary>
    Private Structure CacheNode
        Friend _key As CacheKey
        Friend _item As CacheItem
        Friend _itemSize As Long
    End Structure
End Class
