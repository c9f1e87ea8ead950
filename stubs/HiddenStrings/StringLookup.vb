' Stand-in for another version's hidden string table (StringLookup), which is not in the sources.
' It decodes nothing and guesses nothing: each string is a placeholder made from its id alone.

Friend NotInheritable Class StringLookup
    Public Shared Function GetString(id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
