Namespace App
    ''' <summary>
    ''' Number parsing of this version's converters. TryParseLong reads decimal text as a Long and
    ''' gives whether it could, with the number.
    ''' </summary>
    Friend NotInheritable Class NumericParser
        Friend Shared Function TryParseLong(text As String) As (Boolean, Long)
            Dim number As Long
            Dim success As Boolean = Long.TryParse(text, number)
            Return (success, number)
        End Function
    End Class
End Namespace
