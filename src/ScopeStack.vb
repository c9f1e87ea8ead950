''' <summary>
''' Keeps a stack of case-insensitive symbol tables. DefineSymbol sets or overwrites a name in the
''' innermost scope, and LookupSymbol searches from innermost to outermost, returning Nothing when
''' no scope has the name. PushScope must come before DefineSymbol, because with no scopes the index
''' is -1 and the list access throws.
''' </summary>
Friend NotInheritable Class ScopeStack
    Private _scopes As New List(Of Dictionary(Of String, ColumnNode))

    Public Sub New()
        MyBase.New()
    End Sub

    Friend Sub PushScope()
        Me._scopes.Add(New Dictionary(Of String, ColumnNode)(StringComparer.OrdinalIgnoreCase))
    End Sub

    Friend Sub PopScope()
        Me._scopes.RemoveAt(Me._scopes.Count - 1)
    End Sub

    Friend Sub DefineSymbol(ByVal key As String, ByVal value As ColumnNode)
        Me._scopes.Item((Me._scopes.Count - 1)).Item(key) = value
    End Sub

    Friend Function LookupSymbol(ByVal key As String) As ColumnNode
        Dim i As Integer
        i = Me._scopes.Count - 1
        Do While (i >= 0)
            If Me._scopes.Item(i).ContainsKey(key) Then
                Return Me._scopes.Item(i).Item(key)
            End If
            i = (i - 1)
        Loop
        Return Nothing
    End Function

End Class
