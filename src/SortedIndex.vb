''' <summary>
''' Entries of a scan grouped by the CacheKey of their owner, then sorted by the tree node (offset
''' and version) they were found in. Each entry pairs an id with the key that _resolver gives its
''' value. Groups is changed only under SyncRoot.
''' </summary>
Friend NotInheritable Class SortedIndex(Of TId, TValue)

    Friend ReadOnly SyncRoot As New SizeFormatter.LockHandle()
    Friend ReadOnly _resolver As New KeyedRegistry(Of TValue)()
    Friend ReadOnly Groups As New Dictionary(Of CacheKey, SortedDictionary(Of IndexKey, List(Of IndexEntry)))()

    Friend Structure IndexKey
        Implements IComparable(Of IndexKey)

        Friend Offset As Long
        Friend Version As ULong

        Public Function CompareTo(other As IndexKey) As Integer Implements IComparable(Of IndexKey).CompareTo
            If Offset <> other.Offset Then Return Offset.CompareTo(other.Offset)
            Return Version.CompareTo(other.Version)
        End Function
    End Structure

    Friend Structure IndexEntry
        Friend Key As TId
        Friend Value As CacheKey
    End Structure

    Friend Delegate Sub EntryVisitor(node As IndexKey, id As TId, value As TValue)
    Friend Delegate Sub BindingVisitor(node As IndexKey, id As TId, valueKey As CacheKey)

    ''' <summary>
    ''' Visits the entries of one owner with their values; an unknown owner visits nothing.
    ''' </summary>
    Friend Sub ForEachEntry(owner As CacheKey, visitor As EntryVisitor)
        ForEachBinding(owner, Sub(node As IndexKey, id As TId, valueKey As CacheKey) visitor(node, id, _resolver.GetItem(valueKey)))
    End Sub

    ''' <summary>
    ''' Visits the entries of one owner with the keys of their values, in node order.
    ''' </summary>
    Friend Sub ForEachBinding(owner As CacheKey, visitor As BindingVisitor)
        Dim nodes As SortedDictionary(Of IndexKey, List(Of IndexEntry)) = Nothing
        SyncLock SyncRoot
            If Not Groups.TryGetValue(owner, nodes) Then Return
        End SyncLock
        For Each node As KeyValuePair(Of IndexKey, List(Of IndexEntry)) In nodes
            For Each entry As IndexEntry In node.Value
                visitor(node.Key, entry.Key, entry.Value)
            Next
        Next
    End Sub

End Class
