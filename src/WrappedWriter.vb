''' <summary>
''' Renders a wrapped RenderNode after a fixed resolved prefix and can optionally fail afterwards;
''' the integer constructor wraps a CompositeNode holding the value's invariant-culture digits.
''' </summary>
Friend NotInheritable Class WrappedWriter
    Implements RenderNode

    Private _inner As RenderNode
    Private _throws As Boolean

    Friend Sub New(ByVal inner As RenderNode, ByVal shouldThrowValue As Boolean)
        _inner = inner
        _throws = shouldThrowValue
    End Sub

    Friend Sub New(ByVal value As Integer, ByVal shouldThrowValue As Boolean)
        Dim node As New CompositeNode
        node.Add4(value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        _inner = node
        _throws = shouldThrowValue
    End Sub

    Friend Function ShouldThrow() As Boolean
        Return _throws
    End Function

    Friend Function GetWrapped() As RenderNode
        Return _inner
    End Function

    Public Sub WriteTo(ByVal writer As IndentedStringWriter, ByVal builder As CommandTextBuilder) Implements RenderNode.Render
        writer.Write(StringResolver.Lookup(-2107954370))
        GetWrapped().Render(writer, builder)
        ' The exception is thrown only after both the prefix and the wrapped output are written,
        ' so the writer already holds them when it propagates.
        If ShouldThrow() Then Throw New System.NotSupportedException(StringResolver.Lookup(-2107954420))
    End Sub
End Class
