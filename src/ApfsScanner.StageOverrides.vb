Partial Friend NotInheritable Class ApfsScanner
    Inherits AnalysisBase
    Implements IScanner

    Private Sub HandleRecord(ByVal key As CacheKey, ByVal position As Long, ByVal data As Byte(), ByVal offsets As BlockOffsets, ByVal recordId As ULong, ByVal parentId As ULong)
        Dim offset As Integer = offsets.Key.Offset
        Dim objectId As ULong = (CULng(data(offset)) Or (CULng(data(offset + 1)) << 8) Or (CULng(data(offset + 2)) << 16) Or (CULng(data(offset + 3)) << 24) Or (CULng(data(offset + 4)) << 32) Or (CULng(data(offset + 5)) << 40) Or (CULng(data(offset + 6)) << 48) Or (CULng(data(offset + 7)) << 56)) And &HFFFFFFFFFFFFFFFUL
        Dim nameLength As UShort = BitConverter.ToUInt16(data, offsets.Key.Offset + 8)
        If nameLength > 1 Then
            nameLength = CUShort(nameLength - 1)
            Dim name As String = System.Text.Encoding.UTF8.GetString(data, offsets.Key.Offset + 10, nameLength)
            Dim flags As MessageFlags = CType(BitConverter.ToUInt16(data, offsets.Value.Offset + 0), MessageFlags)
            Dim length As Integer = BitConverter.ToUInt16(data, offsets.Value.Offset + 2)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108085129), objectId, name, flags, length, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            If name = StringResolver.Lookup(-2108085159) Then
                If (1 And CUShort(flags)) <> 0 Then
                    Dim record As New AnalysisBase.CacheRecord()
                    offset = offsets.Value.Offset + 4
                    record.SourceObject = CULng(data(offset)) Or (CULng(data(offset + 1)) << 8) Or (CULng(data(offset + 2)) << 16) Or (CULng(data(offset + 3)) << 24) Or (CULng(data(offset + 4)) << 32) Or (CULng(data(offset + 5)) << 40) Or (CULng(data(offset + 6)) << 48) Or (CULng(data(offset + 7)) << 56)
                    Dim index As SortedIndex(Of ULong, AnalysisBase.CacheRecord) = _recordIndex
                    Dim recordKey As CacheKey = index._resolver.Register(record)
                    Dim indexKey As SortedIndex(Of ULong, AnalysisBase.CacheRecord).IndexKey
                    indexKey.Offset = position
                    indexKey.Version = parentId
                    Dim groups As SortedDictionary(Of SortedIndex(Of ULong, AnalysisBase.CacheRecord).IndexKey, List(Of SortedIndex(Of ULong, AnalysisBase.CacheRecord).IndexEntry)) = Nothing
                    SyncLock index.SyncRoot
                        If Not index.Groups.TryGetValue(key, groups) Then
                            groups = New SortedDictionary(Of SortedIndex(Of ULong, AnalysisBase.CacheRecord).IndexKey, List(Of SortedIndex(Of ULong, AnalysisBase.CacheRecord).IndexEntry))()
                            index.Groups.Add(key, groups)
                        End If
                        Dim entries As List(Of SortedIndex(Of ULong, AnalysisBase.CacheRecord).IndexEntry) = Nothing
                        If Not groups.TryGetValue(indexKey, entries) Then
                            entries = New List(Of SortedIndex(Of ULong, AnalysisBase.CacheRecord).IndexEntry)()
                            groups.Add(indexKey, entries)
                        End If
                        Dim entry As SortedIndex(Of ULong, AnalysisBase.CacheRecord).IndexEntry
                        entry.Key = objectId
                        entry.Value = recordKey
                        entries.Add(entry)
                    End SyncLock
                    Return
                End If
                AddInlineData(key, position, parentId, data, offsets.Value.Offset + 4, length, objectId)
                Return
            End If
            If name = StringResolver.Lookup(-2108085199) Then
                If (1 And CUShort(flags)) = 0 Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108085226), flags, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
                TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), TraceLog.HexDump(data, offsets.Value.Offset + 4, length, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                offset = offsets.Value.Offset + 4
                Dim streamId As ULong = CULng(data(offset)) Or (CULng(data(offset + 1)) << 8) Or (CULng(data(offset + 2)) << 16) Or (CULng(data(offset + 3)) << 24) Or (CULng(data(offset + 4)) << 32) Or (CULng(data(offset + 5)) << 40) Or (CULng(data(offset + 6)) << 48) Or (CULng(data(offset + 7)) << 56)
                Dim headerOffset As Long = offsets.Value.Offset + 4 + 8
                Dim header As ExtraHeader
                Trace.Assert(data.Length >= headerOffset + System.Runtime.InteropServices.Marshal.SizeOf(header))
                If headerOffset < 0 OrElse data.Length < headerOffset + System.Runtime.InteropServices.Marshal.SizeOf(header) Then
                    Return
                End If
                Dim handle As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(data, System.Runtime.InteropServices.GCHandleType.Pinned)
                Dim address As IntPtr = handle.AddrOfPinnedObject()
                header = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(New IntPtr(address.ToInt64() + headerOffset), GetType(ExtraHeader)), ExtraHeader)
                handle.Free()
                TraceLog.WriteToFile(StringResolver.Lookup(-2108084998), streamId, header, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Dim reference As New EntryReference(streamId, header.Size, header.AllocatedSize)
                Dim index As SortedIndex(Of ULong, EntryReference) = _referenceIndex
                Dim referenceKey As CacheKey = index._resolver.Register(reference)
                Dim indexKey As SortedIndex(Of ULong, EntryReference).IndexKey
                indexKey.Offset = position
                indexKey.Version = parentId
                Dim groups As SortedDictionary(Of SortedIndex(Of ULong, EntryReference).IndexKey, List(Of SortedIndex(Of ULong, EntryReference).IndexEntry)) = Nothing
                SyncLock index.SyncRoot
                    If Not index.Groups.TryGetValue(key, groups) Then
                        groups = New SortedDictionary(Of SortedIndex(Of ULong, EntryReference).IndexKey, List(Of SortedIndex(Of ULong, EntryReference).IndexEntry))()
                        index.Groups.Add(key, groups)
                    End If
                    Dim entries As List(Of SortedIndex(Of ULong, EntryReference).IndexEntry) = Nothing
                    If Not groups.TryGetValue(indexKey, entries) Then
                        entries = New List(Of SortedIndex(Of ULong, EntryReference).IndexEntry)()
                        groups.Add(indexKey, entries)
                    End If
                    Dim entry As SortedIndex(Of ULong, EntryReference).IndexEntry
                    entry.Key = recordId
                    entry.Value = referenceKey
                    entries.Add(entry)
                End SyncLock
            End If
        End If
    End Sub

    Friend Overrides Sub ReportStatus(ByVal status As TimeConversion.ScanStatus)
        SetIdle(True)
    End Sub

    Friend Overrides Sub SetIdle(ByVal clearAll As Boolean)
        Dim table As AgTable = GetHost().RawStages(GetDepth())
        Dim fsType As TimeConversion.FileSystemType = TimeConversion.FileSystemType.APFS
        Dim sets As PartitionedHashSet(Of Long) = table.ClaimedPositions(CInt(fsType))
        For slot As Integer = 0 To ThreadSlot.SlotCount - 1
            SyncLock sets._partitions(slot)
                sets._partitions(slot).Clear()
            End SyncLock
        Next
        BlockCache.Clear()
        ChunkCache.Clear()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108084442), ProcessedCount, SkippedCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _blockSizeVotes.RaiseStateChanged(False)
        _offsetVotes.RaiseStateChanged(False)
        BuildClusters()
        ReleaseMemory()
    End Sub

    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        _blockSizeVotes.SaveEntries()
        _offsetVotes.SaveEntries()
        Dim count As Integer = Contexts.Length
        Dim buffer As Byte() = BinaryIo.Buffer
        buffer(0) = CByte(count And 255)
        buffer(1) = CByte((count >> 8) And 255)
        buffer(2) = CByte((count >> 16) And 255)
        buffer(3) = CByte((count >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        For i As Integer = 0 To Contexts.Length - 1
            Dim magic As UInteger = &HABCDEF00UI
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(magic And 255UI)
            buffer(1) = CByte((magic >> 8) And 255UI)
            buffer(2) = CByte((magic >> 16) And 255UI)
            buffer(3) = CByte((magic >> 24) And 255UI)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Dim sequence As Integer = BinaryIo.Sequence
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(sequence And 255)
            buffer(1) = CByte((sequence >> 8) And 255)
            buffer(2) = CByte((sequence >> 16) And 255)
            buffer(3) = CByte((sequence >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
            Contexts(i).WriteHeader()
        Next
    End Sub

    Friend Overrides Sub ReadHeader()
        MyBase.ReadHeader()
        _blockSizeVotes.LoadEntries()
        _offsetVotes.LoadEntries()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
            Dim magic As UInteger = &HABCDEF00UI
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Dim storedMagic As UInteger = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Dim storedSequence As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            If Not (storedMagic = magic) Or Not (storedSequence = BinaryIo.Sequence) Then
                Throw New InvalidOperationException(StringResolver.Lookup(-2108130956))
            End If
            BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
            BuildContext.LoadRecords(Me)
        Next
    End Sub

    Friend Shared Function IsValidHeader(ByVal buff As Byte()) As Boolean
        Try
            If BitConverter.ToUInt32(buff, 32) <> 1112758350UI Then Return False
            If BitConverter.ToUInt32(buff, 24) <> 2147483649UI Then Return False
            If BitConverter.ToUInt32(buff, 28) <> 0 Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub ProcessGroupsInParallel(ByVal datadir As String, ByVal _remmap As Dictionary(Of Long, NodeStats), ByVal filememberstreams As IEnumerable(Of List(Of Long)))
        Dim enumerateAction As New ParallelWorker With {._FileRemMap = _remmap}
        Dim xWatch As New UptimeClock
        System.Threading.Tasks.Parallel.ForEach(filememberstreams, New Action(Of List(Of Long))(AddressOf enumerateAction.EnumerateExtents))
        TraceLog.LogMessage(StringResolver.Lookup(-2108088162), datadir, xWatch.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

End Class
