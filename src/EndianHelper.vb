' Converts 16-, 32- and 64-bit integers between host byte order and an explicit big- or
' little-endian order. The ReverseBytes overloads swap byte order with shifts and masks, and the
' signed overloads route through the unsigned ones by reinterpreting bits so that no conversion
' overflows. Each TryRead method takes the value and flag from op.gga, then swaps only when
' BitConverter.IsLittleEndian shows that the host order differs from the requested one. Each Write
' and TryWrite method swaps first under the same rule and then passes the value to op.ggb or
' op.ggc.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' Members of a Friend module are visible across the assembly and can be called without naming the
''' module, so callers write ReverseBytes(x) directly and overload resolution picks the width from
''' the argument type.
''' </summary>
Friend Module EndianHelper

#Region "16, 32, 64 bits primitive types"

#Region "Reverse"

#Region "Signed"

    ''' <summary>
    ''' A single byte has nothing to swap, so the value comes back unchanged; CLSCompliant(False) is
    ''' needed because SByte is not a CLS type.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReverseBytes(value As SByte) As SByte
        Return value
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReverseBytes(value As Short) As Short
        ' VB widens the Short to Integer for these masks, so the Or yields an unsigned 0 to 65535.
        ' Subtracting 65536 when bit 7 (&H80) of the input is set brings the result into Short
        ' range before CShort, because that bit becomes the new sign bit. Example: &H0180 (384)
        ' gives &H8000 Or &H01 = 32769, minus 65536 = -32767, which is &H8001.
        Return CShort((((value And &HFF) << 8) Or ((value And &HFF00) >> 8)) - ((value And &H80) << 9))
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReverseBytes(value As Integer) As Integer
        ' Masking the widened Long with &HFFFFFFFF reinterprets the bits as unsigned, so CUInt
        ' accepts negative inputs instead of overflowing; -1 becomes 4294967295.
        Dim reversed As UInteger = ReverseBytes(CUInt(CLng(value) And &HFFFFFFFFL))
        ' A reversed value above Integer.MaxValue has its top bit set, so subtracting 2^32 yields
        ' the signed Integer with the same bits. Example: 128 (&H00000080) reverses to 2147483648,
        ' which maps to -2147483648.
        Return CInt(CLng(reversed) - If(reversed > Integer.MaxValue, &H100000000L, 0L))
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReverseBytes(value As Long) As Long
        ' Clearing the sign bit keeps CULng from overflowing, and the Or puts that bit back, so
        ' the ULong carries the Long's exact bit pattern; -1 becomes all ones.
        Dim reversed As ULong = ReverseBytes(CULng(value And Long.MaxValue) Or If(value < 0L, &H8000000000000000UL, 0UL))
        ' The result is masked to 63 bits so that CLng cannot overflow, and bit 63 is restored
        ' through Long.MinValue when the reversed value has it set. Example: -1 stays all ones and
        ' returns as -1.
        Return CLng(reversed And &H7FFFFFFFFFFFFFFFUL) Or If((reversed And &H8000000000000000UL) <> 0UL, Long.MinValue, 0L)
    End Function
#End Region

#Region "Unsigned"

    ''' <summary>
    ''' As with SByte, a one-byte value is returned unchanged.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReverseBytes(value As Byte) As Byte
        Return value
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReverseBytes(value As UShort) As UShort
        ' Shifting a UShort left drops the bits pushed past bit 15, so value << 8 keeps only the
        ' old low byte, now in the high position. The two halves never overlap, so adding them is
        ' the same as Or-ing them. Example: &H1234 gives &H12 + &H3400 = &H3412.
        Return CType(CType(value >> 8, Integer) + CType(value << 8, Integer), UShort)
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReverseBytes(value As UInteger) As UInteger
        ' Bytes 0 and 2 are masked here and bytes 1 and 3 on the next line. Each pair is moved
        ' with two shifts whose overflow bits UInteger discards, so byte 0 goes to 3, byte 2 to 1,
        ' byte 1 to 2 and byte 3 to 0.
        Dim byte0 As UInteger = value And &HFF00FFUI
        Dim byte1 As UInteger = value And &HFF00FF00UI
        ' The four moved bytes land in separate positions, so + gives the same result as Or.
        ' Example: &H11223344 gives &H44002200 + &H00330011 = &H44332211.
        Return ((byte0 >> 8) Or (byte0 << 24)) + ((byte1 << 8) Or (byte1 >> 24))
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ReverseBytes(value As ULong) As ULong
        ' Each 32-bit half is reversed on its own and the two halves trade places, so the reversed
        ' low word becomes the high word. Example: &H0102030405060708 becomes &H0807060504030201.
        Return (CULng(ReverseBytes(CUInt(value And &HFFFFFFFFUL))) << 32) + ReverseBytes(CUInt(value >> 32))
    End Function

#End Region

#End Region

#Region "Read"

    ''' <summary>
    ''' Big-endian reads swap only on a little-endian host; on a big-endian host the value is
    ''' returned as op.gga left it. The flag from op.gga is returned untouched and does not decide
    ''' whether the swap runs, so value is swapped even when the flag is False.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadInt16BigEndian(source As ByteSpan(Of Byte), <Out> ByRef value As Short) As Boolean
        Dim result As Boolean = op.gga(Of Short)(source, value)

        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same pattern as the Int16 read, swapping through the Integer overload.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadInt32BigEndian(source As ByteSpan(Of Byte), <Out> ByRef value As Integer) As Boolean
        Dim result As Boolean = op.gga(Of Integer)(source, value)

        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same pattern at 64 bits, through the Long overload, which carries the sign bit across the
    ''' swap.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadInt64BigEndian(source As ByteSpan(Of Byte), <Out> ByRef value As Long) As Boolean
        Dim result As Boolean = op.gga(Of Long)(source, value)

        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Unsigned big-endian read; the swap here is plain shifting with no sign adjustment.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadUInt16BigEndian(source As ByteSpan(Of Byte), <Out> ByRef value As UShort) As Boolean
        Dim result As Boolean = op.gga(Of UShort)(source, value)

        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Unsigned 32-bit big-endian read, using the mask-and-shift swap.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadUInt32BigEndian(source As ByteSpan(Of Byte), <Out> ByRef value As UInteger) As Boolean
        Dim result As Boolean = op.gga(Of UInteger)(source, value)

        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Unsigned 64-bit big-endian read, swapping each half and exchanging the halves.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadUInt64BigEndian(source As ByteSpan(Of Byte), <Out> ByRef value As ULong) As Boolean
        Dim result As Boolean = op.gga(Of ULong)(source, value)

        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Little-endian reads invert the test, so the swap runs only on a big-endian host; on a
    ''' little-endian host the method reduces to the op.gga call.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadInt16LittleEndian(source As ByteSpan(Of Byte), <Out> ByRef value As Short) As Boolean
        Dim result As Boolean = op.gga(Of Short)(source, value)

        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same inverted test at 32 bits.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadInt32LittleEndian(source As ByteSpan(Of Byte), <Out> ByRef value As Integer) As Boolean
        Dim result As Boolean = op.gga(Of Integer)(source, value)

        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same inverted test at 64 bits, signed.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadInt64LittleEndian(source As ByteSpan(Of Byte), <Out> ByRef value As Long) As Boolean
        Dim result As Boolean = op.gga(Of Long)(source, value)

        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Unsigned little-endian reads follow the same rule.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadUInt16LittleEndian(source As ByteSpan(Of Byte), <Out> ByRef value As UShort) As Boolean
        Dim result As Boolean = op.gga(Of UShort)(source, value)

        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadUInt32LittleEndian(source As ByteSpan(Of Byte), <Out> ByRef value As UInteger) As Boolean
        Dim result As Boolean = op.gga(Of UInteger)(source, value)

        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Last read variant; like the others, it returns the op.gga flag unchanged.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryReadUInt64LittleEndian(source As ByteSpan(Of Byte), <Out> ByRef value As ULong) As Boolean
        Dim result As Boolean = op.gga(Of ULong)(source, value)

        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return result
    End Function

#End Region

#Region "Write"

    ''' <summary>
    ''' Writes mirror the reads by swapping before the value is stored. value is passed ByVal, so
    ''' the swap changes only the local copy and the caller's variable keeps host order. These Write
    ''' subs report no outcome; the TryWrite functions below return what op.ggc returns.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteInt16BigEndian(destination As MemorySpan(Of Byte), value As Short)
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of Short)(destination, value)
    End Sub

    ''' <summary>
    ''' Same big-endian write at 32 bits.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteInt32BigEndian(destination As MemorySpan(Of Byte), value As Integer)
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of Integer)(destination, value)
    End Sub

    ''' <summary>
    ''' Same big-endian write at 64 bits.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteInt64BigEndian(destination As MemorySpan(Of Byte), value As Long)
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of Long)(destination, value)
    End Sub

    ''' <summary>
    ''' Unsigned big-endian writes follow the same swap-then-store order.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteUInt16BigEndian(destination As MemorySpan(Of Byte), value As UShort)
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of UShort)(destination, value)
    End Sub

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteUInt32BigEndian(destination As MemorySpan(Of Byte), value As UInteger)
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of UInteger)(destination, value)
    End Sub

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteUInt64BigEndian(destination As MemorySpan(Of Byte), value As ULong)
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of ULong)(destination, value)
    End Sub

    ''' <summary>
    ''' TryWrite variants swap under the same rule, then return op.ggc's Boolean as is. The swap
    ''' applies only to the local copy whatever that result is.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteInt16BigEndian(destination As MemorySpan(Of Byte), value As Short) As Boolean
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of Short)(destination, value)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteInt32BigEndian(destination As MemorySpan(Of Byte), value As Integer) As Boolean
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of Integer)(destination, value)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteInt64BigEndian(destination As MemorySpan(Of Byte), value As Long) As Boolean
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of Long)(destination, value)
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteUInt16BigEndian(destination As MemorySpan(Of Byte), value As UShort) As Boolean
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of UShort)(destination, value)
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteUInt32BigEndian(destination As MemorySpan(Of Byte), value As UInteger) As Boolean
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of UInteger)(destination, value)
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteUInt64BigEndian(destination As MemorySpan(Of Byte), value As ULong) As Boolean
        If BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of ULong)(destination, value)
    End Function

    ''' <summary>
    ''' Little-endian writes swap only on a big-endian host, so on a little-endian host the bytes go
    ''' to op.ggb in native order.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteInt16LittleEndian(destination As MemorySpan(Of Byte), value As Short)
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of Short)(destination, value)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteInt32LittleEndian(destination As MemorySpan(Of Byte), value As Integer)
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of Integer)(destination, value)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteInt64LittleEndian(destination As MemorySpan(Of Byte), value As Long)
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of Long)(destination, value)
    End Sub

    ''' <summary>
    ''' Unsigned little-endian writes use the same inverted test.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteUInt16LittleEndian(destination As MemorySpan(Of Byte), value As UShort)
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of UShort)(destination, value)
    End Sub

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteUInt32LittleEndian(destination As MemorySpan(Of Byte), value As UInteger)
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of UInteger)(destination, value)
    End Sub

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub WriteUInt64LittleEndian(destination As MemorySpan(Of Byte), value As ULong)
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        op.ggb(Of ULong)(destination, value)
    End Sub

    ''' <summary>
    ''' Little-endian TryWrite swaps only on a big-endian host, then returns op.ggc's result.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteInt16LittleEndian(destination As MemorySpan(Of Byte), value As Short) As Boolean
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of Short)(destination, value)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteInt32LittleEndian(destination As MemorySpan(Of Byte), value As Integer) As Boolean
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of Integer)(destination, value)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteInt64LittleEndian(destination As MemorySpan(Of Byte), value As Long) As Boolean
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of Long)(destination, value)
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteUInt16LittleEndian(destination As MemorySpan(Of Byte), value As UShort) As Boolean
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of UShort)(destination, value)
    End Function

    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteUInt32LittleEndian(destination As MemorySpan(Of Byte), value As UInteger) As Boolean
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of UInteger)(destination, value)
    End Function

    ''' <summary>
    ''' Last variant: a 64-bit unsigned swap on a big-endian host, then the op.ggc result.
    ''' </summary>
    <System.CLSCompliant(False), MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function TryWriteUInt64LittleEndian(destination As MemorySpan(Of Byte), value As ULong) As Boolean
        If Not BitConverter.IsLittleEndian Then
            value = ReverseBytes(value)
        End If

        Return op.ggc(Of ULong)(destination, value)
    End Function

#End Region

#End Region

End Module
