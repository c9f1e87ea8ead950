''' <summary>
''' Holds variables in nested scopes. A new scope is pushed when entering
''' a block and popped when leaving it.
''' </summary>
Friend NotInheritable Class ScopedVariables
    ''' <summary>
    ''' The scopes as a stack of dictionaries, each mapping
    ''' variable names to variables.
    ''' </summary>
    Private ReadOnly _bindingStack As New List(Of Dictionary(Of String, Variable))

    ''' <summary>
    ''' Enter a scope.
    ''' </summary>
    Friend Sub PushScope()
        ' Names are compared ordinally and ignoring case in every scope.
        _bindingStack.Add(New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' Exit the current scope.
    ''' </summary>
    Friend Sub PopScope()
        ' Popping with no scope open throws from RemoveAt(-1). Each PopScope must pair with an
        ' earlier PushScope.
        _bindingStack.RemoveAt(_bindingStack.Count - 1)
    End Sub

    ''' <summary>
    ''' Define a variable in the current scope.
    ''' </summary>
    ''' <param name="name">The variable name.</param>
    ''' <param name="v">The variable value.</param>
    Friend Sub Define(name As String, v As Variable)
        ' Needs at least one open scope. Redefining a name in the same scope replaces it; a
        ' definition in an inner scope shadows outer ones.
        _bindingStack(_bindingStack.Count - 1)(name) = v
    End Sub

    ''' <summary>
    ''' Resolve a variable defined in scope.
    ''' </summary>
    ''' <param name="name">The variable name.</param>
    ''' <returns>The variable value, if defined, or Nothing.</returns>
    Friend Function Lookup(name As String) As Variable
        ' Search from the innermost scope outwards:
        For i As Int32 = _bindingStack.Count - 1 To 0 Step -1
            If _bindingStack(i).ContainsKey(name) Then
                Return (_bindingStack(i))(name)
            End If
        Next

        ' Also returned when no scope is open.
        Return Nothing
    End Function
End Class
