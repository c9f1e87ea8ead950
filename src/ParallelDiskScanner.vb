' Scan fills the shared Devices list from the given items, then runs ScanDevice for each device on
' the calling thread, one after another. ScanDevice reads the last 1 MiB of a device and searches
' it in 512-byte steps for a record header whose name field matches a resolved string. When a
' matching header's stated length fits inside that buffer and exceeds the 216-byte header area,
' the record is copied out and ParseRecord logs each 48-byte entry after the header. The nested
' classes are byte layouts that Marshal.PtrToStructure fills from pinned buffers.
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class BootSectorWriter
    Private Shared Devices As New List(Of StorageDevice2)
    Private Shared Threads As New List(Of Threading.Thread)

    ''' <summary>
    ''' Must run before PrepareDevices. Devices(index) is read from index 0, so entries left from an
    ''' earlier Scan would be scanned in place of the new ones.
    ''' </summary>
    Private Shared Sub Reset()
        Devices.Clear()
        Threads.Clear()
    End Sub

    ''' <summary>
    ''' DirectCast throws InvalidCastException if an item is not a StorageDevice2, leaving the
    ''' earlier items in Devices. An empty list only logs a count of 0.
    ''' </summary>
    Private Shared Sub PrepareDevices(ByVal items As List(Of Object))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108057315), items.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        For index = 0 To items.Count - 1
            Devices.Add(DirectCast(items(index), StorageDevice2))
            TraceLog.WriteToFile(StringResolver.Lookup(-2108069664), index, Devices(index).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Each Thread treats its start argument as an index into Devices; the threads are
            ' created here but not started by this method.
            Threads.Add(New Threading.Thread(Sub(ByVal state As Object)
                                                 ScanDevice(CInt(state))
                                             End Sub))
        Next
    End Sub

    Private Shared Sub ScanDevice(ByVal index As Integer)
        Dim device = Devices(index)
        Dim header As FileRecordHeader
        Const BufferSize = 1048576
        Dim buffer(BufferSize - 1) As Byte
        ' The read starts at GetSize() minus 1048576, so the buffer holds the device's last 1 MiB;
        ' if TryReadCached reports failure, the device is skipped without a log entry.
        If Not device.TryReadCached(device.GetSize() - buffer.Length, buffer, buffer.Length, 0, 0) Then Exit Sub
        header = New FileRecordHeader
        ' FileRecordHeader marshals to 76 bytes (last field at 72 plus 4), so limit is 1048576 -
        ' 76 = 1048500 and the last offset tried is 1048064; each of the 2048 positions holds a
        ' complete header.
        Dim limit As Integer = buffer.Length - Marshal.SizeOf(header)
        For offset As Integer = 0 To limit Step 512
            Dim pin As GCHandle = Nothing
            Dim address As IntPtr = Nothing
            Trace.Assert(buffer.Length >= CLng(offset) + Marshal.SizeOf(header))
            ' Pinning keeps the garbage collector from moving the buffer while PtrToStructure
            ' copies from its address, and the handle is freed at once. This overload fills an
            ' existing object, which requires a class, so the one header instance is overwritten
            ' at every offset.
            pin = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            address = pin.AddrOfPinnedObject()
            Marshal.PtrToStructure(New IntPtr(address.ToInt64() + offset), header)
            pin.Free()
            ' GetNameText builds the string from all 24 name characters, padding included, so the
            ' resolved string must match the whole field.
            If header.GetNameText() = StringResolver.Lookup(-2108057141) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108057174), offset, header, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' UInteger plus Integer is computed as Long, so the sum cannot overflow. For
                ' example, Length 2048 at offset 1047552 ends at 1049600, past the buffer, and is
                ' skipped; a length of 216 or less leaves no room for entries.
                If header.Length + offset <= buffer.Length AndAlso header.Length > 216 Then
                    Dim record(CInt(header.Length - 1)) As Byte
                    Array.Copy(buffer, offset, record, 0, header.Length)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108057499), TraceLog.HexDump(record), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    ParseRecord(record)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Re-reads the header from offset 0 of the copied record to get RecordCount, then reads up to
    ''' that many 48-byte entries starting at byte 216 and only logs them.
    ''' </summary>
    Private Shared Sub ParseRecord(ByVal data As Byte())
        Dim index As Integer,
            header As New FileRecordHeader
        Dim pin As GCHandle = Nothing
        Dim address As IntPtr = Nothing
        Trace.Assert(data.Length >= 0L + Marshal.SizeOf(header))
        pin = GCHandle.Alloc(data, GCHandleType.Pinned)
        address = pin.AddrOfPinnedObject()
        Marshal.PtrToStructure(New IntPtr(address.ToInt64() + 0L), header)
        pin.Free()
        Const headerSize As Integer = 216
        ' RecordCount is a Byte, so at most 255 entries are tried and 0 tries none. Entry i starts
        ' at 216 + 48 * i; in a 312-byte record entries 0 and 1 fit (264 + 48 = 312) and entry 2
        ' ends the loop.
        For index = 0 To header.RecordCount - 1
            Dim entryOffset As Integer = headerSize + index * 48
            If entryOffset + 48 > data.Length Then Exit For

            Dim entry As New DirectoryEntry
            pin = Nothing
            address = Nothing
            Trace.Assert(data.Length >= CLng(entryOffset) + Marshal.SizeOf(entry))
            pin = GCHandle.Alloc(data, GCHandleType.Pinned)
            address = pin.AddrOfPinnedObject()
            ' DirectoryEntry marshals to 36 bytes, so the last 12 bytes of each 48-byte slot are
            ' not read.
            Marshal.PtrToStructure(New IntPtr(address.ToInt64() + entryOffset), entry)
            pin.Free()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108057482), index, entry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next
    End Sub

    Friend Shared Sub Scan(ByVal items As List(Of Object))
        Reset()
        PrepareDevices(items)
        For index = 0 To items.Count - 1
            ScanDevice(index)
        Next
    End Sub

    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class PartitionRecordHeader
        <FieldOffset(0)>
        Private Signature As UInteger

        <FieldOffset(4)>
        Private Checksum As UInteger

        <FieldOffset(8)>
        Private Generation As UInteger

        <FieldOffset(12)>
        Private Attributes As UShort

        <FieldOffset(14)>
        Private Slot As SlotType

        <FieldOffset(15)>
        Private Channel As ChannelType

        <FieldOffset(16)>
        Private Status As Byte

        <FieldOffset(17)>
        Private Level As Byte

        <FieldOffset(18)>
        Private Count As Byte

        <FieldOffset(19)>
        Private Index As Byte

        <FieldOffset(20)>
        Private StartSector As UInteger

        <FieldOffset(24)>
        Private SectorCount As UInteger

        <FieldOffset(28)>
        Private BlockSize As UInteger

        <FieldOffset(32)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4, ArraySubType:=UnmanagedType.U4)>
        Private Reserved() As UInteger
    End Class

    ''' <summary>
    ''' Size:=104 fixes the marshaled size although the last field ends at byte 100 (96 + 4);
    ''' Reserved fills bytes 40 to 79 with ten UInteger values, and Label is 16 one-byte characters.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1, Size:=104)>
    Private NotInheritable Class IdentifyDeviceBlock
        <FieldOffset(0)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.U1)>
        Private Label() As Char

        <FieldOffset(16)>
        Private Capacity As ULong

        <FieldOffset(24)>
        Private Status As StatusCode

        <FieldOffset(28)>
        Private Serial As UInteger

        <FieldOffset(32)>
        Private Major As Byte

        <FieldOffset(33)>
        Private Minor As Byte

        <FieldOffset(34)>
        Private Revision As Byte

        <FieldOffset(35)>
        Private Build As Byte

        <FieldOffset(36)>
        Private Port As UShort

        <FieldOffset(38)>
        Private Bus As BusKind

        <FieldOffset(39)>
        Private Slot As Byte

        <FieldOffset(40)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10, ArraySubType:=UnmanagedType.U4)>
        Private Reserved() As UInteger

        <FieldOffset(80)>
        Private Flags As UInteger

        <FieldOffset(84)>
        Private Options As UInteger

        <FieldOffset(88)>
        Private Count As Byte

        <FieldOffset(89)>
        Private Mode As ModeKind

        <FieldOffset(90)>
        Private Level As Byte

        <FieldOffset(91)>
        Private Index As Byte

        <FieldOffset(92)>
        Private Cylinders As UShort

        <FieldOffset(94)>
        Private Heads As UShort

        <FieldOffset(96)>
        Private Sectors As UInteger
    End Class

    ''' <summary>
    ''' Each Char array is marshaled one byte per character (U1), so the name covers bytes 0 to 23
    ''' and the version bytes 24 to 29; bytes 30 and 31 are not mapped.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class FileRecordHeader
        <FieldOffset(0)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=24, ArraySubType:=UnmanagedType.U1)>
        Private NameChars() As Char

        <FieldOffset(24)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6, ArraySubType:=UnmanagedType.U1)>
        Private VersionChars() As Char

        <FieldOffset(32)>
        Private Checksum As UInteger

        <FieldOffset(36)>
        Friend Length As UInteger

        <FieldOffset(40)>
        Friend SizeHigh As UInteger

        <FieldOffset(44)>
        Friend SizeLow As UInteger

        <FieldOffset(48)>
        Private Flags As UInteger

        <FieldOffset(52)>
        Private Extra As ExtraBlock

        <FieldOffset(56)>
        Friend RecordCount As Byte

        <FieldOffset(57)>
        Friend TableCount As Byte

        <FieldOffset(58)>
        Private Level As Byte

        <FieldOffset(59)>
        Private Padding As Byte

        <FieldOffset(60)>
        Private Reserved1 As UInteger

        <FieldOffset(64)>
        Private Reserved2 As UInteger

        <FieldOffset(68)>
        Private Reserved3 As UInteger

        <FieldOffset(72)>
        Private Reserved4 As UInteger

        Friend Function GetNameText() As String
            Return New String(NameChars)
        End Function

        Private Function GetVersionText() As String
            Return New String(VersionChars)
        End Function

        ''' <summary>
        ''' SizeHigh is widened to ULong before the shift because Visual Basic masks a UInteger
        ''' shift count to 0 to 31, so a shift of 32 would leave it unchanged; SizeHigh 1 and
        ''' SizeLow 16 give 4294967312.
        ''' </summary>
        Friend Function GetTotalSize() As ULong
            Return (CULng(SizeHigh) << 32) Or SizeLow
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108053877), GetVersionText(), RecordCount, TableCount, Length, GetTotalSize())
        End Function
    End Class

    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class DirectoryEntry
        <FieldOffset(0)>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.U1)>
        Private NameChars() As Char

        <FieldOffset(16)>
        Private StartBlock As UInteger

        <FieldOffset(20)>
        Private BlockCount As UInteger

        <FieldOffset(24)>
        Private Flags As DeviceFlags

        <FieldOffset(28)>
        Private Size As UInteger

        <FieldOffset(32)>
        Private Reserved As UInteger

        Private Function GetName() As String
            Return New String(NameChars)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108057260), GetName(), StartBlock, BlockCount, Flags, Size, Reserved)
        End Function
    End Class

    ''' <summary>
    ''' With the Flags attribute, a combined value such as 2 Or 8 = 10 formats in
    ''' DirectoryEntry.ToString as both member names.
    ''' </summary>
    <Flags>
    Private Enum DeviceFlags As UInteger
        INTEL_F_SPARE = 1UI

        ''' <summary>
        ''' Assigned.
        ''' </summary>
        INTEL_F_ASSIGNED = &H2UI

        ''' <summary>
        ''' Failed.
        ''' </summary>
        INTEL_F_FAILED = &H4UI

        ''' <summary>
        ''' Online.
        ''' </summary>
        INTEL_F_ONLINE = &H8UI

        ''' <summary>
        ''' Disabled
        ''' </summary>
        INTEL_F_DISABLED = &H80UI
    End Enum

    ' Field types of the records above, each one stored value wide.
    <Flags>
    Private Enum ExtraBlock As UInteger
        None = 0
    End Enum

    ''' <summary>
    ''' The underlying type sets the marshaled width: Slot at offset 14 and Channel at 15 take one
    ''' byte each, while StatusCode at 24 takes four bytes up to Serial at 28.
    ''' </summary>
    Private Enum SlotType As Byte
        None = 0
    End Enum

    Private Enum ChannelType As Byte
        None = 0
    End Enum

    Private Enum StatusCode As UInteger
        None = 0
    End Enum

    Private Enum BusKind As Byte
        None = 0
    End Enum

    Private Enum ModeKind As Byte
        None = 0
    End Enum
End Class
