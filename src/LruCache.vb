''' <summary>
''' Caches values by key and evicts the least recently used entry once max entries are held. A
''' dictionary maps each key to its node in a linked list ordered from least recent at First to most
''' recent at Last. Hits through TryGet, TryGetOrEvict and AddOrUpdate move the node to Last, and
''' MakeSpace removes First once the count has reached max. RunSelfTest checks these rules with
''' Trace.Assert on a cache of three.
''' </summary>
Friend NotInheritable Class LruCache(Of TKey, TValue As Class)

#Region "Slot Data Type"
    ''' <summary>
    ''' Used only by RunSelfTest, as the cached value carrying an identifying number.
    ''' </summary>
    Private NotInheritable Class CacheSlot
        Friend Id As Integer

        Friend Sub New(ByVal id_ As Integer)
            Id = id_
        End Sub
    End Class
#End Region

#Region "Entry Data Type"
    ''' <summary>
    ''' The key is stored with the value so that evicting a list node can also remove its dictionary
    ''' entry.
    ''' </summary>
    Private NotInheritable Class CacheEntry
        Friend Key As TKey
        Friend Value As TValue

        Friend Sub New(ByVal key_ As TKey, ByVal value_ As TValue)
            Key = key_
            Value = value_
        End Sub
    End Class
#End Region

#Region "LruCache(Of TKey, TValue) Class Members"
    Private cache As Dictionary(Of TKey, LinkedListNode(Of CacheEntry))
    Private list As LinkedList(Of CacheEntry)
    Private max As Integer
#End Region

    Friend Sub New(ByVal max_ As Integer)
        cache = New Dictionary(Of TKey, LinkedListNode(Of CacheEntry))
        list = New LinkedList(Of CacheEntry)
        max = max_
    End Sub

    '
    ' NOTE: Attempt to fetch a specific item from the cache.  -AND-
    '       Move item to the end of the list.
    '
    Friend Function TryGet(ByVal key As TKey, ByRef value As TValue) As Boolean
        value = Nothing
        Dim node As LinkedListNode(Of CacheEntry) = Nothing

        If cache.TryGetValue(key, node) Then
            ' The same node is moved rather than recreated, so the dictionary entry pointing at it
            ' stays valid.
            list.Remove(node)
            list.AddLast(node)
            value = node.Value.Value

            Return True
        End If

        Return False
    End Function

    '
    ' NOTE: Make space in the cache and return the evicted value, if any.
    '
    Private Function MakeSpace() As TValue
        ' Below capacity nothing is evicted and Nothing is returned.
        If cache.Count < max Then Return Nothing
        Dim node As LinkedListNode(Of CacheEntry) = list.First
        list.RemoveFirst()
        cache.Remove(node.Value.Key)
        Return node.Value.Value
    End Function

    '
    ' NOTE: Attempt to fetch a specific item from the cache.  -OR-
    '       Obtain the evicted value because of a cache miss when the
    '       cache is full.
    '
    Friend Function TryGetOrEvict( _
            ByVal key As TKey, _
            ByRef value As TValue, _
            ByRef evicted As TValue _
        ) As Boolean

        value = Nothing
        evicted = Nothing
        Dim node As LinkedListNode(Of CacheEntry) = Nothing

        If cache.TryGetValue(key, node) Then
            list.Remove(node)
            list.AddLast(node)
            value = node.Value.Value
            Return True
        End If

        ' A miss on a full cache evicts at once, before anything is added, so the count drops
        ' below max whether or not the caller adds the key afterward.
        evicted = MakeSpace()
        Return False
    End Function

    '
    ' NOTE: Add/overwrite the specified item in the cache.
    '
    Friend Sub AddOrUpdate(ByVal key As TKey, ByVal value As TValue)
        Dim node As LinkedListNode(Of CacheEntry) = Nothing

        If cache.TryGetValue(key, node) Then
            list.Remove(node)
            list.AddLast(node)
            ' Overwriting an existing key changes its value in place and evicts nothing.
            node.Value.Value = value
            Return
        End If

        MakeSpace()
        Dim newNode As LinkedListNode(Of CacheEntry) = New LinkedListNode(Of CacheEntry)(New CacheEntry(key, value))
        cache(key) = newNode
        list.AddLast(newNode)
    End Sub

    '
    ' NOTE: Visits each cache entry.  Iteration stops when the specified
    '       callback returns false.
    '
    Friend Sub Enumerate(ByVal visitor As EntryVisitor)
        ' Visits entries in dictionary order, not recency order, and leaves recency unchanged.
        For Each entry As KeyValuePair(Of TKey, LinkedListNode(Of CacheEntry)) In cache
            If Not visitor(entry.Key, entry.Value.Value.Value) Then Return
        Next
    End Sub

    Friend Shared Sub RunSelfTest()
        Dim cache As LruCache(Of Integer, CacheSlot) = _
            New LruCache(Of Integer, CacheSlot)(3)
        Dim value, evicted As CacheSlot

        Dim slot_1 As CacheSlot = New CacheSlot(0)
        Dim slot_2 As CacheSlot = New CacheSlot(1)
        Dim slot_3 As CacheSlot = New CacheSlot(2)

        value = Nothing
        evicted = Nothing

        Trace.Assert(Not cache.TryGet(0, value))
        Trace.Assert(value Is Nothing)

        Trace.Assert(Not cache.TryGetOrEvict(1, value, evicted))
        Trace.Assert(value Is Nothing)
        Trace.Assert(evicted Is Nothing)

        cache.AddOrUpdate(0, slot_1)

        Trace.Assert(cache.TryGet(0, value))
        Trace.Assert(value.Id = 0)

        Trace.Assert(cache.TryGetOrEvict(0, value, evicted))
        Trace.Assert(value.Id = 0)
        Trace.Assert(evicted Is Nothing)

        ' The cache holds one entry against a capacity of three, so this miss evicts nothing.
        Trace.Assert(Not cache.TryGetOrEvict(1, value, evicted))
        Trace.Assert(value Is Nothing)
        Trace.Assert(evicted Is Nothing)

        cache.AddOrUpdate(1, slot_2)
        cache.AddOrUpdate(2, slot_3)

        Trace.Assert(cache.TryGetOrEvict(2, value, evicted))
        Trace.Assert(value.Id = 2)
        Trace.Assert(evicted Is Nothing)

        Trace.Assert(cache.TryGetOrEvict(1, value, evicted))
        Trace.Assert(value.Id = 1)
        Trace.Assert(evicted Is Nothing)

        Trace.Assert(cache.TryGetOrEvict(0, value, evicted))
        Trace.Assert(value.Id = 0)
        Trace.Assert(evicted Is Nothing)

        ' The hits on 2, 1 and 0 above left key 2 least recent, so this miss evicts slot_3 and
        ' leaves two entries.
        Trace.Assert(Not cache.TryGetOrEvict(10, value, evicted))
        Trace.Assert(value Is Nothing)
        Trace.Assert(evicted.Id = 2)

        ' With two entries below capacity three, a repeated miss evicts nothing.
        Trace.Assert(Not cache.TryGetOrEvict(10, value, evicted))
        Trace.Assert(value Is Nothing)
        Trace.Assert(evicted Is Nothing)
    End Sub

    '
    ' NOTE: This is the callback type used by the Enumerate() method.
    '
    Friend Delegate Function EntryVisitor(ByVal key As TKey, ByVal value As TValue) As Boolean
End Class
