' Stand-in for another version's hidden string table (App.Layout.Strings), which is not in the sources.
' It decodes nothing and guesses nothing: each string is the same placeholder StringResolver gives.
' It stands in namespace App.Layout, where all its callers are, so that elsewhere Strings is still
' Microsoft.VisualBasic.Strings.

Namespace App.Layout
    Friend NotInheritable Class Strings
        Friend Shared Function ahm(id As Integer) As String
            Return StringResolver.Lookup(id)
        End Function
    End Class
End Namespace
