' Reads and writes a tagged binary format through one module-level FileStream and a shared scratch
' buffer. Each writer puts a one-byte type tag before its payload, and each reader asserts that
' tag first, so values must be read back in the order and types they were written. Counts and
' sizes are written as nested tagged Int32 values, and ReadLength bounds them against the bytes
' left in the stream. Because the stream and buffer are shared, calls must not overlap.
Option Strict On
Imports System.Runtime.InteropServices

Partial Module FileStreamCodec

    ''' <summary>
    ''' FileMode.Create makes a new file or truncates an existing one; the assert requires that no
    ''' stream is already open.
    ''' </summary>
    Friend Sub OpenFile(ByVal fileName As String)
        Trace.Assert(FileStreamCodec.fileStream Is Nothing)
        FileStreamCodec.fileStream = New System.IO.FileStream(fileName, System.IO.FileMode.Create)
    End Sub

    ''' <summary>
    ''' Tags: 0 Boolean, 1 Byte, 2 UInt16, 3 UInt32, 4 UInt64, 5 Int16, 6 Int32, 7 Int64, 8 Double,
    ''' 9 String, 10 structure, 11 byte array, 12 Int64 array, 13 Boolean array, 14 to 16 Int64,
    ''' Double and Boolean lists, 17 Int64 set, 18 Int64 pair map. A Boolean takes two bytes: tag 0,
    ''' then 0 or 1.
    ''' </summary>
    Friend Sub WriteBool(ByVal value As Boolean)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(0))
        If value Then
            FileStreamCodec.fileStream.WriteByte(CByte(1))
        Else
            FileStreamCodec.fileStream.WriteByte(CByte(0))
        End If
    End Sub

    Friend Sub WriteTaggedByte(ByVal value As Byte)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(1))
        FileStreamCodec.fileStream.WriteByte(value)
    End Sub

    ''' <summary>
    ''' Bytes go out least significant first, so 0x1234 is written as 02 34 12.
    ''' </summary>
    Friend Sub WriteUInt16(ByVal value As UInt16)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(2))
        Dim byteCount As Integer = 2
        For i As Integer = 0 To byteCount - 1
            FileStreamCodec.buffer(i) = CByte(value And &HFFUS)
            value = value >> 8
        Next
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, byteCount)
    End Sub

    Friend Sub WriteUInt32(ByVal value As UInt32)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(3))
        Dim byteCount As Integer = 4
        For i As Integer = 0 To byteCount - 1
            FileStreamCodec.buffer(i) = CByte(value And &HFFUI)
            value = value >> 8
        Next
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, byteCount)
    End Sub

    Friend Sub WriteUInt64(ByVal value As UInt64)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(4))
        Dim byteCount As Integer = 8
        For i As Integer = 0 To byteCount - 1
            FileStreamCodec.buffer(i) = CByte(value And &HFFUL)
            value = value >> 8
        Next
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, byteCount)
    End Sub

    Friend Sub WriteInt16(ByVal value As Int16)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(5))
        Dim byteCount As Integer = 2
        For i As Integer = 0 To byteCount - 1
            ' The shift carries the sign, but only the low two bytes are kept, so -2 is written as
            ' 05 FE FF.
            FileStreamCodec.buffer(i) = CByte(CInt(value) And &HFF)
            value = CShort(CInt(value) >> 8)
        Next
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, byteCount)
    End Sub

    Friend Sub WriteInt32(ByVal value As Int32)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(6))
        Dim byteCount As Integer = 4
        For i As Integer = 0 To byteCount - 1
            ' The arithmetic shift fills with sign bits, which never reach the output because only
            ' four bytes are taken; -1 becomes 06 FF FF FF FF.
            FileStreamCodec.buffer(i) = CByte(value And &HFF&)
            value = value >> 8
        Next
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, byteCount)
    End Sub

    Friend Sub WriteInt64(ByVal value As Int64)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(7))
        Dim byteCount As Integer = 8
        For i As Integer = 0 To byteCount - 1
            FileStreamCodec.buffer(i) = CByte(value And &HFFL)
            value = value >> 8
        Next
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, byteCount)
    End Sub

    Friend Sub WriteDouble(ByVal value As Double)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(8))
        ' BitConverter yields the eight IEEE 754 bytes in host byte order.
        Dim bytes As Byte() = BitConverter.GetBytes(value)
        Trace.Assert(bytes.Length = 8)
        FileStreamCodec.fileStream.Write(bytes, 0, bytes.Length)
    End Sub

    Friend Function ReadBool() As Boolean
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        ' After the tag, any byte other than 1 reads as False.
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 0)
        Return FileStreamCodec.fileStream.ReadByte = 1
    End Function

    Friend Function ReadByte() As Byte
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(CByte(FileStreamCodec.fileStream.ReadByte) = 1, StringTable.GetString(36921414))
        Return CByte(FileStreamCodec.fileStream.ReadByte)
    End Function

    Friend Function ReadInt16() As Int16
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 5)
        ' Decoded with BitConverter in host byte order; the writers emit the least significant
        ' byte first, so the two agree on little-endian hosts.
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, 2)
        Return BitConverter.ToInt16(FileStreamCodec.buffer, 0)
    End Function

    Friend Function ReadUInt16() As UInt16
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 2)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, 2)
        Return BitConverter.ToUInt16(FileStreamCodec.buffer, 0)
    End Function

    Friend Function ReadInt32() As Int32
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 6)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, 4)
        Return BitConverter.ToInt32(FileStreamCodec.buffer, 0)
    End Function

    Friend Function ReadUInt32() As UInt32
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 3)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, 4)
        Return BitConverter.ToUInt32(FileStreamCodec.buffer, 0)
    End Function

    Friend Function ReadInt64() As Int64
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 7)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, 8)
        Return BitConverter.ToInt64(FileStreamCodec.buffer, 0)
    End Function

    Friend Function ReadUInt64() As UInt64
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 4)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, 8)
        ' Assembles the value from the least significant byte up, matching WriteUInt64's layout
        ' whatever the host byte order.
        Return CULng(FileStreamCodec.buffer(0 + 0) Or (CULng(FileStreamCodec.buffer(0 + 1)) << 8) Or (CULng(FileStreamCodec.buffer(0 + 2)) << 16) Or (CULng(FileStreamCodec.buffer(0 + 3)) << 24) Or (CULng(FileStreamCodec.buffer(0 + 4)) << 32) Or (CULng(FileStreamCodec.buffer(0 + 5)) << 40) Or (CULng(FileStreamCodec.buffer(0 + 6)) << 48) Or (CULng(FileStreamCodec.buffer(0 + 7)) << 56))
    End Function

    Friend Function ReadDouble() As Double
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 8)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, 8)
        Return BitConverter.ToDouble(FileStreamCodec.buffer, 0)
    End Function

    Friend Sub WriteStructure(ByVal value As Object)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)

        ' The marshalled size sets both the scratch buffer size and the payload length.
        Dim size As Integer = Marshal.SizeOf(value)
        FileStreamCodec.EnsureBuffer(size)

        Dim boxed = value
        Dim bytes As Byte() = FileStreamCodec.buffer
        Trace.Assert(Marshal.SizeOf(boxed) <= bytes.Length)
        ' The buffer is pinned so its address stays fixed while StructureToPtr copies the fields
        ' in; the handle is freed right after.
        Dim handle As GCHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        Marshal.StructureToPtr(boxed, handle.AddrOfPinnedObject, False)
        handle.Free()

        ' Layout: tag 10, the size as a tagged Int32 (06 plus four bytes), then the marshalled
        ' bytes.
        FileStreamCodec.fileStream.WriteByte(CByte(10))
        FileStreamCodec.WriteInt32(size)
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, size)
    End Sub

    Friend Sub ReadStructure(ByVal value As Object)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Dim size As Integer = Marshal.SizeOf(value)
        FileStreamCodec.EnsureBuffer(size)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 10)
        Dim storedSize As Integer = FileStreamCodec.ReadInt32()
        ' The stored size must equal the current marshalled size of value, so a layout change
        ' shows up as an assertion failure.
        Trace.Assert(size = storedSize)

        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, size)

        Dim bytes = FileStreamCodec.buffer
        Dim boxed = value
        Dim handle As GCHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        ' PtrToStructure fills the given object in place and returns nothing, so value must be a
        ' class instance with a marshalling layout.
        Marshal.PtrToStructure(handle.AddrOfPinnedObject, boxed)
        handle.Free()
    End Sub

    ''' <summary>
    ''' An empty array writes tag 11 and a tagged length of zero, with no payload.
    ''' </summary>
    Friend Sub WriteBytes(ByVal value() As Byte)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(11))
        FileStreamCodec.WriteInt32(value.Length)
        If value.Length > 0 Then
            FileStreamCodec.fileStream.Write(value, 0, value.Length)
        End If
    End Sub

    Private Function ReadLength(ByVal elementSize As Integer) As Integer
        Dim count As Integer = FileStreamCodec.ReadInt32()
        ' The product is taken as Long so a large count cannot overflow. For example, a count of
        ' 1000 with 8-byte elements needs 8000 bytes left after the count.
        If count < 0 OrElse CLng(count) * elementSize > FileStreamCodec.fileStream.Length - FileStreamCodec.fileStream.Position Then
            Throw New System.IO.InvalidDataException()
        End If
        Return count
    End Function

    Friend Function ReadBytes() As Byte()
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 11)
        Dim count As Integer = FileStreamCodec.ReadLength(1)
        ' A count of 0 gives result(-1), an empty array.
        Dim result(count - 1) As Byte
        If count > 0 Then
            FileStreamCodec.fileStream.Read(result, 0, count)
        End If
        Return result
    End Function

    Friend Sub WriteInt64Array(ByVal values() As Long)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(12))
        FileStreamCodec.WriteInt32(values.Length)
        FileStreamCodec.EnsureBuffer(CInt(values.Length * 8))
        ' BlockCopy lays out each Long as eight bytes in host byte order, after the tag and the
        ' tagged count.
        Buffer.BlockCopy(values, 0, FileStreamCodec.buffer, 0, CInt(values.Length * 8))
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, CInt(values.Length * 8))
    End Sub

    Friend Sub ReadInt64Array(ByRef values() As Long)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 12)
        Dim count As Integer = FileStreamCodec.ReadLength(8)
        ReDim values(count - 1)
        FileStreamCodec.EnsureBuffer(CInt(count * 8))
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, CInt(count * 8))
        Buffer.BlockCopy(FileStreamCodec.buffer, 0, values, 0, CInt(count * 8))
    End Sub

    Friend Sub WriteBoolArray(ByVal values() As Boolean)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(13))
        FileStreamCodec.WriteInt32(values.Length)
        FileStreamCodec.EnsureBuffer(values.Length)
        ' BlockCopy copies one byte per Boolean.
        Buffer.BlockCopy(values, 0, FileStreamCodec.buffer, 0, values.Length)
        FileStreamCodec.fileStream.Write(FileStreamCodec.buffer, 0, values.Length)
    End Sub

    Friend Sub ReadBoolArray(ByRef values() As Boolean)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 13)
        Dim count As Integer = FileStreamCodec.ReadLength(1)
        ReDim values(count - 1)
        FileStreamCodec.EnsureBuffer(count)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, count)
        Buffer.BlockCopy(FileStreamCodec.buffer, 0, values, 0, count)
    End Sub

    Friend Sub WriteString(ByVal value As String)
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        FileStreamCodec.fileStream.WriteByte(CByte(9))
        ' A string is its UTF-16 little-endian bytes wrapped as a byte array: tag 9, tag 11,
        ' tagged length, then the bytes. "ab" gives a length of 4.
        FileStreamCodec.WriteBytes(System.Text.Encoding.Unicode.GetBytes(value))
    End Sub

    Friend Function ReadString() As String
        Trace.Assert(FileStreamCodec.fileStream IsNot Nothing)
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 9)
        Return System.Text.Encoding.Unicode.GetString(FileStreamCodec.ReadBytes)
    End Function

    Friend Sub ReadInt64List(ByVal values As List(Of Long))
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 14)
        Dim count As Integer = FileStreamCodec.ReadLength(8), byteCount As Integer = CInt(count * 8)
        FileStreamCodec.EnsureBuffer(byteCount)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, byteCount)
        ' The list's previous contents are replaced, and its capacity is set to the exact count.
        values.Clear()
        values.Capacity = count
        For i As Integer = 0 To count - 1
            values.Add(BitConverter.ToInt64(FileStreamCodec.buffer, CInt(i * 8)))
        Next
    End Sub

    Friend Sub ReadDoubleList(ByVal values As List(Of Double))
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 15)
        Dim count As Integer = FileStreamCodec.ReadLength(8), byteCount As Integer = CInt(count * 8)
        FileStreamCodec.EnsureBuffer(byteCount)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, byteCount)
        values.Clear()
        values.Capacity = count
        For i As Integer = 0 To count - 1
            values.Add(BitConverter.ToDouble(FileStreamCodec.buffer, CInt(i * 8)))
        Next
    End Sub

    Friend Sub ReadBoolList(ByVal values As List(Of Boolean))
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 16)
        Dim count As Integer = FileStreamCodec.ReadLength(1)
        FileStreamCodec.EnsureBuffer(count)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, count)
        values.Clear()
        values.Capacity = count
        For i As Integer = 0 To count - 1
            ' ToBoolean reads any nonzero byte as True.
            values.Add(BitConverter.ToBoolean(FileStreamCodec.buffer, i))
        Next
    End Sub

    Friend Sub ReadLongPairMap(ByVal map As LongPairMap(Of Long, Long))
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 18)
        ' Each pair is two tagged Int64 values read in key, value order; the count is bounded at
        ' one byte per pair.
        Dim count As Integer = FileStreamCodec.ReadLength(1)
        map.Clear()
        For n As Integer = 0 To count - 1
            Dim key As Long = FileStreamCodec.ReadInt64(), value As Long = FileStreamCodec.ReadInt64()
            map.Add(key, value)
        Next
    End Sub

    Friend Sub ReadInt64Set(ByVal values As HashSet(Of Long))
        Trace.Assert(FileStreamCodec.fileStream.ReadByte = 17)
        Dim count As Integer = FileStreamCodec.ReadLength(8), byteCount As Integer = CInt(count * 8)
        FileStreamCodec.EnsureBuffer(byteCount)
        FileStreamCodec.fileStream.Read(FileStreamCodec.buffer, 0, byteCount)
        ' Duplicate values in the stream collapse into one set entry.
        values.Clear()
        For i As Integer = 0 To count - 1
            values.Add(BitConverter.ToInt64(FileStreamCodec.buffer, CInt(i * 8)))
        Next
    End Sub
End Module
