''' <summary>
''' BitReader is an utility class that helps in reading bits from an array of bytes.
''' </summary>
Friend NotInheritable Class BitReader
    Implements IResettable, CacheItem

    Public Sub New()
    End Sub

    ''' <summary>
    ''' bytesRead counts the bytes loaded into bitBuffer since the last SetSource. bitBuffer holds
    ''' bitCount not-yet-consumed bits in its low end, with the oldest bit highest.
    ''' </summary>
    Private bytesRead As Long = 0
    Private bitBuffer As Long = 0
    Private bitCount As Integer = 0

    ''' <summary>
    ''' position starts at SetSource's startPosition and advances by one with each loaded byte, in
    ''' step with bytesRead.
    ''' </summary>
    Private position As Long

    ''' <summary>
    ''' defaultBuffer becomes the source when SetSource gets Nothing; because the budget is then 0,
    ''' it is never read.
    ''' </summary>
    Private defaultBuffer As Byte() = New Byte(4095) {}
    Private sourceBytes As Byte()

    ''' <summary>
    ''' bytesRemaining is the length budget from SetSource and readIndex the next array index.
    ''' Loading stops when either the budget or the end of the array is reached.
    ''' </summary>
    Private bytesRemaining As Long
    Private readIndex As Long


    Friend Function GetBytesRead() As Long
        'Return the current bytes read from the buffer
        Return bytesRead
    End Function
    ''' <summary>
    ''' Bits consumed equal bytes loaded times 8 minus bits still buffered. For example, after
    ''' ReadBits(3) on a fresh source one byte is loaded, giving 8 - 5 = 3.
    ''' </summary>
    Friend Function GetBitPosition() As Long
        'Return the current bits processed
        Return GetBytesRead() * 8 - bitCount
    End Function

    ''' <summary>
    ''' Clears the bit state first, so bits left from the previous source are never mixed in. A
    ''' Nothing source selects defaultBuffer with a zero budget, so the first read sets
    ''' hasOverflown.
    ''' </summary>
    Friend Sub SetSource(ByVal startPosition As Long, ByVal source() As Byte, ByVal startIndex As Long, ByVal length As Long)
        bytesRead = 0
        bitBuffer = 0
        bitCount = 0

        position = startPosition
        If source IsNot Nothing Then
            readIndex = startIndex
            sourceBytes = source
            bytesRemaining = length
        Else
            readIndex = 0
            sourceBytes = defaultBuffer
            bytesRemaining = 0
        End If
    End Sub
    ''' <summary>
    ''' Appends whole bytes below the buffered bits, most significant first, until at least count
    ''' bits are held. When input runs out it sets hasOverflown and returns, keeping any bytes
    ''' already loaded.
    ''' </summary>
    Private Sub FillBits(ByVal count As Integer, ByRef hasOverflown As Boolean)
        hasOverflown = False
        While bitCount < count
            If bytesRemaining <= 0 OrElse readIndex >= sourceBytes.LongLength Then
                hasOverflown = True
                Return
            End If
            Dim value As UInteger = CUInt(sourceBytes(CType(readIndex, Integer)))
            readIndex += 1 : bytesRemaining -= 1
            position += 1
            bytesRead += 1
            bitBuffer = bitBuffer << 8
            bitBuffer = bitBuffer Or value
            bitCount += 8
        End While
    End Sub


    ''' <summary>
    ''' Reads a single bit from the byte array
    ''' </summary>
    Friend Function ReadBit(ByRef hasOverflown As Boolean) As Long
        Try
            If bitCount < 1 Then
                FillBits(1, hasOverflown)
            End If

            If hasOverflown Then
                Return 0
            End If

            Dim shift As Integer = bitCount - 1
            Dim bit As Long = bitBuffer >> shift
            bitCount -= 1
            ' Masking with 2^bitCount - 1 clears the bit just returned, so only unread bits stay
            ' in bitBuffer.
            bitBuffer = bitBuffer And ((1UI << bitCount) - 1UI)
            Return bit
        Catch ex As OverflowException
            hasOverflown = True
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads the given number of bits.
    ''' </summary>
    ''' <param name="hasOverflown">set when the stream is corrupt or the read fails.</param>
    ''' <returns>the bits read</returns>
    Friend Function ReadBits(ByVal count As Integer, ByRef hasOverflown As Boolean) As Long
        Try
            ' The 24-bit cap bounds the buffer. Fewer than count bits remain before filling and
            ' each byte adds 8, so at most count + 7 <= 31 bits are held, which fits the 32-bit
            ' mask below.
            If count > 24 Then
                hasOverflown = True
                Return 0
            End If
            If bitCount < count Then
                FillBits(count, hasOverflown)
            End If
            If (hasOverflown) Then
                Return 0
            End If
            Dim shift As Integer = bitCount - count
            If shift < 0 Then
                hasOverflown = True
                Return 0
            End If
            ' Example: with buffered bits 101 (bitCount 3), ReadBits(5) loads byte C0h, giving
            ' 10111000000 with bitCount 11. Shifting by 6 yields 10111 = 23, and 6 zero bits
            ' remain.
            Dim bits As Long = bitBuffer >> shift
            bitCount -= count
            bitBuffer = bitBuffer And ((1UI << bitCount) - 1UI)
            Return bits
        Catch ex As OverflowException
            hasOverflown = True
            Return 0
        End Try
    End Function

    Friend Sub SkipBits(ByVal count As Integer, ByRef hasOverflown As Boolean)
        ' avoids possible overflow if skip is excessive
        While count > 0

            ' Skipping in steps of at most 8 bits means each fill loads at most one byte, so the
            ' buffer stays small however large count is.
            Dim n As Integer = Math.Min(count, 8)
            If bitCount < n Then
                FillBits(n, hasOverflown)
            End If
            If hasOverflown Then
                Return
            End If
            bitCount -= n
            bitBuffer = bitBuffer And ((1L << bitCount) - 1)
            count -= n
        End While
    End Sub

    ''' <summary>
    ''' Only buffered bits are dropped and readIndex is not rewound. The next read therefore starts
    ''' at the next unloaded byte, and GetBitPosition moves to a byte boundary.
    ''' </summary>
    Friend Sub ResetBits()
        'Rewinds the bit count in entirety.
        bitCount = 0
        bitBuffer = 0
    End Sub

    ''' <summary>
    ''' After ReleaseSource or Reset, SetSource must be called again before any read that needs to
    ''' load a byte.
    ''' </summary>
    Friend Sub ReleaseSource()
        sourceBytes = Nothing
    End Sub

    Private Sub Dispose() Implements IResettable.Reset
        sourceBytes = Nothing
    End Sub

    Private Sub KeepAlive() Implements IResettable.RefreshFromPool
    End Sub

    ''' <summary>
    ''' Reports a fixed 64 bytes plus defaultBuffer's 4096, i.e. 4160, whatever source is attached.
    ''' </summary>
    Private Function MemoryUsed() As Long Implements CacheItem.GetByteSize
        Return 64 + defaultBuffer.Length
    End Function
End Class
