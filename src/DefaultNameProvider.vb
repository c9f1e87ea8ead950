''' <summary>
''' A KernelItem whose name is one looked-up string, fetched in the constructor and returned
''' unchanged by GetName.
''' </summary>
Public NotInheritable Class DefaultNameProvider
    Inherits KernelItem

    Private _name As String

    Public Sub New()
        _name = StringResolver.Lookup(-2108116918)
    End Sub

    Friend Overrides Function GetName() As String
        Return _name
    End Function
End Class
