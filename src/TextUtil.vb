' Assembles text from sequences and values: joined lists, indexed names, invariant-culture
' formatting, indentation and whitespace checks. Every join overload that takes an untyped
' IEnumerable passes through AppendJoined, which quotes each non-null item with invariant
' formatting, substitutes a placeholder for null items, and can sort the quoted parts ordinally
' before writing them. JoinFormatted is a separate generic path that takes a Formatter delegate
' and falls back to QuoteValue.
Imports System.Text
Imports System.Globalization

Friend Module TextUtil

#Region "Helpers"

    ''' <summary>
    ''' A Nothing sequence yields an empty string, a Nothing formatter becomes QuoteValue and a
    ''' Nothing separator becomes a comma. Example: {1, 2} with defaults gives "1","2" with the
    ''' quotes included.
    ''' </summary>
    Friend Function JoinFormatted(Of T)(items As IEnumerable(Of T), formatter As Formatter(Of T), separator As String) As String
        If items Is Nothing Then
            Return String.Empty
        End If
        If formatter Is Nothing Then
            formatter = New Formatter(Of T)(AddressOf QuoteValue(Of T))
        End If
        If separator Is Nothing Then
            separator = ","
        End If
        Dim builder As New StringBuilder()
        Dim first As Boolean = True
        For Each item As T In items
            ' The first flag places separators only between items, so one item gives no separator
            ' and an empty sequence gives "".
            If first Then first = False Else builder.Append(separator)
            builder.Append(formatter.Invoke(item))
        Next
        Return builder.ToString()
    End Function

    Friend Function FormatIndexed(name As String, index As Integer) As String
        ' The capacity covers the name, ten digits and two brackets; ("arr", 5) gives arr[5], and
        ' a Nothing name throws when .Length is read.
        Dim builder As New StringBuilder(name.Length + 10 + 2)
        Return builder.Append(name).Append("[").Append(index).Append("]").ToString()
    End Function

    Friend Function FormatInvariant(format As String, args() As Object) As String
        Return String.Format(CultureInfo.InvariantCulture, format, args)
    End Function

    Friend Function AppendFormatInvariant(builder As System.Text.StringBuilder, format As String, args() As Object) As System.Text.StringBuilder
        builder.AppendFormat(CultureInfo.InvariantCulture, format, args)
        Return builder
    End Function

    ''' <summary>
    ''' The newline comes first, then four spaces per level; a level of zero or below adds only the
    ''' newline.
    ''' </summary>
    Friend Function AppendIndent(builder As System.Text.StringBuilder, level As Integer) As System.Text.StringBuilder
        builder.AppendLine()
        For i As Integer = 0 To level - 1
            builder.Append("    ")
        Next
        Return builder
    End Function

    ''' <summary>
    ''' Wraps the invariant-formatted value in double quotes; a Nothing value formats as empty,
    ''' giving "".
    ''' </summary>
    Private Function QuoteValue(Of T)(value As T) As String
        Return String.Format(CultureInfo.InvariantCulture, """{0}""", New Object() {value})
    End Function

    <System.Runtime.TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Friend Function IsWhiteOnly(text As String) As Boolean
        Return IsWhiteOnly(text, 0)
    End Function

    ''' <summary>
    ''' A startIndex at or past the end skips the loop and returns True, while a negative one throws
    ''' when Chars is read.
    ''' </summary>
    Friend Function IsWhiteOnly(text As String, startIndex As Integer) As Boolean
        If text IsNot Nothing Then
            For i As Integer = startIndex To text.Length - 1
                If Not Char.IsWhiteSpace(text.Chars(i)) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' endIndex is exclusive and clamped to the length, so ("ab  ", 2, 10) checks positions 2 and 3
    ''' and returns True.
    ''' </summary>
    Friend Function IsWhiteOnly(text As String, startIndex As Integer, endIndex As Integer) As Boolean
        If text IsNot Nothing Then
            endIndex = Math.Min(text.Length, endIndex)
            For i As Integer = startIndex To endIndex - 1
                If Not Char.IsWhiteSpace(text.Chars(i)) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Items are quoted and comma-joined inside braces, so {a, b} gives {"a","b"} and a Nothing
    ''' input gives {}.
    ''' </summary>
    Friend Function ToBraced(input As System.Collections.IEnumerable) As String
        Dim builder As New StringBuilder()
        builder.Append("{")
        Join(builder, input)
        builder.Append("}")
        Return builder.ToString()
    End Function

    Friend Function Join(input As System.Collections.IEnumerable) As String
        Return JoinWith(input, ",", String.Empty)
    End Function

    Friend Sub Join(builder As System.Text.StringBuilder, input As System.Collections.IEnumerable)
        AppendJoined(builder, input, ",", String.Empty, False)
    End Sub

    Friend Function JoinSorted(input As System.Collections.IEnumerable) As String
        Return JoinSortedWith(input, ",", String.Empty)
    End Function

    Friend Sub JoinSorted(builder As System.Text.StringBuilder, input As System.Collections.IEnumerable)
        AppendJoined(builder, input, ",", String.Empty, True)
    End Sub

    Friend Function JoinWith(input As System.Collections.IEnumerable, separator As String, nullListItemPlaceholder As String) As String
        Dim builder As New StringBuilder()
        JoinWith(builder, input, separator, nullListItemPlaceholder)
        Return builder.ToString()
    End Function

    Friend Sub JoinWith(builder As System.Text.StringBuilder, input As System.Collections.IEnumerable, separator As String)
        AppendJoined(builder, input, separator, String.Empty, False)
    End Sub

    <System.Runtime.TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Friend Sub JoinWith(builder As System.Text.StringBuilder, input As System.Collections.IEnumerable, separator As String, nullListItemPlaceholder As String)
        AppendJoined(builder, input, separator, nullListItemPlaceholder, False)
    End Sub

    ''' <summary>
    ''' Parts are collected before anything is written so they can be sorted first, and a Nothing
    ''' input leaves the builder untouched. Null items take the placeholder without quotes, and
    ''' since every other part begins with a quote, ordinal sorting puts empty placeholders first.
    ''' Example: {"b", Nothing, "a"} sorted gives ,"a","b".
    ''' </summary>
    Private Sub AppendJoined(builder As System.Text.StringBuilder, input As System.Collections.IEnumerable, separator As String, nullListItemPlaceholder As String, sorted As Boolean)
        If input IsNot Nothing Then
            Dim first As Boolean = True
            Dim parts As New List(Of String)()
            For Each item As Object In input
                Dim part As String
                If item Is Nothing Then
                    part = nullListItemPlaceholder
                Else
                    part = FormatInvariant("""{0}""", New Object() {item})
                End If
                parts.Add(part)
            Next
            If sorted Then
                parts.Sort(StringComparer.Ordinal)
            End If
            For Each s As String In parts
                If Not first Then
                    builder.Append(separator)
                End If
                builder.Append(s)
                first = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sorted counterpart of JoinWith, returning a new string.
    ''' </summary>
    Friend Function JoinSortedWith(input As System.Collections.IEnumerable, separator As String, nullListItemPlaceholder As String) As String
        Dim builder As New StringBuilder()
        AppendJoined(builder, input, separator, nullListItemPlaceholder, True)
        Return builder.ToString()
    End Function

    Friend Sub JoinSortedWith(builder As System.Text.StringBuilder, input As System.Collections.IEnumerable, separator As String)
        AppendJoined(builder, input, separator, String.Empty, True)
    End Sub

    ''' <summary>
    ''' Used by JoinFormatted to turn one item into its text.
    ''' </summary>
    Friend Delegate Function Formatter(Of T0)(value As T0) As String
#End Region

End Module
