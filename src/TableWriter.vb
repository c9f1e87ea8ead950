' Renders a header list, a body list and a footer list of rows as CSV, space-aligned text,
' tab-delimited text or an HTML table, written as UTF-8 without a byte-order mark. WriteFormat
' picks one writer per format. Each writer wraps the caller's stream in a StreamWriter that is
' flushed on disposal but leaves the stream open, which ToFormattedString relies on to read back
' its MemoryStream. Each row carries an Indent that the formats turn into leading separators or
' HTML nesting, while Style affects only HTML body rows. Header and footer lists may be Nothing,
' but the body list is read without a check.
Imports System.IO
Imports System.Text

Partial Public NotInheritable Class TableWriter

    ''' <summary>
    ''' Holds the cell texts in order, together with Style and Indent.
    ''' </summary>
    Public NotInheritable Class TableRow
        Inherits List(Of String)

        ''' <summary>
        ''' Style is read only by WriteHtmlRow, so it changes HTML body rows alone.
        ''' </summary>
        Friend Style As RowStyle
        ''' <summary>
        ''' Indent is the number of leading empty fields, spaces or tabs in the text formats, and
        ''' the nesting depth for HTML header and footer rows.
        ''' </summary>
        Friend Indent As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub
    End Class

    ''' <summary>
    ''' Flags that pick a row's HTML layout.
    ''' </summary>
    <Flags>
    Public Enum RowStyle
        ''' <summary>
        ''' HeaderLine centers cells; combined with MergeCells the cells also get colspan 100% and
        ''' middle vertical alignment. MergeCells alone gives colspan 100% with top alignment.
        ''' TypeCasting wraps each cell in strong instead of font.
        ''' </summary>
        HeaderLine = 1
        MergeCells = 2
        TypeCasting = 4
    End Enum

    Public Enum TableFormat
        CSV = 0
        SpaceDelimited = 1
        TabDelimited = 2
        HTML = 3
    End Enum

    ''' <summary>
    ''' UTF-8 without a byte-order mark, so the output begins directly with the first row or tag.
    ''' </summary>
    Private Shared Utf8NoBom As UTF8Encoding = New UTF8Encoding(False)
    ''' <summary>
    ''' A cell containing a comma, a double quote, CR or LF gets quoted.
    ''' </summary>
    Private Shared CsvSpecialChars() As Char = {","c, """"c, ControlChars.Cr, ControlChars.Lf}
#Region " Writes the data to stream "
    ''' <summary>
    ''' Writes the data to stream 
    ''' </summary>
    ''' <param name="format"></param>
    ''' <param name="output"></param>
    ''' <remarks></remarks>
    Public Shared Sub WriteFormat(ByVal format As TableFormat, ByVal output As Stream, ByVal headerRows As List(Of TableRow), ByVal rows As List(Of TableRow), ByVal footerRows As List(Of TableRow))

        Select Case format
            Case TableFormat.CSV
                WriteCsv(output, headerRows, rows, footerRows)
            Case TableFormat.SpaceDelimited
                WriteSpaceDelimited(output, headerRows, rows, footerRows)
            Case TableFormat.TabDelimited
                WriteTabDelimited(output, headerRows, rows, footerRows)
            Case TableFormat.HTML
                WriteHtml(output, headerRows, rows, footerRows)
            ' Any TableFormat value not listed above, e.g. CType(7, TableFormat), ends up here.
            Case Else
                Throw New Helpers.EngineException()
        End Select
    End Sub
#End Region


    Private Shared Function QuoteCsv(ByVal value As String) As String
        ' Embedded quotes are doubled inside the surrounding quotes, e.g. a"b becomes "a""b";
        ' cells without special characters are written as they are.
        If value.IndexOfAny(CsvSpecialChars) >= 0 Then
            Return String.Format("""{0}""", value.Replace("""", """"""))
        Else
            Return value
        End If

    End Function

#Region " Functions that help in outputting data in valid CSV format "
    ''' <summary>
    ''' Writes an entire row in Valid CSV format
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Private Shared Sub WriteCsvRow(ByVal writer As StreamWriter, ByVal row As TableRow)
        ' An empty row writes nothing, not even a line break, so empty rows vanish from CSV
        ' output.
        If row.Count = 0 Then
            Exit Sub
        End If
        If row.Indent > 0 Then
            ' Indent becomes that many leading empty fields, e.g. Indent 2 writes ,, before the
            ' first cell.
            writer.Write(New String(","c, row.Indent))
        End If
        For i As Integer = 0 To row.Count - 1
            writer.Write(QuoteCsv(row(i)))
            If i <> row.Count - 1 Then
                writer.Write(","c)
            End If
        Next
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' Generates csv data
    ''' </summary>
    ''' <param name="output"></param>
    ''' <remarks></remarks>

    Private Shared Sub WriteCsv(ByVal output As System.IO.Stream, ByVal headerRows As List(Of TableRow), ByVal rows As List(Of TableRow), ByVal footerRows As List(Of TableRow))
        ' The final True leaves the caller's stream open; disposing the writer flushes its
        ' 131072-character buffer.
        Using writer As New StreamWriter(output, Utf8NoBom, 131072, True)
            If Not headerRows Is Nothing AndAlso headerRows.Count > 0 Then
                For i As Integer = 0 To headerRows.Count - 1
                    WriteCsvRow(writer, headerRows(i))
                Next
                ' A blank line separates the header block from the body, and another precedes the
                ' footer block.
                writer.WriteLine()
            End If
            Dim j As Integer
            For j = 0 To rows.Count - 1
                WriteCsvRow(writer, rows(j))
            Next
            If footerRows IsNot Nothing AndAlso footerRows.Count > 0 Then
                writer.WriteLine()
                For j = 0 To footerRows.Count - 1
                    WriteCsvRow(writer, footerRows(j))
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Each cell except the last is padded to its column width plus one separating space, and the
    ''' last is left unpadded, so lines carry no trailing spaces. Example: with widths 5 and 3, the
    ''' cells ab and x give ab followed by four spaces, then x.
    ''' </summary>
    Private Shared Sub WriteSpacedRow(ByVal writer As StreamWriter, ByVal widths As List(Of Integer), ByVal row As TableRow)
        Trace.Assert(widths.Count >= row.Count)
        If row.Indent > 0 Then
            writer.Write(New String(" "c, row.Indent))
        End If
        For i As Integer = 0 To row.Count - 1
            Dim padding As Integer = widths(i) - row(i).Length
            If i <> row.Count - 1 Then

                padding += 1
            Else
                padding = 0
            End If
            Dim spaces As String = String.Empty
            If padding > 0 Then
                spaces = New String(" "c, padding)
            End If
            writer.Write(String.Format("{0}{1}", row(i), spaces))
        Next
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' Generates data as Space delimited
    ''' </summary>
    ''' <param name="output"></param>
    ''' <remarks></remarks>

    Private Shared Sub WriteSpaceDelimited(ByVal output As System.IO.Stream, ByVal headerRows As List(Of TableRow), ByVal rows As List(Of TableRow), ByVal footerRows As List(Of TableRow))
        Using writer As New StreamWriter(output, Utf8NoBom, 131072, True)
            If Not headerRows Is Nothing AndAlso headerRows.Count > 0 Then
                For i As Integer = 0 To headerRows.Count - 1
                    ' Header and footer lines are joined with single spaces and take no part in
                    ' the column widths.
                    If headerRows(i).Indent > 0 Then
                        writer.Write(New String(" "c, headerRows(i).Indent))
                    End If
                    writer.WriteLine(String.Join(" ", headerRows(i).ToArray))
                Next
                writer.WriteLine()
            End If
            ' Widths come from body rows only: columnCount is the longest row's length, and each
            ' width is the longest cell in that column.
            Dim columnCount As Integer = 0
            For j As Integer = 0 To rows.Count - 1
                columnCount = Math.Max(columnCount, rows(j).Count)
            Next
            Dim widths As New List(Of Integer)
            For j As Integer = 0 To columnCount - 1
                widths.Add(0)
            Next

            For j As Integer = 0 To rows.Count - 1
                Dim column As Integer
                For column = 0 To rows(j).Count - 1
                    widths(column) = Math.Max(widths(column), rows(j)(column).Length)
                Next
            Next
            For j As Integer = 0 To rows.Count - 1
                WriteSpacedRow(writer, widths, rows(j))
            Next
            If footerRows IsNot Nothing AndAlso footerRows.Count > 0 Then
                writer.WriteLine()
                For i As Integer = 0 To footerRows.Count - 1
                    If footerRows(i).Indent > 0 Then
                        writer.Write(New String(" "c, footerRows(i).Indent))
                    End If
                    writer.WriteLine(String.Join(" ", footerRows(i).ToArray))
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes a data row in Tab delimited format
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Private Shared Sub WriteTabRow(ByVal writer As StreamWriter, ByVal row As TableRow)
        ' Indent adds leading tabs, i.e. empty columns. An empty row still writes a line break,
        ' unlike in the CSV writer.
        If row.Indent > 0 Then
            writer.Write(New String(ControlChars.Tab, row.Indent))
        End If
        For i As Integer = 0 To row.Count - 1
            ' Tabs inside a cell become spaces so they cannot create extra columns; other
            ' characters, line breaks included, pass through unchanged.
            writer.Write(row(i).Replace(ControlChars.Tab, " "c))
            If i <> row.Count - 1 Then
                writer.Write(vbTab)
            End If
        Next
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' Generates Tab Delimited Data
    ''' </summary>
    ''' <param name="output"></param>
    ''' <remarks></remarks>
    Private Shared Sub WriteTabDelimited(ByVal output As System.IO.Stream, ByVal headerRows As List(Of TableRow), ByVal rows As List(Of TableRow), ByVal footerRows As List(Of TableRow))
        Using writer As New StreamWriter(output, Utf8NoBom, 131072, True)
            If Not headerRows Is Nothing AndAlso headerRows.Count > 0 Then
                For i As Integer = 0 To headerRows.Count - 1
                    WriteTabRow(writer, headerRows(i))
                Next
                writer.WriteLine()
            End If
            Dim j As Integer
            For j = 0 To rows.Count - 1
                WriteTabRow(writer, rows(j))
            Next
            If footerRows IsNot Nothing AndAlso footerRows.Count > 0 Then
                writer.WriteLine()
                For j = 0 To footerRows.Count - 1
                    WriteTabRow(writer, footerRows(j))
                Next

            End If
        End Using
    End Sub
#End Region

#Region " HTML Output Functions "
    Private Shared Function EncodeHtml(ByVal text As String) As String
        ' HttpUtility.HtmlEncode escapes characters such as <, > and &, so cell text cannot form
        ' markup.
        Return System.Web.HttpUtility.HtmlEncode(text)
    End Function

    ''' <summary>
    ''' Walks a flat list using Indent as depth. index is ByRef, so rows consumed by a nested call
    ''' are skipped by the caller. A row at the current depth becomes one &lt;tr&gt; line with its
    ''' cells separated by spaces. A deeper row opens one &lt;tr&gt; line per extra level and
    ''' recurses, and a shallower row returns control to the caller. Example at depth 0 with indents
    ''' 0, 2, 2, 0: the first row is written and two &lt;tr&gt; lines open. The recursion then
    ''' writes rows two and three, two &lt;/tr&gt; lines close, and the last row is written.
    ''' </summary>
    Private Shared Sub WriteHtmlRows(ByVal writer As StreamWriter, ByVal rows As List(Of TableRow), ByRef index As Integer, ByVal indent As Integer)
        While index < rows.Count


            If rows(index).Indent < indent Then
                Exit While
            End If
            If rows(index).Indent = indent Then

                writer.Write("<tr>")
                For i As Integer = 0 To rows(index).Count - 1
                    writer.Write(EncodeHtml(rows(index)(i)))
                    If i < rows(index).Count - 1 Then
                        writer.Write(" ")
                    End If
                Next
                index += 1
                writer.WriteLine("</tr>")
            ElseIf rows(index).Indent > indent Then
                Dim nestedIndent As Integer = rows(index).Indent
                For k As Integer = 0 To nestedIndent - indent - 1
                    writer.WriteLine("<tr>")

                Next
                ' The recursive call starts at the deeper row's own indent, so it writes that row
                ' at once and index always advances.
                WriteHtmlRows(writer, rows, index, rows(index).Indent)
                For k As Integer = 0 To nestedIndent - indent - 1
                    writer.WriteLine("</tr>")
                Next
            End If
        End While
    End Sub

    ''' <summary>
    ''' writes the any table in the HTML format
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="rows"></param>
    ''' <remarks></remarks>
    Private Shared Sub WriteHtmlSection(ByVal writer As StreamWriter, ByVal rows As List(Of TableRow))
        ' Nothing is written for a missing or empty list. The walk starts at the first row's
        ' indent and ends at the first row indented less than that, so rows from there on are not
        ' written.
        If rows Is Nothing OrElse rows.Count = 0 Then
            Return
        End If
        writer.WriteLine("<tr>")
        Dim indent As Integer = rows(0).Indent
        Dim index As Integer = 0
        WriteHtmlRows(writer, rows, index, indent)
        writer.WriteLine("</tr>")
    End Sub


    Private Shared Sub WriteHtmlRow(ByVal writer As StreamWriter, ByVal row As TableRow)

        Dim isHeader As Boolean = (row.Style And RowStyle.HeaderLine) = RowStyle.HeaderLine
        Dim isMerged As Boolean = (row.Style And RowStyle.MergeCells) = RowStyle.MergeCells
        Dim attributes As String
        If isHeader And isMerged Then

            attributes = " colspan=""100%"" valign=""middle"" align=""center"""
        ElseIf isHeader Then

            attributes = " align=""center"""
        ElseIf isMerged Then

            attributes = " colspan=""100%"" valign=""top"""
        Else
            attributes = String.Empty
        End If

        writer.Write("<tr>")
        Dim tagName As String
        If (row.Style And RowStyle.TypeCasting) = RowStyle.TypeCasting Then
            tagName = "strong"
        Else
            tagName = "font"
        End If
        For i As Integer = 0 To row.Count - 1
            ' Placeholders 0 and 2 are the tag name and 3 the attributes; e.g. a HeaderLine cell
            ' a<b gives <td align="center"><font>a&lt;b</font></td>.
            writer.Write(String.Format("<td{3}><{0}>{1}</{2}></td>", tagName, EncodeHtml(row(i)), tagName, attributes))

        Next
        writer.WriteLine("</tr>")
    End Sub

    ''' <summary>
    ''' Generates HTML Output
    ''' </summary>
    ''' <param name="output"></param>
    ''' <remarks></remarks>

    Private Shared Sub WriteHtml(ByVal output As System.IO.Stream, ByVal headerRows As List(Of TableRow), ByVal rows As List(Of TableRow), ByVal footerRows As List(Of TableRow))
        ' The header section goes before <tbody> and the footer after it, both through the
        ' indent-nesting writer, while body rows go through WriteHtmlRow, which uses Style.
        Using writer As New StreamWriter(output, Utf8NoBom, 131072, True)
            writer.WriteLine("<html>")
            writer.WriteLine("<head>")
            writer.WriteLine("<meta http-equiv=""content-type"" ")
            writer.WriteLine("content=""text/html; charset=UTF-8"">")
            writer.WriteLine("<title>Sheet 1</title>")
            writer.WriteLine("</head>")
            writer.WriteLine("<body link=""#0000ff"" vlink=""#800080"" dir=""ltr"">")
            writer.WriteLine("<table border=""0"" cellpadding=""0"" ")
            writer.WriteLine("cellspacing=""0"" width=""100%"">")
            WriteHtmlSection(writer, headerRows)
            writer.WriteLine("<tbody>")
            Dim j As Integer
            For j = 0 To rows.Count - 1
                WriteHtmlRow(writer, rows(j))
            Next
            writer.WriteLine("</tbody>")
            WriteHtmlSection(writer, footerRows)
            writer.WriteLine("</table>")
            writer.WriteLine("</body></html>")
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' WriteFormat leaves the MemoryStream open and flushed, so it can be read here. GetBuffer
    ''' returns the whole internal array, which can be longer than the data, so only Length bytes
    ''' are decoded. No byte-order mark was written, so none appears at the start of the string.
    ''' </summary>
    Public Shared Function ToFormattedString(ByVal format As TableFormat, ByVal headerRows As List(Of TableRow), ByVal rows As List(Of TableRow), ByVal footerRows As List(Of TableRow)) As String
        Using buffer As New MemoryStream()
            WriteFormat(format, buffer, headerRows, rows, footerRows)
            Return System.Text.Encoding.UTF8.GetString(buffer.GetBuffer(), 0, CInt(buffer.Length))

        End Using
    End Function
End Class
