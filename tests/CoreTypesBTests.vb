Imports System.Text.RegularExpressions

Public Class CoreTypesBTests

    ' Index 2 of the export ribbon's selection list turns a file mask into anchored, case-blind
    ' patterns: ? stands for exactly one character.
    <Fact>
    Public Sub FileFilterMaskMatchesWholeNameOnly()
        Dim filter As New FileFilter(0, 0, 2, "b?d_jpg", 0, Long.MaxValue, 0, False)
        Assert.Single(filter.Patterns)
        Assert.Matches(filter.Patterns(0), "BAD_JPG")
        Assert.DoesNotMatch(filter.Patterns(0), "bad_jpgx")
        Assert.DoesNotMatch(filter.Patterns(0), "bd_jpg")
        Assert.DoesNotMatch(filter.Patterns(0), "xbad_jpg")
        ' A plus sign, as in c++.txt, is a literal character of the name, not a repeat.
        Assert.DoesNotMatch(New FileFilter(0, 0, 2, "a+b", 0, Long.MaxValue, 0, False).Patterns(0), "AAB")
    End Sub

    ' A boot-sector item saved to the session stream reads back with its data start, cluster
    ' size and text.
    <Fact>
    Public Sub KernelItemReadsBackWhatItWrote()
        Dim item As New LengthPrefixedText("abc")
        item.BaseOffset = 4096
        item.SetBytesPerSector(512)
        item.SetSectorsPerCluster(8)
        BinaryIo.Output = New MemoryStream()
        item.Serialize()
        BinaryIo.Output.Position = 0
        Dim copy As New LengthPrefixedText()
        copy.Deserialize()
        Assert.Equal("[abc]", copy.GetName())
        Assert.Equal(4096L, copy.BaseOffset)
        Assert.Equal(4096L, copy.GetClusterSize())
        Assert.Equal(BinaryIo.Output.Length, BinaryIo.Output.Position)
    End Sub
End Class

Public Class TableWriterTests

    Private Shared Function Row(indent As Integer, ParamArray cells As String()) As TableWriter.TableRow
        Dim result As New TableWriter.TableRow()
        result.AddRange(cells)
        result.Indent = indent
        Return result
    End Function

    ' Cells with a comma or quote are quoted with inner quotes doubled, indented rows get leading
    ' empty cells, empty rows write nothing, and a blank line follows the header rows.
    <Fact>
    Public Sub CsvQuotesIndentsAndSeparatesHeader()
        Dim text = TableWriter.ToFormattedString(TableWriter.TableFormat.CSV,
            New List(Of TableWriter.TableRow) From {Row(0, "Name", "Size")},
            New List(Of TableWriter.TableRow) From {Row(0, "a""b,c", "1"), Row(0), Row(1, "x")},
            Nothing)
        Assert.Equal("Name,Size" & vbLf & vbLf & """a""""b,c"",1" & vbLf & ",x" & vbLf, text.Replace(vbCrLf, vbLf))
        ' A line break inside a cell is quoted too, so it does not end the record.
        Assert.Equal("""a" & vbLf & "b""" & Environment.NewLine, TableWriter.ToFormattedString(TableWriter.TableFormat.CSV, Nothing,
            New List(Of TableWriter.TableRow) From {Row(0, "a" & vbLf & "b")}, Nothing))
    End Sub

    ' Body rows are table rows of cells, and a nested header row closes as many rows as it opens.
    <Fact>
    Public Sub HtmlWritesBodyCellsAndBalancesNestedRows()
        Dim text = TableWriter.ToFormattedString(TableWriter.TableFormat.HTML,
            New List(Of TableWriter.TableRow) From {Row(0, "Head"), Row(1, "Sub")},
            New List(Of TableWriter.TableRow) From {Row(0, "a", "b")}, Nothing)
        Assert.Contains("<tr><td><font>a</font></td><td><font>b</font></td></tr>", text)
        Assert.Equal(Regex.Matches(text, "<tr>").Count, Regex.Matches(text, "</tr>").Count)
    End Sub

    ' Data columns are padded to the widest cell plus one space; the last cell is not padded.
    <Fact>
    Public Sub SpaceDelimitedAlignsColumns()
        Dim text = TableWriter.ToFormattedString(TableWriter.TableFormat.SpaceDelimited, Nothing,
            New List(Of TableWriter.TableRow) From {Row(0, "ab", "1"), Row(0, "abcde", "22")},
            Nothing)
        Assert.Equal("ab    1" & vbLf & "abcde 22" & vbLf, text.Replace(vbCrLf, vbLf))
    End Sub
End Class

Public Class TimeConversionTests

    ' XFS keeps seconds and nanoseconds big-endian; read as a little-endian word they come back as
    ' local time from 1970.
    <Fact>
    Public Sub ConvertToTicksReadsBigEndianSecondsAndNanoseconds()
        Dim word As ULong = BitConverter.ToUInt64(New Byte() {0, 0, 0, 60, 0, 0, 3, 232}, 0)
        Dim expected As Date = New DateTime(1970, 1, 1).Add(DateTimeOffset.Now.Offset).AddSeconds(60).AddTicks(10)
        Assert.Equal(expected.Ticks, TimeConversion.ConvertToTicks(word))
    End Sub
End Class
