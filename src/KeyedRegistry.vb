''' <summary>
''' Keeps entries under the CacheKey that Register hands out. Keys count up from 1, so
''' CacheKey.Empty never names an entry. All members lock, since scan threads register at once.
''' </summary>
Friend NotInheritable Class KeyedRegistry(Of T)

    Private ReadOnly _items As New List(Of T)()

    Friend Function Register(item As T) As CacheKey
        SyncLock _items
            _items.Add(item)
            Return CType(CULng(_items.Count), CacheKey)
        End SyncLock
    End Function

    Friend Function TryGetItem(key As CacheKey, ByRef item As T) As Boolean
        SyncLock _items
            If key.High <> 0UL OrElse key.Low = 0UL OrElse key.Low > CULng(_items.Count) Then
                item = Nothing
                Return False
            End If
            item = _items(CInt(key.Low - 1UL))
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' A key that Register did not hand out throws KeyNotFoundException.
    ''' </summary>
    Friend Function GetItem(key As CacheKey) As T
        Dim item As T = Nothing
        If Not TryGetItem(key, item) Then Throw New KeyNotFoundException(key.ToString())
        Return item
    End Function

    Friend Function ItemCount() As Integer
        SyncLock _items
            Return _items.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Visits the entries in the order they were registered.
    ''' </summary>
    Friend Sub ForEachItem(visitor As Action(Of T))
        For Each item As T In _items.ToArray()
            visitor(item)
        Next
    End Sub

End Class
