''' <summary>
''' Extracts, sets and clears runs of bits using a mask built as ((1 &lt;&lt; count) - 1) &lt;&lt;
''' index, and renders integers as binary text grouped by byte. The shared constructor runs once,
''' when the type is first used. It checks mask-and-shift extraction on fixed 32-bit and 64-bit
''' samples, including fields above bit 31, and reports any mismatch through Trace.Assert. SetBits
''' and ClearBits change a ULong in place through ByRef. The four ToBinaryString functions share one
''' loop and differ only in bit count.
''' </summary>
Friend NotInheritable Class BitHelpers

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each block builds the mask for a field of count bits at index, ANDs it with a sample and
    ''' shifts the result back down. For example, count 2, index 1 and value 7 give mask 6 (binary
    ''' 110); 7 And 6 = 6, and 6 &gt;&gt; 1 = 3, the asserted result.
    ''' </summary>
    Shared Sub New()
        Dim value32 As UInteger
        Dim index32 As UInteger
        Dim count32 As UInteger
        Dim mask32 As UInteger
        Dim value64 As ULong
        Dim index64 As ULong
        Dim count64 As ULong
        Dim mask64 As ULong

        count32 = 1UI
        index32 = 0UI
        value32 = 1UI
        mask32 = ((1UI << CInt(count32)) - 1UI) << CInt(index32)
        Diagnostics.Trace.Assert(((value32 And mask32) >> CInt(index32)) = 1UL)

        count32 = 1UI
        index32 = 1UI
        value32 = 3UI
        mask32 = ((1UI << CInt(count32)) - 1UI) << CInt(index32)
        Diagnostics.Trace.Assert(((value32 And mask32) >> CInt(index32)) = 1UL)

        count32 = 1UI
        index32 = 1UI
        ' Value 2 has only bit 1 set, so a one-bit field at index 1 must still read 1 while bit 0
        ' is clear.
        value32 = 2UI
        mask32 = ((1UI << CInt(count32)) - 1UI) << CInt(index32)
        Diagnostics.Trace.Assert(((value32 And mask32) >> CInt(index32)) = 1UL)

        count32 = 2UI
        index32 = 0UI
        value32 = 3UI
        mask32 = ((1UI << CInt(count32)) - 1UI) << CInt(index32)
        Diagnostics.Trace.Assert(((value32 And mask32) >> CInt(index32)) = 3UL)

        count32 = 2UI
        index32 = 1UI
        value32 = 7UI
        mask32 = ((1UI << CInt(count32)) - 1UI) << CInt(index32)
        Diagnostics.Trace.Assert(((value32 And mask32) >> CInt(index32)) = 3UL)

        count64 = 1UL
        index64 = 0UL
        value64 = 1UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 1)

        count64 = 1UL
        index64 = 1UL
        value64 = 3UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 1)

        count64 = 1UL
        index64 = 1UL
        value64 = 2UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 1)

        count64 = 2UL
        index64 = 0UL
        value64 = 3UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 3)

        count64 = 2UL
        index64 = 1UL
        value64 = 7UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 3)

        ' From here the fields sit at bit 32 and above, which needs the 64-bit shift; 4294967296
        ' is 1 << 32, so a one-bit field at index 32 reads 1.
        count64 = 1UL
        index64 = 32UL
        value64 = 4294967296UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 1)

        count64 = 1UL
        index64 = 33UL
        value64 = 12884901888UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 1)

        count64 = 1UL
        index64 = 33UL
        value64 = 8589934592UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 1)

        count64 = 2UL
        index64 = 32UL
        value64 = 12884901888UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 3)

        ' 30064771072 is 7 << 32; the two-bit field at index 33 has mask 3 << 33 and yields 3.
        count64 = 2UL
        index64 = 33UL
        value64 = 30064771072UL
        mask64 = ((1UL << CInt(count64)) - 1UL) << CInt(index64)
        Diagnostics.Trace.Assert(((value64 And mask64) >> CInt(index64)) = 3)
    End Sub

    ''' <summary>
    ''' ORs a run of m ones starting at bit i into v. For example, i = 4 and m = 3 give mask 112
    ''' (binary 1110000). An m of 0 makes the mask 0 and leaves v unchanged.
    ''' </summary>
    Friend Shared Sub SetBits(ByRef v As ULong, i As ULong, m As ULong)
        Dim mask As ULong
        mask = ((CULng(1) << CInt(m)) - 1UL) << CInt(i)
        v = v Or mask
    End Sub

    ''' <summary>
    ''' Clears the run that SetBits would set by ANDing v with the complement of the mask, so bits
    ''' outside positions i to i + m - 1 keep their values.
    ''' </summary>
    Friend Shared Sub ClearBits(ByRef v As ULong, i As ULong, m As ULong)
        Dim mask As ULong
        mask = ((CULng(1) << CInt(m)) - 1UL) << CInt(i)
        v = v And (Not mask)
    End Sub

    ''' <summary>
    ''' Walks from the least significant bit upward and prepends each character, so the result reads
    ''' most significant bit first. A bit whose mask bit is 1 is shown as a looked-up placeholder
    ''' string instead of its digit.
    ''' </summary>
    Friend Shared Function ToBinaryString64(v As ULong, mask As ULong) As String
        Dim value As ULong = v
        Dim bitCount As Integer = 64
        Dim r As String = Nothing
        Dim k As Integer
        Dim bit As ULong
        r = String.Empty
        For k = 0 To (bitCount - 1)
            If (mask And &H1UL) <> 0UL Then
                r = StringResolver.Lookup(-2108084139) & r
            Else
                bit = value And &H1UL
                r = bit.ToString() & r
            End If
            value = value >> 1
            mask = mask >> 1
            ' A looked-up separator is prepended after every eighth bit except the last, so 64
            ' bits come out as eight groups with seven separators.
            If ((k Mod 8) = 7) AndAlso (k <> (bitCount - 1)) Then
                r = StringResolver.Lookup(-2108089060) & r
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' Uses the same loop as ToBinaryString64 over 32 bits, giving four groups; mask bits above bit
    ''' 31 are shifted out without being tested.
    ''' </summary>
    Friend Shared Function ToBinaryString32(v As UInt32, mask As ULong) As String
        Dim value As ULong = v
        Dim bitCount As Integer = 32
        Dim r As String = Nothing
        Dim k As Integer
        Dim bit As ULong
        r = String.Empty
        For k = 0 To (bitCount - 1)
            If (mask And &H1UL) <> 0UL Then
                r = StringResolver.Lookup(-2108084139) & r
            Else
                bit = value And &H1UL
                r = bit.ToString() & r
            End If
            value = value >> 1
            mask = mask >> 1
            If ((k Mod 8) = 7) AndAlso (k <> (bitCount - 1)) Then
                r = StringResolver.Lookup(-2108089060) & r
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' The 16-bit form gives two byte groups with one separator between them.
    ''' </summary>
    Friend Shared Function ToBinaryString16(v As UInt16, mask As ULong) As String
        Dim value As ULong = v
        Dim bitCount As Integer = 16
        Dim r As String = Nothing
        Dim k As Integer
        Dim bit As ULong
        r = String.Empty
        For k = 0 To (bitCount - 1)
            If (mask And &H1UL) <> 0UL Then
                r = StringResolver.Lookup(-2108084139) & r
            Else
                bit = value And &H1UL
                r = bit.ToString() & r
            End If
            value = value >> 1
            mask = mask >> 1
            If ((k Mod 8) = 7) AndAlso (k <> (bitCount - 1)) Then
                r = StringResolver.Lookup(-2108089060) & r
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' In the 8-bit form k reaches 7 only on the last pass, so no separator is added; for example,
    ''' v = 5 with mask 0 gives 00000101.
    ''' </summary>
    Friend Shared Function ToBinaryString8(v As Byte, mask As ULong) As String
        Dim value As ULong = v
        Dim bitCount As Integer = 8
        Dim r As String = Nothing
        Dim k As Integer
        Dim bit As ULong
        r = String.Empty
        For k = 0 To (bitCount - 1)
            If (mask And &H1UL) <> 0UL Then
                r = StringResolver.Lookup(-2108084139) & r
            Else
                bit = value And &H1UL
                r = bit.ToString() & r
            End If
            value = value >> 1
            mask = mask >> 1
            If ((k Mod 8) = 7) AndAlso (k <> (bitCount - 1)) Then
                r = StringResolver.Lookup(-2108089060) & r
            End If
        Next
        Return r
    End Function

End Class
