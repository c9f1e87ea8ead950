Namespace App.Layout
    ''' <summary>
    ''' Texts of this version's value converters: NotAvailable is shown for a missing or negative value (empty,
    ''' as StringToNumberConverter shows text it cannot read), HexFormat formats a number as hexadecimal.
    ''' </summary>
    Friend NotInheritable Class DisplayFormats
        Friend Const NotAvailable As String = ""
        Friend Const HexFormat As String = "X"
    End Class
End Namespace
