''' <summary>
''' Converts buffers of decimal digits to double values.
''' </summary>
Friend NotInheritable Class DoubleParser

    Private Sub New()
    End Sub

    Private Shared ReadOnly powersOf10() As ULong = {11529215046068469760UL, 14411518807585587200UL,
            18014398509481984000UL, 11258999068426240000UL, 14073748835532800000UL,
            17592186044416000000UL, 10995116277760000000UL, 13743895347200000000UL,
            17179869184000000000UL, 10737418240000000000UL, 13421772800000000000UL,
            16777216000000000000UL, 10485760000000000000UL, 13107200000000000000UL,
            16384000000000000000UL,
        14757395258967641293UL, 11805916207174113035UL, 9444732965739290428UL,
            15111572745182864686UL, 12089258196146291749UL, 9671406556917033399UL,
            15474250491067253438UL, 12379400392853802751UL, 9903520314283042201UL,
            15845632502852867522UL, 12676506002282294018UL, 10141204801825835215UL,
            16225927682921336344UL, 12980742146337069075UL, 10384593717069655260UL}

    Private Shared ReadOnly powerShifts() As SByte = {4, 7, 10, 14, 17, 20, 24, 27, 30, 34, 37, 40, 44, 47, 50}

    ''' <summary>
    ''' Selected by absScale &gt;&gt; 4, with 21 entries for positive scales followed by 21 for
    ''' negative ones; largePowerShifts gives the matching exponent step.
    ''' </summary>
    Private Shared ReadOnly largePowersOf10() As ULong =
    {10240000000000000000UL, 11368683772161602974UL, 12621774483536188886UL, 14012984643248170708UL, 15557538194652854266UL, 17272337110188889248UL,
                9588073174409622172UL, 10644899600020376798UL, 11818212630765741798UL, 13120851772591970216UL, 14567071740625403792UL, 16172698447808779622UL, 17955302187076837696UL,
                9967194951097567532UL, 11065809325636130658UL, 12285516299433008778UL, 13639663065038175358UL, 15143067982934716296UL, 16812182738118149112UL,
                9332636185032188787UL, 10361307573072618722UL, 16615349947311448416UL, 14965776766268445891UL, 13479973333575319909UL, 12141680576410806707UL,
                10936253623915059637UL, 9850501549098619819UL, 17745086042373215136UL, 15983352577617880260UL, 14396524142538228461UL, 12967236152753103031UL,
                11679847981112819795UL, 10520271803096747049UL, 9475818434452569218UL, 17070116948172427008UL, 15375394465392026135UL, 13848924157002783096UL,
                12474001934591998882UL, 11235582092889474480UL, 10120112665365530972UL, 18230774251475056952UL, 16420821625123739930UL
    }

    Private Shared ReadOnly largePowerShifts() As Short = {54, 107, 160, 213, 266, 319, 373, 426, 479, 532, 585, 638, 691, 745, 798, 851, 904, 957,
            1010, 1064, 1117}

    ' Rounds the digits to the given count and trims the trailing zeros.
    Public Shared Sub RoundDigits(ByRef buffer As FixedNameBuffer, ByVal digitCount As Integer)
        ' Digits are ASCII bytes ending in a 0 byte; length becomes the digit count, capped at
        ' digitCount.
        Dim digits As MemorySpan(Of Byte) = buffer.AsByteSpan()
        Dim length As Integer = 0
        While length < digitCount AndAlso digits(length) <> 0
            length += 1
        End While

        ' Rounds up when exactly digitCount digits were kept and the next digit is 5 or more.
        ' Trailing 9s are dropped and the last remaining digit is incremented, e.g. 1249 with 3
        ' digits gives 125. If every kept digit is 9, e.g. 996 with 2 digits, the result is 1 and
        ' Version rises by one.
        If length = digitCount AndAlso digits(length) >= AscW("5"c) Then
            While length > 0 AndAlso digits(length - 1) = AscW("9"c)
                length -= 1
            End While

            If length > 0 Then
                digits(length - 1) += CByte(1)
            Else
                buffer.Version += 1
                digits(0) = CByte(AscW("1"c))
                length = 1
            End If
        Else
            ' Without rounding, trailing '0' digits are trimmed, e.g. 1200 becomes 12.
            While length > 0 AndAlso digits(length - 1) = AscW("0"c)
                length -= 1
            End While
        End If

        ' With no digits left (an empty or all-zero buffer), Version is reset and IsValid is
        ' cleared.
        If length = 0 Then
            buffer.Version = 0
            buffer.IsValid = False
        End If

        ' Writing the terminator at length cuts off any digits past the rounding point.
        digits(length) = 0
    End Sub

    Friend Shared Function TryGetDouble(ByRef buffer As FixedNameBuffer, ByRef result As Double) As Boolean
        Dim value As Double = ToDouble(buffer)
        Dim biasedExponent As UInteger = DoubleBits.GetBiasedExponent(value)
        Dim mantissa As ULong = DoubleBits.GetMantissa(value)

        If biasedExponent = &H7FFUI Then
            result = 0
            Return False
        Else
            If biasedExponent = 0 AndAlso mantissa = 0 Then
                value = 0

            End If

            result = value
            Return True
        End If
    End Function


    Private Shared Function ParseChunk(ByVal digits As ByteSpan(Of Byte), ByVal count As Integer) As UInteger
        Dim value As UInteger, consumed As Integer
        NumberParser.epu(digits.gfm(0, count), value, consumed, "D"c)
        Return value
    End Function

    Private Shared Function Multiply32(ByVal left As UInteger, ByVal right As UInteger) As ULong
        Return CULng(left) * CULng(right)
    End Function

    Private Shared Function MultiplyHigh(ByVal left As ULong, ByVal right As ULong, ByRef exponent As Integer) As ULong
        ' Adds hi times hi and the upper halves of both cross products, skipping lo times lo and
        ' carries from the low halves, so the result approximates the top 64 bits of the 128-bit
        ' product. The sum cannot exceed 2^64 - 1, because (2^32 - 1)^2 + 2(2^32 - 1) = 2^64 - 1.
        Dim product As ULong = Multiply32(CUInt(left >> 32), CUInt(right >> 32)) + (Multiply32(CUInt(left >> 32), CUInt(right And &HFFFFFFFFUL)) >> 32) + (Multiply32(CUInt(left And &HFFFFFFFFUL), CUInt(right >> 32)) >> 32)

        ' If the top bit is clear, one left shift renormalizes the product and exponent is lowered
        ' to compensate.
        If (product And &H8000000000000000UL) = 0 Then
            product <<= 1
            exponent -= 1
        End If
        Return product
    End Function

    Private Shared Function AbsoluteValue(ByVal value As Integer) As Integer
        If value < 0 Then
            Return -value
        End If
        Return value
    End Function

    Private Shared Function ToDouble(ByRef buffer As FixedNameBuffer) As Double
        Dim mantissa As ULong, exponent As Integer, remaining As Integer, chunkLength As Integer, index As Integer, scale As Integer
        Dim rounded As ULong
        Dim position As Integer, absScale As Integer, totalDigits As Integer
        Dim bits As ULong
        Dim smallShift As Integer, largeShift As Integer
        Dim digits As ByteSpan(Of Byte) = CType(buffer.AsByteSpan(), ByteSpan(Of Byte))
        position = 0
        ' totalDigits counts every digit before the terminator, including leading zeros.
        totalDigits = buffer.IndexOfTerminator()
        remaining = totalDigits

        ' The terminator is a 0 byte, not the character '0', so this loop stops at the end; an
        ' all-zero buffer then returns 0.
        While digits(position) = AscW("0"c)
            position += 1
            remaining -= 1
        End While

        If remaining = 0 Then
            Return 0
        End If

        ' At most 18 significant digits are parsed, in chunks of 9 that each fit a UInteger
        ' (999,999,999 < 2^32); remaining then counts the digits left unparsed.
        chunkLength = Math.Min(remaining, 9)
        remaining -= chunkLength

        mantissa = ParseChunk(digits.gfm(position), chunkLength)

        If remaining > 0 Then
            chunkLength = Math.Min(remaining, 9)
            remaining -= chunkLength
            ' The multiplier is derived from the table entry for the second chunk's length and
            ' scales the first chunk before the second chunk's value is added.
            Dim multiplier As UInteger = CUInt(powersOf10(chunkLength - 1) >> (64 - powerShifts(chunkLength - 1)))
            mantissa = Multiply32(CUInt(mantissa), multiplier) + ParseChunk(digits.gfm(position + 9), chunkLength)
        End If

        ' scale is Version minus the digits consumed, which are the leading zeros plus the parsed
        ' digits. For example, 12345 with Version 3 gives 3 - 5 = -2; digits left unparsed beyond
        ' 18 raise scale.
        scale = buffer.Version - (totalDigits - remaining)

        absScale = AbsoluteValue(scale)
        ' An absolute scale of 352 (160h) or more gives infinity for a positive scale or zero for
        ' a negative one, with the sign bit set when IsValid is true.
        If absScale >= &H160 Then
            bits = If(scale > 0, &H7FF0000000000000UL, 0UL)
            If buffer.IsValid Then
                bits = bits Or &H8000000000000000UL
            End If
            Return BitConverter.ToDouble(BitConverter.GetBytes(bits), 0)
        End If

        ' Normalizes so that bit 63 is set, tracking in exponent the bit length of the integer.
        ' For example, mantissa 1 is shifted by 63 places and exponent ends at 1.
        exponent = 64
        If (mantissa And &HFFFFFFFF00000000UL) = 0 Then
            mantissa <<= 32
            exponent -= 32
        End If

        If (mantissa And &HFFFF000000000000UL) = 0 Then
            mantissa <<= 16
            exponent -= 16
        End If

        If (mantissa And &HFF00000000000000UL) = 0 Then
            mantissa <<= 8
            exponent -= 8
        End If

        If (mantissa And &HF000000000000000UL) = 0 Then
            mantissa <<= 4
            exponent -= 4
        End If

        If (mantissa And &HC000000000000000UL) = 0 Then
            mantissa <<= 2
            exponent -= 2
        End If

        If (mantissa And &H8000000000000000UL) = 0 Then
            mantissa <<= 1
            exponent -= 1
        End If

        ' The absolute scale splits into a low part of 0 to 15, handled by powersOf10, and a
        ' multiple of 16, handled by largePowersOf10. Negative scales use the second half of each
        ' table with an exponent step of -shift + 1. Since absScale < 352, absScale >> 4 is at
        ' most 21, the number of large entries per sign.
        index = absScale And &HF
        If index <> 0 Then
            smallShift = powerShifts(index - 1)
            exponent += If(scale < 0, -smallShift + 1, smallShift)
            Dim power As ULong = powersOf10(index + (If(scale < 0, 15, 0)) - 1)
            mantissa = MultiplyHigh(mantissa, power, exponent)
        End If

        index = absScale >> 4
        If index <> 0 Then
            largeShift = largePowerShifts(index - 1)
            exponent += If(scale < 0, -largeShift + 1, largeShift)
            Dim largePower As ULong = largePowersOf10(index + (If(scale < 0, 21, 0)) - 1)
            mantissa = MultiplyHigh(mantissa, largePower, exponent)
        End If

        ' Bit 10 is the highest of the 11 bits dropped when keeping 53. Adding 1023 plus bit 11
        ' rounds half to even, and Decimal arithmetic with Mod 2^64 gives wrap-around without an
        ' overflow exception.
        If (mantissa And 1024UL) <> 0 Then
            ' Sum modulo 2^64
            rounded = CULng((CDec(mantissa) + 1023D + ((mantissa >> 11) And 1UL)) Mod 18446744073709551616D)

            ' A wrap means the carry left the top bit, so shifting right and setting bit 63 gives
            ' 2^63 again and exponent rises by one.
            If rounded < mantissa Then
                rounded = rounded >> 1 Or &H8000000000000000UL
                exponent += 1
            End If

            mantissa = rounded
        End If

        '  Exponent adjust
        exponent += &H3FE

        '  Check for max or min exponent
        If exponent <= 0 Then
            ' At or below 0 the value becomes subnormal. At -52 a large enough mantissa becomes
            ' the smallest subnormal, and anything lower becomes 0.
            If exponent = -52 AndAlso mantissa >= &H8000000000000058UL Then
                '  Mantissa will overflow, signalling to go to min-denormal
                mantissa = 1
            ElseIf exponent <= -52 Then
                mantissa = 0
            Else
                ' The shift covers the 11 dropped bits plus one more, so the implicit leading bit
                ' moves into the fraction; e.g. exponent 0 shifts by 12.
                mantissa >>= (-exponent + 11 + 1)
            End If
        ElseIf exponent >= &H7FF Then
            '  Signal infinity
            mantissa = &H7FF0000000000000UL
        Else
            ' Adding 3FEh turned the bit length e into the biased exponent (e - 1) + 1023. Here
            ' the implicit top bit is masked away and the 52 fraction bits are placed under the
            ' exponent.
            mantissa = (CULng(exponent) << 52) + (mantissa >> 11 And &HFFFFFFFFFFFFFUL)
        End If

        ' Add the sign bit
        If buffer.IsValid Then
            ' The sign bit is set whenever IsValid is true.
            mantissa = mantissa Or &H8000000000000000UL
        End If

        Return BitConverter.ToDouble(BitConverter.GetBytes(mantissa), 0)
    End Function

    Private NotInheritable Class DoubleBits
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Bits 52 to 62 of the IEEE 754 layout; 7FFh marks infinity or NaN.
        ''' </summary>
        Public Shared Function GetBiasedExponent(ByVal value As Double) As UInteger
            Return CUInt((BitConverter.DoubleToInt64Bits(value) >> 52) And &H7FFL)
        End Function

        ''' <summary>
        ''' The low 52 fraction bits, without the implicit leading bit.
        ''' </summary>
        Public Shared Function GetMantissa(ByVal value As Double) As ULong
            Return CULng(BitConverter.DoubleToInt64Bits(value) And &HFFFFFFFFFFFFFL)
        End Function

        Public Shared Function IsNegative(ByVal value As Double) As Boolean
            Return BitConverter.DoubleToInt64Bits(value) < 0
        End Function
    End Class
End Class
