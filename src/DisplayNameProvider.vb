Public NotInheritable Class DisplayNameProvider
    Inherits KernelItem
    Private ReadOnly _displayName As String = StringResolver.Lookup(-2108090962)
    Friend Overrides ReadOnly Property DisplayName() As String
        Get
            Return _displayName
        End Get
    End Property
End Class
