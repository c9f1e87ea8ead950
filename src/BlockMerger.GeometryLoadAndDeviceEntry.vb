' Turns a serialized array geometry back into memory, keeps per-key extent lists, and serves reads
' of a virtual device built from those extents. ArrayGeometry.Load reads one framed record from
' the shared BinaryIo stream in a fixed order. It fills the extent index, directory and inode
' tables, blocks, the visited set, Threshold and the allocated intervals. ReplayWriter writes the
' same key, subKey and record triples that Load's first loop reads back. DeviceEntry.OpenCore
' turns one index list into a gap-free run list for a slot; QueryCore then binary-searches those
' runs and copies, queues or decompresses data into the caller's buffer.
Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    Partial Friend NotInheritable Class ArrayGeometry
#Region "Reading"
        ''' <summary>
        ''' Every ReadExact call reuses BinaryIo.Buffer, so each value is converted before the next
        ''' read. The field order here is the stream layout and must not change.
        ''' </summary>
        Friend Sub Load()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Dim marker As UInteger = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Dim sequence As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            ' The opening frame must carry the fixed marker and the sequence number the reader
            ' expects; otherwise Load throws before any field of this geometry is set.
            If Not (marker = &HABCDEF00UI) Or Not (sequence = BinaryIo.Sequence) Then
                Throw New InvalidOperationException(StringResolver.Lookup(-2108130956))
            End If
            ' The counter wraps at 16 bits: 65535 plus one gives 0.
            BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535

            ' The GUID has its own 16-byte buffer, so reading it leaves BinaryIo.Buffer untouched.
            BinaryIo.ReadExact(BinaryIo.GuidBuffer, 0, 16)
            Id = New Guid(BinaryIo.GuidBuffer)
            ' The table is read from the device stream and then linked back to this geometry.
            Table = DirectCast(StorageDevice2.ReadDisk(), MergeResult)
            Table.Geometry = Me

            ' A count-prefixed list of (key, subKey, record) triples is grouped into the two-level
            ' Index.Map. Records that share a key pair are appended in stream order.
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            ' A VB For loop evaluates its bound once at the start, so reusing the buffer inside
            ' the loop does not change the count; a count of zero or less skips the loop.
            For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                Dim key As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                Dim subKey As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                Dim record As ExtentRecord = ExtentRecord.Deserialize()
                Dim byKey As SplitDictionary(Of Long, List(Of ExtentRecord)) = Nothing
                If Not Index.Map.TryGetValue(key, byKey) Then
                    byKey = New SplitDictionary(Of Long, List(Of ExtentRecord))
                    Index.Map.Add(key, byKey)
                End If
                Dim records As List(Of ExtentRecord) = Nothing
                If Not byKey.TryGetValue(subKey, records) Then
                    records = New List(Of ExtentRecord)
                    byKey.Add(subKey, records)
                End If
                records.Add(record)
            Next

            ' Directory tables: each outer key is followed by its own entry count and that many
            ' (entryKey, DirEntry) pairs.
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                Dim key As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
                Dim entryCount As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
                Dim entries As New SplitDictionary(Of Long, DirEntry)
                DirTables.Add(key, entries)
                For j As Integer = 0 To entryCount - 1
                    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                    Dim entryKey As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                    Dim entry As DirEntry = DirEntry.Deserialize()
                    entries.Add(entryKey, entry)
                Next
            Next

            ' Inode tables use the same nested layout as the directory tables, with ExtentRange
            ' values.
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                Dim key As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
                Dim rangeCount As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
                Dim ranges As New SplitDictionary(Of Long, ExtentRange)
                InodeTables.Add(key, ranges)
                For j As Integer = 0 To rangeCount - 1
                    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                    Dim rangeKey As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                    Dim range As ExtentRange = ExtentRange.Deserialize()
                    ranges.Add(rangeKey, range)
                Next
            Next

            ' Blocks are stored back to back after a count and appended in order.
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
                Dim block As Block = Block.Deserialize()
                Blocks.Add(block)
            Next

            ' Each partition is counted under its own lock.
            With Visited
                Dim total As Integer = 0
                For i As Integer = 0 To ThreadSlot.SlotCount - 1
                    SyncLock ._partitions(i)
                        total += ._partitions(i).Count
                    End SyncLock
                Next
                ' Visited must be empty here, since the loop below only adds to it.
                Trace.Assert(total = 0)
            End With

            ' Each value goes to the partition picked by its hash masked with SlotMask. For
            ' example, if SlotMask were 15, the value 37 (hash 37) would land in partition 37 And
            ' 15 = 5.
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                Dim value As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                Dim partition As Integer = CInt(value.GetHashCode() And CLng(ThreadSlot.SlotMask))
                SyncLock Visited._partitions(partition)
                    Visited._partitions(partition).Add(value)
                End SyncLock
            Next

            ' Threshold is the alignment that QueryCore uses later when it walks LZO block
            ' headers.
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            Threshold = BitConverter.ToInt64(BinaryIo.Buffer, 0)

            ' Each interval is stored as two longs, and both are passed to AddInterval as they
            ' were read.
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                Dim first As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
                Dim second As Long = BitConverter.ToInt64(BinaryIo.Buffer, 0)
                AllocatedSpace.AddInterval(first, second)
            Next

            ' The closing frame is checked against the counter that was already advanced after the
            ' opening frame. An opening sequence of 7 therefore needs a trailer of 8.
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            marker = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            sequence = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            If Not (marker = &HABCDEF00UI) Or Not (sequence = BinaryIo.Sequence) Then
                Throw New InvalidOperationException(StringResolver.Lookup(-2108130956))
            End If
            BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
        End Sub
#End Region
        ''' <summary>
        ''' Records whose Position equals the default value are skipped. The lock serializes
        ''' concurrent adds to the shared ExtentItems list.
        ''' </summary>
        Friend Sub LogEntry(record As BlockRecord, kind As Integer, value As Long)
            If record.Position <> Nothing Then
                SyncLock ExtentItems
                    ExtentItems.Add(New ExtentItem(record.Position, kind, value))
                End SyncLock
            End If
        End Sub

        Partial Friend NotInheritable Class ReplayWriter
            ''' <summary>
            ''' RecordCount carries over from the previous writer, so the count keeps growing across
            ''' writers; with Nothing it starts at its default.
            ''' </summary>
            Public Sub New(previous As ReplayWriter)
                If previous IsNot Nothing Then RecordCount = previous.RecordCount
            End Sub

            ''' <summary>
            ''' Writes each long least significant byte first. For example, 258 becomes 02 01 00 00
            ''' 00 00 00 00. This matches what BitConverter.ToInt64 in Load reads on a little-endian
            ''' machine, in the same key, subKey, record order.
            ''' </summary>
            Friend Sub WriteRecord(first As Long, second As Long, record As ExtentRecord)
                Dim buffer As Byte() = BinaryIo.Buffer
                buffer(0) = CByte(first And 255L)
                buffer(1) = CByte((first >> 8) And 255L)
                buffer(2) = CByte((first >> 16) And 255L)
                buffer(3) = CByte((first >> 24) And 255L)
                buffer(4) = CByte((first >> 32) And 255L)
                buffer(5) = CByte((first >> 40) And 255L)
                buffer(6) = CByte((first >> 48) And 255L)
                buffer(7) = CByte((first >> 56) And 255L)
                ' The bytes must be written out before the shared buffer is refilled for the
                ' second value.
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
                buffer = BinaryIo.Buffer
                buffer(0) = CByte(second And 255L)
                buffer(1) = CByte((second >> 8) And 255L)
                buffer(2) = CByte((second >> 16) And 255L)
                buffer(3) = CByte((second >> 24) And 255L)
                buffer(4) = CByte((second >> 32) And 255L)
                buffer(5) = CByte((second >> 40) And 255L)
                buffer(6) = CByte((second >> 48) And 255L)
                buffer(7) = CByte((second >> 56) And 255L)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
                record.Serialize()
                ' The counter goes up once per triple written.
                RecordCount += 1
            End Sub
        End Class
    End Class

    Partial Friend NotInheritable Class ChunkIndex
        ''' <summary>
        ''' Maps key, then subKey, to the ordered list of extent records for that pair.
        ''' </summary>
        Friend ReadOnly Map As New Dictionary(Of Long, SplitDictionary(Of Long, List(Of ExtentRecord)))
        ''' <summary>
        ''' A single empty list shared by all callers. OpenCore copies it instead of keeping it, so
        ''' nothing must ever be added to it.
        ''' </summary>
        Friend Shared ReadOnly NoItems As New List(Of ExtentRecord)

        ''' <summary>
        ''' Walks every list on each call, so the cost grows with the number of keys and lists.
        ''' </summary>
        Friend ReadOnly Property Count As Integer
            Get
                Dim total As Integer = 0
                For Each outer In Map
                    For Each inner In outer.Value
                        total += inner.Value.Count
                    Next
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Calls the visitor once per record, passing both keys, in the dictionaries' enumeration
        ''' order.
        ''' </summary>
        Friend Sub Visit(visitor As SequenceEntry)
            For Each outer In Map
                Dim key = outer.Key
                Dim byKey = outer.Value
                For Each inner In byKey
                    Dim subKey = inner.Key
                    Dim records = inner.Value
                    For Each record In records
                        visitor(key, subKey, record)
                    Next
                Next
            Next
        End Sub
    End Class

    Partial Private NotInheritable Class DeviceEntry
        Inherits VersionedGroup

        Public Sub New(owner As BlockMerger)
            MyBase.New(owner)
        End Sub

        ''' <summary>
        ''' Position holds the GUID that is used as the key into the owner's _geometries.
        ''' </summary>
        Public Sub New(owner As BlockMerger, id As Guid)
            MyBase.New(owner)
            Position = id
        End Sub

        ''' <summary>
        ''' The base fields are written first and the 16-byte GUID last; Deserialize reads them back
        ''' in the same order.
        ''' </summary>
        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            Dim id As Guid = Position
            BinaryIo.Output.Write(id.ToByteArray(), 0, 16)
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            BinaryIo.ReadExact(BinaryIo.GuidBuffer, 0, 16)
            Position = New Guid(BinaryIo.GuidBuffer)
        End Sub

        Friend Overrides Function ForceCheck() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Registers one OpenedVersion per slot; Dictionary.Add throws if the slot is already open.
        ''' It then builds entry.Runs, a list that starts at 0 and has no holes.
        ''' </summary>
        Protected Overrides Sub OpenCore(owner As Object, slot As Integer)
            Dim entry As New OpenedVersion, mapping As ChunkMapping = Nothing
            If _openVersions Is Nothing Then _openVersions = New Dictionary(Of Integer, OpenedVersion)
            _openVersions.Add(slot, entry)
            mapping = DirectCast(GetEntry(slot), ChunkMapping)
            With DirectCast(owner, BlockMerger)
                entry.Geometry = ._geometries(Position)
                entry.Size = mapping.GetSize()
            End With

            ' The geometry is found through the mapping's group tag and the group's Position, not
            ' through the owner argument.
            Dim geometry As ArrayGeometry = DirectCast(mapping.Group.GetTag(), BlockMerger)._geometries(DirectCast(mapping.Group, DeviceEntry).Position)
            Dim byKey As SplitDictionary(Of Long, List(Of ExtentRecord)) = Nothing
            Dim found As List(Of ExtentRecord) = Nothing
            Dim source As List(Of ExtentRecord)
            ' A missing key or subKey both give the shared empty list.
            If Not geometry.Index.Map.TryGetValue(mapping.Key2, byKey) Then
                source = ChunkIndex.NoItems
            ElseIf byKey.TryGetValue(mapping.SubKey, found) Then
                source = found
            Else
                source = ChunkIndex.NoItems
            End If
            ' Works on a copy, so inserting gaps never changes the index's own list.
            Dim records As New List(Of ExtentRecord)(source)

            If records.Count <> 0 Then
                Dim hasGaps As Boolean = False
                Dim overlaps As Boolean = False
                ' A first record that starts after 0 leaves a hole at the beginning.
                If DirectCast(records(0), Span).Begin2 > 0 Then hasGaps = True
                ' Only neighbours are compared, so records are assumed to be in ascending Begin2
                ' order. The first overlap found stops the scan, and an overlap makes OpenCore
                ' throw.
                For i As Integer = 0 To records.Count - 2
                    If DirectCast(records(i), Span).End2 > DirectCast(records(i + 1), Span).Begin2 Then
                        overlaps = True
                        Exit For
                    End If
                    If DirectCast(records(i), Span).End2 < DirectCast(records(i + 1), Span).Begin2 Then
                        hasGaps = True
                    End If
                Next
                If overlaps Then
                    Throw New ArgumentException(StringResolver.Lookup(-2108092878))
                End If
                If hasGaps Then
                    ' Holes are filled with gap records. For example, [0,10) and [15,20) become
                    ' [0,10), a gap of length 5 at 10, then [15,20). At most one gap is added per
                    ' record, so twice the count is enough capacity.
                    Dim filled As New List(Of ExtentRecord)(records.Count * 2)
                    Dim cursor As Long = 0
                    For i As Integer = 0 To records.Count - 1
                        If DirectCast(records(i), Span).Begin2 > cursor Then
                            ' Every gap is created from the first record, whatever the index of
                            ' the record it precedes.
                            filled.Add(DirectCast(DirectCast(records(0), Span).CreateGap(cursor, DirectCast(records(i), Span).Begin2 - cursor), ExtentRecord))
                        End If
                        filled.Add(records(i))
                        cursor = DirectCast(records(i), Span).End2
                    Next
                    ' filled is handed to Helpers.CopyListContents with records as the target.
                    Helpers.CopyListContents(filled, records)
                End If
            End If

            ' A gap record covers any space between the last run and the mapping size. Runs ending
            ' at 20 with a size of 32 get a gap at 20 of length 12, and an empty list gets one gap
            ' from 0 across the whole size.
            Dim endPosition As Long = 0
            If records.Count > 0 Then
                endPosition = records(records.Count - 1).End2
            End If
            If endPosition < mapping.GetSize() Then
                Dim gap As New ExtentRecord(0L, CType(1, BlockFlag))
                gap.Begin2 = endPosition
                gap.Length = mapping.GetSize() - endPosition
                gap.IsGap = True
                records.Add(gap)
            End If
            entry.Runs = records
        End Sub

        Protected Overrides Sub LoadCore(owner As Object, slot As Integer)
        End Sub

        ''' <summary>
        ''' Drops this slot's OpenedVersion; the same slot can then be opened again.
        ''' </summary>
        Protected Overrides Sub CloseCore(owner As Object, slot As Integer)
            _openVersions.Remove(slot)
        End Sub

        ''' <summary>
        ''' Forwards to QueryCore and ignores its result.
        ''' </summary>
        Protected Overrides Sub ReadCore(owner As Object, start As Long, length As Long, buffer As Byte(), bufferOffset As Long, slot As Integer)
            QueryCore(owner, start, length, buffer, bufferOffset, slot)
        End Sub

        Friend Overrides Function QueryCore(owner As Object, start As Long, length As Long, buffer As Byte(), bufferOffset As Long, slot As Integer) As Views.ArchiveFolder.SelectionState
            Dim result As ReadResult = New ReadResult()
            Dim geometry As ArrayGeometry = DirectCast(owner, BlockMerger)._geometries(Position)
            Dim entry As OpenedVersion = _openVersions(slot)
            ' A start past the end, or no runs at all, clears the whole request.
            If (start > entry.Size OrElse entry.Runs.Count = 0) Then
                Array.Clear(buffer, bufferOffset, length)
                Return Complete(result)
            ElseIf (start + length) > entry.Size Then
                Dim available = entry.Size - start
                Array.Clear(buffer, bufferOffset + available, length - available)
                length = available
            End If

            While length > 0
                Dim record As ExtentRecord = Nothing
                result.Probe.Begin2 = start
                ' BeginComparer compares on Begin2. A negative result is the complement of the
                ' insertion point, so subtracting one selects the run starting before start. Runs
                ' at 0, 10 and 15 with start 12 give index 1. OpenCore makes runs begin at 0, so a
                ' non-negative start never gives -1.
                Dim index = entry.Runs.BinarySearch(result.Probe, BeginComparer)
                If index < 0 Then index = (index Xor -1) - 1
                Dim candidate = entry.Runs(index)
                If start >= candidate.Begin2 AndAlso start < candidate.End2 Then record = candidate
                ' When no run covers start, bytes are zeroed up to the end of the last run or the
                ' remaining length, whichever is smaller.
                If record Is Nothing Then
                    Dim skip = Math.Min(entry.Runs(entry.Runs.Count - 1).End2 - start, length)
                    Array.Clear(buffer, bufferOffset, skip)
                    length -= skip
                    start += skip
                    bufferOffset += skip
                Else
                    ' inner is the offset within the run, and take stops at the run's end. For a
                    ' run at 10 of length 5, start 12 and length 20 give inner 2 and take 3.
                    Dim inner = start - record.Begin2
                    Dim take = Math.Min(length, record.Length - inner)
                    ' A run with Offset zero is read as zeros.
                    If record.Offset = Nothing Then
                        Array.Clear(buffer, bufferOffset, take)
                    ElseIf record.Codec = Nothing Then
                        Dim request = New QueuedRead()
                        request.Codec = CodecKind.None
                        ' Uncompressed data sits at Offset plus the in-record position plus Physical;
                        ' the read is issued through the request, which is tracked in result.Requests.
                        Dim diskOffset = record.Offset + inner + record.Physical
                        ' When Type2 is zero and Origin is non-negative, data comes from the
                        ' owner's device at that index; otherwise it comes from the geometry's
                        ' table.
                        If record.Type2 = Nothing AndAlso record.Origin >= 0 Then
                            request.Device = geometry.Owner.Devices(record.Origin)
                        Else
                            request.Device = geometry.Table
                        End If
                        ' The device writes into the caller's buffer through a rented item. The
                        ' request is kept in result.Requests, which is handed to Complete at the
                        ' end.
                        request.Item = request.Device.RentItem()
                        request.Length = take
                        request.Device.WriteOutputHandle(request.Item, diskOffset, take, buffer, bufferOffset)
                        result.Requests.Add(request)
                    Else
                        ' Mask is the packed size read from disk. Every compressed run decodes
                        ' into a fixed 131072-byte buffer.
                        Dim packed(record.Mask - 1) As Byte
                        Dim unpacked(131071) As Byte
                        If record.Type2 = Nothing AndAlso record.Origin >= 0 Then
                            geometry.Owner.Devices(record.Origin).TryReadCached(record.Offset, packed, record.Mask, Nothing, Nothing)
                        Else
                            geometry.Table.TryReadCached(record.Offset, packed, record.Mask, Nothing, Nothing)
                        End If
                        Select Case record.Codec
                            Case CodecKind.LZO
                                Dim source As ArrayGeometry = entry.Geometry
                                Dim packedLength As Integer = CInt(record.Mask)
                                Try
                                    Trace.Assert(unpacked.Length >= 131072)
                                    ' The first four bytes give the total packed length, followed
                                    ' by length-prefixed blocks. A header never straddles a
                                    ' Threshold boundary: with Threshold 4096 and readPosition
                                    ' 4094, only 2 bytes remain, so the header is read at 4096.
                                    ' Any bad length ends decoding and keeps what was already
                                    ' decoded.
                                    Dim total As Integer = BitConverter.ToInt32(packed, 0)
                                    If total > 0 AndAlso total <= packedLength Then
                                        Dim readPosition As Integer = 4
                                        Dim writePosition As Integer = 0
                                        While readPosition < total
                                            Dim boundary As Integer = CInt(SizeFormatter.AlignUp(readPosition, source.Threshold))
                                            If boundary - readPosition < 4 Then readPosition = boundary
                                            Dim blockLength As Integer = BitConverter.ToInt32(packed, readPosition)
                                            If blockLength < 0 Then Exit While
                                            readPosition += 4
                                            If readPosition >= total Then Exit While
                                            If blockLength + readPosition > packedLength Then Exit While
                                            Dim space As Integer = 131072 - writePosition
                                            If Lzo1xDecoder.Decompress(packed, unpacked, readPosition, writePosition, blockLength, space) <> 0 Then Exit While
                                        End While
                                    End If
                                Catch ex As OverflowException
                                Catch ex As ArgumentException
                                End Try
                                ' The requested window is copied only if it lies wholly inside the
                                ' decoded buffer; otherwise the bytes are zeroed.
                                If record.Physical + inner >= 0 AndAlso record.Physical + inner + take <= unpacked.Length Then
                                    Array.Copy(unpacked, record.Physical + inner, buffer, bufferOffset, take)
                                Else
                                    Array.Clear(buffer, bufferOffset, take)
                                End If
                            ' The two-byte zlib header is skipped so DeflateStream reads the raw
                            ' deflate data. If the output is shorter than the window, or the data
                            ' is invalid, nothing is copied for this run.
                            Case CodecKind.Zlib
                                Using packedStream As New IO.MemoryStream(packed)
                                    Using output As New IO.MemoryStream
                                        packedStream.Seek(2, IO.SeekOrigin.Begin)
                                        Using inflater As New IO.Compression.DeflateStream(packedStream, IO.Compression.CompressionMode.Decompress)
                                            Try
                                                inflater.CopyTo(output)
                                                If output.Length >= record.Physical + inner + take Then
                                                    Array.Copy(output.GetBuffer(), record.Physical + inner, buffer, bufferOffset, take)
                                                End If
                                            Catch ex As IO.InvalidDataException
                                            End Try
                                        End Using
                                    End Using
                                End Using
                            ' Zstd output goes into the same fixed buffer and uses the same bounds
                            ' check as LZO.
                            Case CodecKind.Zstd
                                ZstdDecoder.Decompress(packed, unpacked, Nothing, Nothing, record.Mask, 131072, True)
                                If record.Physical + inner >= 0 AndAlso record.Physical + inner + take <= unpacked.Length Then
                                    Array.Copy(unpacked, record.Physical + inner, buffer, bufferOffset, take)
                                Else
                                    Array.Clear(buffer, bufferOffset, take)
                                End If
                            ' An unrecognised codec yields zeros.
                            Case Else
                                Array.Clear(buffer, bufferOffset, take)
                        End Select
                    End If
                    ' Position, remaining length and buffer offset all advance by the same amount,
                    ' keeping them in step for the next run.
                    length -= take
                    start += take
                    bufferOffset += take
                End If
            End While
            ' The per-slot entry stays in _openVersions; only the local reference is cleared.
            entry = Nothing
            Return Complete(result)
        End Function
    End Class
End Class
