' Finds RAID volumes by reading metadata stored near the end of each storage device, then builds
' and registers one volume for each configuration it finds. TraceList clears the shared static
' collections and starts one thread per device running RunWorker. RunWorker checks the anchor in
' the device's last sector and hands it to ScanDevice, which fills devicesById, partitionNames and
' records under locks. After every thread is joined, TraceList removes duplicate records by their
' Summary and passes each one to BuildVolume, whose members AddMembers resolves through
' devicesById. Multi-byte fields go through AdjustByteOrder, which swaps them only when the
' anchor's raw signature shows the opposite byte order.
Imports System.Text
Imports System.Threading

Friend NotInheritable Class RaidScanner

    ''' <summary>
    ''' Indexed by the same position that is passed to each worker thread, so devices(i) is the
    ''' device scanned by workers(i).
    ''' </summary>
    Private Shared devices As New List(Of StorageDevice2)
    Private Shared workers As New List(Of Thread)
    ''' <summary>
    ''' Maps the 32-bit id read from a device's header region to that device. When two devices
    ''' report the same id, the later writer wins.
    ''' </summary>
    Private Shared devicesById As New Dictionary(Of UInteger, StorageDevice2)
    ''' <summary>
    ''' Keyed by the hex text of an entry's first 24 bytes, which is the same format ParseSuperblock
    ''' uses for Label, so TraceList can look a record's label up directly.
    ''' </summary>
    Private Shared partitionNames As New Dictionary(Of String, String)
    ''' <summary>
    ''' Every configuration record found on any device. The same record usually appears on several
    ''' member disks and is deduplicated only in TraceList.
    ''' </summary>
    Private Shared records As New List(Of VolumeRecord)

    ''' <summary>
    ''' Reads the anchor header in the last sector of the device. When its signature matches, the
    ''' sections it names are scanned relative to the primary header it points to.
    ''' </summary>
    Private Shared Sub RunWorker(index As Integer)
        Dim device As StorageDevice2 = devices(index)
        Dim sector(511) As Byte
        ' The anchor is read from the final 512 bytes. A failed read ends this worker quietly, and
        ' the device contributes nothing.
        If Not device.TryReadCached(device.GetSize() - 512, sector, 512, 0, 0) Then Return
        Dim anchor As New PackedRecord
        Dim pinned As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(sector, Runtime.InteropServices.GCHandleType.Pinned)
        ' The pinned handle gives PtrToStructure a fixed address, and it is freed right after the
        ' copy so the buffer can be moved or collected again.
        Runtime.InteropServices.Marshal.PtrToStructure(pinned.AddrOfPinnedObject(), anchor)
        pinned.Free()
        ' The constant AdjustByteOrder tests for is this value with its bytes reversed, so an
        ' anchor stored in either byte order passes here.
        If AdjustByteOrder(anchor, anchor.Signature) <> 3725712913UI Then Return
        ' PrimaryKey counts sectors, so it is scaled to bytes and becomes the base that every
        ' region offset in ScanDevice is added to. The sector size is fixed at 512.
        ScanDevice(device, anchor, CLng(AdjustByteOrder(anchor, anchor.PrimaryKey)) * 512L, 512L)
    End Sub

    Private Shared Function ParseSuperblock(data As Byte(), offset As Integer, length As Integer, record As PackedRecord, sectorSize As Long) As VolumeRecord
        ' The signature is compared in raw order, so a window that doesn't start with it is
        ' rejected before any copying.
        If BitConverter.ToUInt32(data, offset) <> 4008636142UI Then Return Nothing
        Dim block(length - 1) As Byte
        Array.Copy(data, offset, block, 0, length)
        Dim info As New VolumeRecord
        ' Gives hyphenated hex text of 24 bytes, which matches the partitionNames key format.
        info.Label = BitConverter.ToString(block, 8, 24)
        ' Byte 66 is a power-of-two exponent in sectors. For example, 7 with 512-byte sectors
        ' gives 128 × 512 = 65536.
        info.Size = (1L << block(66)) * sectorSize
        info.Layout = CType(block(67), RaidLevel)
        info.Order = block(68)
        info.Status = block(71)
        info.[Variant] = block(70)
        info.Revision = block(69)
        ' The 8-byte field at offset 72 counts sectors. AddMembers later uses this value as each
        ' member partition's Length.
        info.SectorSize = Convert.ToInt64(AdjustByteOrder(record, ReadUInt64(block, 72)) * sectorSize)

        ' Member ids begin at byte 512, four bytes each. A table that would run past the window
        ' rejects the whole record.
        Dim memberCount As Integer = AdjustByteOrder(record, BitConverter.ToUInt16(block, 64))
        Dim position As Integer = 512
        If position + 4 * memberCount > length Then Return Nothing
        For i As Integer = 0 To memberCount - 1
            ' Ids are read in raw order, as ScanDevice reads the device id, so the two values
            ' compare like with like in devicesById.
            info.MemberIds.Add(BitConverter.ToUInt32(block, position))
            position += 4
        Next
        position = CInt(SizeFormatter.AlignUp(position, 512L))
        ' Looks at 512-byte slots for the first one whose first 8 bytes are not all ones, then
        ' reads memberCount 8-byte values from it. Math.Max keeps the bound meaningful when
        ' memberCount is zero.
        Do While position + 8 * Math.Max(memberCount, 1) <= length
            If ReadUInt64(block, position) <> ULong.MaxValue Then
                For i As Integer = 0 To memberCount - 1
                    Dim value As ULong = AdjustByteOrder(record, ReadUInt64(block, position))
                    ' An all-ones entry marks a member with no value and is stored as 0, so
                    ' MemberIds and Lengths stay aligned.
                    If value = ULong.MaxValue Then
                        info.Lengths.Add(0L)
                    Else
                        info.Lengths.Add(Convert.ToInt64(value * sectorSize))
                    End If
                    position += 8
                Next
                Exit Do
            End If
            position += 512
        Loop
        ' The counts differ only when no slot was found. A record with zero members passes here,
        ' but BuildVolume later rejects it.
        If info.MemberIds.Count <> info.Lengths.Count Then Return Nothing
        Return info
    End Function

    Private Shared Sub ScanDevice(device As StorageDevice2, record As PackedRecord, baseOffset As Long, sectorSize As Long)
        ' Each region is described by a sector offset and a sector count in the anchor. The header
        ' comes from Cell4 and Cell5, the name table from Cell0 and Cell1, and the data from Cell2
        ' and Cell3.
        Dim headerOffset As Long = CLng(AdjustByteOrder(record, record.Cell4)) * sectorSize + baseOffset
        Dim headerLength As Long = CLng(AdjustByteOrder(record, record.Cell5)) * sectorSize
        ' Lengths of zero or of 16 MiB and more are logged and skipped. This limits the allocation
        ' when the anchor fields are garbage.
        If headerLength > 0L AndAlso headerLength < 16777216L Then
            Dim header(CInt(headerLength - 1L)) As Byte
            device.TryReadCached(headerOffset, header, headerLength, 0, 0)
            Dim headerSignature As UInteger = BitConverter.ToUInt32(header, 0)
            If headerSignature = 858993459UI Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108069681), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' The device id sits at byte 32 of the header and is what ParseSuperblock's member
                ' ids are matched against.
                Dim deviceId As UInteger = BitConverter.ToUInt32(header, 32)
                ' Workers run at the same time, so the check-and-store has to be one locked step.
                SyncLock devicesById
                    If devicesById.ContainsKey(deviceId) AndAlso Not device.Equals(devicesById(deviceId)) Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108069714), deviceId, devicesById(deviceId).DisplayName, device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                    devicesById(deviceId) = device
                End SyncLock
            Else
                TraceLog.WriteToFile(StringResolver.Lookup(-2108069735), device.DisplayName, headerSignature, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Else
            TraceLog.WriteToFile(StringResolver.Lookup(-2108069037), device.DisplayName, headerOffset, headerLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        Dim tableOffset As Long = CLng(AdjustByteOrder(record, record.Cell0)) * sectorSize + baseOffset
        Dim tableLength As Long = CLng(AdjustByteOrder(record, record.Cell1)) * sectorSize
        If tableLength > 0L AndAlso tableLength < 16777216L Then
            Dim table(CInt(tableLength - 1L)) As Byte
            device.TryReadCached(tableOffset, table, tableLength, 0, 0)
            Dim tableSignature As UInteger = BitConverter.ToUInt32(table, 0)
            If tableSignature = 3722304989UI Then
                Dim entryCount As UShort = AdjustByteOrder(record, BitConverter.ToUInt16(table, 8))
                ' Entries are 64 bytes each, and entry i begins at 64 × (i + 1) because the first
                ' 64 bytes hold the table's own header. For example, 3 entries need a table of at
                ' least 256 bytes, and the loop stops early otherwise.
                For i As Integer = 0 To entryCount - 1
                    Dim entryOffset As Integer = 64 * (i + 1)
                    If entryOffset + 64 > table.Length Then Exit For
                    ' Bit 4 of the flags at entry offset 28 chooses UTF-16. The 16-byte name field
                    ' then holds 8 characters instead of 16.
                    Dim isUnicode As Boolean = (AdjustByteOrder(record, BitConverter.ToUInt32(table, entryOffset + 28)) And 4UI) <> 0UI
                    ' Entries with a zero first name byte are treated as empty and skipped.
                    If table(entryOffset + 48) <> 0 Then
                        Dim key As String = BitConverter.ToString(table, entryOffset, 24)
                        Dim name As String
                        If isUnicode Then
                            name = Encoding.Unicode.GetString(table, entryOffset + 48, 16)
                        Else
                            name = Encoding.ASCII.GetString(table, entryOffset + 48, 16)
                        End If
                        ' NUL padding becomes spaces and is trimmed, so names made only of padding
                        ' are dropped.
                        name = name.Replace(ControlChars.NullChar, " "c).Trim()
                        If name <> String.Empty Then
                            SyncLock partitionNames
                                partitionNames(key) = name
                            End SyncLock
                        End If
                    End If
                Next
            Else
                TraceLog.WriteToFile(StringResolver.Lookup(-2108068890), device.DisplayName, tableSignature, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Else
            TraceLog.WriteToFile(StringResolver.Lookup(-2108068954), device.DisplayName, tableOffset, tableLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        Dim dataOffset As Long = CLng(AdjustByteOrder(record, record.Cell2)) * sectorSize + baseOffset
        Dim dataLength As Long = CLng(AdjustByteOrder(record, record.Cell3)) * sectorSize
        ' The data region may be up to 64 MiB because it holds many configuration records.
        If dataLength > 0L AndAlso dataLength < 67108864L Then
            Dim data(CInt(dataLength - 1L)) As Byte
            device.TryReadCached(dataOffset, data, dataLength, 0, 0)
            ' The window size is derived from the anchor's Right field, used as a member count:
            ' 512 bytes, then 4 bytes per member rounded by AlignUp, then 8 bytes per member
            ' rounded by AlignUp.
            Dim idTableEnd As Long = 512L + SizeFormatter.AlignUp(4 * AdjustByteOrder(record, record.Right), sectorSize)
            Dim superblockLength As Integer = CInt(idTableEnd + SizeFormatter.AlignUp(8 * AdjustByteOrder(record, record.Right), sectorSize))
            ' Left is a sector count. For example, 2 sectors of 512 give 1024. The scan window
            ' takes whichever is larger, so ParseSuperblock always has room for the id table and
            ' the value table.
            Dim chunkLength As Integer = CInt(CLng(AdjustByteOrder(record, record.Left)) * sectorSize)
            Dim scanLength As Integer = Math.Max(superblockLength, chunkLength)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108069257), superblockLength, chunkLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim position As Integer = 0
            ' Each 512-byte step is tried as a record start. A match doesn't advance past the
            ' record, so overlapping windows are tested too.
            Do While position + scanLength <= dataLength
                Dim info As VolumeRecord = ParseSuperblock(data, position, scanLength, record, sectorSize)
                If info IsNot Nothing Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108069333), position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    SyncLock records
                        records.Add(info)
                    End SyncLock
                End If
                position += 512
            Loop
            ' Returning here means the trailing log line records only a rejected data region.
            Return
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108069357), device.DisplayName, dataOffset, dataLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Scans every device on its own thread, then builds and opens one volume per distinct
    ''' configuration record, named from the name table when it holds one.
    ''' </summary>
    Friend Shared Sub TraceList(items As List(Of Object))
        ' All shared state is reset, so each call reflects only the devices passed in. Every item
        ' must be a StorageDevice2 or DirectCast throws.
        devices.Clear()
        workers.Clear()
        devicesById.Clear()
        partitionNames.Clear()
        records.Clear()
        For i As Integer = 0 To items.Count - 1
            devices.Add(DirectCast(items(i), StorageDevice2))
            ' The index goes in as thread state rather than through the loop variable, so each
            ' worker reads its own device.
            workers.Add(New Thread(Sub(state As Object) RunWorker(CInt(state))))
            workers(i).Start(i)
        Next
        ' All workers must finish before the records and maps are read below, which is why the
        ' rest of this method reads them without locks.
        For Each worker As Thread In workers
            worker.Join()
        Next
        Dim built As New HashSet(Of String)
        For Each info As VolumeRecord In records
            ' Summary covers every field and every member pair, so the copies of one configuration
            ' found on several disks build only one volume. For example, a three-disk RAID5 yields
            ' three equal records and one volume.
            If built.Add(info.Summary) Then
                Dim volume As StorageDevice2 = BuildVolume(info)
                If volume IsNot Nothing Then
                    Dim name As String = Nothing
                    ' Keeps the builder's own name when the table had no entry for this label.
                    If partitionNames.TryGetValue(info.Label, name) Then volume.DisplayName = name
                    PageGroups.TryAddPage(volume, volume.ViewGroup)
                End If
            End If
        Next
    End Sub

    Private Shared Function BuildVolume(info As VolumeRecord) As StorageDevice2
        Trace.Assert(info.Lengths.Count = info.MemberIds.Count)
        ' A record with no members is rejected here rather than producing an empty array.
        If info.Lengths.Count = 0 Then Return Nothing
        Select Case info.Layout
            Case RaidLevel.RAID0
                Dim stripe As New Raid0Volume
                stripe.SetBlockSize(info.Size)
                AddMembers(stripe, info)
                Return stripe
            Case RaidLevel.RAID1
                ' The mirror gets no block size, unlike the striped layouts.
                Dim mirror As New CompositeBlock
                AddMembers(mirror, info)
                Return mirror
            Case RaidLevel.RAID1E
                Dim mirrorStripe As New Raid1EVolume
                mirrorStripe.SetBlockSize(info.Size)
                ' Only Order 0 is mapped to a stripe mode. Any other value is logged and builds
                ' nothing.
                If info.Order = 0 Then
                    mirrorStripe.Layout = Raid1EVolume.StripeMode.Adjacent
                Else
                    TraceLog.LogMessage(StringResolver.Lookup(-2108068697), info.Order, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return Nothing
                End If
                AddMembers(mirrorStripe, info)
                Return mirrorStripe
            Case RaidLevel.RAID5
                Return BuildRaid5(info)
            Case RaidLevel.RAID6
                Return BuildRaid6(info)
        End Select
        ' Reached by levels the Select doesn't handle, such as RAID3 or Concatenation.
        TraceLog.WriteToFile(StringResolver.Lookup(-2108068707), info.Layout, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Return Nothing
    End Function

    Private Shared Function BuildRaid5(info As VolumeRecord) As Raid5Array
        Dim array As New Raid5Array
        array.SetBlockSize(info.Size)
        ' Members are added before Order is checked, so an unsupported order discards an array
        ' that already has its members.
        AddMembers(array, info)
        Dim memberCount As Long = array.Members.Count
        Select Case info.Order
            Case 0
                array.ParityStart = 0L
                array.ParityStep = 1L
                array.ParityLayout = Layouts.ParityMode.Asymmetric
            Case 2
                ' Orders 2 and 3 both start parity on the last member and step by memberCount - 1
                ' and differ only in ParityLayout. With 4 members, start and step are both 3.
                array.ParityStart = memberCount - 1L
                array.ParityStep = memberCount - 1L
                array.ParityLayout = Layouts.ParityMode.Asymmetric
            Case 3
                array.ParityStart = memberCount - 1L
                array.ParityStep = memberCount - 1L
                array.ParityLayout = Layouts.ParityMode.Symmetric
            Case Else
                TraceLog.LogMessage(StringResolver.Lookup(-2108068012), info.Order, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return Nothing
        End Select
        Return array
    End Function

    Private Shared Function BuildRaid6(info As VolumeRecord) As Raid6Volume
        Dim volume As New Raid6Volume
        volume.SetBlockSize(info.Size)
        AddMembers(volume, info)
        Dim memberCount As Long = volume.Members.Count
        Select Case info.Order
            Case 3
                ' Parity starts two from the end. For example, with 5 members ParityStart is 3 and
                ' ParityStep is 4.
                volume.ParityStart = memberCount - 2L
                volume.ParityStep = memberCount - 1L
                volume.ParityLayout = Layouts.ParityMode.Symmetric
            Case Else
                TraceLog.LogMessage(StringResolver.Lookup(-2108068095), info.Order, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return Nothing
        End Select
        Return volume
    End Function

    Private Shared Sub AddMembers(target As RaidArray, info As VolumeRecord)
        For i As Integer = 0 To info.Lengths.Count - 1
            Dim member As StorageDevice2 = Nothing
            ' An unknown id gets a placeholder DiskSegment so the array keeps its member count and
            ' order.
            If Not devicesById.TryGetValue(info.MemberIds(i), member) Then
                member = New DiskSegment(info.SectorSize)
            End If
            ' The per-member value read from the record's value table becomes the offset of this
            ' member's partition on its device.
            Dim start As Long = info.Lengths(i)
            Dim partition As New CombinedPartition
            partition.Members.Add(member)
            partition.Offset = start
            partition.Length = info.SectorSize
            target.Members.Add(partition)
        Next
    End Sub

    Private Shared Function ReadUInt64(data As Byte(), offset As Integer) As ULong
        ' Assembles little-endian whatever the platform's order. For example, bytes 01 02 followed
        ' by zeros give 513.
        Return data(offset + 0) Or CULng(data(offset + 1)) << 8 Or CULng(data(offset + 2)) << 16 Or CULng(data(offset + 3)) << 24 Or CULng(data(offset + 4)) << 32 Or CULng(data(offset + 5)) << 40 Or CULng(data(offset + 6)) << 48 Or CULng(data(offset + 7)) << 56
    End Function

    Private Shared Function AdjustByteOrder(record As PackedRecord, value As ULong) As ULong
        ' A raw signature equal to this value means the metadata is in the opposite byte order.
        ' All three overloads then reverse the bytes, and otherwise they return the value
        ' unchanged.
        If record.Signature = 299766238UI Then
            Dim byte0 As ULong = value And 255UL
            Dim byte1 As ULong = (value >> 8) And 255UL
            Dim byte2 As ULong = (value >> 16) And 255UL
            Dim byte3 As ULong = (value >> 24) And 255UL
            Dim byte4 As ULong = (value >> 32) And 255UL
            Dim byte5 As ULong = (value >> 40) And 255UL
            Dim byte6 As ULong = (value >> 48) And 255UL
            Return ((value >> 56) And 255UL) Or (byte6 << 8) Or (byte5 << 16) Or (byte4 << 24) Or (byte3 << 32) Or (byte2 << 40) Or (byte1 << 48) Or (byte0 << 56)
        Else
            Return value
        End If
    End Function

    Private Shared Function AdjustByteOrder(record As PackedRecord, value As UInteger) As UInteger
        If record.Signature = 299766238UI Then
            Dim bytes As Byte() = BitConverter.GetBytes(value)
            Return BitConverter.ToUInt32(New Byte() {bytes(3), bytes(2), bytes(1), bytes(0)}, 0)
        Else
            Return value
        End If
    End Function

    Private Shared Function AdjustByteOrder(record As PackedRecord, value As UShort) As UShort
        If record.Signature = 299766238UI Then
            Dim low As UShort = CUShort(value And 255)
            Dim high As UShort = value >> 8
            ' For example, 258 (bytes 01 02) becomes 513 (bytes 02 01).
            Return (low << 8) Or high
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' One parsed configuration. MemberIds and Lengths are parallel lists whose counts must match,
    ''' and ToString, Summary and BuildVolume all assert this.
    ''' </summary>
    Private NotInheritable Class VolumeRecord
        Friend Label As String = String.Empty
        Friend MemberIds As List(Of UInteger)
        Friend Lengths As List(Of Long)
        Friend SectorSize As Long
        Friend Size As Long
        Friend Layout As RaidLevel
        Friend Order As Byte
        Friend [Variant] As Byte
        Friend Revision As Byte
        Friend Status As Byte

        Public Sub New()
            MemberIds = New List(Of UInteger)
            Lengths = New List(Of Long)
        End Sub

        Public Overrides Function ToString() As String
            Dim text As String = StringResolver.Lookup(-2108069811)
            Trace.Assert(MemberIds.Count = Lengths.Count)
            For i As Integer = 0 To Lengths.Count - 1
                text &= String.Format(StringResolver.Lookup(-2108069802), Lengths(i), MemberIds(i))
            Next i
            Return text
        End Function

        ''' <summary>
        ''' Used as the deduplication key in TraceList, so any field added here changes which
        ''' records count as the same volume.
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Dim builder As New StringBuilder
                builder.AppendLine(Label)
                builder.AppendLine(CStr(SectorSize))
                builder.AppendLine(CStr(Size))
                builder.AppendLine(CStr(Layout))
                builder.AppendLine(CStr(Order))
                builder.AppendLine(CStr([Variant]))
                builder.AppendLine(CStr(Revision))
                builder.AppendLine(CStr(Status))
                Trace.Assert(Lengths.Count = MemberIds.Count)
                For i As Integer = 0 To Lengths.Count - 1
                    builder.AppendLine(CStr(Lengths(i)))
                    builder.AppendLine(CStr(MemberIds(i)))
                Next i
                Return builder.ToString()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Values come from byte 67 of a record. BuildVolume builds only RAID0, RAID1, RAID1E, RAID5
    ''' and RAID6, and the rest are logged and skipped.
    ''' </summary>
    Private Enum RaidLevel As Byte
        RAID0 = 0
        RAID1 = 1
        RAID3 = 3
        RAID4 = 4
        RAID5 = 5
        RAID6 = 6
        MDF = 7
        SingleDisk = 15
        RAID1E = 17
        Concatenation = 31
        RAID5E = 21
        RAID5EE = 37
        RAID5R = 53
    End Enum

End Class
