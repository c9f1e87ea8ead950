''' <summary>
''' Converts between a 16-byte little-endian slice of a byte array and CacheKey's Low and High
''' words. WriteWordPair lays bytes out exactly as ReadWordPair reads them, so writing a value and
''' reading it back at the same offset returns the same pair.
''' </summary>
Friend Module WordPairCodec

    ''' <summary>
    ''' Reads 16 bytes at offset as two little-endian 64-bit words, with bytes 0-7 going to Low and
    ''' bytes 8-15 to High. For example, bytes 01 02 followed by six zeros give Low = 513. Requires
    ''' offset + 16 &lt;= data.Length.
    ''' </summary>
    Friend Function ReadWordPair(data As Byte(), offset As Integer) As CacheKey

        Dim Result As CacheKey

        ' CULng is needed before each shift, because VB masks a Byte shift count to three bits, so
        ' << 8 on a Byte would shift by 0. The unconverted first byte widens when Or'd with the
        ' ULong terms.
        Result.Low = data(offset + 0) Or CULng(data(offset + 1)) << 8 Or CULng(data(offset + 2)) << 16 Or CULng(data(offset + 3)) << 24 _
                     Or CULng(data(offset + 4)) << 32 Or CULng(data(offset + 5)) << 40 Or CULng(data(offset + 6)) << 48 Or CULng(data(offset + 7)) << 56
        Result.High = data(offset + 8 + 0) Or CULng(data(offset + 8 + 1)) << 8 Or CULng(data(offset + 8 + 2)) << 16 Or CULng(data(offset + 8 + 3)) << 24 _
                     Or CULng(data(offset + 8 + 4)) << 32 Or CULng(data(offset + 8 + 5)) << 40 Or CULng(data(offset + 8 + 6)) << 48 Or CULng(data(offset + 8 + 7)) << 56

        Return Result

    End Function

    ''' <summary>
    ''' Writes Low least significant byte first into offset to offset + 7, then High into offset + 8
    ''' to offset + 15. For example, Low = 513 writes 01 02 followed by six zeros. An offset with
    ''' fewer than 16 bytes after it throws partway, after some bytes are already written.
    ''' </summary>
    Friend Sub WriteWordPair(data As Byte(), offset As Integer, value As CacheKey)

        ' Masking with 255 first keeps each value in Byte range, since CByte of a larger value
        ' raises OverflowException.
        data(offset + 0) = CByte(value.Low And 255UL)
        data(offset + 1) = CByte(value.Low >> 8 And 255UL)
        data(offset + 2) = CByte(value.Low >> 16 And 255UL)
        data(offset + 3) = CByte(value.Low >> 24 And 255UL)
        data(offset + 4) = CByte(value.Low >> 32 And 255UL)
        data(offset + 5) = CByte(value.Low >> 40 And 255UL)
        data(offset + 6) = CByte(value.Low >> 48 And 255UL)
        data(offset + 7) = CByte(value.Low >> 56 And 255UL)
        data(offset + 8 + 0) = CByte(value.High And 255UL)
        data(offset + 8 + 1) = CByte(value.High >> 8 And 255UL)
        data(offset + 8 + 2) = CByte(value.High >> 16 And 255UL)
        data(offset + 8 + 3) = CByte(value.High >> 24 And 255UL)
        data(offset + 8 + 4) = CByte(value.High >> 32 And 255UL)
        data(offset + 8 + 5) = CByte(value.High >> 40 And 255UL)
        data(offset + 8 + 6) = CByte(value.High >> 48 And 255UL)
        data(offset + 8 + 7) = CByte(value.High >> 56 And 255UL)

    End Sub

End Module

''' <summary>
''' Holds one report record in Friend fields that are filled in directly. The constructor sets the
''' four strings to String.Empty, while Context stays Nothing until assigned.
''' </summary>
Public NotInheritable Class ReportEntry

    Friend Context As ExecutionContext
    Friend Title As String
    Friend Source As String
    Friend Summary As String
    Friend Detail As String

    Public Sub New()
        Title = String.Empty
        Source = String.Empty
        Summary = String.Empty
        Detail = String.Empty
    End Sub

    Public Overrides Function ToString() As String
        ' The resolved format string receives Context, Title, Source and Detail as arguments 0
        ' through 3, in that order.
        Return String.Format(StringResolver.Lookup(-2108089475), New Object() {Context, Title, Source, Detail})
    End Function

End Class
