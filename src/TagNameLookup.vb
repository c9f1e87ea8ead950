' Three stateless helpers for tagged fields: CleanText makes a text value printable, GetTypeSize
' maps a field type to a size of 1, 2, 4 or 8, and GetTagName maps a numeric tag to a display name
' fetched from StringResolver. None keeps state, so they can be called in any order. An unknown
' tag or field type falls back to an empty string or 0 rather than throwing.
Imports System.Text

Partial Friend NotInheritable Class TagNameLookup
    ''' <summary>
    ''' Each control character becomes "." except at the last position, where it is dropped; the
    ''' result is then trimmed of surrounding white space. For example "A" + Cr + Lf + "B" + Nul
    ''' gives "A..B", and "  X" + Nul gives "X". Passing Nothing throws NullReferenceException at
    ''' text.Length.
    ''' </summary>
    Friend Shared Function CleanText(ByVal text As String) As String
        Dim builder As New StringBuilder(text.Length)
        For index = 0 To text.Length - 1
            ' The comparison is by code value, so only U+0000 to U+001F are affected; U+007F and
            ' other non-printing characters above the space pass through unchanged.
            If text(index) < " "c Then
                ' Only the final character is dropped, so a string ending in two control
                ' characters keeps one dot: "A" + Nul + Nul gives "A.".
                If index <> text.Length - 1 Then
                    builder.Append("."c)
                End If

                Continue For
            End If

            builder.Append(text(index))
        Next
        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' The result depends only on the kind, and several kinds share a value (Byte, Ascii and
    ''' Undefined all give 1; Long and Ifd both give 4), so the size alone cannot identify the kind.
    ''' </summary>
    Friend Shared Function GetTypeSize(ByVal fieldKind As FieldType) As Integer
        Dim kind As FieldType = fieldKind
        Select Case kind
            Case FieldType.Byte
                Return 1
            Case FieldType.Ascii
                Return 1
            Case FieldType.Long
                Return 4
            Case FieldType.Rational
                Return 8
            Case FieldType.Short
                Return 2
            Case FieldType.Undefined
                Return 1
            Case FieldType.Ifd
                Return 4
            ' Any kind not listed, including a number not defined in FieldType, gets 0 here
            ' instead of an exception.
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Maps a tag number to a display name through one Select Case. Cases match by value, so their
    ''' order does not matter (33432 comes before 33425, 34665 after 34866). The text itself comes
    ''' from StringResolver.Lookup.
    ''' </summary>
    Friend Shared Function GetTagName(ByVal tag As Integer) As String
        Dim id As Integer = tag
        Select Case id
            Case 254
                Return StringResolver.Lookup(-2108115613)
            Case 256
                Return StringResolver.Lookup(-2108115590)
            Case 257
                Return StringResolver.Lookup(-2108115628)
            Case 258
                Return StringResolver.Lookup(-2108115673)
            Case 259
                Return StringResolver.Lookup(-2108115651)
            Case 262
                Return StringResolver.Lookup(-2108115697)
            Case 263
                Return StringResolver.Lookup(-2108115480)
            Case 264
                Return StringResolver.Lookup(-2108115461)
            Case 265
                Return StringResolver.Lookup(-2108115500)
            Case 266
                Return StringResolver.Lookup(-2108115546)
            Case 270
                Return StringResolver.Lookup(-2108115530)
            Case 271
                Return StringResolver.Lookup(-2108115570)
            Case 272
                Return StringResolver.Lookup(-2108115872)
            Case 273
                Return StringResolver.Lookup(-2108115853)
            Case 274
                Return StringResolver.Lookup(-2108115889)
            Case 277
                Return StringResolver.Lookup(-2108115879)
            Case 278
                Return StringResolver.Lookup(-2108115919)
            Case 279
                Return StringResolver.Lookup(-2108115954)
            Case 280
                Return StringResolver.Lookup(-2108115738)
            Case 281
                Return StringResolver.Lookup(-2108115715)
            Case 282
                Return StringResolver.Lookup(-2108115756)
            Case 283
                Return StringResolver.Lookup(-2108115801)
            Case 284
                Return StringResolver.Lookup(-2108115790)
            Case 288
                Return StringResolver.Lookup(-2108115819)
            Case 289
                Return StringResolver.Lookup(-2108115104)
            Case 290
                Return StringResolver.Lookup(-2108115073)
            Case 291
                Return StringResolver.Lookup(-2108115120)
            Case 296
                Return StringResolver.Lookup(-2108115158)
            Case 305
                Return StringResolver.Lookup(-2108115200)
            Case 306
                Return StringResolver.Lookup(-2108115177)
            Case 315
                Return StringResolver.Lookup(-2108114955)
            Case 318
                Return StringResolver.Lookup(-2108114950)
            Case 319
                Return StringResolver.Lookup(-2108114997)
            Case 330
                Return StringResolver.Lookup(-2108115032)
            Case 513
                Return StringResolver.Lookup(-2108115059)
            Case 514
                Return StringResolver.Lookup(-2108115041)
            Case 529
                Return StringResolver.Lookup(-2108115345)
            Case 531
                Return StringResolver.Lookup(-2108115392)
            Case 532
                Return StringResolver.Lookup(-2108115368)
            Case 700
                Return StringResolver.Lookup(-2108115396)
            Case 33421
                Return StringResolver.Lookup(-2108115441)
            Case 33422
                Return StringResolver.Lookup(-2108115231)
            Case 33432
                Return StringResolver.Lookup(-2108115214)
            ' These tags, and 41984 below, return String.Empty exactly as an unlisted tag does, so
            ' a caller cannot tell a listed tag without a name from an unknown one.
            Case 33425
                Return String.Empty
            Case 33437
                Return String.Empty
            Case 34850
                Return String.Empty
            Case 34855
                Return String.Empty
            Case 34864
                Return String.Empty
            Case 34866
                Return String.Empty
            Case 34665
                Return StringResolver.Lookup(-2108115262)
            Case 34853
                Return StringResolver.Lookup(-2108115236)
            Case 36867
                Return StringResolver.Lookup(-2108115294)
            Case 36868
                Return StringResolver.Lookup(-2108115269)
            Case 37380
                Return StringResolver.Lookup(-2108115299)
            Case 37381
                Return StringResolver.Lookup(-2108118679)
            Case 37382
                Return StringResolver.Lookup(-2108118706)
            Case 37383
                Return StringResolver.Lookup(-2108118747)
            Case 37384
                Return StringResolver.Lookup(-2108118735)
            Case 37385
                Return StringResolver.Lookup(-2108118772)
            Case 37386
                Return StringResolver.Lookup(-2108118753)
            Case 37398
                Return StringResolver.Lookup(-2108118543)
            Case 37399
                Return StringResolver.Lookup(-2108118583)
            Case 37500
                Return StringResolver.Lookup(-2108118618)
            Case 37510
                Return StringResolver.Lookup(-2108118602)
            Case 37520
                Return StringResolver.Lookup(-2108118655)
            Case 37521
                Return StringResolver.Lookup(-2108118940)
            Case 37522
                Return StringResolver.Lookup(-2108118976)
            ' Same resolved id as tag 37399, so these two tags return identical text.
            Case 41495
                Return StringResolver.Lookup(-2108118583)
            Case 41728
                Return StringResolver.Lookup(-2108118995)
            Case 41729
                Return StringResolver.Lookup(-2108118984)
            Case 41730
                Return StringResolver.Lookup(-2108119031)
            Case 41984
                Return String.Empty
            Case 41985
                Return StringResolver.Lookup(-2108119013)
            Case 41986
                Return StringResolver.Lookup(-2108118798)
            Case 41987
                Return StringResolver.Lookup(-2108118838)
            Case 41988
                Return StringResolver.Lookup(-2108118878)
            Case 41989
                Return StringResolver.Lookup(-2108118853)
            Case 41990
                Return StringResolver.Lookup(-2108118170)
            Case 41991
                Return StringResolver.Lookup(-2108118145)
            Case 41992
                Return StringResolver.Lookup(-2108118198)
            Case 41993
                Return StringResolver.Lookup(-2108118183)
            Case 41994
                Return StringResolver.Lookup(-2108118230)
            Case 41995
                Return StringResolver.Lookup(-2108118214)
            ' Same resolved id as tag 37382, so these two tags return identical text.
            Case 41996
                Return StringResolver.Lookup(-2108118706)
            Case 50341
                Return StringResolver.Lookup(-2108118256)
            Case 50656
                Return StringResolver.Lookup(-2108118041)
            Case 50714
                Return StringResolver.Lookup(-2108118020)
            Case 50717
                Return StringResolver.Lookup(-2108118066)
            Case 50722
                Return StringResolver.Lookup(-2108118056)
            Case 50752
                Return StringResolver.Lookup(-2108118091)
            Case 50829
                Return StringResolver.Lookup(-2108118138)
            Case 59932
                Return StringResolver.Lookup(-2108118128)
            ' Any other tag, including negative numbers and values above 65535, gets String.Empty
            ' rather than an exception.
            Case Else
                Return String.Empty
        End Select
    End Function
End Class
