''' <summary>
''' A List that can be pooled: Reset empties it, RefreshFromPool does nothing, and its size estimate
''' is Capacity*8+24, e.g. 56 for capacity 4.
''' </summary>
Public Class CountedList(Of T)
    Inherits List(Of T)
    Implements IResettable, CacheItem

    Private Sub Reset() Implements IResettable.Reset
        MyBase.Clear()
    End Sub

    Private Sub Release() Implements IResettable.RefreshFromPool
    End Sub

    Private Function GetByteCount() As Long Implements CacheItem.GetByteSize
        Return Capacity * 8 + 24
    End Function

End Class
