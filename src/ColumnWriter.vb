Imports System.IO

''' <summary>
''' writes rows as aligned text columns
''' </summary>
Partial Public NotInheritable Class ColumnWriter

    ''' <summary>
    ''' Writes the indent, then each cell followed by spaces up to its column width plus one
    ''' separator space, with no padding after the last cell. With widths 5 and 3, cells "ab" and
    ''' "x" give "ab", four spaces, then "x".
    ''' </summary>
    Private Shared Sub WriteRow(ByVal writer As StreamWriter, ByVal widths As List(Of Integer), ByVal row As TableRow)
        Trace.Assert(widths.Count >= row.Count)
        If row.Indent > 0 Then
            writer.Write(New String(" "c, row.Indent))
        End If
        For i As Integer = 0 To row.Count - 1
            Dim padding As Integer = widths(i) - row(i).Length
            If i <> row.Count - 1 Then
                padding = padding + 1
            Else
                padding = 0
            End If
            Dim spaces As String = String.Empty
            If padding > 0 Then
                spaces = New String(" "c, padding)
            End If
            writer.Write(String.Format(StringTable.Get(36944438), row(i), spaces))
        Next
        writer.WriteLine()
    End Sub

End Class
