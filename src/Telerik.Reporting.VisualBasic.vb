''' <summary>
''' Holds an ordered mix of strings, chars and nested render nodes, and writes them out in insertion
''' order when rendered, passing the same writer and context down to child nodes. The backing list
''' is only created on first add, so a node never added to holds no list and counts as empty.
''' </summary>
Friend NotInheritable Class CompositeNode
    Implements RenderNode

    Private _stringBuilder As List(Of Object)

    Private ReadOnly Property StringBuilder() As List(Of Object)
        Get
            If _stringBuilder Is Nothing Then
                _stringBuilder = New List(Of Object)()
            End If

            Return _stringBuilder
        End Get
    End Property

    Public Sub Add4(ByVal a As Object)
        Me.StringBuilder.Add(a)
    End Sub

    Public Sub AddLineBreak()
        Me.StringBuilder.Add(StringResolver.Lookup(-2108082850))
    End Sub

    Public Function IsEmpty() As Boolean
        ' Reads the field rather than the property, so asking whether the node is empty never
        ' allocates the list.
        Return (Me._stringBuilder Is Nothing) OrElse (Me._stringBuilder.Count = 0)
    End Function

    Public Sub Render(writer As IndentedStringWriter, context As CommandTextBuilder) Implements RenderNode.Render
        If Me._stringBuilder IsNot Nothing Then
            For Each o As Object In Me._stringBuilder
                Dim s As String = TryCast(o, String)
                If s IsNot Nothing Then
                    writer.Write(s)
                Else
                    Dim node As RenderNode = TryCast(o, RenderNode)
                    If node IsNot Nothing Then
                        node.Render(writer, context)
                    Else
                        If TypeOf o Is Char Then
                            writer.Write(DirectCast(o, Char))
                        Else
                            ' Add4 accepts any object, so an item that is not a string, render
                            ' node or Char is only rejected here, which aborts the render.
                            Throw New InvalidOperationException()
                        End If
                    End If
                End If
            Next
        End If
    End Sub
End Class
