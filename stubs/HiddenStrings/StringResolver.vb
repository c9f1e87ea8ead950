' Stand-in for the program's hidden string table (StringResolver), which is not in the sources.
' It decodes nothing and guesses nothing: each string is a placeholder made from its id alone.

Friend NotInheritable Class StringResolver
    Public Shared Function Lookup(id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function Decode2(id As Integer) As String
        Return Lookup(id)
    End Function
End Class
