''' <summary>
''' Keeps decoder work arrays for reuse, one stack per key. A limit below zero keeps any number.
''' </summary>
Friend NotInheritable Class CoefficientCache(Of T)
    Private ReadOnly _limit As Integer
    Private ReadOnly _items As New Dictionary(Of Integer, Stack(Of T))

    Friend Sub New(limit As Integer)
        _limit = limit
    End Sub

    Friend Function TryTake(ByRef item As T, key As Integer) As Boolean
        SyncLock _items
            Dim stack As Stack(Of T) = Nothing
            If _items.TryGetValue(key, stack) AndAlso stack.Count > 0 Then
                item = stack.Pop()
                Return True
            End If
        End SyncLock
        Return False
    End Function

    Friend Sub Add(item As T, key As Integer)
        SyncLock _items
            Dim stack As Stack(Of T) = Nothing
            If Not _items.TryGetValue(key, stack) Then
                stack = New Stack(Of T)()
                _items(key) = stack
            End If
            If _limit < 0 OrElse stack.Count < _limit Then stack.Push(item)
        End SyncLock
    End Sub
End Class
