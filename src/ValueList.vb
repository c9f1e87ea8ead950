''' <summary>
''' A growing list of values: AddValue appends a value, GetCount gives the count, which is also the index
''' that the next appended value gets.
''' </summary>
Friend NotInheritable Class ValueList(Of T)
    Inherits List(Of T)

    Friend Function GetCount() As Long
        Return Count
    End Function

    Friend Sub AddValue(value As T)
        Add(value)
    End Sub

End Class
