''' <summary>
''' Holds no state, and the constructor does nothing.
''' </summary>
Public NotInheritable Class DefaultOptions

    Public Sub New()
    End Sub

End Class
