Namespace App.Layout
    ''' <summary>
    ''' Texts of this version's value converters: cjx is shown for a missing or negative value (empty,
    ''' as StringToNumberConverter shows text it cannot read), cju formats a number as hexadecimal.
    ''' </summary>
    Friend NotInheritable Class DisplayFormats
        Friend Const cjx As String = ""
        Friend Const cju As String = "X"
    End Class
End Namespace
