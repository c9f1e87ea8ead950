Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' byte and text utility functions
''' </summary>
Partial Friend Module ByteUtilities

#Region "Variables"
    Public statusText As String = String.Empty
    Public detailText As String = String.Empty
    Public currentLoadMode As LoadMode = LoadMode.Default
    Public processingEnabled As Boolean = False
    Public randomGenerator As New Random()
    Public appStartTime As DateTime = Now
    Public verySlowSearchStrings As New Dictionary(Of String, Byte)()
    Public sharedBuilder As New StringBuilder(1024)
    ''' <summary>
    ''' One flag per UTF-16 code unit, so any Char can index it directly; it is filled in the shared
    ''' constructor.
    ''' </summary>
    Public invalidFileChars(65536 - 1) As Boolean
    Public threadCircBuffer As stringBuilderEx = Nothing
    Public nameHeurUnk As Byte() = Nothing
    Public maximumThreads As Integer = Environment.ProcessorCount
    Public procCoreCount As Integer = maximumThreads
#End Region

#Region "Routines"
    ''' <summary>
    ''' Runs once before the module is first used. It loads defaults only when FileSizeScanner.Mode
    ''' is zero, builds the lookup tables, then asserts the byte-order code and helpers against
    ''' fixed values.
    ''' </summary>
    Sub New()
        If CInt(FileSizeScanner.Mode) = 0 Then
            LoadDefaults()
        End If
        ' Characters rejected in file names, in paths and in an extra table string are all marked
        ' in the same array.
        For Each c As Char In Path.GetInvalidFileNameChars()
            invalidFileChars(AscW(c)) = True
        Next
        For Each c As Char In Path.GetInvalidPathChars()
            invalidFileChars(AscW(c)) = True
        Next
        For Each c As Char In StringTable.Get(36900832)
            invalidFileChars(AscW(c)) = True
        Next
        ' Maps the text form of each value from 0 to 255 back to its byte; Add throws if two
        ' values format to the same string.
        For i As Integer = 0 To 255
            verySlowSearchStrings.Add(i.ToString(StringTable.Get(36904525)), CByte(i))
        Next

        ' 4660 is 0x1234; swapping its two bytes must give 0x3412, which is 13330.
        Dim value16 As UShort = 4660
        Dim lowByte As UShort = CUShort(value16 And 255)
        Dim highByte As UShort = value16 >> 8
        Trace.Assert((CUShort(lowByte << 8) Or highByte) = 13330)

        Dim signed16 As Short = 4660
        Dim bytes16 As Byte() = BitConverter.GetBytes(signed16)
        Trace.Assert(BitConverter.ToInt16(New Byte() {bytes16(1), bytes16(0)}, 0) = 13330)

        ' 305419896 is 0x12345678; reversing the four bytes from BitConverter must give
        ' 0x78563412, which is 2018915346.
        Dim unsigned32 As UInteger = 305419896UI
        Dim bytesU32 As Byte() = BitConverter.GetBytes(unsigned32)
        Trace.Assert(BitConverter.ToUInt32(New Byte() {bytesU32(3), bytesU32(2), bytesU32(1), bytesU32(0)}, 0) = 2018915346UL)

        Dim signed32 As Integer = 305419896
        Dim bytes32 As Byte() = BitConverter.GetBytes(signed32)
        Trace.Assert(BitConverter.ToInt32(New Byte() {bytes32(3), bytes32(2), bytes32(1), bytes32(0)}, 0) = 2018915346)

        ' Shifting bytes 0, 1, 2, 3 into place as big-endian gives 0x00010203, which is 66051.
        Dim bigEndian As Byte() = New Byte() {0, 1, 2, 3}
        Dim b1 As UInteger = bigEndian(1)
        Dim b2 As UInteger = bigEndian(2)
        Dim b3 As UInteger = bigEndian(3)
        Trace.Assert(CUInt((CInt(bigEndian(0)) << 24) Or CInt(b1 << 16) Or CInt(b2 << 8) Or CInt(b3)) = 66051UL)

        ' Empty and one-byte zero arrays count as zero, and only the given range is examined, so a
        ' nonzero byte outside it does not change the result.
        Dim data As Byte() = New Byte(-1) {}
        Trace.Assert(IsZeroRange(data, 0L, data.Length))
        data = New Byte(0) {}
        Trace.Assert(IsZeroRange(data, 0L, data.Length))
        Dim triple As Byte() = New Byte(2) {}
        Trace.Assert(IsZeroRange(triple, 1L, 2))
        triple(0) = 1
        Trace.Assert(Not IsZeroRange(triple, 0L, triple.Length))
        Trace.Assert(IsZeroRange(triple, 1L, 2))
        triple(2) = 2
        Trace.Assert(Not IsZeroRange(triple, 1L, 2))

        Trace.Assert(ParseBytes(StringTable.Get(36898847))(0) = 229)
        Trace.Assert(ParseBytes(StringTable.Get(36898824))(1) = 52)
        Trace.Assert(ParseBytes(StringTable.Get(36933687)).Length = 0)

        ' Writes 0x0807060504030201 little-endian from index 1, so bytes 1 to 8 hold 1 to 8, then
        ' reads it back and must get the same value.
        Dim buffer As Byte() = New Byte(8) {}
        Dim value64 As ULong = 578437695752307201UL
        Dim index As Integer = 1
        buffer(index + 0) = CByte(value64 And 255UL)
        buffer(index + 1) = CByte((value64 >> 8) And 255UL)
        buffer(index + 2) = CByte((value64 >> 16) And 255UL)
        buffer(index + 3) = CByte((value64 >> 24) And 255UL)
        buffer(index + 4) = CByte((value64 >> 32) And 255UL)
        buffer(index + 5) = CByte((value64 >> 40) And 255UL)
        buffer(index + 6) = CByte((value64 >> 48) And 255UL)
        buffer(index + 7) = CByte((value64 >> 56) And 255UL)
        Trace.Assert(buffer(1) = 1)
        Trace.Assert(buffer(2) = 2)
        Trace.Assert(buffer(3) = 3)
        Trace.Assert(buffer(4) = 4)
        Trace.Assert(buffer(5) = 5)
        Trace.Assert(buffer(6) = 6)
        Trace.Assert(buffer(7) = 7)
        Trace.Assert(buffer(8) = 8)
        index = 1
        Trace.Assert((CULng(buffer(index + 0)) Or (CULng(buffer(index + 1)) << 8) Or (CULng(buffer(index + 2)) << 16) Or (CULng(buffer(index + 3)) << 24) Or (CULng(buffer(index + 4)) << 32) Or (CULng(buffer(index + 5)) << 40) Or (CULng(buffer(index + 6)) << 48) Or (CULng(buffer(index + 7)) << 56)) = 578437695752307201UL)
    End Sub

    ''' <summary>
    ''' Removes every occurrence of a table string and trims. It then turns each pair of characters
    ''' into one byte by passing the table prefix plus the pair to CByte. The text is asserted to be
    ''' non-empty and of even length; an odd last character would be ignored by the integer
    ''' division.
    ''' </summary>
    Friend Function HexToBytes(ByVal text As String) As Byte()
        text = text.Replace(StringTable.Get(36932295), String.Empty).Trim()
        Trace.Assert((text.Length And 1) = 0)
        Trace.Assert(text.Length > 0)
        Dim count As Long = text.Length \ 2
        Dim result As Byte() = New Byte(CInt(count - 1L)) {}
        For i As Integer = 0 To CInt(count - 1L)
            result(i) = CByte(StringTable.Get(36898820) & text.Substring(i * 2, 2))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns True when the length bytes from offset are all zero. The first byte must be zero,
    ''' and then the range is compared with itself shifted by one byte, which matches only if every
    ''' byte equals the one before it.
    ''' </summary>
    Friend Function IsZeroRange(ByVal data As Byte(), ByVal offset As Long, ByVal length As Integer) As Boolean
        Trace.Assert(offset + length <= data.Length)
        Dim result As Boolean
        If length = 0 Then
            result = True
        ElseIf offset >= 0L AndAlso offset < data.Length AndAlso data(CInt(offset)) <> 0 Then
            result = False
        ElseIf length = 1 Then
            result = True
        Else
            ' For 0, 0, 5 the compared runs are 0, 0 and 0, 5, which differ, so the result is
            ' False. The array is pinned so the native comparison sees fixed addresses, and a zero
            ' result is taken as equal.
            Dim handle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
            Dim start As New IntPtr(handle.AddrOfPinnedObject().ToInt64() + offset)
            Dim compareResult As Integer
            Dim nextByte As New IntPtr(start.ToInt64() + 1L)
            Dim remaining As New IntPtr(length - 1)
            compareResult = NativeMethods.CompareMemory(start, nextByte, remaining)
            handle.Free()
            result = compareResult = 0
        End If
        Return result
    End Function
#End Region

End Module
