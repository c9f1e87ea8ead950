''' <summary>
''' Checks that a Long keeps its value when it is turned into a ULong with the same bits and then
''' back again, for three negative and three positive values. Each block repeats the same steps: it
''' copies the bit pattern into a ULong, picks a conversion branch by sign or range so that no
''' checked conversion can overflow, converts back and asserts that the value is unchanged. A
''' module's Sub New runs once, the first time the module is accessed.
''' </summary>
Module LongRoundTripChecks

    ''' <summary>
    ''' Every variable is reset before each block so that no result carries over from the previous
    ''' value.
    ''' </summary>
    Sub New()
        Dim value As Long = -1L
        Dim signedValue As Long = 0L
        Dim unsignedValue As ULong = 0UL
        Dim unsignedCopy As ULong = 0UL
        Dim roundTrip As Long = 0L
        signedValue = value
        unsignedValue = 0UL
        If signedValue >= 0L Then
            unsignedValue = CULng(signedValue)
        Else
            ' Not of a negative Long is non-negative, so CULng cannot overflow, and the second Not
            ' restores the original bits; for example, -123 becomes 122 and then
            ' 18446744073709551493.
            unsignedValue = Not CULng(Not signedValue)
        End If
        unsignedCopy = unsignedValue
        roundTrip = 0L
        ' 9223372036854775807 is Long.MaxValue, and up to that limit CLng keeps the value
        ' unchanged.
        If unsignedCopy <= 9223372036854775807UL Then
            roundTrip = CLng(unsignedCopy)
        Else
            ' Above Long.MaxValue, Not brings the value into Long range before CLng; for -1 the
            ' ULong is all ones, Not gives 0, and Not 0L gives -1 again.
            roundTrip = Not CLng(Not unsignedCopy)
        End If
        ' Trace.Assert reports a failure to the trace listeners when the round trip changes the
        ' value.
        Trace.Assert(roundTrip = value)

        value = -123L
        signedValue = 0L
        unsignedValue = 0UL
        unsignedCopy = 0UL
        roundTrip = 0L
        signedValue = value
        unsignedValue = 0UL
        If signedValue >= 0L Then
            unsignedValue = CULng(signedValue)
        Else
            unsignedValue = Not CULng(Not signedValue)
        End If
        unsignedCopy = unsignedValue
        roundTrip = 0L
        If unsignedCopy <= 9223372036854775807UL Then
            roundTrip = CLng(unsignedCopy)
        Else
            roundTrip = Not CLng(Not unsignedCopy)
        End If
        Trace.Assert(roundTrip = value)

        value = -19070976L
        signedValue = 0L
        unsignedValue = 0UL
        unsignedCopy = 0UL
        roundTrip = 0L
        signedValue = value
        unsignedValue = 0UL
        If signedValue >= 0L Then
            unsignedValue = CULng(signedValue)
        Else
            unsignedValue = Not CULng(Not signedValue)
        End If
        unsignedCopy = unsignedValue
        roundTrip = 0L
        If unsignedCopy <= 9223372036854775807UL Then
            roundTrip = CLng(unsignedCopy)
        Else
            roundTrip = Not CLng(Not unsignedCopy)
        End If
        Trace.Assert(roundTrip = value)

        ' Positive values take the direct CULng and CLng branches in both directions.
        value = 1L
        signedValue = 0L
        unsignedValue = 0UL
        unsignedCopy = 0UL
        roundTrip = 0L
        signedValue = value
        unsignedValue = 0UL
        If signedValue >= 0L Then
            unsignedValue = CULng(signedValue)
        Else
            unsignedValue = Not CULng(Not signedValue)
        End If
        unsignedCopy = unsignedValue
        roundTrip = 0L
        If unsignedCopy <= 9223372036854775807UL Then
            roundTrip = CLng(unsignedCopy)
        Else
            roundTrip = Not CLng(Not unsignedCopy)
        End If
        Trace.Assert(roundTrip = value)

        value = 123L
        signedValue = 0L
        unsignedValue = 0UL
        unsignedCopy = 0UL
        roundTrip = 0L
        signedValue = value
        unsignedValue = 0UL
        If signedValue >= 0L Then
            unsignedValue = CULng(signedValue)
        Else
            unsignedValue = Not CULng(Not signedValue)
        End If
        unsignedCopy = unsignedValue
        roundTrip = 0L
        If unsignedCopy <= 9223372036854775807UL Then
            roundTrip = CLng(unsignedCopy)
        Else
            roundTrip = Not CLng(Not unsignedCopy)
        End If
        Trace.Assert(roundTrip = value)

        value = 19070976L
        signedValue = 0L
        unsignedValue = 0UL
        unsignedCopy = 0UL
        roundTrip = 0L
        signedValue = value
        unsignedValue = 0UL
        If signedValue >= 0L Then
            unsignedValue = CULng(signedValue)
        Else
            unsignedValue = Not CULng(Not signedValue)
        End If
        unsignedCopy = unsignedValue
        roundTrip = 0L
        If unsignedCopy <= 9223372036854775807UL Then
            roundTrip = CLng(unsignedCopy)
        Else
            roundTrip = Not CLng(Not unsignedCopy)
        End If
        ' This last check mirrors the earlier -19070976 case with its positive counterpart.
        Trace.Assert(roundTrip = value)
    End Sub

End Module
