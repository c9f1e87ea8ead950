''' <summary>
''' Supplies a KernelItem name taken from the string table at construction, plus two fixed shared
''' limits: GetSmallLimit returns 16384 and GetLargeLimit returns 65536.
''' </summary>
Public NotInheritable Class BlockLimits
    Inherits KernelItem

    Private _name As String
    Private Shared number_size As ULong = 16384UL
    Private Shared number_mask As ULong = 65536UL

    Public Sub New()
        _name = StringResolver.Lookup(-2108153843)
    End Sub

    Friend Overrides Function GetName() As String
        Return _name
    End Function

    Friend Shared Function GetSmallLimit() As ULong
        Return number_size
    End Function

    Friend Shared Function GetLargeLimit() As ULong
        Return number_mask
    End Function

End Class
