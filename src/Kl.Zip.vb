' Reads and writes a segmented archive made of chained entries, each a 76-byte header followed by
' data, where NextEntry gives the absolute position of the next entry. LoadDiskFile opens one disk
' file and keeps its stream in DiskFiles. It then records the data ranges and the directory
' location and reads the index records into shared per-file lists that grow across disks.
' WriteIndex finishes the current header and appends an index record in the layout the reader
' parses. AppendToBuffer copies caller data into a 262144-byte write buffer and flushes it
' whenever it fills.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class ArchiveReader
    Inherits ArchiveBase

    ' Open one disk file of the archive and read its entries and file index
    Private Sub LoadDiskFile(ByVal fileName As String, ByVal diskIndex As Integer)
        Dim stream As FileStream
        Dim pos As Long
        Dim headerData As Byte()
        Dim entry As EntryHeader
        Dim i As Integer
        Dim value As ULong
        Dim record As EntryRecord
        Dim fileCount As Long
        Dim firstIndex As Integer
        Dim data As Byte()
        Dim header As HeaderFields
        Dim offsets As UInteger()
        Dim segment As LongList.Section
        Dim ranges As LongList
        Dim tag As String
        Dim recordTag As String
        Dim target As Object
        Dim handle As GCHandle

        ' Expand array if needed
        If (DiskFiles.Length <= diskIndex) Then
            ' ReDim Preserve grows DiskFiles to diskIndex + 1 slots and keeps the streams already
            ' stored, so disks can be loaded out of order.
            ReDim Preserve DiskFiles(diskIndex)
        End If

        Logger.Write(StringTable.GetString(36938109), diskIndex, fileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Open the stream, we leave it open for the duration of the analysis
        stream = New FileStream(fileName, FileMode.Open, FileAccess.Read)
        DiskFiles(diskIndex) = stream
        ' Add file length
        TotalLength += stream.Length

        ' File header
        headerData = New Byte(127) {}
        ' Read header
        stream.Read(headerData, 0, headerData.Length)
        ' Parse and log
        header = New HeaderFields()
        target = header
        ' Pins the buffer so its address stays fixed while PtrToStructure copies the bytes into
        ' the header object. The handle is freed right after.
        handle = GCHandle.Alloc(headerData, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), target)
        handle.Free()
        Logger.Write(StringTable.GetString(36931140), header.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Disk numbers in the header count from 1, so disk index 0 must carry DiskNumber 1.
        Trace.Assert(header.DiskNumber = diskIndex + 1, String.Format(StringTable.GetString(36938131), fileName, diskIndex))

        ' Loop over entries
        pos = 13
        ' Entries are scanned from offset 13 onward. The same EntryHeader object is reused for
        ' every parse in both passes.
        entry = New EntryHeader()
        ranges = New LongList()

        ' Pass 1: record the entry ranges and the directory information
        While pos + 76 < stream.Length
            ' Read next entry
            stream.Seek(pos, SeekOrigin.Begin)
            stream.Read(headerData, 0, headerData.Length)

            ' Parse
            target = entry
            handle = GCHandle.Alloc(headerData, GCHandleType.Pinned)
            Marshal.PtrToStructure(handle.AddrOfPinnedObject(), target)
            handle.Free()
            Logger.Write(StringTable.GetString(36938205), pos, entry.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Entries must move forward past their own header
            If entry.NextEntry < pos + 76 Then
                ' A NextEntry that doesn't lie past this header would stall the scan or send it
                ' backwards, so the pass stops there. Otherwise the range from pos + 76 up to
                ' NextEntry is recorded, e.g. pos 13 and NextEntry 200 give start 89 and length
                ' 111.
                Exit While
            End If

            ' Add the data range of this entry
            ranges.AddRange(pos + 76, entry.NextEntry - pos - 76)

            ' Tag
            tag = entry.Tag

            ' Check record type
            If tag = StringTable.GetString(36938180) OrElse tag = StringTable.GetString(36938225) Then
                ' Either of two tags marks a directory record, which is read from the start of the
                ' entry's data.
                record = New EntryRecord()
                ' Seek to directory record
                stream.Seek(pos + 76, SeekOrigin.Begin)
                ' Read
                stream.Read(headerData, 0, Marshal.SizeOf(record))
                ' Parse
                target = record
                handle = GCHandle.Alloc(headerData, GCHandleType.Pinned)
                Marshal.PtrToStructure(handle.AddrOfPinnedObject(), target)
                handle.Free()
                ' Log
                Logger.Write(StringTable.GetString(36931140), record.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                ' If several directory records appear, the last one scanned wins.
                CentralDirectoryOffset = record.GetOffset()
                CentralDirectoryIndex = record.GetIndex()
            End If

            ' Next
            pos = entry.NextEntry
        End While

        ' Pass 2: read the file offset index
        pos = 13
        ' This second pass runs separately because sizing the last file of an index needs every
        ' data range found in pass 1.
        While pos + 76 < stream.Length
            stream.Seek(pos, SeekOrigin.Begin)
            stream.Read(headerData, 0, headerData.Length)

            target = entry
            handle = GCHandle.Alloc(headerData, GCHandleType.Pinned)
            Marshal.PtrToStructure(handle.AddrOfPinnedObject(), target)
            handle.Free()
            Logger.Write(StringTable.GetString(36938205), pos, entry.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            If entry.NextEntry < pos + 76 Then
                Exit While
            End If

            recordTag = entry.Tag
            ' An index record's data starts with a 32-bit file count, and the offsets begin 24
            ' bytes into the data, which matches what WriteIndex writes.
            If recordTag = StringTable.GetString(36938220) Then
                ' Read the number of files
                stream.Seek(pos + 76, SeekOrigin.Begin)
                stream.Read(headerData, 0, 4)
                fileCount = BitConverter.ToUInt32(headerData, 0)
                Logger.Write(StringTable.GetString(36938264), fileCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                stream.Seek(pos + 76 + 24, SeekOrigin.Begin)
                ' Each offset is a 32-bit word copied into UInteger slots with Buffer.BlockCopy. A
                ' count of 0 gives empty arrays and the loop below then adds nothing.
                data = New Byte(CInt(fileCount * 4 - 1)) {}
                offsets = New UInteger(CInt(fileCount - 1)) {}
                stream.Read(data, 0, data.Length)
                Buffer.BlockCopy(data, 0, offsets, 0, data.Length)

                ' New files are appended after those from earlier disks. FileDiskIndexes,
                ' FileCompressed, FileOffsets and FileSizes each get one entry per file, so they
                ' stay index-aligned.
                firstIndex = FileOffsets.Count
                For i = firstIndex To CInt(firstIndex + fileCount - 1)
                    FileDiskIndexes.Add(diskIndex)
                    value = offsets(i - firstIndex)
                    ' Bit 31 marks a compressed file and is cleared before the offset is stored,
                    ' e.g. word 0x80000100 is a compressed file at offset 0x100.
                    FileCompressed.Add((value And 2147483648UL) <> 0)
                    value = value And &HFFFFFFFF7FFFFFFFUL
                    FileOffsets.Add(value)
                    If i < firstIndex + fileCount - 1 Then
                        ' A file's size is the distance to the next offset after that offset's
                        ' flag bit is also cleared, e.g. 0x80000100 followed by 0x200 gives size
                        ' 0x100.
                        FileSizes.Add(CLng((offsets(i - firstIndex + 1) And &HFFFFFFFF7FFFFFFFUL) - value))
                    Else
                        ' The last file has no successor, so its size runs to the end of the data
                        ' range that contains its offset. If no range contains it, the size is 0
                        ' and a message is logged.
                        segment = ranges.FindSection(CLng(value))
                        If segment IsNot Nothing Then
                            FileSizes.Add(CLng(segment.GetStart() + segment.Length - FileOffsets(i)))
                        Else
                            FileSizes.Add(0L)
                            Logger.Write(StringTable.GetString(36938243), value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                    End If
                Next
            End If

            ' Next
            pos = entry.NextEntry
        End While
    End Sub

    ' Complete the current header and append a new index record
    Private Sub WriteIndex()
        ' Finishes the header that starts at LastIndexPosition: NextEntry becomes the current end
        ' of the output, and DataLength the number of bytes from that header to the end.
        CurrentHeader.NextEntry = OutputStream.Length
        CurrentHeader.DataLength = OutputStream.Length - LastIndexPosition
        CurrentHeader.UpdateFields()

        ' Rewrite the current header
        OutputStream.Seek(LastIndexPosition, SeekOrigin.Begin)
        Dim output As Stream = OutputStream
        Dim item As Object = CurrentHeader
        ' Marshals the header into a pinned buffer of exactly its unmanaged size and writes it
        ' over its old bytes. The stream then seeks back to the end so that appending continues
        ' there.
        Dim bytes As Byte() = New Byte(Marshal.SizeOf(item) - 1) {}
        Trace.Assert(Marshal.SizeOf(item) <= bytes.Length)
        Dim handle As GCHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        Marshal.StructureToPtr(item, handle.AddrOfPinnedObject(), False)
        handle.Free()
        output.Write(bytes, 0, bytes.Length)
        OutputStream.Seek(0, SeekOrigin.End)

        ' Build the index data
        Dim indexData As Byte() = New Byte(24 + 4 * PendingOffsets.Count + 4 - 1) {}
        Dim number As UInteger
        Dim index As Integer

        ' The index data is 24 + 4n + 4 bytes: the count in bytes 0-3, a checksum of bytes 0-19 at
        ' 20, the n offsets from 24 on, and a checksum of the offsets last. For n = 2 that is 36
        ' bytes, with offsets at 24 and 28 and the final checksum at 32. Every word is written low
        ' byte first.
        number = CUInt(PendingOffsets.Count)
        index = 0
        indexData(index + 0) = CByte(number And 255UL)
        indexData(index + 1) = CByte((number >> 8) And 255UL)
        indexData(index + 2) = CByte((number >> 16) And 255UL)
        indexData(index + 3) = CByte((number >> 24) And 255UL)

        ' Bytes 4-19 are still zero here, so this checksum covers only the count and the zero
        ' padding.
        number = HashSelfTest.ComputeChecksum(indexData, 0, 20)
        index = 20
        indexData(index + 0) = CByte(number And 255UL)
        indexData(index + 1) = CByte((number >> 8) And 255UL)
        indexData(index + 2) = CByte((number >> 16) And 255UL)
        indexData(index + 3) = CByte((number >> 24) And 255UL)

        For i As Integer = 0 To PendingOffsets.Count - 1
            ' CUInt throws OverflowException if a pending offset lies outside the UInteger range.
            number = CUInt(PendingOffsets(i))
            index = 24 + 4 * i
            indexData(index + 0) = CByte(number And 255UL)
            indexData(index + 1) = CByte((number >> 8) And 255UL)
            indexData(index + 2) = CByte((number >> 16) And 255UL)
            indexData(index + 3) = CByte((number >> 24) And 255UL)
        Next

        number = HashSelfTest.ComputeChecksum(indexData, 24, PendingOffsets.Count * 4)
        index = indexData.Length - 4
        indexData(index + 0) = CByte(number And 255UL)
        indexData(index + 1) = CByte((number >> 8) And 255UL)
        indexData(index + 2) = CByte((number >> 16) And 255UL)
        indexData(index + 3) = CByte((number >> 24) And 255UL)

        ' Write the index record header
        Dim indexHeader As New EntryHeader() With {.Tag = StringTable.GetString(36938220), .DataLength = indexData.Length, .NextEntry = OutputStream.Length + indexData.Length + 76}
        ' The new record's NextEntry points just past its 76-byte header and its data, so the
        ' reader's chain continues at the new end of the output.
        indexHeader.UpdateFields()
        output = OutputStream
        item = indexHeader
        bytes = New Byte(Marshal.SizeOf(item) - 1) {}
        Trace.Assert(Marshal.SizeOf(item) <= bytes.Length)
        handle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        Marshal.StructureToPtr(item, handle.AddrOfPinnedObject(), False)
        handle.Free()
        output.Write(bytes, 0, bytes.Length)

        ' Write the index data
        OutputStream.Write(indexData, 0, indexData.Length)

        ' The next header starts at the new end. Clearing the pending offsets means the next index
        ' lists only offsets added after this one.
        LastIndexPosition = OutputStream.Length
        PendingOffsets.Clear()
    End Sub

    ' Copy data into the write buffer, flushing it when it is full
    Friend Function AppendToBuffer(ByRef position As Long, ByVal data As Byte(), ByRef count As Long, ByRef dataOffset As Integer) As Boolean
        Logger.Write(StringTable.GetString(36953181), position, count, dataOffset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' used is how full WriteBuffer is, measured from BufferStart, the file position of the
        ' buffer's first byte. The buffer holds 262144 bytes.
        Dim used As Long = BufferPosition - BufferStart
        Dim spaceLeft As Long = 262144 - used
        Trace.Assert(spaceLeft > 0, StringTable.GetString(36953235))
        ' The caller's position must equal the end of the buffered data, or the bytes would land
        ' at the wrong file offset.
        Trace.Assert(BufferPosition = position, StringTable.GetString(36953230))
        ' Copies only what fits, e.g. with 144 bytes free and count 500 it copies 144 and leaves
        ' count at 356. Callers therefore repeat the call until count reaches 0.
        Dim chunk As Long = Math.Min(count, spaceLeft)
        Trace.Assert(chunk <= 262144, StringTable.GetString(36953273))
        Array.Copy(data, CLng(dataOffset), WriteBuffer, used, chunk)
        BufferPosition += chunk
        ' position, count and dataOffset are ByRef, so the caller sees how far this chunk
        ' advanced.
        position += chunk
        count -= chunk
        dataOffset = CInt(dataOffset + chunk)
        used = BufferPosition - BufferStart
        spaceLeft = 262144 - used
        ' A full buffer is flushed and restarted at the current position. That sets used back to
        ' zero and keeps the spaceLeft > 0 assertion true on the next call.
        If spaceLeft = 0 Then
            FlushBuffer()
            BufferStart = position
        End If
        Logger.Write(StringTable.GetString(36953268), BufferPosition, BufferStart, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Returns True on every path that completes without an exception.
        Return True
    End Function

End Class
