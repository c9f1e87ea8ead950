Imports System.Runtime.InteropServices

''' <summary>
''' General routines for support
''' </summary>
Friend Module Helpers
    Friend TraceEnabled As Boolean = False

    ''' <summary>
    ''' Number of processors - stored for access speed and to ensure consistency
    ''' </summary>
    Friend ProcessorCount, CachedProcessorCount As Integer

    ''' <summary>
    ''' System.Random is not thread-safe, so every use goes through the SyncLock in NextRandomLong.
    ''' </summary>
    Private ReadOnly _random As System.Random = New System.Random()
    ''' <summary>
    ''' Starts at load time, so calls within 200 ms of module initialisation do not pump messages.
    ''' </summary>
    Private _lastDoEvents As System.DateTime = Now
    Private ReadOnly _hexTable As System.Collections.Generic.Dictionary(Of String, Byte) = New System.Collections.Generic.Dictionary(Of String, Byte)()
    ''' <summary>
    ''' Shared and reused across calls, so SanitizeFileName touches it only inside SyncLock.
    ''' </summary>
    Private ReadOnly _sanitizeBuilder As System.Text.StringBuilder = New System.Text.StringBuilder(1024)
    ''' <summary>
    ''' One flag per 16-bit character code, so a char code indexes it without a range check. It is
    ''' filled once in Sub New and only read afterwards.
    ''' </summary>
    Private ReadOnly _invalidFileChars As Boolean() = New Boolean(65535) {}
    Private _cpuCounter As System.Diagnostics.PerformanceCounter = Nothing

    ''' <summary>
    ''' Gets the id of the current processor
    ''' </summary>
    ''' <returns>Processor id</returns>
    <DllImport("kernel32.dll", EntryPoint:="GetCurrentProcessorNumber")>
    Friend Function GetCurrentProcessorNumber() As Integer
    End Function

    ''' <summary>
    ''' Runs once, before any member of the module is first used. An exception here, such as a
    ''' duplicate hex key, surfaces as TypeInitializationException on every later access.
    ''' </summary>
    Sub New()
        Dim fileCharIndex As Integer
        Dim pathCharIndex As Integer
        Dim extraCharIndex As Integer
        Dim hexValue As Integer
        Dim aInvalidChars() As Char
        Dim aInvalidPathChars() As Char
        Dim extraChars As String
        Dim badChar As System.Char

        ProcessorCount = System.Environment.ProcessorCount
        CachedProcessorCount = ProcessorCount

        InitCpuCounter()

        '-------------------------------------------------------------------
        '  Mark the characters that may not appear in a file name
        '-------------------------------------------------------------------
        aInvalidChars = System.IO.Path.GetInvalidFileNameChars()

        For fileCharIndex = 0 To (aInvalidChars.Length - 1)
            badChar = aInvalidChars(fileCharIndex)
            _invalidFileChars(AscW(badChar)) = True
        Next fileCharIndex

        ' Characters invalid only in paths are rejected in file names too.
        aInvalidPathChars = System.IO.Path.GetInvalidPathChars()

        For pathCharIndex = 0 To (aInvalidPathChars.Length - 1)
            badChar = aInvalidPathChars(pathCharIndex)
            _invalidFileChars(AscW(badChar)) = True
        Next pathCharIndex

        ' Further characters from the looked-up text are marked the same way.
        extraChars = StringResolver.Lookup(-2108033062)

        For extraCharIndex = 0 To (extraChars.Length - 1)
            badChar = extraChars(extraCharIndex)
            _invalidFileChars(AscW(badChar)) = True
        Next extraCharIndex

        '------------------------------------------------------------------
        '  init the hex lookup table
        '------------------------------------------------------------------
        For hexValue = 0 To 255
            ' Dictionary.Add throws on a repeated key, so the format must give distinct text for
            ' each of the 256 values. ParseHexString looks up upper-cased two-character pairs, so
            ' only keys of that form are ever found.
            _hexTable.Add(hexValue.ToString(StringResolver.Lookup(-2108052461)), CByte(hexValue))
        Next

        '------------------------------------------------------------------
        '  Testing sanity of endianness and align
        '------------------------------------------------------------------
        Dim testUShort As System.UInt16 = &H1234US
        Dim highByte As System.UInt16 = 0
        ' Swapping the two bytes of &H1234 by hand must give &H3412.
        Dim lowByte As System.UInt16 = CUShort(testUShort And &HFF)
        highByte = testUShort >> 8
        System.Diagnostics.Trace.Assert(((lowByte << 8) Or highByte) = &H3412)

        Dim testShort As System.Int16 = &H1234S
        Dim aBuffer() As Byte = Nothing
        aBuffer = System.BitConverter.GetBytes(testShort)
        ' Reversing the GetBytes output and reading it back swaps the halves whatever the machine
        ' order, giving &H3412 again.
        System.Diagnostics.Trace.Assert(System.BitConverter.ToInt16(New Byte(1) {aBuffer(1), aBuffer(0)}, 0) = &H3412)

        Dim testUInt As System.UInt32 = &H12345678UI
        Dim aBuffer32() As Byte = Nothing
        aBuffer32 = System.BitConverter.GetBytes(testUInt)
        ' Reversed, &H12345678 reads as &H78563412, which is 2018915346.
        System.Diagnostics.Trace.Assert(System.BitConverter.ToUInt32(New Byte(3) {aBuffer32(3), aBuffer32(2), aBuffer32(1), aBuffer32(0)}, 0) = 2018915346UL)

        Dim testInt As System.Int32 = &H12345678
        Dim aBuffer323() As Byte = Nothing
        aBuffer323 = System.BitConverter.GetBytes(testInt)
        System.Diagnostics.Trace.Assert(System.BitConverter.ToInt32(New Byte(3) {aBuffer323(3), aBuffer323(2), aBuffer323(1), aBuffer323(0)}, 0) = 2018915346)

        Dim sourceBytes As Byte() = {&H0, &H1, &H2, &H3}
        Dim readIndex As System.Int32 = 0
        Dim readBuffer As Byte() = sourceBytes
        Dim byte1 As System.UInt32 = 0
        Dim byte2 As System.UInt32 = 0
        Dim byte3 As System.UInt32 = 0
        Dim byte0 As Byte = readBuffer(readIndex)
        byte1 = readBuffer(readIndex + 1)
        byte2 = readBuffer(readIndex + 2)
        byte3 = readBuffer(readIndex + 3)
        ' Bytes 00 01 02 03 combined most significant first give &H00010203 = 66051.
        System.Diagnostics.Trace.Assert(((CUInt(byte0) << 24) Or (byte1 << 16) Or (byte2 << 8) Or byte3) = 66051UL)

        '------------------------------------------------------------------
        '  Zero range checks
        '------------------------------------------------------------------
        Dim testBuffer As Byte() = New Byte(-1) {}
        Dim checkBuffer As Byte()
        Dim checkOffset As Long
        Dim checkLength As Long = testBuffer.Length
        checkOffset = 0
        checkBuffer = testBuffer
        Dim isZero As Boolean = False
        Dim pinHandle As GCHandle = Nothing
        Dim startPtr As System.IntPtr = System.IntPtr.Zero
        Dim basePtr As System.IntPtr = System.IntPtr.Zero
        Dim nextPtr As System.IntPtr = System.IntPtr.Zero
        Dim countPtr As System.IntPtr = System.IntPtr.Zero
        ' An empty range counts as zero without touching the buffer, so a zero-length array
        ' passes.
        System.Diagnostics.Trace.Assert(checkOffset + checkLength <= checkBuffer.Length)
        If checkLength = 0 Then
            isZero = True
        ElseIf checkBuffer(CInt(checkOffset)) <> 0 Then
            isZero = False
        ElseIf checkLength = 1 Then
            isZero = True
        Else
            ' The array is pinned so the garbage collector cannot move it while Compare reads
            ' through the raw addresses. The handle is freed only after the comparison returns.
            pinHandle = GCHandle.Alloc(checkBuffer, GCHandleType.Pinned)
            basePtr = pinHandle.AddrOfPinnedObject()
            startPtr = New System.IntPtr(basePtr.ToInt64() + checkOffset)
            nextPtr = New System.IntPtr(startPtr.ToInt64() + 1)
            countPtr = New System.IntPtr(checkLength - 1)
            ' The first byte is known to be zero, so the range is all zero exactly when each byte
            ' equals the one after it. One comparison of the range against itself shifted by one
            ' byte, over len - 1 bytes, decides it; for {0,0,0}, bytes 0-1 are compared with bytes
            ' 1-2.
            Dim compareResult As Integer = NativeCrypto.Compare(startPtr, nextPtr, countPtr)
            pinHandle.Free()
            isZero = (compareResult = 0)
        End If
        System.Diagnostics.Trace.Assert(isZero)

        ' A single zero byte is decided by the first-byte test alone, with no pinning.
        testBuffer = New Byte(0) {}
        checkLength = testBuffer.Length
        checkOffset = 0
        checkBuffer = testBuffer
        isZero = False
        pinHandle = Nothing
        startPtr = System.IntPtr.Zero
        basePtr = System.IntPtr.Zero
        nextPtr = System.IntPtr.Zero
        countPtr = System.IntPtr.Zero
        System.Diagnostics.Trace.Assert(checkOffset + checkLength <= checkBuffer.Length)
        If checkLength = 0 Then
            isZero = True
        ElseIf checkBuffer(CInt(checkOffset)) <> 0 Then
            isZero = False
        ElseIf checkLength = 1 Then
            isZero = True
        Else
            pinHandle = GCHandle.Alloc(checkBuffer, GCHandleType.Pinned)
            basePtr = pinHandle.AddrOfPinnedObject()
            startPtr = New System.IntPtr(basePtr.ToInt64() + checkOffset)
            nextPtr = New System.IntPtr(startPtr.ToInt64() + 1)
            countPtr = New System.IntPtr(checkLength - 1)
            Dim compareResult As Integer = NativeCrypto.Compare(startPtr, nextPtr, countPtr)
            pinHandle.Free()
            isZero = (compareResult = 0)
        End If
        System.Diagnostics.Trace.Assert(isZero)

        Dim middleBuffer As Byte() = New Byte(2) {}
        checkLength = 2
        checkOffset = 1
        checkBuffer = middleBuffer
        isZero = False
        pinHandle = Nothing
        startPtr = System.IntPtr.Zero
        basePtr = System.IntPtr.Zero
        nextPtr = System.IntPtr.Zero
        countPtr = System.IntPtr.Zero
        System.Diagnostics.Trace.Assert(checkOffset + checkLength <= checkBuffer.Length)
        If checkLength = 0 Then
            isZero = True
        ElseIf checkBuffer(CInt(checkOffset)) <> 0 Then
            isZero = False
        ElseIf checkLength = 1 Then
            isZero = True
        Else
            pinHandle = GCHandle.Alloc(checkBuffer, GCHandleType.Pinned)
            basePtr = pinHandle.AddrOfPinnedObject()
            startPtr = New System.IntPtr(basePtr.ToInt64() + checkOffset)
            nextPtr = New System.IntPtr(startPtr.ToInt64() + 1)
            countPtr = New System.IntPtr(checkLength - 1)
            Dim compareResult As Integer = NativeCrypto.Compare(startPtr, nextPtr, countPtr)
            pinHandle.Free()
            isZero = (compareResult = 0)
        End If
        System.Diagnostics.Trace.Assert(isZero)

        ' a non-null at the start
        middleBuffer(0) = 1
        testBuffer = middleBuffer
        checkLength = testBuffer.Length
        checkOffset = 0
        checkBuffer = testBuffer
        isZero = False
        pinHandle = Nothing
        startPtr = System.IntPtr.Zero
        basePtr = System.IntPtr.Zero
        nextPtr = System.IntPtr.Zero
        countPtr = System.IntPtr.Zero
        System.Diagnostics.Trace.Assert(checkOffset + checkLength <= checkBuffer.Length)
        If checkLength = 0 Then
            isZero = True
        ElseIf checkBuffer(CInt(checkOffset)) <> 0 Then
            isZero = False
        ElseIf checkLength = 1 Then
            isZero = True
        Else
            pinHandle = GCHandle.Alloc(checkBuffer, GCHandleType.Pinned)
            basePtr = pinHandle.AddrOfPinnedObject()
            startPtr = New System.IntPtr(basePtr.ToInt64() + checkOffset)
            nextPtr = New System.IntPtr(startPtr.ToInt64() + 1)
            countPtr = New System.IntPtr(checkLength - 1)
            Dim compareResult As Integer = NativeCrypto.Compare(startPtr, nextPtr, countPtr)
            pinHandle.Free()
            isZero = (compareResult = 0)
        End If
        System.Diagnostics.Trace.Assert(Not isZero)

        checkLength = 2
        checkOffset = 1
        checkBuffer = middleBuffer
        isZero = False
        pinHandle = Nothing
        startPtr = System.IntPtr.Zero
        basePtr = System.IntPtr.Zero
        nextPtr = System.IntPtr.Zero
        countPtr = System.IntPtr.Zero
        System.Diagnostics.Trace.Assert(checkOffset + checkLength <= checkBuffer.Length)
        If checkLength = 0 Then
            isZero = True
        ElseIf checkBuffer(CInt(checkOffset)) <> 0 Then
            isZero = False
        ElseIf checkLength = 1 Then
            isZero = True
        Else
            pinHandle = GCHandle.Alloc(checkBuffer, GCHandleType.Pinned)
            basePtr = pinHandle.AddrOfPinnedObject()
            startPtr = New System.IntPtr(basePtr.ToInt64() + checkOffset)
            nextPtr = New System.IntPtr(startPtr.ToInt64() + 1)
            countPtr = New System.IntPtr(checkLength - 1)
            Dim compareResult As Integer = NativeCrypto.Compare(startPtr, nextPtr, countPtr)
            pinHandle.Free()
            isZero = (compareResult = 0)
        End If
        ' The nonzero byte at index 0 lies outside the range starting at offset 1, so the range
        ' still counts as zero; the offset must be honoured.
        System.Diagnostics.Trace.Assert(isZero)

        ' a non-null at the end of the range
        middleBuffer(2) = 2
        checkLength = 2
        checkOffset = 1
        checkBuffer = middleBuffer
        isZero = False
        pinHandle = Nothing
        startPtr = System.IntPtr.Zero
        basePtr = System.IntPtr.Zero
        nextPtr = System.IntPtr.Zero
        countPtr = System.IntPtr.Zero
        System.Diagnostics.Trace.Assert(checkOffset + checkLength <= checkBuffer.Length)
        If checkLength = 0 Then
            isZero = True
        ElseIf checkBuffer(CInt(checkOffset)) <> 0 Then
            isZero = False
        ElseIf checkLength = 1 Then
            isZero = True
        Else
            pinHandle = GCHandle.Alloc(checkBuffer, GCHandleType.Pinned)
            basePtr = pinHandle.AddrOfPinnedObject()
            startPtr = New System.IntPtr(basePtr.ToInt64() + checkOffset)
            nextPtr = New System.IntPtr(startPtr.ToInt64() + 1)
            countPtr = New System.IntPtr(checkLength - 1)
            Dim compareResult As Integer = NativeCrypto.Compare(startPtr, nextPtr, countPtr)
            pinHandle.Free()
            isZero = (compareResult = 0)
        End If
        ' Index 2 is the last byte of the range [1, 2], not its first, so only the shifted
        ' comparison can catch it.
        System.Diagnostics.Trace.Assert(Not isZero)

        '------------------------------------------------------------------
        '  Hex parsing
        '------------------------------------------------------------------
        ' The inputs are hidden strings; where they cannot be read (the hidden-string stand-in), a
        ' parse error is reported as a failed check like the others instead of failing the module.
        Try
            System.Diagnostics.Trace.Assert(ParseHexString(StringResolver.Lookup(-2108033111))(0) = 229)
            System.Diagnostics.Trace.Assert(ParseHexString(StringResolver.Lookup(-2108033102))(1) = 52)
            ' The third input must yield an empty array, not an exception.
            System.Diagnostics.Trace.Assert(ParseHexString(StringResolver.Lookup(-2108083508)).Length = 0)
        Catch ex As ArgumentException
            System.Diagnostics.Trace.Assert(False, ex.Message)
        End Try

        '------------------------------------------------------------------
        '  testing little endian
        '------------------------------------------------------------------
        Dim endianBuffer As Byte() = New Byte(8) {}
        Dim writeBuffer As Byte() = endianBuffer
        Dim writeIndex As Integer = 1
        Dim ullTestVariable As System.UInt64 = &H807060504030201UL
        ' Written least significant byte first from index 1, so byte n of the value lands at index
        ' n + 1 and index 0 stays untouched.
        writeBuffer(writeIndex + 0) = CByte(ullTestVariable And &HFFUL)
        writeBuffer(writeIndex + 1) = CByte((ullTestVariable >> 8) And &HFFUL)
        writeBuffer(writeIndex + 2) = CByte((ullTestVariable >> 16) And &HFFUL)
        writeBuffer(writeIndex + 3) = CByte((ullTestVariable >> 24) And &HFFUL)
        writeBuffer(writeIndex + 4) = CByte((ullTestVariable >> 32) And &HFFUL)
        writeBuffer(writeIndex + 5) = CByte((ullTestVariable >> 40) And &HFFUL)
        writeBuffer(writeIndex + 6) = CByte((ullTestVariable >> 48) And &HFFUL)
        writeBuffer(writeIndex + 7) = CByte((ullTestVariable >> 56) And &HFFUL)

        System.Diagnostics.Trace.Assert(endianBuffer(1) = 1)
        System.Diagnostics.Trace.Assert(endianBuffer(2) = 2)
        System.Diagnostics.Trace.Assert(endianBuffer(3) = 3)
        System.Diagnostics.Trace.Assert(endianBuffer(4) = 4)
        System.Diagnostics.Trace.Assert(endianBuffer(5) = 5)
        System.Diagnostics.Trace.Assert(endianBuffer(6) = 6)
        System.Diagnostics.Trace.Assert(endianBuffer(7) = 7)
        System.Diagnostics.Trace.Assert(endianBuffer(8) = 8)

        Dim readBackIndex As Int32 = 1
        Dim readBackBuffer As Byte() = endianBuffer
        ' Each byte is widened to ULong before shifting. VB masks a Byte shift count to 0-7, so
        ' shifting the Byte itself by 8 or more would not move it into place.
        System.Diagnostics.Trace.Assert((CULng(readBackBuffer(readBackIndex + 0)) Or
                                        (CULng(readBackBuffer(readBackIndex + 1)) << 8) Or
                                        (CULng(readBackBuffer(readBackIndex + 2)) << 16) Or
                                        (CULng(readBackBuffer(readBackIndex + 3)) << 24) Or
                                        (CULng(readBackBuffer(readBackIndex + 4)) << 32) Or
                                        (CULng(readBackBuffer(readBackIndex + 5)) << 40) Or
                                        (CULng(readBackBuffer(readBackIndex + 6)) << 48) Or
                                        (CULng(readBackBuffer(readBackIndex + 7)) << 56)) = &H807060504030201UL)

        '------------------------------------------------------------------
        '  Number of bits needed for a value
        '------------------------------------------------------------------
        Dim bitTestValue As Int64 = 1
        ' bitCount is the smallest n with 2^n >= value. So 1 needs 0 bits, 3 and 4 need 2, 5 to 8
        ' need 3 and 9 to 16 need 4, as the asserts below check.
        Dim bitCount As Integer = 0
        Dim shiftCount As Integer = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        ' Above 2^62 the loop would reach a shift of 63, where 1L << 63 is negative and still
        ' below the value. VB masks a shift of 64 back to 0, so the loop would never end; such
        ' values get 63 directly.
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 0)

        bitTestValue = 2
        bitCount = 0
        shiftCount = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 1)

        bitTestValue = 3
        bitCount = 0
        shiftCount = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 2)

        bitTestValue = 4
        bitCount = 0
        shiftCount = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 2)

        bitTestValue = 5
        bitCount = 0
        shiftCount = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 3)

        bitTestValue = 7
        bitCount = 0
        shiftCount = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 3)

        bitTestValue = 8
        bitCount = 0
        shiftCount = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 3)

        bitTestValue = 9
        bitCount = 0
        shiftCount = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 4)

        bitTestValue = 16
        bitCount = 0
        shiftCount = 0
        System.Diagnostics.Trace.Assert(bitTestValue > 0)
        If (bitTestValue > &H4000000000000000L) Then
            bitCount = 63
        Else
            shiftCount = 0
            While ((1L << shiftCount) < bitTestValue)
                shiftCount += 1
            End While
            bitCount = shiftCount
        End If
        System.Diagnostics.Trace.Assert(bitCount = 4)
    End Sub

    '----------------------------------------------------------------------------
    '   IsPrintableByte - determine if the character is ascii and printable
    '
    '   Space is the first printable character, so if less than space not printable
    '   126 is the last printable character
    '
    '   Return - true if the character is ascii and printable
    '----------------------------------------------------------------------------
    Friend Function IsPrintableByte(value As Byte) As Boolean

        If (value < &H20) Then
            Return False
        End If

        If (value > &H7E) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same 0x20-0x7E rule as IsPrintableByte for every byte; an empty array counts as printable.
    ''' </summary>
    Friend Function IsPrintableBytes(values() As Byte) As Boolean
        Dim index As System.Int32
        For index = 0 To values.Length - 1 Step 1
            If (values(index) < &H20) Then Return False
            If (values(index) > &H7E) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Unlike ParseHexString, this removes only the looked-up text and outer whitespace. The result
    ''' must be non-empty with an even digit count: 6 digits give 3 bytes.
    ''' </summary>
    Friend Function HexToBytes(hexText As String) As Byte()

        ' remove ws
        hexText = hexText.Replace(StringResolver.Lookup(-2108088672), System.String.Empty).Trim()
        ' must be even count
        System.Diagnostics.Trace.Assert((hexText.Length And 1) = 0)
        System.Diagnostics.Trace.Assert(hexText.Length > 0)
        Dim byteCount As System.Int64 = hexText.Length \ 2
        Dim result(CInt(byteCount - 1)) As Byte
        Dim byteIndex As System.Int32
        For byteIndex = 0 To CInt(byteCount - 1) Step 1
            ' Each pair goes through CByte with a prefix; a pair that does not parse throws, so no
            ' partial array is returned.
            result(byteIndex) = CByte(StringResolver.Lookup(-2108051634) + hexText.Substring(byteIndex * 2, 2))
        Next
        Return result
    End Function

    Friend Function ClampULong(ByVal value As UInt64, ByVal minValue As UInt64, ByVal maxValue As UInt64) As UInt64

        If (value > maxValue) Then Return maxValue
        If (value < minValue) Then Return minValue
        Return value

    End Function

    Friend Function ClampShort(ByVal value As Int16, ByVal minValue As Int16, ByVal maxValue As Int16) As Int16

        If (value > maxValue) Then Return maxValue
        If (value < minValue) Then Return minValue
        Return value

    End Function

    Friend Function ParseLongFromText(ByVal text As String) As Int64

        Dim result As Int64
        Dim aux1 As Int64
        Dim aux2 As Int64

        text = ResolveString(text)

        result = 0
        aux1 = 0
        aux2 = 0

        ' A zero return yields 0, so a failed parse cannot be told apart from a parsed zero.
        If (NativeMethods3.GetDiskFreeSpaceEx(text, result, aux1, aux2) = 0) Then
            Return 0
        End If

        Return result
    End Function

    Friend Function ParseLongLiteral(ByVal text As String) As Int64
        Dim result As Int64
        ' Upper-casing first makes the prefix and suffix tests case-insensitive.
        text = text.ToUpperInvariant()

        ' The two-character prefix is tested before the one-character forms. Each recognised
        ' marker is stripped and replaced by the looked-up prefix before conversion.
        If (Left(text, 2) = StringResolver.Lookup(-2108033146)) Then
            result = CLng(StringResolver.Lookup(-2108051634) + text.Substring(2, text.Length - 2))

        ElseIf (Left(text, 1) = StringResolver.Lookup(-2108033137)) Then
            result = CLng(StringResolver.Lookup(-2108051634) + text.Substring(1, text.Length - 1))

        ElseIf (Right(text, 1) = StringResolver.Lookup(-2108033129)) Then
            result = CLng(StringResolver.Lookup(-2108051634) + text.Substring(0, text.Length - 1))
        Else
            ' Without a marker the text goes to CLng unchanged; text that does not convert throws.
            result = CLng(text)
        End If
        Return result
    End Function

    Friend Function ParseULongLiteral(ByVal text As String) As UInt64
        Dim result As UInt64
        text = text.ToUpperInvariant()

        If (Left(text, 2) = StringResolver.Lookup(-2108033146)) Then
            result = CULng(StringResolver.Lookup(-2108051634) + text.Substring(2, text.Length - 2))

        ElseIf (Left(text, 1) = StringResolver.Lookup(-2108033137)) Then
            result = CULng(StringResolver.Lookup(-2108051634) + text.Substring(1, text.Length - 1))

        ElseIf (Right(text, 1) = StringResolver.Lookup(-2108033129)) Then
            result = CULng(StringResolver.Lookup(-2108051634) + text.Substring(0, text.Length - 1))
        Else
            ' Text for a negative number cannot convert to UInt64 and throws.
            result = CULng(text)
        End If

        Return result
    End Function

    ''' <summary>
    ''' NextDouble is in [0, 1), so for a positive maxValue the result runs from 0 to maxValue - 1:
    ''' 10 gives 0 to 9, and 0 always gives 0.
    ''' </summary>
    Friend Function NextRandomLong(ByVal maxValue As Int64) As Int64
        SyncLock _random
            Return CLng(Math.Floor(maxValue * _random.NextDouble()))
        End SyncLock
    End Function

    ''' <summary>
    ''' Includes aIndex and excludes aEnd: (5, 8) yields 5, 6 or 7.
    ''' </summary>
    Friend Function NextRandomLongInRange(ByVal aIndex As Int64, aEnd As Int64) As Int64
        Return NextRandomLong(aEnd - aIndex) + aIndex
    End Function

    ''' <summary>
    ''' The caller owns the pinned handle and keeps offheap + len inside the pinned object. Nothing
    ''' here checks bounds or frees the handle.
    ''' </summary>
    Friend Function IsZeroBytesPinned(ByVal aBuffer As GCHandle, ByVal offheap As Int64, ByVal len As Int32) As Boolean
        Dim ptr As System.IntPtr
        Dim nextPtr As System.IntPtr
        Dim countPtr As System.IntPtr
        Dim cmpret As Int32
        If (len = 0) Then
            Return True
        End If
        ptr = New System.IntPtr(aBuffer.AddrOfPinnedObject().ToInt64() + offheap)
        ' A nonzero first byte ends the test without the native comparison.
        If Marshal.ReadByte(ptr) <> 0 Then
            Return False
        End If

        If (len = 1) Then
            Return True
        End If
        ' dest pt
        nextPtr = New System.IntPtr(ptr.ToInt64() + 1)
        countPtr = New System.IntPtr(len - 1)
        ' zero is equality
        cmpret = NativeCrypto.Compare(ptr, nextPtr, countPtr)

        Return (cmpret = 0)
    End Function

    Friend Function IsZeroBytesRange(ByVal aBuffer() As Byte, ByVal offheap As Int64, ByVal len As Int32) As Boolean

        ' Precondition: the range must lie inside the array, since the raw pointers below are not
        ' bounds-checked.
        System.Diagnostics.Trace.Assert((offheap + len) <= aBuffer.Length)

        If (len = 0) Then
            Return True
        End If

        If (len = 1) Then
            Return True
        End If

        Dim pinHandle As GCHandle
        Dim ptr As System.IntPtr
        Dim nextPtr As System.IntPtr
        Dim countPtr As System.IntPtr
        Dim cmpState As Integer
        ' Pinned only for the comparison and freed right after it.
        pinHandle = GCHandle.Alloc(aBuffer, GCHandleType.Pinned)
        ptr = New System.IntPtr(pinHandle.AddrOfPinnedObject().ToInt64() + offheap)
        nextPtr = New System.IntPtr(ptr.ToInt64() + 1)
        countPtr = New System.IntPtr(len - 1)
        cmpState = NativeCrypto.Compare(ptr, nextPtr, countPtr)

        pinHandle.Free()

        Return (cmpState = 0)
    End Function

    Friend Sub DoEventsThrottled()
        ' process pending UI messages at most every 200 ms
        If ((Now.Subtract(_lastDoEvents)).TotalMilliseconds > 200) Then
            System.Windows.Forms.Application.DoEvents()
            ' Stamped after DoEvents returns, so time spent in the handlers it runs does not count
            ' toward the next 200 ms. Those handlers can re-enter the caller's code.
            _lastDoEvents = Now
        End If
    End Sub

    Friend Function FormatInt(ByVal aMax As System.Int32) As String
        Dim args(0) As System.Object
        args(0) = aMax
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "%%3NNT:VTA", args), System.String)
    End Function

    Friend Function LocateForm(ByVal aMessage As String, ByVal aStart As System.Windows.Forms.Form) As System.Windows.Forms.Form
        Dim args(1) As System.Object
        args(0) = aMessage
        args(1) = aStart
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "9:;38T:VT?", args), System.Windows.Forms.Form)
    End Function

    Friend Sub SetFormOwner(ByVal form As System.Windows.Forms.Form, aMain As System.Windows.Forms.Form)
        Dim args(1) As System.Object
        args(0) = form
        args(1) = aMain
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "I$pCiT:VU%", args)
    End Sub

    Friend Function ParseHexString(ByVal bText As String) As Byte()
        'Converts a String representation WRITTEN IN HEX EG 0F2E5 to a byte array
        Dim bRet As String = String.Empty
        Dim i As Integer

        'severely overkill but allow for some basic flexibility in input format
        bText = bText.Replace(StringResolver.Lookup(-2108088672), String.Empty)
        bText = bText.Replace(StringResolver.Lookup(-2108067547), String.Empty)
        bText = bText.Replace(StringResolver.Lookup(-2108081369), String.Empty)

        'strip whitespace
        For i = 0 To bText.Length - 1
            If (System.Char.IsWhiteSpace(bText(i)) = False) Then
                bRet = bRet + bText(i)
            End If
        Next

        'Illegal string length
        If ((bRet.Length Mod 2) <> 0) Then
            ' Checked after stripping, so separators and whitespace do not count toward the
            ' length.
            Throw New ArgumentException(StringResolver.Lookup(-2108033121))
        End If

        'Convert hex string to byte array
        bRet = bRet.ToUpperInvariant()
        ' Upper-cased text is read in pairs: 4 digits give 2 bytes, and an empty input gives an
        ' empty array.
        Dim iCount As Integer = bRet.Length \ 2
        Dim iIndex As Integer

        Dim bReturn(iCount - 1) As Byte
        For iIndex = 0 To iCount - 1
            Try
                bReturn(iIndex) = _hexTable(bRet.Substring(iIndex * 2, 2))
            Catch
                ' A pair missing from the table is reported as ArgumentException rather than the
                ' dictionary's lookup error.
                Throw New ArgumentException(StringResolver.Lookup(-2108033450))
            End Try
        Next

        Return bReturn
    End Function

    Friend Function ContainsAsciiBytes(
        ByVal sbuff() As Byte,
        ByVal sTag As String) As Boolean
        ' An empty or missing tag never matches, and a buffer shorter than the tag cannot contain
        ' it.
        If String.IsNullOrEmpty(sTag) Then Return False
        If sbuff.Length < sTag.Length Then Return False
        Dim startIndex As System.Int32
        Dim patternIndex As System.Int32
        'Convert the string to byte array
        Dim sEncoding As System.Text.Encoding = System.Text.Encoding.ASCII
        ' Encoding.ASCII turns characters above 0x7F into ?, so such a tag searches for ? bytes.
        Dim bPattern() As Byte = sEncoding.GetBytes(sTag)
        Dim bComparesMatch As Boolean
        'This is a non optimized byte array search: the plus is it's easy to understand
        For startIndex = 0 To sbuff.Length - bPattern.Length
            ' The last start tried is sbuff.Length - bPattern.Length, which keeps every compared
            ' index inside the buffer: a 10-byte buffer and a 3-byte tag try starts 0 to 7.
            bComparesMatch = True
            For patternIndex = 0 To bPattern.Length - 1
                If (Not (sbuff(startIndex + patternIndex) = bPattern(patternIndex))) Then
                    bComparesMatch = False
                    Exit For
                End If
            Next
            If (bComparesMatch = True) Then Return True
        Next

        Return False
    End Function

    Friend Sub SetFormCaption(ByVal afile As String, ByVal form As System.Windows.Forms.Form)
        Dim args(1) As System.Object
        args(0) = afile
        args(1) = form
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "*1<4^T:VU'", args)
    End Sub

    ''' <summary>
    ''' The folder path with a directory separator at its end, ready for a name to be appended.
    ''' </summary>
    Friend Function ResolveString(ByVal text As String) As String
        If text.EndsWith(IO.Path.DirectorySeparatorChar) Then Return text
        Return text & IO.Path.DirectorySeparatorChar
    End Function

    Friend Function ComputeMean(ByVal list As System.Collections.Generic.List(Of Double)) As Double
        Dim aMean As Double = 0
        ' Each item is divided by the count before adding. An empty list skips the loop and
        ' returns 0.
        Dim h As Double = list.Count
        Dim index As System.Int32
        For index = 0 To list.Count - 1 Step 1
            aMean += (CType(list.Item(index), Double)) / h
        Next
        Return aMean
    End Function

    ''' <summary>
    ''' Calculates the population standard deviation
    ''' </summary>
    ''' <param name="list">List of measurements</param>
    Friend Function ComputeStdDev(ByVal list As System.Collections.Generic.List(Of Int64)) As Double

        Dim aCount As System.Int32
        Dim sum As Double = 0
        ' Population form, divided by the count rather than count - 1. For 2, 4, 4, 4, 5, 5, 7, 9
        ' the mean is 5 and the squared deviations sum to 32, so 32 / 8 = 4 and the result is 2.
        ' An empty list gives 0 / 0, which is NaN.
        Dim month As Double = list.Count
        Dim aMean As Double
        Dim y As Double = 0
        Dim meanIndex As System.Int32 = 0
        aMean = 0
        y = list.Count
        For meanIndex = 0 To list.Count - 1
            aMean += CType(list(meanIndex), Double) / y
        Next

        For aCount = 0 To list.Count - 1
            sum += Math.Pow((CType(list(aCount) - aMean, Double)), 2)
        Next
        ' Answer is square root of this amount
        Return Math.Sqrt((sum) / (month))
    End Function

    ''' <summary>
    ''' Returns the input itself when it is already valid. Otherwise it returns a copy with each bad
    ''' character replaced by one underscore (a&lt;b becomes a_b), and that copy can be empty after
    ''' trimming.
    ''' </summary>
    Friend Function SanitizeFileName(ByVal rawtext As String) As String

        Dim low As Integer = rawtext.Length

        If (low = 0) Then
            Return rawtext
        End If
        Dim currentChar As System.Char
        Dim charCode As Integer
        'trim any extraneous whitespace
        If (System.Char.IsWhiteSpace(rawtext(0)) = True OrElse
            Char.IsWhiteSpace(rawtext(low - 1))) Then

            ' Trimmed only when an end is whitespace, so a valid name comes back as the same
            ' string.
            rawtext = rawtext.Trim()
            low = rawtext.Length

            If (low = 0) Then
                Return rawtext
            End If

        End If

        Dim itemp As Integer
        Dim siFileName As Boolean = True

        For itemp = 0 To low - 1

            charCode = AscW(rawtext(itemp))

            ' Control characters are rejected even without the table.
            If (charCode < &H20) Then
                siFileName = False
                Exit For
            ElseIf (_invalidFileChars(charCode)) Then
                siFileName = False
                Exit For
            End If

        Next

        ' Filenames may not end in a period
        If (rawtext(low - 1) = "."c) Then
            ' A name ending in a period takes the rebuilding path even when every character is
            ' valid.
            siFileName = False
        End If

        '-----------------------------------------------------------------------
        '  if the string contains invalid characters, we will replace them
        '  with an underscore
        '-----------------------------------------------------------------------
        If (siFileName = True) Then
            Return rawtext
        End If

        Dim d As System.String
        ' The builder is shared, so the whole rebuild runs under its lock. Remove clears text left
        ' by the previous call.
        SyncLock _sanitizeBuilder

            _sanitizeBuilder.Remove(0, _sanitizeBuilder.Length)
            Dim i As System.Int32
            For i = 0 To low - 1
                currentChar = rawtext(i)
                charCode = AscW(currentChar)

                If (charCode < &H20) Then
                    _sanitizeBuilder.Append("_"c)
                ElseIf (_invalidFileChars(charCode)) Then
                    _sanitizeBuilder.Append("_"c)
                Else
                    _sanitizeBuilder.Append(currentChar)
                End If
            Next

            ' Trimming can expose a trailing period, and removing a period can expose a space; the
            ' loop below keeps stripping both.
            d = _sanitizeBuilder.ToString().Trim()
            '-----------------------------------------------------------------------
            '   Don't end a filename with a period, the period is used to
            '   separate the name from the "extension".
            '-----------------------------------------------------------------------
            While (d.EndsWith(StringResolver.Lookup(-2108081369), StringComparison.Ordinal))
                d = Left(d, d.Length - 1).Trim()
            End While

            Return d

        End SyncLock
    End Function

    ''' <summary>
    ''' Keeps only ASCII 0-9 and joins them, ignoring signs and separators: -1,234 and 12a34 both
    ''' become 1234.
    ''' </summary>
    Friend Function ParseDigitsOrDefault(ByVal rawtext As String, ByVal errVal As Int64) As Int64

        Dim tempString As String = String.Empty
        'copy only digits and create a number out of those

        Dim X As Integer = rawtext.Length - 1
        For i As Integer = 0 To X Step 1

            Dim c As Integer = AscW(rawtext(i))
            Dim isDigit As Boolean = False

            If (c < &H30) Then
                isDigit = False
            ElseIf (c > &H39) Then
                isDigit = False
            Else
                isDigit = True
            End If

            If (isDigit) Then
                tempString += rawtext(i)
            End If
        Next

        ' No digits returns errVal; more digits than an Int64 holds make CLng throw.
        If (tempString.Length = 0) Then
            Return errVal
        Else
            Return CLng(tempString)
        End If
    End Function

    ''' <summary>
    ''' Makes the second list hold the same items as the first list
    ''' </summary>
    ''' <param name="newList"></param>
    ''' <param name="myList"></param>
    Friend Sub CopyListContents(Of T)(
        ByVal newList As System.Collections.Generic.List(Of T),
        ByVal myList As System.Collections.Generic.List(Of T)
        )

        ' newList is the source and myList is the one changed, keeping its identity. With 5 target
        ' items and 3 source items, 3 are overwritten and 2 removed; with 2 and 4, 2 are
        ' overwritten and 2 appended.
        Dim newCount As Integer = newList.Count
        Dim compareCount As Integer = myList.Count
        Dim minCount As Integer = Math.Min(newCount, compareCount)

        '-------------------------------------------------------------------------------------
        '   Replace the values in the buffer with the values in the other list if they exist.
        '-------------------------------------------------------------------------------------
        If (myList.Capacity < newCount) Then
            ' Grown once with 10 spare slots so the appends below do not reallocate.
            myList.Capacity = newCount + 10
        End If
        Dim i As Integer
        For i = 0 To minCount - 1 Step 1
            myList.Item(i) = newList.Item(i)
        Next i
        '-------------------------------------------------------------------------------------
        '   If the lengths vary, we remove or add any values in the tail of the list
        '-------------------------------------------------------------------------------------
        If (newCount <> compareCount) Then

            If (compareCount > minCount) Then
                ' too much data in my list
                myList.RemoveRange(minCount, compareCount - minCount)
            End If

            ' grab the caller's remaining list items
            For i = minCount To newCount - 1 Step 1
                myList.Add(newList.Item(i))
            Next i

        End If
    End Sub

    ''' <summary>
    ''' Reads the CPU usage counter, 0 if it is not available
    ''' </summary>
    Friend Function ReadCpuUsage() As Double
        ' Exceptions from NextValue are swallowed and reported as 0, the same as a missing
        ' counter.
        Try
            If (_cpuCounter Is Nothing) Then
                Return 0
            End If
            Return _cpuCounter.NextValue()
        Catch
            Return 0
        End Try
    End Function

    Private Sub InitCpuCounter()
        Dim procname As String = Process.GetCurrentProcess().ProcessName
        _cpuCounter = Nothing
    End Sub

    Friend Sub RefreshComboBox(ByVal obj As System.Windows.Forms.ComboBox)
        Dim args(0) As System.Object
        args(0) = obj
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "3162%T:VTr", args)
    End Sub

    Friend Function GetComboEncoding(obj As System.Windows.Forms.ComboBox) As System.Text.Encoding
        Dim args(0) As System.Object
        args(0) = obj
        Dim selectedEncoding As System.Text.Encoding
        selectedEncoding = DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), ".%$EiT:VU4", args), System.Text.Encoding)
        Return selectedEncoding
    End Function

    ''' <summary>
    ''' Allocates a new buffer if the current one is smaller than wanted.
    ''' A buffer that is large enough is kept and, if requested, cleared.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="buf"></param>
    ''' <param name="aNewSize">Highest index needed</param>
    ''' <param name="clearContent">If true, an existing buffer that is large enough is cleared.</param>
    Friend Sub EnsureArraySize(Of T)(ByRef buf() As T, ByVal aNewSize As Integer, ByVal clearContent As Boolean)

        ' buf must already exist, since its Length is read. aNewSize is the highest index: a
        ' Length of 10 is kept for 9 and replaced by 11 elements for 10.
        Dim lastIndex As System.Int32 = buf.Length - 1

        If (aNewSize <= lastIndex) Then

            If clearContent Then
                Array.Clear(buf, 0, buf.Length)
            End If

            Return

        End If

        ' ReDim without Preserve drops the old contents and the new array is zero-filled, so
        ' clearContent does not matter on this path.
        ReDim buf(aNewSize)

        Return
    End Sub

    ''' <summary>
    ''' Allocates a new 2d array if the current one is smaller than wanted in either dimension.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="buf"></param>
    ''' <param name="aNewSize0">Highest index needed in the first dimension</param>
    ''' <param name="aNewSize1">Highest index needed in the second dimension</param>
    Friend Sub EnsureMatrixSize(Of T)(ByRef buf(,) As T, ByVal aNewSize0 As Int64, ByVal aNewSize1 As Int64)

        Dim upper0 As System.Int64 = UBound(buf, 1)

        Dim upper1 As System.Int64 = UBound(buf, 2)

        ' Kept only when both dimensions already reach the wanted index; otherwise the contents
        ' are discarded.
        If (aNewSize0 <= upper0) AndAlso (aNewSize1 <= upper1) Then
            Return
        End If

        ' Each dimension only grows: bounds (3, 5) with a request for (4, 2) become (4, 5).
        Dim newUpper0 As System.Int64 = Math.Max(upper0, aNewSize0)

        Dim newUpper1 As System.Int64 = Math.Max(upper1, aNewSize1)

        ' Bounds past Int32 make CInt throw.
        ReDim buf(CInt(newUpper0), CInt(newUpper1))

        Return
    End Sub

    ''' <summary>
    ''' Checks whether the given file can be opened
    ''' </summary>
    ''' <param name="FolderName">File as string.</param>
    ''' <returns>Can be opened (True) Or Not (False)</returns>
    Friend Function CanOpenFile(ByVal FolderName As String) As Boolean

        Dim fileHandle As System.IntPtr = NativeMethods3.CreateFile(StringResolver.Lookup(-2108049143) + FolderName, &H80000000UI, 3UI, System.IntPtr.Zero, 3UI, 0UI, System.IntPtr.Zero)

        ' Only a result different from NativeMethods3.InvalidHandleValue counts as success.
        If (fileHandle = NativeMethods3.InvalidHandleValue) Then
            Return False
        End If

        NativeMethods3.CloseHandle(fileHandle)

        Return True
    End Function

    Friend Sub ShowContextMenuBelow(ByVal btn As System.Windows.Forms.Button, ByVal mnu As System.Windows.Forms.ContextMenuStrip)

        ' Show(Point) takes screen coordinates, hence PointToScreen of the button's top-left
        ' corner.
        Dim buttonTopLeft As System.Drawing.Point = btn.PointToScreen(New System.Drawing.Point(0, 0))
        ' Get the screen location of the bottom left of our button
        buttonTopLeft.Y += btn.Height

        ' Pass that in as the location to show our popup menu
        mnu.Show(buttonTopLeft)
    End Sub

    Friend Function IsLegacyWindows() As Boolean
        ' ToLower uses the current culture.
        Dim rs As String = New Microsoft.VisualBasic.Devices.ComputerInfo().OSFullName.ToLower()
        Return rs.Contains(StringResolver.Lookup(-2108036793)) OrElse rs.Contains(StringResolver.Lookup(-2108036784))
    End Function

    Friend Function DetectEncoding(
        ByVal data() As Byte,
        ByRef sRet As String,
        ByVal lim As Int32
        ) As System.Text.Encoding

        Dim scanIndex As Int32
        ' When a byte-order mark is found, sRet leaves the mark out; text from the later
        ' heuristics includes every byte.
        If data.Length >= 4 AndAlso data(0) = &H0 AndAlso data(1) = &H0 AndAlso data(2) = &HFE AndAlso data(3) = &HFF Then
            ' Identify UTF32-BE Marker
            sRet = System.Text.Encoding.GetEncoding(StringResolver.Lookup(-2108036831)).GetString(data, 4, data.Length - 4)
            Return System.Text.Encoding.GetEncoding(StringResolver.Lookup(-2108036831))
        End If
        ' The UTF-32 little-endian mark FF FE 00 00 begins with the UTF-16 little-endian mark FF
        ' FE. This test has to run before the two-byte one below, or UTF-32 text would be decoded
        ' as UTF-16.
        If data.Length >= 4 AndAlso data(0) = &HFF AndAlso data(1) = &HFE AndAlso data(2) = &H0 AndAlso data(3) = &H0 Then
            ' Identify UTF32-LE Marker
            sRet = System.Text.Encoding.UTF32.GetString(data, 4, data.Length - 4)
            Return System.Text.Encoding.UTF32
        End If
        If (data.Length >= 2) AndAlso (data(0) = &HFE) AndAlso (data(1) = &HFF) Then
            ' Identify UTF16-BE (Big-endian) Marker
            sRet = System.Text.Encoding.BigEndianUnicode.GetString(data, 2, data.Length - 2)
            Return System.Text.Encoding.BigEndianUnicode
        End If
        If (data.Length >= 2) AndAlso (data(0) = &HFF) AndAlso (data(1) = &HFE) Then
            ' Identify UTF16-LE (Little-endian) Marker
            sRet = System.Text.Encoding.Unicode.GetString(data, 2, data.Length - 2)
            Return System.Text.Encoding.Unicode
        End If
        If (data.Length >= 3 AndAlso data(0) = &HEF AndAlso data(1) = &HBB AndAlso data(2) = &HBF) Then
            ' Identify UTF8 Marker
            sRet = System.Text.Encoding.UTF8.GetString(data, 3, data.Length - 3)
            Return System.Text.Encoding.UTF8
        End If
        ' A lim of 0 or beyond the data means the whole array. The heuristics look only at the
        ' first lim bytes, but the returned text always decodes every byte.
        If (lim = 0) Then
            lim = data.Length
        ElseIf (lim > data.Length) Then
            lim = data.Length
        End If

        ' Set only by a well-formed multi-byte sequence and cleared by any invalid byte. Pure
        ' ASCII leaves it False and falls through to the tests below.
        Dim utf8bom As Boolean = False
        scanIndex = 0

        ' Stopping four bytes short of lim keeps the lookahead of up to three continuation bytes
        ' inside the first lim bytes; the last four are not examined.
        While (scanIndex < lim - 4)

            ' Lead bytes C2-DF take one continuation byte, E0-EF two and F0-F4 three; continuation
            ' bytes are 80-BF.
            If (data(scanIndex) <= &H7F) Then
                scanIndex = scanIndex + 1

            ElseIf ((data(scanIndex) >= &HC2 AndAlso data(scanIndex) < &HE0) AndAlso
                (data(scanIndex + 1) >= &H80 AndAlso data(scanIndex + 1) < &HC0)) Then

                scanIndex = scanIndex + 2
                utf8bom = True

            ElseIf ((data(scanIndex) >= &HE0 AndAlso data(scanIndex) < &HF0) AndAlso
                    (data(scanIndex + 1) >= &H80 AndAlso data(scanIndex + 1) < &HC0) AndAlso
                    (data(scanIndex + 2) >= &H80 AndAlso data(scanIndex + 2) < &HC0)) Then

                scanIndex = scanIndex + 3
                utf8bom = True

            ElseIf ((data(scanIndex) >= &HF0 AndAlso data(scanIndex) < &HF5) AndAlso
                    (data(scanIndex + 1) >= &H80 AndAlso data(scanIndex + 1) < &HC0) AndAlso
                    (data(scanIndex + 2) >= &H80 AndAlso data(scanIndex + 2) < &HC0) AndAlso
                    (data(scanIndex + 3) >= &H80 AndAlso data(scanIndex + 3) < &HC0)) Then

                scanIndex += 4
                utf8bom = True

            Else

                utf8bom = False
                Exit While

            End If
        End While

        If utf8bom Then
            sRet = System.Text.Encoding.UTF8.GetString(data)
            Return System.Text.Encoding.UTF8
        End If
        Dim evenIndex As Int32

        Dim nullCount As Int32 = 0

        ' ten percent
        Const threshold As Double = 0.1

        For evenIndex = 0 To lim - 1 Step 2
            If (data(evenIndex) = 0) Then
                nullCount += 1
            End If
        Next
        ' The ratio is taken over lim. For lim 100, 11 zero bytes at even positions give 0.11 >
        ' 0.1 and select big-endian UTF-16.
        If (nullCount / lim > threshold) Then
            '   We assume the first byte of every char is null meaning this is ASCII in big-endian byte order
            sRet = System.Text.Encoding.BigEndianUnicode.GetString(data)
            Return System.Text.Encoding.BigEndianUnicode
        End If
        Dim oddIndex As Int32
        nullCount = 0

        For oddIndex = 1 To lim - 1 Step 2
            If (data(oddIndex) = 0) Then
                nullCount += 1
            End If
        Next
        ' This ratio is over lim \ 2: for lim 100, 6 zero bytes at odd positions give 6 / 50 =
        ' 0.12. With lim below 2 it is 0 / 0, which is NaN and never exceeds the threshold.
        If nullCount / (lim \ 2) > threshold Then
            '   We assume the second byte of every char is null meaning this is little-endian
            sRet = System.Text.Encoding.Unicode.GetString(data)
            Return System.Text.Encoding.Unicode
        End If
        Dim aMax_ As Int32
        Dim eip As Boolean
        Dim nameBytes As System.Byte()
        Dim encodingName As System.String
        '-----------------------------------------------------------------------
        ' look for a charset= or encoding= declaration
        '-----------------------------------------------------------------------
        For aMax_ = 0 To lim - 9 - 1 Step 1

            ' Starts run only to lim - 10, so all nine compared bytes stay inside the first lim
            ' bytes.
            eip = False

            ' Each position accepts the lower- or upper-case letter, so charset= matches in any
            ' case.
            If ((data(aMax_ + 0) = CType(&H63, Byte) OrElse data(aMax_ + 0) = CType(&H43, Byte)) AndAlso
                (data(aMax_ + 1) = CType(&H68, Byte) OrElse data(aMax_ + 1) = CType(&H48, Byte)) AndAlso
                (data(aMax_ + 2) = CType(&H61, Byte) OrElse data(aMax_ + 2) = CType(&H41, Byte)) AndAlso
                (data(aMax_ + 3) = CType(&H72, Byte) OrElse data(aMax_ + 3) = CType(&H52, Byte)) AndAlso
                (data(aMax_ + 4) = CType(&H73, Byte) OrElse data(aMax_ + 4) = CType(&H53, Byte)) AndAlso
                (data(aMax_ + 5) = CType(&H65, Byte) OrElse data(aMax_ + 5) = CType(&H45, Byte)) AndAlso
                (data(aMax_ + 6) = CType(&H74, Byte) OrElse data(aMax_ + 6) = CType(&H54, Byte)) AndAlso
                (data(aMax_ + 7) = CType(&H3D, Byte))) Then

                eip = True

            End If
            If ((data(aMax_ + 0) = CType(&H65, Byte) OrElse data(aMax_ + 0) = CType(&H45, Byte)) AndAlso
                (data(aMax_ + 1) = CType(&H6E, Byte) OrElse data(aMax_ + 1) = CType(&H4E, Byte)) AndAlso
                (data(aMax_ + 2) = CType(&H63, Byte) OrElse data(aMax_ + 2) = CType(&H43, Byte)) AndAlso
                (data(aMax_ + 3) = CType(&H6F, Byte) OrElse data(aMax_ + 3) = CType(&H4F, Byte)) AndAlso
                (data(aMax_ + 4) = CType(&H64, Byte) OrElse data(aMax_ + 4) = CType(&H44, Byte)) AndAlso
                (data(aMax_ + 5) = CType(&H69, Byte) OrElse data(aMax_ + 5) = CType(&H49, Byte)) AndAlso
                (data(aMax_ + 6) = CType(&H6E, Byte) OrElse data(aMax_ + 6) = CType(&H4E, Byte)) AndAlso
                (data(aMax_ + 7) = CType(&H67, Byte) OrElse data(aMax_ + 7) = CType(&H47, Byte)) AndAlso
                (data(aMax_ + 8) = CType(&H3D, Byte))) Then

                eip = True

            End If
            If (eip = True) Then

                ' The first letter tells which keyword matched: 8 bytes skip charset=, 9 skip
                ' encoding=.
                If ((data(aMax_ + 0) = CType(&H63, Byte)) OrElse (data(aMax_ + 0) = CType(&H43, Byte))) Then
                    aMax_ = aMax_ + 8
                Else
                    aMax_ = aMax_ + 9
                End If

                ' Skip a quote after the = sign
                If ((data(aMax_) = &H22) OrElse (data(aMax_) = &H27)) Then
                    aMax_ = aMax_ + 1
                End If

                Dim start As Int32 = aMax_

                ' The name runs over ASCII letters, digits, - and _ and stops at lim, even
                ' mid-name.
                While ((aMax_ < lim) AndAlso
                    (
                        (data(aMax_) = &H5F) OrElse     ' _
                        (data(aMax_) = &H2D) OrElse     ' -
                        (data(aMax_) >= &H30 AndAlso data(aMax_) <= &H39) OrElse    ' 0-9
                        (data(aMax_) >= &H61 AndAlso data(aMax_) <= &H7A) OrElse    ' a-z
                        (data(aMax_) >= &H41 AndAlso data(aMax_) <= &H5A)           ' A-Z
                    )
                )
                    aMax_ += 1
                End While

                Dim min_Len_ As Int32 = aMax_ - start

                nameBytes = New Byte(min_Len_ - 1) {}

                System.Array.Copy(data, start, nameBytes, 0, aMax_ - start)

                Try
                    encodingName = System.Text.Encoding.ASCII.GetString(nameBytes)
                    ' GetEncoding throws for an unknown or empty name. The Catch then ends the
                    ' search, so only the first declaration found is ever tried.
                    sRet = System.Text.Encoding.GetEncoding(encodingName).GetString(data)
                    Return System.Text.Encoding.GetEncoding(encodingName)
                Catch
                    ' Just don't set any encoding if there's an issue
                    Exit For
                End Try
            End If
        Next

        ' Encoding.Default is the system ANSI code page on .NET Framework. Empty input also ends
        ' here, with empty text.
        sRet = System.Text.Encoding.Default.GetString(data)

        Return System.Text.Encoding.Default
    End Function

    Friend Function GetInvokerText() As String
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "m?j</T:VU]", Nothing), System.String)
    End Function

    <Serializable>
    Public NotInheritable Class EngineException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Lets the runtime rebuild the exception when it is deserialized, as &lt;Serializable&gt;
        ''' exception types need.
        ''' </summary>
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
                        ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

    ''' <summary>
    ''' A table of Int64 pairs plus checksum, timestamp, name and flags, saved and loaded as one
    ''' fixed-order binary record through BinaryIo.
    ''' </summary>
    Friend NotInheritable Class MapSerializer
        Friend ReadOnly _entries As SplitDictionary(Of Int64, Int64)
        Friend Checksum As Int64
        Friend Timestamp As Int64
        Private _name As System.String
        Friend Flags As Int64

        Friend Sub New()
            _entries = New SplitDictionary(Of Int64, Int64)()
            Checksum = 0
            Timestamp = 0
            _name = System.String.Empty
            Flags = 0
        End Sub

        Friend Sub New(
            ByVal paopath As String
            )
            _entries = New SplitDictionary(Of Int64, Int64)()
            Checksum = 0
            Timestamp = 0
            _name = System.String.Empty
            Flags = 0

            _name = paopath
        End Sub

        Private Function GetName() As String
            Return _name
        End Function

        Friend Function GetFlags() As Int64
            Return Flags
        End Function

        ''' <summary>
        ''' Record layout, all integers least significant byte first: Int32 count, then count pairs
        ''' of Int64 key and Int64 value, then Int64 Checksum and Int64 Timestamp. Next comes an
        ''' Int32 name length (-1 for Nothing, 0 for empty, otherwise the UTF-8 byte count followed
        ''' by the bytes), then Int64 Flags. LoadEntries reads the same order, so both must change
        ''' together.
        ''' </summary>
        Friend Sub SaveEntries()
            Dim entryValue As Int64
            Dim nameText As String
            Dim fsoNameByte() As Byte
            ' The count is taken before the loop. If the table changed while saving, the count
            ' would not match the pairs written.
            Dim low As System.Int32 = _entries.Count
            Dim buff() As Byte = Nothing
            Dim offsetIndex As Int32 = 0
            Dim valueHolder As Int32 = 0
            Dim longHolder As Int64 = 0

            '-----------------------------------------------------------------------
            '   write the number of entries
            '-----------------------------------------------------------------------
            valueHolder = low
            offsetIndex = 0
            ' Every field is staged in BinaryIo.Buffer before writing. That array must hold at least
            ' 8 bytes and must not be used elsewhere during a save.
            buff = BinaryIo.Buffer

            buff(offsetIndex + 0) = CType(valueHolder And &HFF, Byte)
            buff(offsetIndex + 1) = CType((valueHolder >> 8) And &HFF, Byte)
            buff(offsetIndex + 2) = CType((valueHolder >> 16) And &HFF, Byte)
            buff(offsetIndex + 3) = CType((valueHolder >> 24) And &HFF, Byte)

            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            For Each fileKeyValue As System.Collections.Generic.KeyValuePair(Of Int64, Int64) In _entries

                entryValue = fileKeyValue.Key
                buff = Nothing
                offsetIndex = 0
                longHolder = 0
                buff = BinaryIo.Buffer
                offsetIndex = 0
                longHolder = entryValue
                buff(offsetIndex + 0) = CType(longHolder And &HFF, Byte)
                buff(offsetIndex + 1) = CType((longHolder >> 8) And &HFF, Byte)
                buff(offsetIndex + 2) = CType((longHolder >> 16) And &HFF, Byte)
                buff(offsetIndex + 3) = CType((longHolder >> 24) And &HFF, Byte)
                buff(offsetIndex + 4) = CType((longHolder >> 32) And &HFF, Byte)
                buff(offsetIndex + 5) = CType((longHolder >> 40) And &HFF, Byte)
                buff(offsetIndex + 6) = CType((longHolder >> 48) And &HFF, Byte)
                buff(offsetIndex + 7) = CType((longHolder >> 56) And &HFF, Byte)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

                entryValue = fileKeyValue.Value
                buff = Nothing
                offsetIndex = 0
                longHolder = 0
                buff = BinaryIo.Buffer
                offsetIndex = 0
                longHolder = entryValue
                buff(offsetIndex + 0) = CType(longHolder And &HFF, Byte)
                buff(offsetIndex + 1) = CType((longHolder >> 8) And &HFF, Byte)
                buff(offsetIndex + 2) = CType((longHolder >> 16) And &HFF, Byte)
                buff(offsetIndex + 3) = CType((longHolder >> 24) And &HFF, Byte)
                buff(offsetIndex + 4) = CType((longHolder >> 32) And &HFF, Byte)
                buff(offsetIndex + 5) = CType((longHolder >> 40) And &HFF, Byte)
                buff(offsetIndex + 6) = CType((longHolder >> 48) And &HFF, Byte)
                buff(offsetIndex + 7) = CType((longHolder >> 56) And &HFF, Byte)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            Next

            entryValue = Checksum
            buff = Nothing
            offsetIndex = 0
            longHolder = 0
            buff = BinaryIo.Buffer
            offsetIndex = 0
            longHolder = entryValue
            buff(offsetIndex + 0) = CType(longHolder And &HFF, Byte)
            buff(offsetIndex + 1) = CType((longHolder >> 8) And &HFF, Byte)
            buff(offsetIndex + 2) = CType((longHolder >> 16) And &HFF, Byte)
            buff(offsetIndex + 3) = CType((longHolder >> 24) And &HFF, Byte)
            buff(offsetIndex + 4) = CType((longHolder >> 32) And &HFF, Byte)
            buff(offsetIndex + 5) = CType((longHolder >> 40) And &HFF, Byte)
            buff(offsetIndex + 6) = CType((longHolder >> 48) And &HFF, Byte)
            buff(offsetIndex + 7) = CType((longHolder >> 56) And &HFF, Byte)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            entryValue = Timestamp
            buff = Nothing
            offsetIndex = 0
            longHolder = 0
            buff = BinaryIo.Buffer
            offsetIndex = 0
            longHolder = entryValue
            buff(offsetIndex + 0) = CType(longHolder And &HFF, Byte)
            buff(offsetIndex + 1) = CType((longHolder >> 8) And &HFF, Byte)
            buff(offsetIndex + 2) = CType((longHolder >> 16) And &HFF, Byte)
            buff(offsetIndex + 3) = CType((longHolder >> 24) And &HFF, Byte)
            buff(offsetIndex + 4) = CType((longHolder >> 32) And &HFF, Byte)
            buff(offsetIndex + 5) = CType((longHolder >> 40) And &HFF, Byte)
            buff(offsetIndex + 6) = CType((longHolder >> 48) And &HFF, Byte)
            buff(offsetIndex + 7) = CType((longHolder >> 56) And &HFF, Byte)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            '-----------------------------------------------------------------------
            ' write the name length and bytes to the stream:
            ' -1 for null, 0 if empty, length and text otherwise
            '-----------------------------------------------------------------------
            nameText = GetName()

            ' A Nothing name writes length -1, so LoadEntries restores Nothing rather than an
            ' empty string.
            If (nameText Is Nothing) Then
                fsoNameByte = Nothing
                If (fsoNameByte Is Nothing) Then
                    low = -1
                    buff = Nothing
                    offsetIndex = 0
                    valueHolder = 0
                    buff = BinaryIo.Buffer
                    valueHolder = low
                    offsetIndex = 0
                    buff(offsetIndex + 0) = CType(valueHolder And &HFF, Byte)
                    buff(offsetIndex + 1) = CType((valueHolder >> 8) And &HFF, Byte)
                    buff(offsetIndex + 2) = CType((valueHolder >> 16) And &HFF, Byte)
                    buff(offsetIndex + 3) = CType((valueHolder >> 24) And &HFF, Byte)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

                ElseIf (fsoNameByte.Length = 0) Then
                    low = 0
                    buff = Nothing
                    offsetIndex = 0
                    valueHolder = 0
                    buff = BinaryIo.Buffer
                    valueHolder = low
                    offsetIndex = 0
                    buff(offsetIndex + 0) = CType(valueHolder And &HFF, Byte)
                    buff(offsetIndex + 1) = CType((valueHolder >> 8) And &HFF, Byte)
                    buff(offsetIndex + 2) = CType((valueHolder >> 16) And &HFF, Byte)
                    buff(offsetIndex + 3) = CType((valueHolder >> 24) And &HFF, Byte)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

                Else
                    low = fsoNameByte.Length
                    buff = Nothing
                    offsetIndex = 0
                    valueHolder = 0
                    buff = BinaryIo.Buffer
                    valueHolder = low
                    offsetIndex = 0
                    buff(offsetIndex + 0) = CType(valueHolder And &HFF, Byte)
                    buff(offsetIndex + 1) = CType((valueHolder >> 8) And &HFF, Byte)
                    buff(offsetIndex + 2) = CType((valueHolder >> 16) And &HFF, Byte)
                    buff(offsetIndex + 3) = CType((valueHolder >> 24) And &HFF, Byte)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                    ' Write the name bytes
                    BinaryIo.Output.Write(fsoNameByte, 0, fsoNameByte.Length)
                End If
            Else

                ' The UTF-8 byte count is written, not the character count: a name of one two-byte
                ' character writes 2.
                fsoNameByte = System.Text.Encoding.UTF8.GetBytes(nameText)
                If (fsoNameByte Is Nothing) Then
                    low = -1
                    buff = Nothing
                    offsetIndex = 0
                    valueHolder = 0
                    buff = BinaryIo.Buffer
                    valueHolder = low
                    offsetIndex = 0
                    buff(offsetIndex + 0) = CType(valueHolder And &HFF, Byte)
                    buff(offsetIndex + 1) = CType((valueHolder >> 8) And &HFF, Byte)
                    buff(offsetIndex + 2) = CType((valueHolder >> 16) And &HFF, Byte)
                    buff(offsetIndex + 3) = CType((valueHolder >> 24) And &HFF, Byte)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

                ElseIf (fsoNameByte.Length = 0) Then
                    low = 0
                    buff = Nothing
                    offsetIndex = 0
                    valueHolder = 0
                    buff = BinaryIo.Buffer
                    valueHolder = low
                    offsetIndex = 0
                    buff(offsetIndex + 0) = CType(valueHolder And &HFF, Byte)
                    buff(offsetIndex + 1) = CType((valueHolder >> 8) And &HFF, Byte)
                    buff(offsetIndex + 2) = CType((valueHolder >> 16) And &HFF, Byte)
                    buff(offsetIndex + 3) = CType((valueHolder >> 24) And &HFF, Byte)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

                Else
                    low = fsoNameByte.Length
                    buff = Nothing
                    offsetIndex = 0
                    valueHolder = 0
                    buff = BinaryIo.Buffer
                    valueHolder = low
                    offsetIndex = 0
                    buff(offsetIndex + 0) = CType(valueHolder And &HFF, Byte)
                    buff(offsetIndex + 1) = CType((valueHolder >> 8) And &HFF, Byte)
                    buff(offsetIndex + 2) = CType((valueHolder >> 16) And &HFF, Byte)
                    buff(offsetIndex + 3) = CType((valueHolder >> 24) And &HFF, Byte)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                    ' Write the name bytes
                    BinaryIo.Output.Write(fsoNameByte, 0, fsoNameByte.Length)
                End If

            End If

            entryValue = GetFlags()
            buff = Nothing
            offsetIndex = 0
            longHolder = 0
            buff = BinaryIo.Buffer
            offsetIndex = 0
            longHolder = entryValue
            buff(offsetIndex + 0) = CType(longHolder And &HFF, Byte)
            buff(offsetIndex + 1) = CType((longHolder >> 8) And &HFF, Byte)
            buff(offsetIndex + 2) = CType((longHolder >> 16) And &HFF, Byte)
            buff(offsetIndex + 3) = CType((longHolder >> 24) And &HFF, Byte)
            buff(offsetIndex + 4) = CType((longHolder >> 32) And &HFF, Byte)
            buff(offsetIndex + 5) = CType((longHolder >> 40) And &HFF, Byte)
            buff(offsetIndex + 6) = CType((longHolder >> 48) And &HFF, Byte)
            buff(offsetIndex + 7) = CType((longHolder >> 56) And &HFF, Byte)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        End Sub

        Friend Sub LoadEntries()
            ' Cleared first. If a read throws part way, the table holds only the pairs read so far
            ' and the later fields keep their previous values.
            _entries.Clear()
            '----------------------------------------------------------------------
            ' load the table first
            '----------------------------------------------------------------------
            Dim buffer As Byte() = Nothing
            Dim offset As Int32 = 0
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)

            buffer = BinaryIo.Buffer
            offset = 0
            ' BitConverter reads in machine byte order, while SaveEntries writes the least
            ' significant byte first with shifts. The two agree only on little-endian hardware.
            Dim itemCount As Int32 = System.BitConverter.ToInt32(buffer, offset)

            Dim itemIndex As Int32
            Dim entryKey As Int64
            Dim entryValue As Int64
            Dim buffer2 As Byte() = Nothing
            Dim pos2 As Int32 = 0

            ' A negative count reads no pairs.
            For itemIndex = 0 To itemCount - 1 Step 1

                buffer2 = Nothing
                pos2 = 0
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                buffer2 = BinaryIo.Buffer
                pos2 = 0
                entryKey = System.BitConverter.ToInt64(buffer2, pos2)

                buffer2 = Nothing
                pos2 = 0
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                buffer2 = BinaryIo.Buffer
                pos2 = 0
                entryValue = System.BitConverter.ToInt64(buffer2, pos2)

                _entries.Add(entryKey, entryValue)

            Next

            buffer2 = Nothing
            pos2 = 0
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            buffer2 = BinaryIo.Buffer
            pos2 = 0
            Checksum = System.BitConverter.ToInt64(buffer2, pos2)

            buffer2 = Nothing
            pos2 = 0
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            buffer2 = BinaryIo.Buffer
            pos2 = 0
            Timestamp = System.BitConverter.ToInt64(buffer2, pos2)

            '-------------------------------------------------------------------------------------
            ' Read the name
            '-------------------------------------------------------------------------------------
            Dim buffer3 As Byte() = Nothing
            Dim len As Int32 = 0
            Dim aConvertBuffer As Byte() = Nothing
            Dim convertPos As Int32 = 0

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)

            convertPos = 0
            aConvertBuffer = BinaryIo.Buffer
            len = System.BitConverter.ToInt32(aConvertBuffer, convertPos)

            ' Mirrors the length rule in SaveEntries: negative means Nothing, 0 means an empty
            ' string.
            If (len < 0) Then
                buffer3 = Nothing
            ElseIf (len = 0) Then
                buffer3 = (New Byte(0 - 1) {})
            Else
                Dim bufferRet(len - 1) As Byte
                BinaryIo.ReadExact(bufferRet, 0, len)
                buffer3 = bufferRet
            End If

            If buffer3 Is Nothing Then
                _name = Nothing
            Else
                _name = System.Text.Encoding.UTF8.GetString(buffer3)
            End If

            buffer2 = Nothing
            pos2 = 0
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            buffer2 = BinaryIo.Buffer
            pos2 = 0
            Flags = System.BitConverter.ToInt64(buffer2, pos2)
        End Sub

        Friend Sub RaiseStateChanged(ByVal error_ As Boolean)
            Dim args(1) As System.Object
            args(0) = Me
            args(1) = error_
            ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "8!o^3T:VUY", args)
        End Sub

        Friend ReadOnly Property ChecksumValue() As Int64
            Get
                Return Checksum
            End Get
        End Property

    End Class

    <Serializable>
    Public NotInheritable Class StreamException
        Inherits Exception

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal message As System.String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Deserialization constructor, as in EngineException.
        ''' </summary>
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
                        ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    ''' <summary>
    ''' CRC-32 as a HashAlgorithm. HashCore may run many times for one input, and HashFinal produces
    ''' the 4-byte result.
    ''' </summary>
    Friend NotInheritable Class Crc32Algorithm
        Inherits System.Security.Cryptography.HashAlgorithm

        Private _table As System.Int32()
        ''' <summary>
        ''' All ones before the first byte. Initialize copies _seed back into _crc, so every new
        ''' hash starts from the seed.
        ''' </summary>
        Private _crc As System.Int32 = (-1)
        Private _seed As System.Int32 = (-1)
        Private ReadOnly _polynomial As System.Int32

        Public Sub New()
            ' standard version of the CRC algorithm
            MyBase.New()
            MyBase.HashSizeValue = 32
            ' &HEDB88320 is the bit-reversed form of the common CRC-32 polynomial. With the
            ' default seed and the final inversion, the ASCII text 123456789 hashes to the value
            ' &HCBF43926.
            _polynomial = &HEDB88320
            Initialize()
        End Sub

        Public Sub New(ByVal poly As System.Int32)
            MyBase.New()
            MyBase.HashSizeValue = 32
            _polynomial = poly
            Initialize()
        End Sub

        ''' <summary>
        ''' The seed replaces the all-ones start value; the output is still inverted in HashFinal.
        ''' </summary>
        Public Sub New(ByVal poly As System.Int32, ByVal seed As System.Int32)
            MyBase.New()
            MyBase.HashSizeValue = 32
            _crc = seed
            _seed = seed
            _polynomial = poly
            Initialize()
        End Sub

        Protected Overrides Sub HashCore(ByVal buffer() As System.Byte, ByVal start As System.Int32, ByVal length As System.Int32)

            For byteIndex As Integer = 0 To length - 1 Step 1

                ' The low byte of the register, mixed with the next input byte, picks one of the
                ' 256 precomputed entries.
                Dim tableIndex As System.Int32 = (_crc And &HFF) Xor buffer(byteIndex + start)
                ' Clearing the low byte makes the division by &H100 exact even for a negative
                ' register, and the mask drops the copied sign bits. Together they act as an
                ' unsigned shift right by 8: &HFFFFFFFF becomes &H00FFFFFF.
                _crc = ((_crc And &HFFFFFF00) \ &H100) And &HFFFFFF
                _crc = _crc Xor _table(tableIndex)

            Next

            Return
        End Sub

        Protected Overrides Function HashFinal() As System.Byte()
            ' The register is inverted on output and the four bytes come out in BitConverter's
            ' machine order. The register is not reset here.
            Return System.BitConverter.GetBytes(Not _crc)
        End Function

        Public Overrides Sub Initialize()
            _crc = _seed
            ' The table depends only on the polynomial, which is fixed per instance, so every
            ' reset builds the same table.
            _table = BuildTable(_polynomial)
            Return
        End Sub

        Private Shared Function BuildTable(ByVal poly As System.Int32) As System.Int32()

            Dim table As System.Int32() = New Int32(256 - 1) {}
            Dim entryIndex As Int32
            For entryIndex = 0 To 255 Step 1

                Dim entry As System.Int32 = entryIndex
                Dim bitIndex As Int32
                For bitIndex = 0 To 7 Step 1

                    If ((entry And 1) = 1) Then
                        ' Same trick for one bit: clearing bit 0 makes the division by 2 exact and
                        ' the mask clears the sign bit, so this is an unsigned shift right by 1.
                        ' With the default polynomial, entry 1 ends as &H77073096.
                        entry = Convert.ToInt32((entry And -2) \ CType(2, System.Int64) And &H7FFFFFFFL)
                        entry = entry Xor poly
                    Else
                        entry = Convert.ToInt32((entry And -2) \ CType(2, System.Int64) And &H7FFFFFFFL)
                    End If

                Next

                table(entryIndex) = entry

            Next

            Return table
        End Function

    End Class

    <Serializable>
    Public NotInheritable Class DataException
        Inherits Exception

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal message As System.String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Deserialization constructor, as in EngineException.
        ''' </summary>
        Friend Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
                       ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    Friend Delegate Sub VoidCallback()

End Module
