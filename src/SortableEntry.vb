Public NotInheritable Class SortableEntry
    Implements IComparable(Of SortableEntry)

    Private _name As String
    Private _group As String
    Private _isPinned As Boolean

    Friend _payload As Object
    Friend _title As String

    Public Sub New(title As String, name As String, group As String, payload As Object)

        _title = title

        SetName(name)

        SetGroup(group)

        _payload = payload
    End Sub

    Public Function GetName() As String
        Return _name
    End Function

    Public Sub SetName(value As String)
        _name = value
    End Sub

    Public Function GetGroup() As String
        Return _group
    End Function

    Public Sub SetGroup(value As String)
        _group = value
    End Sub

    Public Function GetIsPinned() As Boolean
        Return _isPinned
    End Function

    Public Sub SetIsPinned(value As Boolean)
        _isPinned = value
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean

        If obj Is Nothing Then Return False
        If obj.GetType() IsNot Me.GetType() Then Return False
        Dim other As SortableEntry = CType(obj, SortableEntry)

        ' Equality looks only at group and name. Title, payload and the pinned flag are ignored.
        Return GetGroup() = other.GetGroup() AndAlso GetName() = other.GetName()
    End Function

    Public Function CompareTo(other As SortableEntry) As Integer Implements IComparable(Of SortableEntry).CompareTo
        ' Ordering is delegated to the payload through a late-bound call by name. The payload must
        ' have that method accept the other payload, or this fails at run time.
        Return CInt(CallByName(_payload, StringResolver.Lookup(-2108049351), CallType.Method, other._payload))
    End Function

End Class
