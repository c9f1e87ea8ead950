''' <summary>
''' Plain holder of launch settings whose ToString joins Inputs and Outputs into one resolved format
''' string and trims the result.
''' </summary>
Friend NotInheritable Class LaunchOptions
    Friend Title As String

    Friend Modules() As PrefixNode = New PrefixNode() {}

    Friend Resources() As TreeNode = New TreeNode() {}

    ''' <summary>
    ''' Inputs and Outputs start as empty arrays rather than Nothing, so the String.Join calls in
    ''' ToString work on a fresh instance.
    ''' </summary>
    Friend Inputs() As String = New String() {}

    Friend Outputs() As String = New String() {}

    Friend Tags() As String = New String() {}

    Friend Description As String

    Friend MemoryLimit As Long = 1073741824

    Public Overrides Function ToString() As String
        Return String.Format(StringResolver.Lookup(-2108081228), String.Join(StringResolver.Lookup(-2108072402), Inputs), String.Join(StringResolver.Lookup(-2108081314), Outputs)).Trim()
    End Function

End Class
