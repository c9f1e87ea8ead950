' Derived types write their text through AppendTo. Build is an overridable wrapper around it, and
' ToString gives the same text for debugging.
Imports System.Runtime

Friend MustInherit Class Formattable
    Friend MustOverride Sub AppendTo(ByVal builder As Text.StringBuilder)

    <TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Goes through the overridable Build(builder), so an override of that method changes this
    ''' result too.
    ''' </summary>
    Friend Overridable Function Build() As String
        Dim builder As New Text.StringBuilder()
        Build(builder)
        Return builder.ToString()
    End Function

    <TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Friend Overridable Sub Build(ByVal builder As Text.StringBuilder)
        AppendTo(builder)
    End Sub

    ''' <summary>Helper for debugging</summary>
    ''' <returns>Readable form of current object.</returns>
    Public Overrides Function ToString() As String
        ' Calls AppendTo directly, so overrides of Build do not affect ToString.
        Dim builder As New Text.StringBuilder()
        AppendTo(builder)
        Return builder.ToString()
    End Function
End Class
