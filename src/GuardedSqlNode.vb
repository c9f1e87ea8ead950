' Wraps another element so that emitting writes a fixed prefix, then the inner element's output,
' and then, if requested, fails with NotSupportedException.
Imports System.Globalization

Friend NotInheritable Class GuardedSqlNode
    Implements Element

    Private _inner As Element
    Private _throwOnEmit As Boolean

    Friend Sub New(inner As Element, throwOnEmit As Boolean)
        _inner = inner
        _throwOnEmit = throwOnEmit
    End Sub

    ''' <summary>
    ''' Wraps the integer as invariant-culture text in a buffer, so 1234 always emits as "1234"
    ''' whatever the current culture.
    ''' </summary>
    Friend Sub New(value As Integer, throwOnEmit As Boolean)
        Dim buffer As MarkupBuffer = New MarkupBuffer()
        buffer.AppendItem(value.ToString(CultureInfo.InvariantCulture))
        _inner = buffer
        _throwOnEmit = throwOnEmit
    End Sub

    Friend Function ShouldThrow() As Boolean
        Return _throwOnEmit
    End Function

    Friend Function GetInnerNode() As Element
        Return _inner
    End Function

    Public Sub Emit(writer As IndentedStringWriter2, context As SqlContext) Implements Element.Emit
        writer.Write(StringResolver.Lookup(-2107954370))
        GetInnerNode().Emit(writer, context)
        ' The check runs after emission, so the writer already holds the prefix and the inner text
        ' when the exception is thrown.
        If ShouldThrow() Then
            Throw New NotSupportedException(StringResolver.Lookup(-2107954420))
        End If
    End Sub
End Class
