' Stand-in for another version's hidden string table (StringLookup), which is not in the sources.
' It decodes nothing and guesses nothing: each string is the same placeholder StringResolver gives.

Friend NotInheritable Class StringLookup
    Public Shared Function GetString(id As Integer) As String
        Return StringResolver.Lookup(id)
    End Function
End Class
