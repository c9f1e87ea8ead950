''' <summary>
''' A growing list of values: pfq appends a value, pfp gives the count, which is also the index
''' that the next appended value gets.
''' </summary>
Friend NotInheritable Class ValueList(Of T)
    Inherits List(Of T)

    Friend Function pfp() As Long
        Return Count
    End Function

    Friend Sub pfq(value As T)
        Add(value)
    End Sub

End Class
