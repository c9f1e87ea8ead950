' Exposes two native SHA-256 entry points and checks them against the managed SHA256 class. The
' shared constructor runs both self-tests once, before the type is first used, so a marshalling
' mismatch surfaces through Trace.Assert at that moment. The single test compares a one-shot
' native digest with the managed one; the partitioned test compares the batch call with per-slice
' one-shot calls, leaning on the first test for Sha256S.
Imports System.Security.Cryptography

Friend NotInheritable Class ChecksumSelfTest

    Public Sub New()
    End Sub

    Shared Sub New()
        RunSingleSelfTest()
        RunPartitionedSelfTest()
    End Sub

    Public Shared Sub NativeHash(ByVal mem As Byte(),
                                 ByVal offset As Long,
                                 ByVal len As Long,
                                 ByRef low As ULong,
                                 ByRef high As ULong)
        ' low and high receive the first 16 digest bytes, packed as RunSingleSelfTest checks.
        NativeCrypto.Sha256S(mem, CUInt(offset), CUInt(len), low, high)
    End Sub

    Public Shared Sub NativeHash(ByVal mem As Byte(),
                                 ByVal offset As Long,
                                 ByVal len As Long,
                                 ByVal numPartitions As Integer,
                                 ByVal partitions As CacheKey())
        ' len is each slice's length and partitions receives one key per slice, as the partitioned
        ' self-test calls it.
        NativeCrypto.HashPinned(mem, CUInt(offset), CUInt(len), CUInt(numPartitions), partitions)
    End Sub

#Region "Self Tests"

    'used to verify marshalling
    Private Shared Sub RunSingleSelfTest()
        ' New Byte(100) holds 101 bytes; hashing from offset 1 exercises a non-zero offset.
        Dim buf() As Byte = New Byte(100) {}
        Dim r As New Random()
        r.NextBytes(buf)

        Dim low As ULong, high As ULong
        NativeHash(buf, 1, buf.Length - 1, low, high)

        Dim sha As SHA256 = SHA256.Create
        Dim expected() As Byte = sha.ComputeHash(buf, 1, buf.Length - 1)

        ' Digest bytes are read big-endian four at a time; word0 fills the low 32 bits of low and
        ' word1 the high 32, so only bytes 0 to 15 are compared.
        Dim word0 As UInteger = (CUInt(expected(0)) << 24) Or (CUInt(expected(1)) << 16) Or (CUInt(expected(2)) << 8) Or CUInt(expected(3))
        Dim word1 As UInteger = (CUInt(expected(4)) << 24) Or (CUInt(expected(5)) << 16) Or (CUInt(expected(6)) << 8) Or CUInt(expected(7))
        Trace.Assert(low = (CULng(word0) Or (CULng(word1) << 32)))

        Dim word2 As UInteger = (CUInt(expected(8)) << 24) Or (CUInt(expected(9)) << 16) Or (CUInt(expected(10)) << 8) Or CUInt(expected(11))
        Dim word3 As UInteger = (CUInt(expected(12)) << 24) Or (CUInt(expected(13)) << 16) Or (CUInt(expected(14)) << 8) Or CUInt(expected(15))
        Trace.Assert(high = (CULng(word2) Or (CULng(word3) << 32)))
    End Sub

    'used to verify marshalling
    Private Shared Sub RunPartitionedSelfTest()
        Dim partitions As Integer = 128
        Dim size As Integer = 128

        Dim buf() As Byte = New Byte(partitions * size - 1) {}
        Dim r As New Random()
        r.NextBytes(buf)

        Dim expect(partitions - 1) As CacheKey
        Dim actual(partitions - 1) As CacheKey

        For index As Integer = 0 To partitions - 1
            NativeCrypto.Sha256S(buf, CUInt(index * size), CUInt(size), expect(index).Low, expect(index).High)
        Next

        NativeCrypto.HashPinned(buf, 0UI, CUInt(size), CUInt(partitions), actual)

        For index As Integer = 0 To partitions - 1
            Trace.Assert(expect(index) = actual(index))
        Next
    End Sub

#End Region

End Class
