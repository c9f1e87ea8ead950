''' <summary>
''' Keeps items in insertion order while a HashSet rejects duplicates by equality, so TryAdd returns
''' False and changes nothing when the item is already present. Items can be read by index but not
''' set, since the setter always throws. Sort reorders only the list.
''' </summary>
Friend NotInheritable Class UniqueList(Of T As IEquatable(Of T))

    Private _items As List(Of T)
    Private _lookup As HashSet(Of T)

    Public Sub New()
        _items = New List(Of T)()
        _lookup = New HashSet(Of T)()
    End Sub

    Default Public Property Item(index As Integer) As T
        Get
            Return _items(index)
        End Get
        Set(value As T)
            Throw New InvalidOperationException()
        End Set
    End Property

    Friend Function GetCount() As Integer
        Return _items.Count
    End Function

    Friend Function TryAdd(item As T) As Boolean
        Dim added As Boolean
        If Not _lookup.Add(item) Then
            added = False
        Else
            _items.Add(item)
            added = True
        End If
        Return added
    End Function

    Friend Sub Clear()
        _items.Clear()
        _lookup.Clear()
    End Sub

    Friend Sub Sort()
        _items.Sort()
    End Sub
End Class
