' Stand-in for WPF's System.Windows.Media.Color and Colors, for the tests under Mono only:
' MediaFileChecker keeps one highlight colour per check result in a shared field.
Namespace System.Windows.Media
    Public Structure Color
        Public A As Byte
        Public R As Byte
        Public G As Byte
        Public B As Byte
    End Structure

    Public NotInheritable Class Colors
        Public Shared ReadOnly Property Gray As New Color With {.A = 255, .R = 128, .G = 128, .B = 128}
        Public Shared ReadOnly Property Black As New Color With {.A = 255}
        Public Shared ReadOnly Property DarkGreen As New Color With {.A = 255, .G = 100}
        Public Shared ReadOnly Property DarkRed As New Color With {.A = 255, .R = 139}
        Public Shared ReadOnly Property DarkMagenta As New Color With {.A = 255, .R = 139, .B = 139}
    End Class
End Namespace
