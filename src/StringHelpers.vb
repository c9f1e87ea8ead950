Imports System.Globalization
Imports System.Runtime
Imports System.Text

Friend NotInheritable Class StringHelpers
    ''' <summary>
    ''' Nothing items gives an empty string. A Nothing formatter falls back to invariant formatting,
    ''' and a Nothing separator to the same default as JoinCommaSeparated.
    ''' </summary>
    Friend Shared Function JoinItems(Of T)(items As IEnumerable(Of T), formatter As ItemFormatter(Of T), separator As String) As String
        If items Is Nothing Then
            Return String.Empty
        End If
        If formatter Is Nothing Then
            ' The default formatter wraps FormatItem, so items get the same invariant composite
            ' formatting that AppendItems applies to non-Nothing elements.
            formatter = New ItemFormatter(Of T)(AddressOf FormatItem(Of T))
        End If
        If separator Is Nothing Then
            separator = StringResolver.Lookup(-2108081314)
        End If
        Dim builder As New StringBuilder()
        ' The separator goes only between items, so one item gives no separator and no items give
        ' "".
        Dim first As Boolean = True
        ' Items are enumerated once, in order. The formatter runs per item as it streams, so a
        ' lazy sequence is not buffered here, unlike in AppendItems.
        For Each item As T In items
            If first Then
                first = False
            Else
                builder.Append(separator)
            End If
            builder.Append(formatter.Invoke(item))
        Next
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' name must not be Nothing, because its Length is read to size the builder.
    ''' </summary>
    Friend Shared Function WithIndex(name As String, index As Integer) As String
        ' The capacity allows 10 index digits plus the two brackets and is only a hint; for
        ' example "disk",3 gives "disk[3]".
        Dim builder As New StringBuilder(name.Length + 10 + 2)
        Return builder.Append(name).Append("["c).Append(index).Append("]"c).ToString()
    End Function
    ''' <summary>
    ''' Using the invariant culture keeps output stable across thread cultures; for example, 1.5
    ''' stays "1.5" rather than "1,5".
    ''' </summary>
    Friend Shared Function FormatInvariant(format As String, args As Object()) As String
        Return String.Format(CultureInfo.InvariantCulture, format, args)
    End Function
    ''' <summary>
    ''' The caller's builder is returned so calls can be chained.
    ''' </summary>
    Friend Shared Function AppendFormatInvariant(builder As StringBuilder, format As String, args As Object()) As StringBuilder
        builder.AppendFormat(CultureInfo.InvariantCulture, format, args)
        Return builder
    End Function
    ''' <summary>
    ''' The line break comes first, and then indent copies of the looked-up unit follow. For
    ''' example, indent 2 gives a newline plus two units, while zero or a negative indent gives only
    ''' the newline.
    ''' </summary>
    Friend Shared Function AppendIndentedLine(builder As StringBuilder, indent As Integer) As StringBuilder
        builder.AppendLine()
        For i As Integer = 0 To indent - 1
            builder.Append(StringResolver.Lookup(-2108060477))
        Next
        Return builder
    End Function
    ''' <summary>
    ''' The item is boxed into a one-element array and formatted through the looked-up composite
    ''' format with the invariant culture.
    ''' </summary>
    Private Shared Function FormatItem(Of T)(item As T) As String
        Return String.Format(CultureInfo.InvariantCulture, StringResolver.Lookup(-2108083500), New Object() {item})
    End Function
    <TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Friend Shared Function IsWhiteSpaceOnly(value As String) As Boolean
        ' Checking starts at index 0, so both Nothing and "" count as whitespace-only.
        Return IsWhiteSpaceOnly(value, 0)
    End Function
    ''' <summary>
    ''' A startIndex at or past the end returns True. A negative startIndex throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Friend Shared Function IsWhiteSpaceOnly(value As String, startIndex As Integer) As Boolean
        If value IsNot Nothing Then
            For i As Integer = startIndex To value.Length - 1
                If Not Char.IsWhiteSpace(value(i)) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function
    ''' <summary>
    ''' As with the two-argument overload, a negative startIndex throws, and a Nothing value returns
    ''' True.
    ''' </summary>
    Friend Shared Function IsWhiteSpaceOnly(value As String, startIndex As Integer, endIndex As Integer) As Boolean
        If value IsNot Nothing Then
            ' endIndex is clamped to the length, so an oversized end is allowed. An end at or
            ' before startIndex returns True.
            endIndex = Math.Min(value.Length, endIndex)
            For i As Integer = startIndex To endIndex - 1
                If Not Char.IsWhiteSpace(value(i)) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function
    ''' <summary>
    ''' The braces are always written, so Nothing or empty items give "{}".
    ''' </summary>
    Friend Shared Function ToBraceString(items As IEnumerable) As String
        Dim builder As New StringBuilder()
        builder.Append("{"c)
        AppendCommaSeparated(builder, items)
        builder.Append("}"c)
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' Passing String.Empty as nullText means Nothing elements leave empty slots between
    ''' separators. For example, 1, Nothing, 2 gives "1", separator, separator, "2".
    ''' </summary>
    Friend Shared Function JoinCommaSeparated(items As IEnumerable) As String
        Return JoinWith(items, StringResolver.Lookup(-2108081314), String.Empty)
    End Function
    ''' <summary>
    ''' This appends to an existing builder in enumeration order, without braces.
    ''' </summary>
    Friend Shared Sub AppendCommaSeparated(builder As StringBuilder, items As IEnumerable)
        AppendItems(builder, items, StringResolver.Lookup(-2108081314), String.Empty, False)
    End Sub
    ''' <summary>
    ''' Texts are sorted ordinally after formatting, with Nothing elements becoming "" and therefore
    ''' sorting first.
    ''' </summary>
    Friend Shared Function JoinCommaSorted(items As IEnumerable) As String
        Return JoinSorted(items, StringResolver.Lookup(-2108081314), String.Empty)
    End Function
    Friend Shared Sub AppendCommaSorted(builder As StringBuilder, items As IEnumerable)
        AppendItems(builder, items, StringResolver.Lookup(-2108081314), String.Empty, True)
    End Sub
    ''' <summary>
    ''' This routes through AppendWithPrefix to the unsorted AppendItems path.
    ''' </summary>
    Friend Shared Function JoinWith(items As IEnumerable, separator As String, nullText As String) As String
        Dim builder As New StringBuilder()
        AppendWithPrefix(builder, items, separator, nullText)
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' This is the same as AppendWithPrefix with nullText fixed to String.Empty.
    ''' </summary>
    Friend Shared Sub AppendWith(builder As StringBuilder, items As IEnumerable, separator As String)
        AppendItems(builder, items, separator, String.Empty, False)
    End Sub
    <TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Friend Shared Sub AppendWithPrefix(builder As StringBuilder, items As IEnumerable, separator As String, nullText As String)
        AppendItems(builder, items, separator, nullText, False)
    End Sub
    ''' <summary>
    ''' Nothing items appends nothing, and Nothing elements become nullText. All texts are collected
    ''' first, so sorting applies to the formatted text in ordinal order ("10" before "9").
    ''' </summary>
    Private Shared Sub AppendItems(builder As StringBuilder, items As IEnumerable, separator As String, nullText As String, sort As Boolean)
        If items IsNot Nothing Then
            Dim first As Boolean = True
            ' Every text is buffered before anything is appended, so sorting can see the whole
            ' list. A sequence that throws midway therefore leaves the builder untouched.
            Dim texts As New List(Of String)()
            For Each item As Object In items
                Dim text As String
                If item Is Nothing Then
                    text = nullText
                Else
                    text = FormatInvariant(StringResolver.Lookup(-2108083500), New Object() {item})
                End If
                texts.Add(text)
            Next
            ' Sorting compares the already-formatted strings, so numeric order is not kept. Equal
            ' texts are indistinguishable, so tie order does not matter.
            If sort Then
                texts.Sort(StringComparer.Ordinal)
            End If
            For Each text As String In texts
                ' The separator is written before every text except the first, so an empty list
                ' appends nothing and a single item appends no separator.
                If Not first Then
                    builder.Append(separator)
                End If
                builder.Append(text)
                first = False
            Next
        End If
    End Sub
    ''' <summary>
    ''' This is the sorted counterpart of JoinWith, and it has the same handling of nullText.
    ''' </summary>
    Friend Shared Function JoinSorted(items As IEnumerable, separator As String, nullText As String) As String
        Dim builder As New StringBuilder()
        AppendItems(builder, items, separator, nullText, True)
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' Nothing elements become String.Empty and therefore sort to the front.
    ''' </summary>
    Friend Shared Sub AppendSorted(builder As StringBuilder, items As IEnumerable, separator As String)
        AppendItems(builder, items, separator, String.Empty, True)
    End Sub
    ''' <summary>
    ''' This delegate lets JoinItems accept per-item text conversion. A Nothing formatter is
    ''' replaced with FormatItem.
    ''' </summary>
    Friend Delegate Function ItemFormatter(Of T0)(item As T0) As String
End Class
