' Counts the digits of unsigned integers and writes ASCII decimal digits into byte spans. Each
' writer peels off the lowest digit with a divide by ten and stores it from the span's last index
' down to index 0. The writers never check lengths, so the span must already be exactly as long as
' the text, which the counting functions can supply. DivRem and CountTrailingDecimalZeros use the
' same multiply-and-subtract remainder as the writers.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Partial Friend Module NumberFormatHelpers
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function DecimalDigitCount(value As ULong) As Integer
        Dim count As Integer = 1
        Dim head As UInteger
        ' Splits off 7 or 14 low digits so the leading part fits a UInteger below 10,000,000; for
        ' 123456789 the head is 12, count becomes 8, and the head's second digit makes 9.
        If value >= 10000000UL Then
            If value >= 100000000000000UL Then
                head = CUInt(value \ 100000000000000UL)
                count += 14
            Else
                head = CUInt(value \ 10000000UL)
                count += 7
            End If
        Else
            head = CUInt(value)
        End If

        ' A head below 10 adds nothing, so zero and single-digit values count as 1.
        If head >= 10UI Then
            If head < 100UI Then
                count += 1
            ElseIf head < 1000UI Then
                count += 2
            ElseIf head < 10000UI Then
                count += 3
            ElseIf head < 100000UI Then
                count += 4
            ElseIf head < 1000000UI Then
                count += 5
            Else
                count += 6
            End If
        End If

        Return count
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function DecimalDigitCount(value As UInteger) As Integer
        Dim count As Integer = 1
        ' Dropping five digits leaves at most 42949 for the largest UInteger, which the chain
        ' below counts as 4 more, giving 10.
        If value >= 100000UI Then
            value \= 100000UI
            count += 5
        End If

        If value >= 10UI Then
            If value < 100UI Then
                count += 1
            ElseIf value < 1000UI Then
                count += 2
            ElseIf value < 10000UI Then
                count += 3
            Else
                count += 4
            End If
        End If

        Return count
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function BitLength(value As ULong) As Integer
        Dim count As Integer = 1
        If value > UInteger.MaxValue Then
            count += 8
            value >>= 32
        End If

        If value > UShort.MaxValue Then
            count += 4
            value >>= 16
        End If

        If value > Byte.MaxValue Then
            count += 2
            value >>= 8
        End If

        If value > &HFUL Then
            count += 1
        End If

        Return count
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReadCharOr(<[In], MarkerAttribute3> ByRef source As LeveledChar, fallback As Char) As Char
        Dim result As Char = source.GetChar()
        ' The fallback applies only when the character is null at level 0; a null character at any
        ' other level is returned unchanged.
        If result = vbNullChar AndAlso source.GetLevel() = 0 Then
            result = fallback
        End If

        Return result
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub FillWithZeroDigits(target As MemorySpan(Of Byte))
        Dim position As Integer = 0
        While position < target.GetLength()
            target(position) = 48
            position += 1
        End While
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteEncodedPair(value As Byte, target As MemorySpan(Of Byte), offset As Integer, sign As NumberSign)
        ' Places the high nibble of value in bits 8 to 11 and keeps the low nibble in bits 0 to 3,
        ' so each nibble is worked on in its own byte before the constant adjustments.
        Dim packed As UInteger = CUInt(((CLng(value And &HF0) << 4) + (value And &HF) - 35209L) And &HFFFFFFFFL)
        Dim encoded As UInteger = CUInt(((((-CLng(packed)) And 28784L) >> 4) + packed + 47545L) And &HFFFFFFFFL) Or CUInt(sign)
        ' The upper byte of the result is written first at offset and the lower byte after it,
        ' after the sign bits have been ORed in.
        target(offset + 1) = CByte(encoded And &HFFUI)
        target(offset) = CByte((encoded >> 8) And &HFFUI)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteDigits(value As ULong, target As MemorySpan(Of Byte))
        Dim position As Integer = target.GetLength() - 1
        ' Example: 307 in a three-byte span stores '7' at index 2, '0' at index 1, and the
        ' leftover 3 at index 0.
        While position >= 1
            Dim previous As ULong = value
            value \= 10UL
            target(position) = CByte(48UL + (previous - value * 10UL))
            position -= 1
        End While

        ' The And masks keep the argument of CByte within 0 to 255, so the checked conversion
        ' cannot throw; with a correctly sized span the leftover is a single digit.
        target(0) = CByte((48UL + (value And &HFFUL)) And &HFFUL)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteGroupedDigits(value As ULong, target As MemorySpan(Of Byte))
        Dim groupCount As Integer = 0
        Dim position As Integer = target.GetLength() - 1
        While position >= 1
            Dim previous As ULong = value
            value \= 10UL
            target(position) = CByte(48UL + (previous - value * 10UL))
            ' After every third digit a comma (44) goes at the next lower index, so 1234567 in a
            ' nine-byte span becomes 1,234,567; the span must hold the digit count plus (digits -
            ' 1) \ 3 bytes.
            If groupCount = 2 Then
                position -= 1
                target(position) = 44
                groupCount = 0
            Else
                groupCount += 1
            End If

            position -= 1
        End While

        target(0) = CByte((48UL + (value And &HFFUL)) And &HFFUL)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteDigits(value As UInteger, target As MemorySpan(Of Byte))
        ' Same right-to-left scheme as the ULong overload, using 32-bit division.
        Dim position As Integer = target.GetLength() - 1
        While position >= 1
            Dim previous As UInteger = value
            value \= 10UI
            target(position) = CByte(48UI + (previous - value * 10UI))
            position -= 1
        End While

        target(0) = CByte((48UI + (value And &HFFUI)) And &HFFUI)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteFourDigits(value As UInteger, target As MemorySpan(Of Byte), offset As Integer)
        ' Always writes four characters with zero padding, so 42 becomes 0042; value must be below
        ' 10000 for index offset to hold a single digit.
        Dim previous As UInteger = value
        value \= 10UI
        target(offset + 3) = CByte(48UI + (previous - value * 10UI))
        previous = value
        value \= 10UI
        target(offset + 2) = CByte(48UI + (previous - value * 10UI))
        previous = value
        value \= 10UI
        target(offset + 1) = CByte(48UI + (previous - value * 10UI))
        target(offset) = CByte((48UI + (value And &HFFUI)) And &HFFUI)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteTwoDigits(value As UInteger, target As MemorySpan(Of Byte), offset As Integer)
        ' Writes two characters with a leading zero, so 7 becomes 07.
        Dim previous As UInteger = value
        value \= 10UI
        target(offset + 1) = CByte(48UI + (previous - value * 10UI))
        target(offset) = CByte((48UI + (value And &HFFUI)) And &HFFUI)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function DivRem(dividend As ULong, divisor As ULong, <Out> ByRef remainder As ULong) As ULong
        ' The remainder comes from one multiply and subtract instead of a second division; a zero
        ' divisor throws DivideByZeroException.
        Dim quotient As ULong = dividend \ divisor
        remainder = dividend - quotient * divisor
        Return quotient
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function DivRem(dividend As UInteger, divisor As UInteger, <Out> ByRef remainder As UInteger) As UInteger
        Dim quotient As UInteger = dividend \ divisor
        remainder = dividend - quotient * divisor
        Return quotient
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function CountTrailingDecimalZeros(value As UInteger, <Out> ByRef stripped As UInteger) As Integer
        Dim zeros As Integer = 0
        ' Zero is skipped because dividing it by ten never leaves a remainder, so the loop would
        ' not end; it returns 0 zeros with stripped = 0.
        If value <> 0UI Then
            While True
                Dim remainder As UInteger
                ' 12000 gives three zero remainders and stops at 12, so the result is 3 with
                ' stripped = 12.
                Dim quotient As UInteger = DivRem(value, 10UI, remainder)
                If remainder <> 0UI Then
                    Exit While
                End If

                value = quotient
                zeros += 1
            End While
        End If

        stripped = value
        Return zeros
    End Function
End Module
