' A render node that writes a looked-up prefix and then renders an inner node. The inner node is
' either given or built as a composite holding an integer formatted in the invariant culture, so
' the digits do not depend on the current locale.
Imports System.Globalization

Friend NotInheritable Class PrefixedWriter
    Implements RenderNode

    Private _inner As RenderNode

    Friend Sub New(inner As RenderNode)
        _inner = inner
    End Sub

    Friend Sub New(count As Integer)
        Dim node As New CompositeNode()
        node.Add4(count.ToString(CultureInfo.InvariantCulture))
        _inner = node
    End Sub

    Friend Function GetInner() As RenderNode
        Return _inner
    End Function

    Public Sub WriteTo(writer As IndentedStringWriter, builder As CommandTextBuilder) Implements RenderNode.Render
        writer.Write(StringResolver.Lookup(-2107949659))
        GetInner().Render(writer, builder)
    End Sub
End Class
