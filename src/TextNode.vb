' Serves as the abstract base for nodes that write their text into a StringBuilder through
' AppendTo. BuildText() allocates a builder and routes it through the overridable
' BuildText(builder), which by default just calls AppendTo.
Imports System.Runtime
Imports System.Text

Friend MustInherit Class TextNode

    Friend MustOverride Sub AppendTo(builder As StringBuilder)

    <TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Protected Sub New()
    End Sub

    Friend Overridable Function BuildText() As String
        Dim builder As New StringBuilder()
        BuildText(builder)
        Return builder.ToString()
    End Function

    <TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Friend Overridable Sub BuildText(builder As StringBuilder)
        AppendTo(builder)
    End Sub

    ''' <summary>
    ''' ToString calls AppendTo directly and bypasses any BuildText override, so its output can
    ''' differ from BuildText() in a subclass that overrides it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim builder As New StringBuilder()
        AppendTo(builder)
        Return builder.ToString()
    End Function

End Class
