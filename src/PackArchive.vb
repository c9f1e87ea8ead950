' Reads and writes a segmented, chunked disk image for the VirtualDiskBase layer. For reading,
' AttachChild calls OpenImage, which opens the first file and then each numbered sibling in turn.
' For each file, OpenSegment checks the header and walks a chain of 76-byte records twice: first
' to learn the chunk and media sizes, then to load table records into per-chunk lists. TryReadAt
' maps a byte offset to chunks and inflates the chunks that are flagged as compressed. For
' writing, CreateImage lays down a header and a layout record, and TryReadRaw feeds data into a
' 32768-byte buffer that FlushChunk deflates. WriteTable closes each run of chunks, and Initialize
' flushes the last chunk and closes the files.
Imports System.Runtime.InteropServices

Friend NotInheritable Class PackArchive : Inherits VirtualDiskBase

    ''' <summary>
    ''' Holds one open stream per segment, indexed by segment number; OpenSegment grows the array
    ''' and Initialize closes every entry after reading.
    ''' </summary>
    Private _segments() _
      As System.IO.FileStream = New System.IO.FileStream() {}
    ''' <summary>
    ''' Stays -1 until a layout record sets it to BlockSize times BlockCount.
    ''' </summary>
    Private _chunkSize _
      As Int64 = -1
    ''' <summary>
    ''' These four lists run in parallel and are indexed by global chunk number. Entries are
    ''' appended in the order segments and their table records are read, so list position n is image
    ''' chunk n.
    ''' </summary>
    Private ReadOnly _chunkSegment _
      As New List(Of Integer)
    Private ReadOnly _chunkOffset _
      As New List(Of ULong)
    Private ReadOnly _chunkCompressed _
      As New List(Of Boolean)
    ''' <summary>
    ''' Bytes to read from the segment for a chunk: the gap to the next table offset, or the end of
    ''' the enclosing record payload for the last entry.
    ''' </summary>
    Private ReadOnly _chunkStoredSize As New List(Of Long)

    Private _fileName _
      As String
    Private _outputStream _
      As System.IO.FileStream
    Private _mode _
      As AccessMode
    Private _deviceAccess _
      As StorageDevice2.AccessMode
    Private _segmentPath _
      As String
    Private _segmentIndex _
      As Integer = 0
    Private _mediaSize _
      As Int64
    ''' <summary>
    ''' Sum of all opened segment file lengths, reported by GetWindowSize.
    ''' </summary>
    Private _totalFileSize _
      As Int64
    ''' <summary>
    ''' Both chunk buffers are sized in OpenImage once _chunkSize is known, and every read reuses
    ''' them.
    ''' </summary>
    Private _storedChunk() _
      As Byte = New Byte() {}
    Private _inflatedChunk() _
      As Byte = New Byte() {}
    ''' <summary>
    ''' Image offset of the next byte to be written; minus _chunkStart it gives how many bytes
    ''' _chunkBuffer holds.
    ''' </summary>
    Private _writePosition As Long = 0
    Private _chunkStart As Long = 0
    ''' <summary>
    ''' 32768 bytes, the same as the 64 blocks of 512 bytes that CreateImage writes into the layout
    ''' record.
    ''' </summary>
    Private ReadOnly _chunkBuffer(32767) As Byte
    ''' <summary>
    ''' File offsets of chunks written since the last table, each with the high bit set to mark
    ''' compression.
    ''' </summary>
    Private ReadOnly _tableOffsets As New List(Of Int64)
    ''' <summary>
    ''' Header for the current run of chunks; WriteTable patches it into the 76 bytes reserved at
    ''' _sectorsStart.
    ''' </summary>
    Private ReadOnly _sectorsRecord _
      As New RecordHeader With {.Tag = StringResolver.Lookup(-2108070596)}
    ''' <summary>
    ''' File position where the current run of chunks begins; FlushChunk reserves 76 bytes there for
    ''' the run's record header.
    ''' </summary>
    Private _sectorsStart As Long

    Friend Overrides Function GetDetectionKey() As String
        Return String.Format(StringResolver.Lookup(-2108070654), _fileName)
    End Function
    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return StringResolver.Lookup(-2108070640)
    End Function
    Friend Overrides Function IsFormatDetected() As Boolean
        Return True
    End Function
    Public Overrides Property DisplayName As String
        Get
            ' Unknown modes throw, so DisplayName works only after AttachChild has set _mode.
            Dim result = String.Empty
            Select Case _mode
                Case AccessMode.Reading
                    result = StringResolver.Lookup(-2108070419)
                Case AccessMode.Writing
                    result = StringResolver.Lookup(-2108070409)
                Case Else
                    Throw New Helpers.EngineException
            End Select
            Return String.Format(StringResolver.Lookup(-2108070407), result, _fileName)
        End Get
        Set(value As String)
            Throw New InvalidOperationException(StringResolver.Lookup(-2108070446))
        End Set
    End Property
    ''' <summary>
    ''' The uncompressed media size, whereas GetWindowSize returns the bytes stored on disk.
    ''' </summary>
    Friend Overrides Function GetSize() As Long
        Return _mediaSize
    End Function
    Friend Overrides Function GetWindowSize() As Long
        Return _totalFileSize
    End Function
    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.E01
    End Function

    Private Sub OpenSegment(path As String, index As Int32)
        ' ReDim Preserve keeps the streams already opened when a higher index arrives.
        If _segments.Length <= index Then
            ReDim Preserve _segments(index)
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108070518), index, path, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim stream = New System.IO.FileStream(path, System.IO.FileMode.Open, IO.FileAccess.Read)
        _segments(index) = stream
        ' The length is added before parsing, so a file that later fails an assert is still
        ' counted.
        _totalFileSize += stream.Length

        ' 128 bytes covers both the 13-byte file header and the 76-byte record header; the asserts
        ' check this before each marshal.
        Dim buffer(127) As Byte
        stream.Read(buffer, 0, buffer.Length)
        Dim fileHeader = New IndexHeader
        Dim handle As GCHandle
        Trace.Assert(buffer.Length >= Marshal.SizeOf(fileHeader))
        handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        ' The bytes are pinned so Marshal can copy them into the class fields at their explicit
        ' offsets.
        Marshal.PtrToStructure(New IntPtr(handle.AddrOfPinnedObject().ToInt64()), fileHeader)
        handle.Free()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), fileHeader.ToString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Each segment carries its own 1-based number, so the file opened at index 0 must hold
        ' Count 1, index 1 must hold 2, and so on.
        Trace.Assert(fileHeader.Count = index + 1, String.Format(StringResolver.Lookup(-2108070800), path, index))

        ' Records start right after the file header: 8 signature bytes plus 1, 2 and 2 bytes of
        ' fields make 13.
        Const FirstRecordOffset = 13
        Dim position As Long = FirstRecordOffset
        Dim record = New RecordHeader
        Dim ranges = New IntervalSet
        ' First pass: the loop continues only while a full record header and at least one more
        ' byte lie past position.
        Do While position + 76 < stream.Length
            stream.Seek(position, System.IO.SeekOrigin.Begin)
            stream.Read(buffer, 0, buffer.Length)
            Trace.Assert(buffer.Length >= Marshal.SizeOf(record))
            handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Marshal.PtrToStructure(New IntPtr(handle.AddrOfPinnedObject().ToInt64()), record)
            handle.Free()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108070870), position, record.ToString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' A link that does not move forward ends the walk, so a zero or self-pointing
            ' NextOffset cannot loop forever.
            If record.NextOffset <= position Then
                Exit Do
            End If
            ' Stores each record's payload span. For example, a record at 13 with NextOffset 200
            ' adds a range starting at 89 with length 111.
            ranges.AddRange(position + 76, record.NextOffset - position - 76)
            Select Case record.Tag

                ' Either of two tags carries the chunk layout; if both appear, the later one wins.
                Case StringResolver.Lookup(-2108070911), StringResolver.Lookup(-2108070890)
                    Dim chunkHeader = New ChunkHeader
                    stream.Seek(position + 76, IO.SeekOrigin.Begin)
                    stream.Read(buffer, 0, Marshal.SizeOf(chunkHeader))
                    Trace.Assert(buffer.Length >= Marshal.SizeOf(chunkHeader))
                    handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                    Marshal.PtrToStructure(New IntPtr(handle.AddrOfPinnedObject().ToInt64()), chunkHeader)
                    handle.Free()
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), chunkHeader.ToString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    ' For example, BlockSize 512 with BlockCount 64 gives a 32768-byte chunk.
                    _chunkSize = chunkHeader.GetBlockSpan()
                    _mediaSize = chunkHeader.GetUncompressedSize()
            End Select
            position = record.NextOffset
        Loop

        ' Second pass: it runs after the first, so the ranges needed to size each table's last
        ' chunk are already complete.
        position = FirstRecordOffset
        Do While position + 76 < stream.Length
            stream.Seek(position, System.IO.SeekOrigin.Begin)
            stream.Read(buffer, 0, buffer.Length)
            Trace.Assert(buffer.Length >= Marshal.SizeOf(record))
            handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Marshal.PtrToStructure(New IntPtr(handle.AddrOfPinnedObject().ToInt64()), record)
            handle.Free()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108070870), position, record.ToString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Select Case record.Tag
                ' Table payload: a 4-byte entry count at its start, and 4-byte offsets from 24
                ' bytes into the payload.
                Case StringResolver.Lookup(-2108070887)
                    stream.Seek(position + 76, System.IO.SeekOrigin.Begin)
                    stream.Read(buffer, 0, 4)
                    Dim entryCount As Long = BitConverter.ToUInt32(buffer, 0)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108070675), entryCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    stream.Seek(position + 76 + 24, IO.SeekOrigin.Begin)
                    Dim tableBytes(entryCount * 4 - 1) As Byte
                    Dim offsets(entryCount - 1) As UInteger
                    stream.Read(tableBytes, 0, tableBytes.Length)
                    ' BlockCopy reinterprets the raw table bytes as 32-bit entries without any
                    ' conversion.
                    System.Buffer.BlockCopy(tableBytes, 0, offsets, 0, tableBytes.Length)
                    ' Numbering continues from the chunks of earlier tables and segments.
                    Dim firstChunk As Int32 = _chunkOffset.Count
                    For chunk As Int32 = firstChunk To firstChunk + entryCount - 1
                        _chunkSegment.Add(index)
                        Dim offsetValue As ULong = offsets(chunk - firstChunk)
                        ' The high bit marks a compressed chunk and the rest is the file offset,
                        ' so &H80001000 means compressed at offset &H1000.
                        _chunkCompressed.Add(CBool(offsetValue And &H80000000UL))
                        offsetValue = offsetValue And Not &H80000000UL
                        _chunkOffset.Add(offsetValue)
                        If chunk < firstChunk + entryCount - 1 Then
                            ' For example, offsets &H1000 and &H1800 give a stored size of 2048
                            ' bytes.
                            _chunkStoredSize.Add(CLng((offsets(chunk - firstChunk + 1) And Not &H80000000UL) - offsetValue))
                        Else
                            ' The last entry has no successor, so its size runs to the end of the
                            ' record range holding its offset; outside every range, it is recorded
                            ' as 0 and logged.
                            Dim interval = ranges.GetIntervalContaining(CLng(offsetValue))
                            If interval IsNot Nothing Then
                                _chunkStoredSize.Add(CLng(interval.Start() + interval.Length - _chunkOffset(chunk)))
                            Else
                                _chunkStoredSize.Add(0)
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108070720), offsetValue, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End If
                        End If
                    Next
            End Select
            ' This test comes after the table is handled, so the final record is processed before
            ' the walk stops.
            If record.NextOffset <= position Then
                Exit Do
            End If
            position = record.NextOffset
        Loop
    End Sub

    ''' <summary>
    ''' Opens the first segment and every following segment that exists beside it.
    ''' </summary>
    Private Sub OpenImage(path As String)
        _mode = AccessMode.Reading
        _fileName = path
        ' Directory plus bare file name; SegmentExtension appends the numbered suffix for each
        ' later segment.
        _segmentPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(path), System.IO.Path.GetFileNameWithoutExtension(path))
        Dim index = 0
        Dim name = path
        ' The given file is opened unconditionally, and the loop stops at the first numbered name
        ' that does not exist.
        Do
            OpenSegment(name, index)
            index += 1
            name = _segmentPath & SegmentExtension(index)
        Loop While System.IO.File.Exists(name)
        ' A stored chunk can be a little larger than its data when deflate does not shrink it.
        ReDim _storedChunk(CInt(_chunkSize) + 1023)
        ' Inflated data fills exactly one chunk, which relies on a layout record having set
        ' _chunkSize.
        ReDim _inflatedChunk(CInt(_chunkSize) - 1)
    End Sub
    Private Shared Function SegmentExtension(index As Integer) As String
        ' Shifted by one, so segment index 1 gets number 2; any index above 98 throws.
        index += 1
        If index <= 99 Then
            Return StringResolver.Lookup(-2108069999) & index.ToString(StringResolver.Lookup(-2108069990))
        Else
            Throw New NotImplementedException
        End If
    End Function

    ''' <summary>
    ''' Creates segment index, the first at the image's own name, and writes its file header.
    ''' </summary>
    Private Function CreateSegment(index As Int32) As System.IO.FileStream
        Dim name = If(index = 0, _fileName, _segmentPath & SegmentExtension(index))
        ' FileMode.Create replaces any existing file of that name.
        Dim stream = New System.IO.FileStream(name, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
        ' Count is index plus one, the same rule that OpenSegment asserts when reading.
        WriteStructure(stream, New IndexHeader With {.Count = CUShort(index + 1)})
        Return stream
    End Function

    ''' <summary>
    ''' Starts a new image of size bytes in chunks of 64 sectors: the first segment, then the
    ''' record that gives the chunk layout. The chunks follow from _sectorsStart.
    ''' </summary>
    Private Sub CreateImage(path As String, size As Long)
        _mode = AccessMode.Writing
        _fileName = path
        _segmentPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(path), System.IO.Path.GetFileNameWithoutExtension(path))
        _mediaSize = size
        _outputStream = CreateSegment(0)
        ' ItemCount drops any remainder below 512 bytes, so a size of 1000 gives ItemCount 1 and a
        ' media size of 512.
        Dim layout = New ChunkHeader With {.BlockCount = 64, .BlockSize = 512, .ItemCount = CUInt(size \ 512)}
        ' The checksum is taken after all layout fields are set, because it reads them back from
        ' the marshalled bytes.
        layout.UpdateChecksum()
        Dim layoutSize = Marshal.SizeOf(layout)
        ' NextOffset points just past the layout payload: 13 header bytes plus 76 plus 94 layout
        ' bytes give 183.
        Dim record = New RecordHeader With {.Tag = StringResolver.Lookup(-2108070911), .Length = layoutSize, .NextOffset = _outputStream.Length + 76 + layoutSize}
        record.ComputeChecksum()
        WriteStructure(_outputStream, record)
        WriteStructure(_outputStream, layout)
        ' The first run of chunks begins straight after the layout record.
        _sectorsStart = _outputStream.Length
    End Sub

    Private Shared Sub WriteStructure(target As System.IO.Stream, source As Object)
        ' Marshals the object's fields into a buffer of its unmanaged size and writes it at the
        ' stream's current position.
        Dim bytes(Marshal.SizeOf(source) - 1) As Byte
        Dim handle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        Marshal.StructureToPtr(source, handle.AddrOfPinnedObject(), False)
        handle.Free()
        target.Write(bytes, 0, bytes.Length)
    End Sub

    Private Enum AccessMode
        Reading
        Writing
    End Enum
    Friend Overrides Sub AttachChild(path As String, mode As StorageDevice2.AccessMode, mode2 As StorageDevice2.AccessMode2, size As Int64, parent As StorageDevice2)
        ' Kept so Initialize knows whether to close readers or finish the written image.
        _deviceAccess = mode
        Select Case mode
            Case StorageDevice2.AccessMode.Read
                OpenImage(path)
            Case StorageDevice2.AccessMode.Write
                CreateImage(path, size)
            Case Else
                Throw New Helpers.EngineException
        End Select
    End Sub
    ''' <summary>
    ''' Acts as teardown. After reading, it closes every segment; after writing, it flushes the
    ''' partial chunk, writes the final table and closes the file.
    ''' </summary>
    Friend Overrides Sub Initialize()
        Select Case _deviceAccess
            Case StorageDevice2.AccessMode.Read
                For Each segment In _segments
                    segment.Close()
                Next
            Case StorageDevice2.AccessMode.Write
                ' Clearing _outputStream afterwards makes a second call do nothing.
                If _outputStream IsNot Nothing Then
                    FlushChunk()
                    WriteTable()
                    _outputStream.Close()
                    _outputStream = Nothing
                End If
            Case Else
                Throw New Helpers.EngineException
        End Select
    End Sub

    Protected Overrides Function TryReadAt(offset As Int64, buffer() As Byte, count As Int64, bufferOffset As Int32, options As Int32) As Boolean
        ' The lock serializes reads, because every chunk passes through the shared _storedChunk
        ' and _inflatedChunk buffers.
        SyncLock _readBuffers
            ' When TryReadFull fails, the requested span is filled with zeros or a repeating
            ' pattern and the read reports failure. A 3-byte pattern, for example, repeats every 3
            ' bytes.
            If Not Me.TryReadFull(offset, buffer, count, bufferOffset, StorageDevice2.AccessMode.Read) Then
                If FillPattern.Pattern.Length = 0 Then
                    NativeCrypto.Zerofill(buffer, bufferOffset, CInt(count))
                Else
                    Dim patternIndex = 0
                    For position As Long = bufferOffset To bufferOffset + count - 1
                        buffer(CInt(position)) = FillPattern.Pattern(patternIndex)
                        patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                    Next
                End If
                Return False
            End If
            Dim started = Now
            Try
                Dim remaining As Long = count
                Do While remaining > 0
                    ' For example, with a 32768-byte chunk and offset 40000: aligned is 32768,
                    ' inChunk is 7232, chunk is 1, and at most 25536 bytes come from this chunk.
                    Dim aligned As Long = SizeFormatter.AlignDown(offset, _chunkSize)
                    Dim inChunk = offset - aligned
                    Dim chunk = aligned \ _chunkSize
                    Dim length As Int64 = Math.Min(_chunkSize - inChunk, remaining)

                    ' Any bytes already copied stay in the buffer when a later chunk lies past the
                    ' table.
                    If chunk >= _chunkOffset.Count Then
                        Return False
                    Else
                        Dim storedSize As Long = _chunkStoredSize(chunk)
                        ' Sizes and copy ranges are checked against the fixed buffers before any
                        ' file read.
                        If storedSize < 0 OrElse storedSize > _storedChunk.Length Then
                            Return False
                        End If
                        If _chunkCompressed(chunk) Then
                            If storedSize < 2 OrElse inChunk < 0 OrElse inChunk + length > _inflatedChunk.Length Then
                                Return False
                            End If
                        ElseIf inChunk < 0 OrElse inChunk + length > _storedChunk.Length Then
                            Return False
                        End If
                        Dim segment = _chunkSegment(chunk)
                        With _segments(segment)
                            .Seek(_chunkOffset(chunk), System.IO.SeekOrigin.Begin)
                            ' Reads the stored bytes from whichever segment holds this chunk.
                            .Read(_storedChunk, 0, _chunkStoredSize(chunk))
                        End With
                        If _chunkCompressed(chunk) Then
                            ' The first two bytes are skipped, matching the two header bytes
                            ' FlushChunk writes before the deflate data.
                            Using compressed = New System.IO.MemoryStream(_storedChunk, 2, _chunkStoredSize(chunk) - 2, False)
                                Using output = New System.IO.MemoryStream()
                                    Using inflater = New System.IO.Compression.DeflateStream(compressed, System.IO.Compression.CompressionMode.Decompress)
                                        Dim inflated = 0, read = 0
                                        ' DeflateStream.Read may return fewer bytes than asked, so
                                        ' the loop repeats until it returns 0 or the chunk is
                                        ' full.
                                        Do
                                            read = inflater.Read(_inflatedChunk, inflated, _inflatedChunk.Length - inflated)
                                            inflated += read
                                        Loop While read > 0 AndAlso inflated < _inflatedChunk.Length
                                    End Using
                                End Using
                            End Using
                            Array.Copy(_inflatedChunk, inChunk, buffer, bufferOffset, length)
                        Else
                            Array.Copy(_storedChunk, inChunk, buffer, bufferOffset, length)
                        End If
                    End If
                    bufferOffset += length
                    offset += length
                    remaining -= length
                    ' Interlocked keeps the shared transfer counter consistent with other callers.
                    Threading.Interlocked.Add(_bytesTransferred, length)
                Loop
                Return True
            Finally
                ' Finally records the elapsed time on every return path, including the early False
                ' returns.
                Dim finished = DateTime.Now
                RecordElapsed(finished.Subtract(started))
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes the current run of chunks. It first overwrites the 76 bytes reserved at
    ''' _sectorsStart, with Length set to the run's size and NextOffset set to the current end of
    ''' file, where the table then goes.
    ''' </summary>
    Private Sub WriteTable()
        _sectorsRecord.NextOffset = _outputStream.Length
        _sectorsRecord.Length = _outputStream.Length - _sectorsStart
        _sectorsRecord.ComputeChecksum()
        _outputStream.Seek(_sectorsStart, IO.SeekOrigin.Begin)
        Dim target As System.IO.Stream = _outputStream
        Dim source As Object = _sectorsRecord
        Dim recordBytes(Marshal.SizeOf(source) - 1) As Byte
        Dim handle As GCHandle
        Trace.Assert(Marshal.SizeOf(source) <= recordBytes.Length)
        handle = GCHandle.Alloc(recordBytes, GCHandleType.Pinned)
        Marshal.StructureToPtr(source, handle.AddrOfPinnedObject(), False)
        handle.Free()
        target.Write(recordBytes, 0, recordBytes.Length)
        ' Returns to the end of the file so the table is appended after the chunks.
        _outputStream.Seek(0, IO.SeekOrigin.End)
        ' Table layout: a 24-byte head with the count at 0 and an Adler-32 of the first 20 bytes
        ' at 20, then 4 bytes per offset, then a 4-byte checksum. Three offsets give 40 bytes.
        Dim table(24 + 4 * _tableOffsets.Count + 4 - 1) As Byte
        Dim value As UInt32
        Dim position As Integer
        value = CUInt(_tableOffsets.Count)
        position = 0
        ' Every 32-bit value is stored little-endian, one byte at a time.
        table(position + 0) = CByte(value And 255UL)
        table(position + 1) = CByte((value >> 8) And 255UL)
        table(position + 2) = CByte((value >> 16) And 255UL)
        table(position + 3) = CByte((value >> 24) And 255UL)
        value = CUInt(Adler32Checksum.ComputeAdler32(table, 0, 20))
        position = 20
        table(position + 0) = CByte(value And 255UL)
        table(position + 1) = CByte((value >> 8) And 255UL)
        table(position + 2) = CByte((value >> 16) And 255UL)
        table(position + 3) = CByte((value >> 24) And 255UL)
        For index = 0 To _tableOffsets.Count - 1
            ' Segments roll over at 1500 MiB, so chunk offsets stay below 2^31 and the flag bit
            ' stays separate.
            value = CUInt(_tableOffsets(index))
            position = 24 + 4 * index
            table(position + 0) = CByte(value And 255UL)
            table(position + 1) = CByte((value >> 8) And 255UL)
            table(position + 2) = CByte((value >> 16) And 255UL)
            table(position + 3) = CByte((value >> 24) And 255UL)
        Next
        ' The trailing checksum covers only the offset entries, starting at byte 24.
        value = CUInt(Adler32Checksum.ComputeAdler32(table, 24, _tableOffsets.Count * 4))
        position = table.Length - 4
        table(position + 0) = CByte(value And 255UL)
        table(position + 1) = CByte((value >> 8) And 255UL)
        table(position + 2) = CByte((value >> 16) And 255UL)
        table(position + 3) = CByte((value >> 24) And 255UL)

        ' NextOffset points past this record's payload, where the next run reserves its header.
        Dim tableRecord = New RecordHeader With {.Tag = StringResolver.Lookup(-2108070887), .Length = table.Length, .NextOffset = _outputStream.Length _
                              + table.Length _
                              + 76}
        tableRecord.ComputeChecksum()
        target = _outputStream
        source = tableRecord
        recordBytes = New Byte(Marshal.SizeOf(source) - 1) {}
        Trace.Assert(Marshal.SizeOf(source) <= recordBytes.Length)
        handle = GCHandle.Alloc(recordBytes, GCHandleType.Pinned)
        Marshal.StructureToPtr(source, handle.AddrOfPinnedObject(), False)
        handle.Free()
        target.Write(recordBytes, 0, recordBytes.Length)
        _outputStream.Write(table, 0, table.Length)
        ' The next run starts after the table, and the cleared list means each table lists only
        ' its own chunks.
        _sectorsStart = _outputStream.Length
        _tableOffsets.Clear()
    End Sub
    Private Sub FlushChunk()
        ' Bytes buffered since the chunk started; an empty buffer writes nothing.
        Dim pending As Int64 = _writePosition - _chunkStart
        If pending = 0 Then : Return : End If
        ' The first chunk after a table start leaves room for the record header WriteTable puts
        ' there.
        If _outputStream.Length = _sectorsStart Then _outputStream.Write(New Byte(75) {}, 0, 76)
        Using compressed As New System.IO.MemoryStream
            ' The reader skips two header bytes before the deflate data.
            compressed.WriteByte(&H78)
            compressed.WriteByte(&H9C)
            ' The True argument leaves the memory stream open after the deflater is disposed, and
            ' disposing flushes the last compressed bytes.
            Using deflater As New System.IO.Compression.DeflateStream(compressed, System.IO.Compression.CompressionMode.Compress, True)
                deflater.Write(_chunkBuffer, 0, pending)
            End Using
            ' GetBuffer can be longer than the data written, so compressed.Length limits the
            ' write.
            Dim data = compressed.GetBuffer()
            ' The offset is taken before the write, so it is where this chunk begins, with the
            ' compressed flag set.
            _tableOffsets.Add(_outputStream.Length Or &H80000000L)
            _outputStream.Write(data, 0, compressed.Length)
        End Using
        ' A table is written at 16375 entries, or once the file passes 1500 MiB (1572864000
        ' bytes); only the size condition starts a new segment.
        If _tableOffsets.Count = 16375 Or _outputStream.Length > 1500 _
          * 1024L * 1024 Then
            WriteTable()
            If _outputStream.Length > 1500 * 1024L * 1024 Then
                _outputStream.Close()
                _segmentIndex += 1
                _outputStream = CreateSegment(_segmentIndex)
                ' The new segment's first run begins right after its 13-byte header.
                _sectorsStart = _outputStream.Length
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies as much of data as fits in the chunk buffer and advances the ByRef arguments, so the
    ''' caller can loop over what is left. Writes must be sequential: offset has to equal
    ''' _writePosition.
    ''' </summary>
    Friend Function WriteChunkBytes(ByRef offset As Int64, data() As Byte _
      , ByRef count As Int64, ByRef dataOffset As Int32) _
      As Boolean
        TraceLog.WriteToFile(StringResolver.Lookup(-2108070211), offset, count, dataOffset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim filled = _writePosition - _chunkStart
        Dim free = 32768L - filled
        Trace.Assert(free > 0, StringResolver.Lookup(-2108073605))
        Trace.Assert(_writePosition = offset, StringResolver.Lookup(-2108073650))
        ' For example, with 30000 bytes buffered and count 5000, 2768 bytes are taken, the full
        ' buffer is flushed, and 2232 remain for the next call.
        Dim length = Math.Min(count, free)
        Trace.Assert(length <= 32768, StringResolver.Lookup(-2108073647))
        Array.Copy(data, dataOffset, _chunkBuffer, filled, length)
        _writePosition += length
        offset += length
        count -= length
        dataOffset += length
        filled = _writePosition - _chunkStart
        free = 32768L - filled
        ' Only a full buffer is flushed here; a final partial chunk waits for Initialize.
        If free = 0 Then
            FlushChunk()
            ' The next chunk begins at the image offset just reached.
            _chunkStart = offset
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108073692), _writePosition, _chunkStart, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Return True
    End Function
    Friend Overrides Function TryReadRaw(offset As Int64, data() As Byte, count As Int64 _
              , dataOffset As Int32, options As Int32) As Boolean
        ' Each call takes at most one buffer's remaining space, so the loop runs until count
        ' reaches zero.
        Do While count > 0
            WriteChunkBytes(offset, data, count, dataOffset)
        Loop
        Return True
    End Function
    ''' <summary>
    ''' These members return fixed values whatever the access mode is.
    ''' </summary>
    Friend Overrides Function IsReady() As Boolean
        Return True
    End Function
    Friend Overrides Sub Refresh()
    End Sub
    Friend Overrides Sub PopulateListView(listView As System.Windows.Forms.ListView)
        ' Passes this instance and the list view to a script run through ScriptHost.
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), StringResolver.Lookup(-2108070029), New Object() {Me, listView})
    End Sub
    Friend Overrides Function IsDamaged() As Boolean
        Return False
    End Function
    Friend Overrides Function ReadRawUnreadableCheckEveryLevel() As Boolean
        Return False
    End Function
    Friend Overrides Function CanDetachWith(names As HashSet(Of String)) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Marshals to 94 bytes with Pack 1, ending in a 4-byte checksum at offset 90; the reserved
    ''' fields only hold their places.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class ChunkHeader
        <FieldOffset(0)>
        Private ReadOnly _headerVersion As UInt32 = 1
        <FieldOffset(4)>
        Friend Id As UInt32
        <FieldOffset(8)>
        Friend BlockCount As UInt32
        <FieldOffset(12)>
        Friend BlockSize As UInt32
        <FieldOffset(16)>
        Friend ItemCount As UInt32
        <FieldOffset(20)>
        Private ReadOnly _reserved20 As UInt64
        <FieldOffset(28)>
        Private ReadOnly _reserved28 As UInt64
        <FieldOffset(36)>
        Private ReadOnly _reserved36 As UInt32
        <FieldOffset(40)>
        Private ReadOnly _reserved40 As UInt64
        <FieldOffset(48)>
        Private ReadOnly _reserved48 As UInt64
        <FieldOffset(56)>
        Private ReadOnly _reserved56 As UInt64
        <FieldOffset(64)>
        Private ReadOnly _reserved64 As UInt64
        <FieldOffset(72)>
        Private ReadOnly _reserved72 As UInt64
        <FieldOffset(80)>
        Private ReadOnly _reserved80 As UInt32
        <FieldOffset(84)>
        Private ReadOnly _reserved84 As Byte
        <FieldOffset(85)>
        Private ReadOnly _reserved85 As UInt32
        <FieldOffset(89)>
        Private ReadOnly _reserved89 As Byte
        <FieldOffset(90)>
        Private _checksum As UInt32
        ''' <summary>
        ''' Bytes per chunk: BlockSize times BlockCount.
        ''' </summary>
        Friend Function GetBlockSpan() As Int64
            Return CLng(BlockSize) * BlockCount
        End Function
        ''' <summary>
        ''' Media size: ItemCount times BlockSize, computed in Long to avoid 32-bit overflow.
        ''' </summary>
        Friend Function GetUncompressedSize() As Int64
            Return CLng(ItemCount) * BlockSize
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108071236), Id, BlockCount, BlockSize, ItemCount _
              , SizeFormatter.FormatSize(CLng(ItemCount) * BlockSize))
        End Function
        ''' <summary>
        ''' Stores an Adler-32 of the marshalled bytes in _checksum, so it must run after the other
        ''' fields are set.
        ''' </summary>
        Friend Sub UpdateChecksum()
            Dim bytes(Marshal.SizeOf(Me)) As Byte
            Dim source As Object = Me
            Dim handle As GCHandle
            Trace.Assert(Marshal.SizeOf(source) <= bytes.Length)
            handle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
            Marshal.StructureToPtr(source, handle.AddrOfPinnedObject(), False)
            handle.Free()
            _checksum = CUInt(Adler32Checksum.ComputeAdler32(bytes, 0, bytes.Length - 4))
        End Sub
    End Class
    ''' <summary>
    ''' The 13-byte segment file header; Count is the 1-based segment number.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class IndexHeader
        <FieldOffset(0)>
        Private ReadOnly _signature As UInt64 = &HFF0A0D09465645UL
        <FieldOffset(8)>
        Private ReadOnly _startOfFields As Byte = 1
        <FieldOffset(9)>
        Friend Count As UInt16 = 0
        <FieldOffset(11)>
        Private ReadOnly _endOfFields As UInt16 = 0
        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108071403), Count)
        End Function

    End Class
    ''' <summary>
    ''' A 76-byte record header: a 16-character tag, NextOffset as an absolute position in the
    ''' segment, Length, reserved space, and a checksum at 72.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class RecordHeader
        <FieldOffset(0)>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>
        Friend Tag As String
        <FieldOffset(16)>
        Friend NextOffset As Int64
        <FieldOffset(24)>
        Friend Length As Int64
        <FieldOffset(32)>
        Private ReadOnly _reserved32 As UInt64
        <FieldOffset(40)>
        Private ReadOnly _reserved40 As UInt64
        <FieldOffset(48)>
        Private ReadOnly _reserved48 As UInt64
        <FieldOffset(56)>
        Private ReadOnly _reserved56 As UInt64
        <FieldOffset(64)>
        Private ReadOnly _reserved64 As UInt64
        <FieldOffset(72)>
        Private _checksum As UInt32
        ''' <summary>
        ''' Adler-32 over the first 72 marshalled bytes; callers set Tag, NextOffset and Length
        ''' before calling it.
        ''' </summary>
        Friend Sub ComputeChecksum()
            Dim bytes(75) As Byte
            Trace.Assert(Marshal.SizeOf(Me) = bytes.Length)
            Dim source As Object = Me
            Dim handle As GCHandle
            Trace.Assert(Marshal.SizeOf(source) <= bytes.Length)
            handle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
            Marshal.StructureToPtr(source, handle.AddrOfPinnedObject(), False)
            handle.Free()
            _checksum = CUInt(Adler32Checksum.ComputeAdler32(bytes, 0, bytes.Length - 4))
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108071176), Tag, NextOffset _
              , Length, SizeFormatter.FormatSize(Length))
        End Function
    End Class
End Class
