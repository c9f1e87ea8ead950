''' <summary>
''' Computes Adler-32: sum A starts at 1 and gains each byte, sum B starts at 0 and gains each new
''' A, both reduced modulo 65521 per byte, and the result is (B &lt;&lt; 16) Or A. The streaming
''' overrides reset the sums, accumulate and store that value in the base's _valueLow.
''' ComputeAdler32 does the same in one call, e.g. the single byte 97 gives A=98, B=98, result
''' 6422626.
''' </summary>
Friend NotInheritable Class Adler32Checksum
    Inherits StreamingHashBase

    Private _sumA As ULong
    Private _sumB As ULong

    Public Sub New()
        _sumA = CULng(1)
        _sumB = CULng(0)
    End Sub

    Protected Overrides Sub OnCopyFrom(ByVal source As StreamingHashBase)
        Dim other As Adler32Checksum = DirectCast(source, Adler32Checksum)
        _sumA = other._sumA
        _sumB = other._sumB
    End Sub

    Protected Overrides Sub OnBegin()
        _sumA = CULng(1)
        _sumB = CULng(0)
    End Sub

    Protected Overrides Sub OnWrite(ByVal src As Byte(), ByVal start As Long, ByVal len As Long)
        For index As Integer = CInt(start) To CInt(start + len - 1)
            Dim val As Byte = src(index)

            _sumA = (_sumA + val) Mod CULng(65521)
            _sumB = (_sumB + _sumA) Mod CULng(65521)
        Next
    End Sub

    Protected Overrides Sub OnFinish()
        MyBase._valueLow = (_sumB << 16) Or _sumA
    End Sub

    Public Shared Function ComputeAdler32(ByVal mem As Byte(), ByVal offset As Long, ByVal len As Long) As ULong
        Dim sumA As ULong = CULng(1)
        Dim sumB As ULong = CULng(0)

        ' A zero len skips the loop, so an empty range returns 1.
        For index As Integer = CInt(offset) To CInt(offset + len - 1)
            Dim val As Byte = mem(index)

            sumA = (sumA + val) Mod CULng(65521)
            sumB = (sumB + sumA) Mod CULng(65521)
        Next

        Return (sumB << 16) Or sumA
    End Function

End Class
