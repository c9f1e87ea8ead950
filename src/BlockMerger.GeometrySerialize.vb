' Writes the state of an ArrayGeometry to BinaryIo.Output as one flat stream of little-endian
' integers, framed at both ends by the same four-byte marker and a running sequence number.
' Between the frames come the Id bytes, the table header, the index records, the directory and
' extent tables, the blocks, the visited ids, the threshold and the allocated intervals, each
' collection preceded by its element count. Every field passes through the shared BinaryIo.Buffer,
' which is filled and written before the next field touches it. A reader must consume the sections
' in exactly this order.
Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    Partial Friend NotInheritable Class ArrayGeometry
        ''' <summary>
        ''' The order of sections, and of the nested Serialize calls inside them, fixes the byte
        ''' layout; moving any write or call shifts every field written after it.
        ''' </summary>
        Friend Sub Serialize()
            Dim writer As New ReplayWriter(Nothing)
            Dim value As Integer
            Dim longValue As Long
            Dim magic As UInteger = &HABCDEF00UI

            ' The marker is split into bytes lowest first, so byte 0 holds magic And 255 and byte
            ' 3 holds the top eight bits; every integer below uses the same byte order.
            BinaryIo.Buffer(0) = CByte(magic And 255UI)
            BinaryIo.Buffer(1) = CByte((magic >> 8) And 255UI)
            BinaryIo.Buffer(2) = CByte((magic >> 16) And 255UI)
            BinaryIo.Buffer(3) = CByte((magic >> 24) And 255UI)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            ' The current sequence number goes out before it is advanced, so this header carries
            ' the value as it stood on entry.
            value = BinaryIo.Sequence
            BinaryIo.Buffer(0) = CByte(value And 255)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ' Masking with 65535 keeps the counter in 0..65535: from 65535 the sum 65536 And 65535
            ' gives 0.
            BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535

            ' Exactly 16 bytes of the Id array are written with no length prefix, so a reader
            ' takes a fixed 16-byte field here.
            BinaryIo.Output.Write(Id.ToByteArray(), 0, 16)

            ' The table header sits between the Id and the index count, and a reader expects it at
            ' this position.
            Table.WriteHeader()

            ' The index count is written ahead of the records so a reader knows how many to read;
            ' for example, a count of 258 goes out as bytes 2, 1, 0, 0.
            value = Index.Count
            BinaryIo.Buffer(0) = CByte(value And 255)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            ' The counter is cleared before the visit so the assertion below compares only records
            ' written in this pass with the count already emitted.
            writer.RecordCount = 0
            Index.Visit(New ChunkIndex.SequenceEntry(AddressOf writer.WriteRecord))
            ' The assertion reports a visit that wrote a different number of records than the
            ' count written above, which would leave the stream out of step with its own header.
            Trace.Assert(Index.Count = writer.RecordCount)

            ' Directory tables are nested two levels: the group count, then per group an
            ' eight-byte key and an entry count, then per entry an eight-byte key followed by that
            ' entry's own serialized form.
            value = DirTables.Count
            BinaryIo.Buffer(0) = CByte(value And 255)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            For Each dirGroup As KeyValuePair(Of Long, SplitDictionary(Of Long, DirEntry)) In DirTables
                longValue = dirGroup.Key
                ' Keys are 64-bit and use all eight bytes, shifted in steps of eight up to 56,
                ' lowest byte first.
                BinaryIo.Buffer(0) = CByte(longValue And 255L)
                BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
                BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
                BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
                BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
                BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
                BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
                BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

                value = dirGroup.Value.Count
                BinaryIo.Buffer(0) = CByte(value And 255)
                BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

                For Each dirItem As KeyValuePair(Of Long, DirEntry) In dirGroup.Value
                    longValue = dirItem.Key
                    BinaryIo.Buffer(0) = CByte(longValue And 255L)
                    BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
                    BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
                    BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
                    BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
                    BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
                    BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
                    BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
                    ' The entry's own bytes follow its key directly with no length, so a reader
                    ' must know the entry layout to find the next key.
                    dirItem.Value.Serialize()
                Next
            Next

            ' Extent tables repeat the directory layout: group count, then per group a key and a
            ' count, then per range a key and the range's own serialized bytes.
            value = InodeTables.Count
            BinaryIo.Buffer(0) = CByte(value And 255)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            For Each extentGroup As KeyValuePair(Of Long, SplitDictionary(Of Long, ExtentRange)) In InodeTables
                longValue = extentGroup.Key
                BinaryIo.Buffer(0) = CByte(longValue And 255L)
                BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
                BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
                BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
                BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
                BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
                BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
                BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

                value = extentGroup.Value.Count
                BinaryIo.Buffer(0) = CByte(value And 255)
                BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

                For Each extentItem As KeyValuePair(Of Long, ExtentRange) In extentGroup.Value
                    longValue = extentItem.Key
                    BinaryIo.Buffer(0) = CByte(longValue And 255L)
                    BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
                    BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
                    BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
                    BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
                    BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
                    BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
                    BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
                    extentItem.Value.Serialize()
                Next
            Next

            ' Blocks carry no keys: a count, then each block's serialized form in enumeration
            ' order.
            value = Blocks.Count
            BinaryIo.Buffer(0) = CByte(value And 255)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            For Each item As Block In Blocks
                item.Serialize()
            Next

            ' The count is built by summing each partition's count under that partition's own
            ' lock, for partition indices 0 through ThreadSlot.SlotCount - 1.
            Dim visitedSet As PartitionedHashSet(Of Long) = Visited
            Dim total As Integer = 0
            For i As Integer = 0 To ThreadSlot.SlotCount - 1
                SyncLock visitedSet._partitions(i)
                    total += visitedSet._partitions(i).Count
                End SyncLock
            Next

            value = total
            BinaryIo.Buffer(0) = CByte(value And 255)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            ' Each visited id is written as eight bytes after the total, so a reader expects the
            ' number of ids here to equal that total.
            For Each visitedId As Long In Visited
                longValue = visitedId
                BinaryIo.Buffer(0) = CByte(longValue And 255L)
                BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
                BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
                BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
                BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
                BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
                BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
                BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            Next

            ' The threshold goes through the Long variable, so it is always written as a full
            ' eight-byte value.
            longValue = Threshold
            BinaryIo.Buffer(0) = CByte(longValue And 255L)
            BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            ' Allocated space is written as an interval count followed by 16 bytes per pair, the
            ' key's eight bytes then the value's eight bytes; two pairs take 4 + 32 = 36 bytes.
            value = AllocatedSpace.GetIntervalCount()
            BinaryIo.Buffer(0) = CByte(value And 255)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            For Each pair As KeyValuePair(Of Long, Long) In AllocatedSpace
                longValue = pair.Key
                BinaryIo.Buffer(0) = CByte(longValue And 255L)
                BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
                BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
                BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
                BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
                BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
                BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
                BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

                longValue = pair.Value
                BinaryIo.Buffer(0) = CByte(longValue And 255L)
                BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
                BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
                BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
                BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
                BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
                BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
                BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            Next

            ' The marker is reset to the header value and written again, closing the record with
            ' the same four bytes it opened with.
            magic = &HABCDEF00UI
            BinaryIo.Buffer(0) = CByte(magic And 255UI)
            BinaryIo.Buffer(1) = CByte((magic >> 8) And 255UI)
            BinaryIo.Buffer(2) = CByte((magic >> 16) And 255UI)
            BinaryIo.Buffer(3) = CByte((magic >> 24) And 255UI)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            ' The trailer sequence is read after the header's increment, so if nothing in between
            ' changes it, it is one more than the header's value, wrapping through the same 65535
            ' mask below.
            value = BinaryIo.Sequence
            BinaryIo.Buffer(0) = CByte(value And 255)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
        End Sub
    End Class

End Class
