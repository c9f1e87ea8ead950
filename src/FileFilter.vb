' Turns integer selections and a name pattern into a read-only filter whose fields are set only in
' the constructor. The pattern is prepared once by kind: an exact name is kept upper-cased in
' UpperPattern, while a selection of wildcard masks or an advanced expression becomes
' case-insensitive regular expressions in Patterns. A pattern error therefore surfaces when the
' filter is built.
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class FileFilter
    Friend ReadOnly Source As SourceKind
    Friend ReadOnly Target As TargetKind
    Friend ReadOnly UpperPattern As String = Nothing
    Friend ReadOnly Patterns As List(Of Regex) = Nothing
    Friend ReadOnly MinSize As Long
    Friend ReadOnly MaxSize As Long
    Friend ReadOnly Output As OutputKind
    Friend ReadOnly Invert As Boolean

    ''' <summary>
    ''' CType does not check that each integer is a defined member, so a value outside an enum's
    ''' range is stored as that number.
    ''' </summary>
    Public Sub New(ByVal sourceValue As Integer,
                   ByVal targetValue As Integer,
                   ByVal kindValue As Integer,
                   ByVal pattern As String,
                   ByVal minimum As Long,
                   ByVal maximum As Long,
                   ByVal outputValue As Integer,
                   ByVal invertValue As Boolean)
        Source = CType(sourceValue, SourceKind)
        Target = CType(targetValue, TargetKind)

        Dim kind = CType(kindValue, PatternKind)
        ' A blank or whitespace-only pattern is allowed only with Flag; every other kind throws
        ' here. With Flag, no case below matches, so UpperPattern and Patterns both stay Nothing.
        If String.IsNullOrWhiteSpace(pattern) Then
            pattern = Nothing
            If kind <> PatternKind.Flag Then Throw New Exception(StringResolver.Lookup(-2108078522))
        End If
        Select Case kind
            Case PatternKind.Exact
                UpperPattern = pattern.ToUpperInvariant()

            Case PatternKind.RegExSelection
                Patterns = New List(Of Regex)
                ' Each piece between separators is one mask; pieces that are empty after trimming
                ' are skipped, so a pattern made only of separators leaves Patterns as an empty
                ' list.
                Dim parts = Split(pattern, StringResolver.Lookup(-2108083508))
                For index = 0 To parts.Length - 1
                    parts(index) = parts(index).Trim()
                    If parts(index) = String.Empty Then Continue For
                    Dim mask = parts(index).ToUpperInvariant()
                    If mask = StringResolver.Lookup(-2108078554) Then
                        mask = StringResolver.Lookup(-2108084139)
                    End If
                    ' Builds an expression from the mask: "?" matches exactly one character, each
                    ' listed regex metacharacter is prefixed with a resolved string, and other
                    ' characters pass through. The ^ and $ anchors make a mask match a whole name
                    ' only, so "A?" matches "ab" but not "abc".
                    Dim builder As New StringBuilder(mask.Length + 10)
                    builder.Append("^"c)
                    For position = 0 To mask.Length - 1
                        Select Case mask(position)
                            Case "*"c
                                builder.Append(StringResolver.Lookup(-2108070104))
                            Case "?"c
                                builder.Append("."c)
                            Case "$"c, "("c, ")"c, "+"c, "."c, "/"c, "["c,
                                "\"c, "]"c, "^"c, "{"c, "|"c, "}"c
                                builder.Append(StringResolver.Lookup(-2108087135) & mask(position))
                            Case Else
                                builder.Append(mask(position))
                        End Select
                    Next
                    builder.Append("$"c)
                    Patterns.Add(New Regex(builder.ToString(), RegexOptions.IgnoreCase))
                Next

            ' The pattern is used unchanged; any exception from the Regex constructor, such as a
            ' syntax error, is replaced by a plain Exception with a resolved message.
            Case PatternKind.AdvancedRegEx
                Try
                    Patterns = New List(Of Regex) From {New Regex(pattern, RegexOptions.IgnoreCase)}
                Catch
                    Throw New Exception(StringResolver.Lookup(-2108078552))
                End Try
        End Select

        MinSize = minimum
        MaxSize = maximum
        Output = CType(outputValue, OutputKind)
        Invert = invertValue
    End Sub

    ' The values are the indexes of the export ribbon's filter combo boxes.
    Friend Enum SourceKind
        Positive = 0
        Negative = 1
    End Enum

    Friend Enum TargetKind
        Root = 0
        Selected = 1
    End Enum

    Friend Enum PatternKind
        Flag = 0
        Exact = 1
        RegExSelection = 2
        AdvancedRegEx = 3
    End Enum

    Friend Enum OutputKind
        All = 0
        First = 1
        Last = 2
    End Enum
End Class
