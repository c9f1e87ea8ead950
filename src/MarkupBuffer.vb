''' <summary>
''' Collects a mixed sequence of strings, characters and nested Element objects, then replays them
''' in order to an IndentedStringWriter2 when WriteTo is called. The backing list is created on the
''' first append, so an untouched buffer holds no list, and IsEmpty treats a missing list and an
''' empty list alike. Nested elements receive the same writer and context, so their output lands
''' inline at their position.
''' </summary>
Friend NotInheritable Class MarkupBuffer
    Implements Element

    Private m_q As List(Of Object)

    Private Function Q() As List(Of Object)
        If m_q Is Nothing Then m_q = New List(Of Object)()
        Return m_q
    End Function

    Public Sub AppendItem(ByVal x As Object)
        Q.Add(x)
    End Sub

    Public Sub AppendDefaultText()
        Q.Add(StringResolver.Lookup(-2108082850))
    End Sub

    Public Function IsEmpty() As Boolean
        Return m_q Is Nothing OrElse m_q.Count = 0
    End Function

    Public Sub WriteTo(ByVal writer As IndentedStringWriter2, ByVal context As SqlContext) Implements Element.WriteTo
        If m_q IsNot Nothing Then
            For Each item As Object In m_q
                Dim text As String = TryCast(item, String)
                If text IsNot Nothing Then
                    writer.Write(text)
                Else
                    Dim child As Element = TryCast(item, Element)
                    If child IsNot Nothing Then
                        child.WriteTo(writer, context)
                    ElseIf TypeOf item Is Char Then
                        writer.Write(DirectCast(item, Char))
                    Else
                        ' Any item that is not a String, Element or Char stops the write here, and
                        ' whatever earlier items already wrote stays in the writer.
                        Throw New InvalidOperationException()
                    End If
                End If
            Next
        End If
    End Sub

End Class
