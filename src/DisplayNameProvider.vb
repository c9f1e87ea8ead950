''' <summary>
''' Returns a fixed name string, looked up once when each instance is created.
''' </summary>
Public NotInheritable Class DisplayNameProvider
    Inherits KernelItem
    Private ReadOnly _displayName As String = StringResolver.Lookup(-2108090962)
    Friend Overrides Function GetName() As String
        Return _displayName
    End Function
End Class
