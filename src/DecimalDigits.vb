''' <summary>
''' Arithmetic on a three-word unsigned value held in DecimalBits, with syr as the high word, syt as
''' the middle and sys as the low: in-place division by one billion with a remainder, adding a
''' 32-bit value, and multiplying by ten, with carries passed between the words.
''' </summary>
Friend Module DecimalDigits

    Private Function DivideStep(ByVal remainder As UInteger, ByRef value As UInteger) As UInteger

        ' The previous remainder is below one billion, so combined stays below 10^9 × 2^32 and the
        ' quotient fits back into a UInteger.
        Dim combined As ULong = (CULng(remainder) << 32) Or CULng(value)
        value = CUInt(combined \ 1000000000UL)
        Return CUInt(combined Mod 1000000000UL)
    End Function

    Friend Function GetRemainder(ByRef bits As DecimalBits) As UInteger
        Return DivideStep(DivideStep(DivideStep(0UI, bits.syr), bits.syt), bits.sys)
    End Function

    Friend Sub AddTo(ByRef bits As DecimalBits, ByVal value As UInteger)
        If AddCarry(bits.sys, value) AndAlso AddCarry(bits.syt, 1UI) Then AddCarry(bits.syr, 1UI)
    End Sub

    Private Function AddCarry(ByRef target As UInteger, ByVal value As UInteger) As Boolean
        Dim original As UInteger = target
        Dim sum As UInteger = CUInt((CULng(original) + CULng(value)) And &HFFFFFFFFUL)

        target = sum
        ' A wrap leaves the sum below the operand; for example &HFFFFFFFF + 2 gives 1, which is
        ' reported as a carry.
        Return sum < original OrElse sum < value
    End Function

    ''' <summary>
    ''' Shifting left twice gives 4x, adding the original gives 5x, and the last shift gives 10x;
    ''' bits past the top word are dropped.
    ''' </summary>
    Friend Sub MultiplyByTen(ByRef bits As DecimalBits)
        Dim original As DecimalBits = bits
        ShiftLeftOne(bits)
        ShiftLeftOne(bits)
        AddBits(bits, original)
        ShiftLeftOne(bits)
    End Sub

    Private Sub ShiftLeftOne(ByRef bits As DecimalBits)
        Dim lowCarry As UInteger = CUInt(If(((bits.sys And 2147483648UI) <> 0UI), 1, 0))
        Dim midCarry As UInteger = CUInt(If(((bits.syt And 2147483648UI) <> 0UI), 1, 0))
        bits.sys = bits.sys << 1
        bits.syt = ((bits.syt << 1) Or lowCarry)
        bits.syr = ((bits.syr << 1) Or midCarry)
    End Sub

    Private Sub AddBits(ByRef bits As DecimalBits, ByVal other As DecimalBits)
        If AddCarry(bits.sys, other.sys) AndAlso AddCarry(bits.syt, 1UI) Then AddCarry(bits.syr, 1UI)
        If AddCarry(bits.syt, other.syt) Then AddCarry(bits.syr, 1UI)
        AddCarry(bits.syr, other.syr)
    End Sub
End Module
