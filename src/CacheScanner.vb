' Finds metadata records on a set of storage devices and rebuilds the volumes they describe.
' SendLog starts one thread per device running ScanDevice, which checks the first and last 32 MiB
' of the device for "PR" sector headers. Each matching header registers a CacheEntry in the shared
' _entries by title and adds byte ranges to read. Those ranges are then read in 1 MiB chunks and
' cut into 128-byte entries that ParseEntry turns into typed items in the shared _results. After
' every thread is joined, SendLog removes duplicate items by Hash and hands each ErrorInfo to
' ResolveDevice, which links items by their hash fields into a device.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Public NotInheritable Class CacheScanner

    ''' <summary>
    ''' A device's index in this list is the state passed to its ScanDevice thread.
    ''' </summary>
    Private Shared _devices As List(Of StorageDevice2) = New List(Of StorageDevice2)()
    Private Shared _threads As List(Of Thread) = New List(Of Thread)()
    ''' <summary>
    ''' Keyed by record title and written by all scanning threads under SyncLock; ResolveDevice
    ''' later finds a partition's device and start offset here through a LabeledItem's _label.
    ''' </summary>
    Private Shared _entries As Dictionary(Of String, CacheEntry) = New Dictionary(Of String, CacheEntry)()
    ''' <summary>
    ''' Items parsed from every device; threads add to it under SyncLock.
    ''' </summary>
    Private Shared _results As List(Of EntryBase) = New List(Of EntryBase)()

    ''' <summary>
    ''' Runs on its own thread for one device, in two passes: a header search over two windows, then
    ''' a read of every range the accepted headers named.
    ''' </summary>
    Private Shared Sub ScanDevice(ByVal index As Integer)
        Dim device As StorageDevice2 = _devices(index)
        Dim ranges As IntervalSet = New IntervalSet()
        Dim record As FixedRecord = Nothing
        Dim buffer As Byte() = Nothing
        Dim pos As Integer = 0
        Dim part As Integer = 0
        Dim entry As CacheEntry = Nothing
        ' Each window is at most 33554432 bytes. For a 1 GiB device the offsets are 0 and
        ' 1040187392. For a 10 MiB device both windows are the whole device at offset 0, so every
        ' header is seen twice.
        Dim sizes = {Math.Min(33554432L, device.GetSize()), Math.Min(33554432L, device.GetSize())}
        Dim offsets = {0L, device.GetSize() - sizes(1)}
        record = New FixedRecord()

        For part = 0 To sizes.Length - 1
            buffer = New Byte(CInt(sizes(part) - 1)) {}
            Array.Clear(buffer, 0, buffer.Length)
            ' The read's result is not checked, so any bytes it leaves unfilled stay zero and
            ' cannot match the "PR" test.
            device.TryReadCached(offsets(part), buffer, buffer.Length, 0, 0)

            ' Only sector starts, every 512 bytes, are tested for a header.
            For pos = 0 To buffer.Length - 1 Step 512

                If buffer(pos) = AscW("P"c) AndAlso buffer(pos + 1) = AscW("R"c) Then
                    ' The same record object is refilled for each candidate, so its fields always
                    ' belong to the latest match.
                    ReadStructure(buffer, pos, record)

                    If record.Code = StringResolver.Lookup(-2108058760) AndAlso record.FirstWordSwapped = 2 Then
                        ' Absolute device offset: pos 1024 in the second window of a 1 GiB device
                        ' gives 1040188416.
                        Dim position As Long = pos + offsets(part)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108056896), device.DisplayName, position, record, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        SyncLock _entries
                            Dim existing As CacheEntry = Nothing
                            entry = New CacheEntry()
                            entry._source = device
                            ' Stored in sectors; ByteOffset converts it to bytes.
                            entry._startBlock = CLng(record.FirstLongSwapped)
                            ' The record's sector values are scaled to bytes, so 2048 becomes
                            ' 1048576.
                            ranges.AddRange(Convert.ToInt64(record.ThirdLongSwapped * 512L), Convert.ToInt64(record.FourthLongSwapped * 512L))

                            If _entries.TryGetValue(record.Title, existing) Then

                                ' Equal ToString text, formatted from ByteOffset and the device
                                ' name, marks the same header seen again, as when both windows
                                ' overlap on a small device.
                                If existing.ToString() = entry.ToString() Then
                                    Continue For
                                End If

                                ' A different entry under the same title is logged and then
                                ' replaced, so the last thread to get here wins.
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108056927), device.DisplayName, existing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End If

                            TraceLog.WriteToFile(StringResolver.Lookup(-2108056945), device.DisplayName, entry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            _entries(record.Title) = entry
                        End SyncLock
                    End If
                End If
            Next
        Next

        TraceLog.WriteToFile(StringResolver.Lookup(-2108056203), device.DisplayName, ranges.GetRangeCount(), ranges.GetElementCount(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' One 1 MiB buffer (1048576 bytes) is reused for every chunk of every range.
        Dim chunkBuffer As Byte() = New Byte(1048575) {}
        Dim deviceSize As Long = device.GetSize()

        For Each interval As IntervalSet.Interval In ranges
            Dim start As Long = interval.Start()
            Dim remaining As Long = interval.Length

            ' Ranges that begin outside the device are dropped.
            If start < 0 OrElse start >= deviceSize Then
                Continue For
            End If

            ' Clamps to the device end: on a 100 MiB device, a 2 MiB range starting at 99.5 MiB is
            ' cut to 0.5 MiB.
            remaining = Math.Min(remaining, deviceSize - start)

            While remaining > 0
                Dim chunk As Long = Math.Min(remaining, CLng(chunkBuffer.Length))
                ' A final short chunk leaves older bytes beyond chunk in the buffer, but the loop
                ' below stops at chunk - 1.
                device.TryReadCached(start, chunkBuffer, chunk, 0, 0)
                Dim last As Long = chunk - 1

                ' Entries sit on 128-byte boundaries within each chunk.
                For offset As Long = 0 To last Step 128
                    Dim item As EntryBase = ParseEntry(chunkBuffer, CInt(offset))

                    If item IsNot Nothing Then

                        SyncLock _results
                            _results.Add(item)
                        End SyncLock
                    End If
                Next

                start = start + chunk
                remaining = remaining - chunk
            End While
        Next
    End Sub

    ''' <summary>
    ''' Pins the array so the GC cannot move it while PtrToStructure copies from the computed
    ''' address into the existing target object. The assert checks that the structure fits between
    ''' offset and the end of data.
    ''' </summary>
    Private Shared Sub ReadStructure(Of T)(ByVal data As Byte(), ByVal offset As Long, ByVal target As T)
        Dim handle As GCHandle = Nothing
        Dim address As IntPtr = Nothing
        Trace.Assert(data.Length >= offset + Marshal.SizeOf(Of T)(target))
        handle = GCHandle.Alloc(data, GCHandleType.Pinned)
        address = handle.AddrOfPinnedObject()
        Marshal.PtrToStructure(Of T)(New IntPtr(address.ToInt64() + offset), target)
        handle.Free()
    End Sub

    ''' <summary>
    ''' Reads one entry header: a 4-byte tag, a big-endian total size at +8, part at +12, count at
    ''' +14, subKind at +18 and kind at +19. The body starts at +24. Kinds 81, 50, 51 and 52 give
    ''' typed items; any other kind is logged and gives Nothing.
    ''' </summary>
    Private Shared Function ParseEntry(ByVal data As Byte(), ByVal offset As Integer) As EntryBase
        Dim pos As Integer = 0
        Dim count As UInteger = 0
        Dim kind As Byte = 0
        Dim part As UInteger = 0
        Dim totalSize As UInteger = 0
        Dim subKind As Byte = 0
        Dim skipLength As Integer = 0

        ' The 24-byte header must fit in data.
        If offset < 0 OrElse offset + 24 > data.Length Then
            Return Nothing
        End If

        If Encoding.ASCII.GetString(data, offset, 4) <> StringResolver.Lookup(-2108058860) Then
            Return Nothing
        End If

        totalSize = ReadUInt32BE(data, offset + 8)
        part = ReadUInt16BE(data, offset + 12)
        count = ReadUInt16BE(data, offset + 14)

        ' part is a zero-based index, so part 0 of count 1 passes and part 1 of count 1 is
        ' rejected.
        If part >= count Then
            Return Nothing
        ElseIf count = 0 Then
            Return Nothing
        ElseIf totalSize = 0 Then
            Return Nothing
        End If

        kind = data(offset + 19)
        subKind = data(offset + 18)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108058849), kind, subKind, part, count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Multi-part entries are logged and then parsed the same way.
        If count > 1 Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108058667), count, kind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        pos = 0

        ' The ByRef helpers advance pos field by field. A length byte that points past the array
        ' raises one of the two caught exceptions, and the entry is dropped.
        Try
        Select Case kind
            Case 81
                Dim info As ErrorInfo = New ErrorInfo()
                TraceLog.WriteToFile(StringResolver.Lookup(-2108058747), TraceLog.HexDump(data, offset, 128, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                pos = offset + 24
                ' Hash identifies the volume; ResolveDevice matches component Versions against it.
                info.Hash = ReadSizedUInt64(data, pos)
                info.Label = ReadPascalString(data, pos)
                info.Message = ReadPascalString(data, pos)
                ' Skips a length-prefixed field: its length byte plus that many bytes.
                skipLength = data(pos)
                pos = pos + (1 + skipLength)
                pos = pos + 14
                info.Severity = data(pos)
                pos = pos + 1
                ' The byte after Severity and the next six are skipped.
                pos = pos + 6
                info.Offset = ReadSizedUInt64(data, pos)
                Return info

            Case 50
                Dim header As ChunkHeader = New ChunkHeader()
                TraceLog.WriteToFile(StringResolver.Lookup(-2108058730), TraceLog.HexDump(data, offset, 128, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                pos = offset + 24
                ' Hash links this component to partitions; Version links it to a volume;
                ' ResolveDevice reads Kind as the layout and Offset as the block size in sectors.
                header.Hash = ReadSizedUInt64(data, pos)
                header.Label = ReadPascalString(data, pos)
                ' A second string is read only to move pos past it.
                ReadPascalString(data, pos)
                header.Kind = data(pos)
                pos = pos + 1
                pos = pos + 4
                header.Size = ReadSizedUInt64(data, pos)
                ' Sixteen bytes after Size are skipped before Version.
                pos = pos + 8
                pos = pos + 8
                header.Version = ReadSizedUInt64(data, pos)
                pos = pos + 1
                header.Offset = ReadSizedUInt64(data, pos)
                header.Checksum = ReadSizedUInt64(data, pos)
                Return header

            Case 51
                Dim ranked As RankedItem = New RankedItem()
                TraceLog.WriteToFile(StringResolver.Lookup(-2108059038), TraceLog.HexDump(data, offset, 128, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                pos = offset + 24
                ' In ResolveDevice, Version names the component, Size names the LabeledItem of the
                ' disk, and Hits and Evictions are the start and length in sectors.
                ranked.Hash = ReadSizedUInt64(data, pos)
                ranked.Label = ReadPascalString(data, pos)
                pos = pos + 4
                pos = pos + 8
                ' ReadUInt64BE does not move pos, so each fixed 8-byte read is followed by an
                ' explicit step of 8.
                ranked.Hits = ReadUInt64BE(data, pos)
                pos = pos + 8
                ranked.Sequence = ReadUInt64BE(data, pos)
                pos = pos + 8
                ranked.Evictions = ReadSizedUInt64(data, pos)
                ranked.Version = ReadSizedUInt64(data, pos)
                ranked.Size = ReadSizedUInt64(data, pos)
                ranked.Priority = ReadSizedUInt64(data, pos)
                Return ranked

            Case 52
                Dim labeled As LabeledItem = New LabeledItem()
                TraceLog.WriteToFile(StringResolver.Lookup(-2108059010), TraceLog.HexDump(data, offset, 128, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                pos = offset + 24
                labeled.Hash = ReadSizedUInt64(data, pos)
                labeled.Label = ReadPascalString(data, pos)
                ' _label is the title key into _entries.
                labeled._label = ReadPascalString(data, pos)
                Return labeled
        End Select
        Catch ex As IndexOutOfRangeException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        End Try

        ' Reached only when kind matches no case.
        TraceLog.LogMessage(StringResolver.Lookup(-2108059057), kind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Return Nothing
    End Function

    ''' <summary>
    ''' Big-endian: bytes 00 00 01 02 give 258.
    ''' </summary>
    Private Shared Function ReadUInt32BE(ByVal data As Byte(), ByVal index As Integer) As UInteger
        Dim second As UInteger = 0
        Dim third As UInteger = 0
        Dim fourth As UInteger = 0
        Dim first As Byte = data(index)
        second = data(index + 1)
        third = data(index + 2)
        fourth = data(index + 3)
        Return (CUInt(first) << 24) Or (second << 16) Or (third << 8) Or fourth
    End Function

    ''' <summary>
    ''' Big-endian: bytes 01 02 give 258.
    ''' </summary>
    Private Shared Function ReadUInt16BE(ByVal data As Byte(), ByVal index As Integer) As UShort
        Dim low As UShort = 0
        Dim high As Byte = data(index)
        low = data(index + 1)
        Return (CUShort(high) << 8) Or low
    End Function

    Private Shared Function ReadUInt64BE(ByVal data As Byte(), ByVal index As Integer) As ULong
        Dim value As ULong = 0
        Dim b0 As ULong = 0
        Dim b1 As ULong = 0
        Dim b2 As ULong = 0
        Dim b3 As ULong = 0
        Dim b4 As ULong = 0
        Dim b5 As ULong = 0
        Dim b6 As ULong = 0
        ' On a little-endian host this reads the bytes in reverse, and the swap below restores
        ' big-endian order. Bytes 00 00 00 00 00 00 00 01 give 1. Fewer than 8 bytes left raises
        ' ArgumentException.
        value = BitConverter.ToUInt64(data, index)
        b0 = value And 255UL
        b1 = (value >> 8) And 255UL
        b2 = (value >> 16) And 255UL
        b3 = (value >> 24) And 255UL
        b4 = (value >> 32) And 255UL
        b5 = (value >> 40) And 255UL
        b6 = (value >> 48) And 255UL
        Return ((value >> 56) And 255UL) Or (b6 << 8) Or (b5 << 16) Or (b4 << 24) Or (b3 << 32) Or (b2 << 40) Or (b1 << 48) Or (b0 << 56)
    End Function

    ''' <summary>
    ''' A length byte, then that many big-endian bytes: 02 01 00 gives 256 and moves pos by 3. A
    ''' length of 0 gives 0 and moves pos by 1. Beyond 8 bytes, high bytes are shifted out.
    ''' </summary>
    Private Shared Function ReadSizedUInt64(ByVal data As Byte(), ByRef pos As Integer) As ULong
        Dim value As ULong = 0
        Dim length As Byte = data(pos)
        pos = pos + 1

        For i As Integer = 0 To length - 1
            value = (value << 8) Or data(pos)
            pos = pos + 1
        Next

        Return value
    End Function

    ''' <summary>
    ''' A length byte, then that many ASCII bytes; pos moves by length + 1, so an empty string still
    ''' costs one byte.
    ''' </summary>
    Private Shared Function ReadPascalString(ByVal data As Byte(), ByRef pos As Integer) As String
        Dim length As Byte = data(pos)
        Dim text As String = Encoding.ASCII.GetString(data, pos + 1, length)
        pos = pos + (length + 1)
        Return text
    End Function

    ''' <summary>
    ''' Scans every device on its own thread, then builds and opens one device per volume record.
    ''' Every disk of a group holds the same records, so one copy of each is kept, by its id.
    ''' </summary>
    Friend Shared Sub SendLog(ByVal entries As List(Of Object))
        ' Clears all shared state so items from an earlier call do not mix in. Every element of
        ' entries must be a StorageDevice2 or DirectCast throws.
        _devices.Clear()
        _threads.Clear()
        _entries.Clear()
        _results.Clear()
        For i As Integer = 0 To entries.Count - 1
            _devices.Add(DirectCast(entries(i), StorageDevice2))
            ' The index reaches the thread as Start's state, not as a captured loop variable, so
            ' each thread gets its own device.
            _threads.Add(New Thread(Sub(state As Object) ScanDevice(CInt(state))))
            _threads(i).Start(i)
        Next
        ' _results is complete only once every thread has ended.
        For Each worker As Thread In _threads
            worker.Join()
        Next
        Dim items As New Dictionary(Of ULong, EntryBase)
        For Each item As EntryBase In _results
            ' A later item with the same Hash replaces an earlier one; which copy survives depends
            ' on thread order.
            items(item.Hash) = item
        Next
        For Each item As EntryBase In items.Values
            If TypeOf item Is ErrorInfo Then
                Dim device As StorageDevice2 = ResolveDevice(DirectCast(item, ErrorInfo), items)
                ' Volumes for which ResolveDevice finds no component are skipped.
                If device IsNot Nothing Then PageGroups.TryAddPage(device, device.ViewGroup)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each component of the volume joins its partitions, ordered by column and then by volume
    ''' offset: kind 1 as a stripe set, kind 3 as RAID 5, any other as a span. Two or more
    ''' components are copies of one another. A partition on a disk that was not found becomes a
    ''' DiskSegment of its size.
    ''' </summary>
    Private Shared Function ResolveDevice(ByVal info As ErrorInfo, ByVal items As Dictionary(Of ULong, EntryBase)) As StorageDevice2
        Dim copies As New List(Of StorageDevice2)
        For Each item As EntryBase In items.Values
            Dim component As ChunkHeader = TryCast(item, ChunkHeader)
            ' A volume's components are the ChunkHeaders whose Version equals its Hash.
            If component Is Nothing OrElse component.Version <> info.Hash Then Continue For
            Dim parts As New List(Of RankedItem)
            For Each other As EntryBase In items.Values
                ' A component's partitions are the RankedItems whose Version equals its Hash.
                If TypeOf other Is RankedItem AndAlso other.Version = component.Hash Then parts.Add(DirectCast(other, RankedItem))
            Next
            ' Member order comes from RankedItem's own comparison.
            parts.Sort()
            Dim volume As RaidArray
            If component.Kind = 1 Then
                volume = New Raid0Volume()
            ElseIf component.Kind = 3 Then
                Dim raid As New Raid5Array()
                ' With 4 partitions, both ParityStart and ParityStep are 3.
                raid.ParityStart = parts.Count - 1
                raid.ParityStep = parts.Count - 1
                raid.ParityLayout = Layouts.ParityMode.Asymmetric
                volume = raid
            Else
                volume = New SpannedVolume()
            End If
            ' Offset is in sectors: 128 gives a 65536-byte block; spans get no block size.
            If component.Kind = 1 OrElse component.Kind = 3 Then volume.SetBlockSize(CLng(component.Offset) * 512)
            For Each part As RankedItem In parts
                Dim disk As EntryBase = Nothing
                Dim entry As CacheEntry = Nothing
                Dim partition As New CombinedPartition()
                ' Chains three lookups: part.Size to a LabeledItem, its _label to a CacheEntry,
                ' and that entry to a device. With _startBlock 2048 and Hits 34 the offset is
                ' 1048576 + 17408 = 1065984.
                If items.TryGetValue(part.Size, disk) AndAlso TypeOf disk Is LabeledItem AndAlso _entries.TryGetValue(DirectCast(disk, LabeledItem)._label, entry) Then
                    partition.Members.Add(entry._source)
                    partition.Offset = entry.ByteOffset + CLng(part.Hits) * 512
                Else
                    partition.Members.Add(New DiskSegment(CLng(part.Evictions) * 512))
                End If
                ' The length comes from Evictions whether or not the disk was found.
                partition.Length = CLng(part.Evictions) * 512
                volume.Members.Add(partition)
            Next
            ' A span of one partition becomes that partition itself; components with no partitions
            ' add nothing.
            If volume.Members.Count = 1 AndAlso TypeOf volume Is SpannedVolume Then
                copies.Add(volume.Members(0))
            ElseIf volume.Members.Count > 0 Then
                copies.Add(volume)
            End If
        Next
        ' Nothing when no component gave a device.
        If copies.Count = 0 Then Return Nothing
        Dim result As StorageDevice2 = copies(0)
        If copies.Count > 1 Then
            Dim mirror As New CompositeBlock()
            mirror.Members.AddRange(copies)
            result = mirror
        End If
        ' The device is named by the volume's Label.
        result.DisplayName = info.Label
        Return result
    End Function

    ''' <summary>
    ''' Marks where a header was found: the device and its start sector.
    ''' </summary>
    Private NotInheritable Class CacheEntry

        Friend _startBlock As Long
        Friend _source As StorageDevice2

        Friend ReadOnly Property ByteOffset As Long
            Get
                Return _startBlock * 512
            End Get
        End Property

        ''' <summary>
        ''' ScanDevice compares this text to spot a header it has already registered.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108057035), ByteOffset, _source.DisplayName)
        End Function
    End Class
End Class
