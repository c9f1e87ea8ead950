' Builds a browsable folder tree for every stored array geometry and then checks whether each
' entry's extents map to blocks that are present. SetIdle clears the root, runs AnalyzeArray once
' per geometry in _geometries, flattens the tree and then runs ValidateChunkCoverage, which marks
' each item as missing or untested. AnalyzeArray merges records, gathers object ids per tree,
' creates tree, orphan and parent nodes, and fills them in parallel through StripeTask. It then
' attaches each node to its parent before reducing and processing the trees. WriteHeader and
' ReadHeader store _geometries as a count followed by a GUID and a serialized geometry per array,
' so both sides must keep that order.
Imports System.Threading
Imports Views

Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    ''' <summary>
    ''' Extents are looked up in the geometry of the mapping's group, but presence is tested against
    ''' the geometry of the entry itself, so the two can belong to different BlockMerger instances
    ''' reached through the tags.
    ''' </summary>
    Private Sub ValidateChunkCoverage(ByVal folder As FolderNode)
        ' Subfolders are checked in parallel before this folder's files, so _bytesProcessed and _bytesTotal must only
        ' be changed through Interlocked.
        Parallel.ForEach(folder.Subdirs, Sub(subfolder) ValidateChunkCoverage(subfolder))

        For fileIndex As Integer = 0 To folder.Files.Count - 1
            Dim entry As DeviceEntry = DirectCast(folder.Files(fileIndex), DeviceEntry)

            For itemIndex As Integer = 0 To entry.GetEntryCount() - 1
                Interlocked.Increment(_bytesTotal)
                Dim entryGeometry As ArrayGeometry = CType(entry.GetTag(), BlockMerger)._geometries(entry.Position)
                Dim mapping As ChunkMapping = DirectCast(entry.GetEntry(itemIndex), ChunkMapping)
                Dim groupGeometry As ArrayGeometry = CType(mapping.Group.GetTag(), BlockMerger)._geometries(DirectCast(mapping.Group, DeviceEntry).Position)

                ' The lookup result is copied into a list because the sparse case and the
                ' trailing-gap step below rewrite or extend it.
                Dim records As New List(Of ExtentRecord)(groupGeometry.Index.Lookup(mapping.Key2, mapping.SubKey))
                If records.Count <> 0 Then
                    Dim layout As ChunkKind
                    Dim hasGaps As Boolean = False
                    Dim overlaps As Boolean = False
                    If records.Count = 0 Then
                        layout = ChunkKind.Contiguous
                    Else
                        ' Layout is chosen by comparing only neighbouring records. For example,
                        ' records [0,4096) and [8192,12288) give End2 4096 < Begin2 8192, so the
                        ' layout is Sparse. A first record that starts above 0 also counts as a
                        ' gap. Any overlap ends the scan at once.
                        If DirectCast(records(0), Span).Begin2 > 0 Then
                            hasGaps = True
                        End If
                        For i As Integer = 0 To records.Count - 2
                            If DirectCast(records(i), Span).End2 > DirectCast(records(i + 1), Span).Begin2 Then
                                overlaps = True
                                Exit For
                            ElseIf DirectCast(records(i), Span).End2 < DirectCast(records(i + 1), Span).Begin2 Then
                                hasGaps = True
                            End If
                        Next
                        If overlaps Then
                            layout = ChunkKind.Overlapping
                        ElseIf hasGaps Then
                            layout = ChunkKind.Sparse
                        Else
                            layout = ChunkKind.Contiguous
                        End If
                    End If
                    Select Case layout
                        Case ChunkKind.Contiguous
                        Case ChunkKind.Overlapping
                            ' Because subfolders run inside Parallel.ForEach, this exception
                            ' reaches the caller wrapped in an AggregateException unless it is
                            ' raised for the top folder's own files.
                            Throw New ArgumentException(StringResolver.Lookup(-2108092878))
                        Case Else
                            ' Inserts a gap record wherever the next record begins past the
                            ' running end. For [0,4096),[8192,12288), a gap of length 4096 is
                            ' inserted at 4096. The capacity of twice the record count allows one
                            ' gap per record.
                            Dim filled As New List(Of ExtentRecord)(records.Count * 2)
                            Dim position As Long = 0
                            For i As Integer = 0 To records.Count - 1
                                If DirectCast(records(i), Span).Begin2 > position Then
                                    filled.Add(DirectCast(DirectCast(records(0), Span).CreateGap(position, DirectCast(records(i), Span).Begin2 - position), ExtentRecord))
                                End If
                                filled.Add(records(i))
                                position = DirectCast(records(i), Span).End2
                            Next
                            Helpers.CopyListContents(filled, records)
                    End Select
                End If

                Dim lastEnd As Long = 0
                If records.Count > 0 Then
                    lastEnd = records(records.Count - 1).End2
                End If

                ' A trailing hole up to mapping.GetSize() is appended as a gap, e.g. lastEnd 8192
                ' and Weight 10000 add a gap of 1808 at 8192. An empty list gets one gap covering
                ' the whole weight.
                If lastEnd < mapping.GetSize() Then
                    Dim gap As New ExtentRecord(0L, BlockFlag.Regular)
                    gap.Begin2 = lastEnd
                    gap.Length = mapping.GetSize() - lastEnd
                    gap.IsGap = True
                    records.Add(gap)
                End If

                ' Only Regular records with a nonzero Offset are probed, in 4096-byte steps from
                ' Offset up to Offset+Mask-1. For example, Offset 65536 and Mask 8192 test
                ' addresses 65536 and 69632. The first unmapped address stops both loops.
                Dim allPresent As Boolean = True
                For recordIndex As Integer = 0 To records.Count - 1
                    Dim record As ExtentRecord = records(recordIndex)
                    If record.Type2 = BlockFlag.Regular AndAlso record.Offset <> 0 Then
                        For address As Long = record.Offset To record.Offset + record.Mask - 1 Step 4096
                            If Not entryGeometry.Table.IsMapped(address) Then
                                allPresent = False
                                Exit For
                            End If
                        Next
                    End If
                    If Not allPresent Then Exit For
                Next

                If Not allPresent Then
                    ' Only item 0 increments _bytesProcessed, so _bytesProcessed counts entries whose first item is
                    ' missing, while _bytesTotal counts every item checked.
                    If itemIndex = 0 Then
                        Interlocked.Increment(_bytesProcessed)
                    End If
                    ' Each item gets its own state, so an entry can hold both missing and untested
                    ' items.
                    entry.GetEntry(itemIndex).SetValidationState(MediaFileChecker.CheckResult.MissingBtrfsChunk)
                Else
                    entry.GetEntry(itemIndex).SetValidationState(MediaFileChecker.CheckResult.NotTested)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns, per tree id, the union of object ids that appear as keys in InodeTables and in
    ''' Index.Map. Trees that appear only in the index get a new set in the second pass.
    ''' </summary>
    Private Function CollectObjectIds(ByVal geometry As ArrayGeometry) As Dictionary(Of Long, PartitionedHashSet(Of Long))
        Dim result As New Dictionary(Of Long, PartitionedHashSet(Of Long))
        For Each treePair In geometry.InodeTables
            Dim ids As New PartitionedHashSet(Of Long)
            result.Add(treePair.Key, ids)
            For Each itemPair In treePair.Value
                ' The partition is chosen by the id's hash masked with ThreadSlot.SlotMask, so
                ' both passes put the same id in the same partition.
                ids._partitions(CInt(itemPair.Key.GetHashCode() And ThreadSlot.SlotMask)).Add(itemPair.Key)
            Next
        Next

        For Each treePair In geometry.Index.Map
            Dim treeId As Long = treePair.Key
            Dim ids As PartitionedHashSet(Of Long) = Nothing
            If Not result.TryGetValue(treeId, ids) Then
                ids = New PartitionedHashSet(Of Long)
                result.Add(treeId, ids)
            End If
            For Each itemPair In treePair.Value
                ids._partitions(CInt(itemPair.Key.GetHashCode() And ThreadSlot.SlotMask)).Add(itemPair.Key)
            Next
        Next
        Return result
    End Function

    Private Sub AnalyzeArray(ByVal arrayIndex As Integer, ByVal arrayCount As Integer, ByVal arrayId As Guid, ByVal geometry As ArrayGeometry)
        Dim context As New VerifyContext(Nothing) With {.Owner = Me, .Target = arrayId, .Source = geometry}

        ' When all four tables are empty, no array node is added. Array nodes therefore take
        ' consecutive numbers from the root's Subdirs.Count.
        If context.Source.DirTables.Count = 0 AndAlso
                context.Source.Index.Count = 0 AndAlso
                context.Source.InodeTables.Count = 0 AndAlso
                context.Source.Blocks.Count = 0 Then
            Return
        End If

        SelectCutoff(context.Source)
        Dim arrayNode As New ReadCursor(Me, 0)
        ' The count is read before the node is added, so the first array node is formatted with 0.
        arrayNode.SetName(String.Format(StringResolver.Lookup(-2108094785), GetRoot().Subdirs.Count))
        GetRoot().Subdirs.Add(arrayNode)
        arrayNode.SetParent(GetRoot())
        Dim blocks As New List(Of Block)
        MergeRecords(arrayIndex, arrayCount, context.Source, blocks)
        RepairParityChunks(context.Source, blocks)

        ' Ids are gathered only after MergeRecords and RepairParityChunks have run on the
        ' geometry.
        Dim objectIds = CollectObjectIds(context.Source)

        Dim nodes As New Dictionary(Of Long, Dictionary(Of Long, ReadCursor))
        context.Results = New Dictionary(Of Long, ReadCursor)
        context.Mirrors = New Dictionary(Of Long, ReadCursor)

        ' Each directory tree gets one tree node under the array node, with an orphan node inside
        ' it. Parent nodes are collected separately in nodes and are linked to their parents
        ' later.
        For Each treePair In context.Source.DirTables
            Dim treeId As Long = treePair.Key
            If nodes.ContainsKey(treeId) = False Then
                nodes.Add(treeId, New Dictionary(Of Long, ReadCursor))

                Dim treeNode As New ReadCursor(Me, treeId)
                treeNode.SetName(String.Format(StringResolver.Lookup(-2108090999), treeId))

                Dim orphanNode As New ReadCursor(Me, treeId)
                orphanNode.SetName(StringResolver.Lookup(-2108082290))

                context.Results.Add(treeId, treeNode)
                context.Mirrors.Add(treeId, orphanNode)
                context.Results(treeId).Subdirs.Add(orphanNode)
                orphanNode.SetParent(treeNode)
                arrayNode.Subdirs.Add(treeNode)
                treeNode.SetParent(arrayNode)
            End If

            Dim treeNodes As Dictionary(Of Long, ReadCursor) = nodes(treeId)
            Dim lastParent As Long = 0

            For Each itemPair In treePair.Value
                Dim item As DirEntry = itemPair.Value
                ' Items whose key or ParentId is 256 are skipped. So is an item whose ParentId
                ' equals the previous item's, which saves lookups for runs of siblings. The
                ' ContainsKey test still catches parents that repeat out of sequence.
                If itemPair.Key = 256 OrElse item.ParentId = 256 OrElse lastParent = item.ParentId Then
                    Continue For
                End If

                lastParent = item.ParentId
                If treeNodes.ContainsKey(item.ParentId) = False Then
                    Dim parentNode As New ReadCursor(Me, treeId)
                    treeNodes.Add(item.ParentId, parentNode)

                    Dim parentEntry As DirEntry = Nothing
                    If context.Source.DirTables.TryGetValue(treeId, Nothing) AndAlso
                            context.Source.DirTables(treeId).TryGetValue(item.ParentId, parentEntry) Then
                        parentNode.SetName(parentEntry.Name)
                    Else
                        parentNode.SetName(String.Format(StringResolver.Lookup(-2108090999), item.ParentId))
                    End If
                End If
            Next
        Next

        ' Trees that have object ids but no directory table get the same tree and orphan pair, so
        ' nodes holds every key of objectIds, as the assert below requires.
        For Each treeId In objectIds.Keys
            If nodes.ContainsKey(treeId) = False Then
                nodes.Add(treeId, New Dictionary(Of Long, ReadCursor))
                Dim treeNode As New ReadCursor(Me, treeId)
                treeNode.SetName(String.Format(StringResolver.Lookup(-2108090999), treeId))

                Dim orphanNode As New ReadCursor(Me, treeId)
                orphanNode.SetName(StringResolver.Lookup(-2108082290))

                context.Results.Add(treeId, treeNode)
                context.Mirrors.Add(treeId, orphanNode)
                context.Results(treeId).Subdirs.Add(orphanNode)
                orphanNode.SetParent(treeNode)
                arrayNode.Subdirs.Add(treeNode)
                treeNode.SetParent(arrayNode)
            End If
        Next

        ' The context receives 128 lock handles, indexed 0 to 127.
        context.Options = New SizeFormatter.LockHandle(127) {}
        For lockIndex As Integer = 0 To 127
            context.Options(lockIndex) = New SizeFormatter.LockHandle
        Next

        ' Stats is set to the total number of ids across all trees, and Progress starts at 0.
        context.Progress = 0
        context.Stats = 0
        For Each pair In objectIds
            context.Stats += pair.Value.Count()
        Next

        Dim task As StripeTask = Nothing
        For Each pair In objectIds
            ' Each task is built from the previous one. Trees are handled one after another, while
            ' each tree's ids run in parallel through AddObject. A missing name or inode table is
            ' replaced by an empty one, so AddObject always gets a table.
            task = New StripeTask(task)
            task.Context = context
            task.TreeId = pair.Key
            Trace.Assert(nodes.ContainsKey(task.TreeId), StringResolver.Lookup(-2108094834))
            task.Nodes = nodes(task.TreeId)

            task.Names = Nothing
            If task.Context.Source.DirTables.TryGetValue(task.TreeId, task.Names) = False Then
                task.Names = New SplitDictionary(Of Long, DirEntry)
            End If

            task.Inodes = Nothing
            If task.Context.Source.InodeTables.TryGetValue(task.TreeId, task.Inodes) = False Then
                task.Inodes = New SplitDictionary(Of Long, ExtentRange)
            End If

            Parallel.ForEach(pair.Value, AddressOf task.AddObject)
        Next

        RecordMetric(StringResolver.Lookup(-2108090962), StringResolver.Lookup(-2108094831), -1)
        Dim processed As Integer = 0
        Dim total As Integer = 0

        For Each treePair In nodes
            total += treePair.Value.Count
        Next

        For Each treePair In nodes
            Dim treeId As Long = treePair.Key

            For Each nodePair In treePair.Value
                ' Progress is reported when processed is 0, 65536, 131072 and so on. With 200000
                ' nodes it reports 0, about 0.33 and about 0.66. An empty nodes map never enters
                ' this loop, so total is never 0 here.
                If (processed And &HFFFF) = 0 Then
                    RecordMetric(StringResolver.Lookup(-2108090962), StringResolver.Lookup(-2108094831), processed / total)
                End If
                processed += 1

                Dim parentNode As ReadCursor = Nothing
                Dim nodeId As Long = nodePair.Key

                Dim entry As DirEntry = Nothing
                ' A ParentId of 256 attaches the node to the tree node. A known parent other than
                ' the node itself is used next. Anything else falls back to the orphan node, so
                ' every node gets a parent and none becomes its own child.
                If context.Source.DirTables.TryGetValue(treeId, Nothing) AndAlso
                        context.Source.DirTables(treeId).TryGetValue(nodeId, entry) Then
                    If entry.ParentId = 256 Then
                        parentNode = context.Results(treeId)
                    ElseIf entry.ParentId <> nodeId AndAlso
                        nodes(treeId).ContainsKey(entry.ParentId) Then
                        parentNode = nodes(treeId)(entry.ParentId)
                    End If
                End If

                If parentNode Is Nothing Then
                    parentNode = context.Mirrors(treeId)
                End If

                parentNode.Subdirs.Add(nodePair.Value)
                nodePair.Value.SetParent(parentNode)
            Next
        Next

        RecordMetric(StringResolver.Lookup(-2108090962), StringResolver.Lookup(-2108065418), -1)

        ' Reduction runs only after all parent links exist: first per node, then per tree through
        ' ReducePair. Processing starts only after reduction has finished.
        For Each treePair In nodes
            Parallel.ForEach(treePair.Value, Sub(item) ReduceDuplicateNodes(item.Value))
        Next

        Parallel.ForEach(context.Results, AddressOf context.ReducePair)

        RecordMetric(StringResolver.Lookup(-2108090962), StringResolver.Lookup(-2108065462), -1)
        Parallel.ForEach(context.Results, Sub(pair) ProcessTreeInParallel(pair.Value))
    End Sub

    Friend Overrides Sub SetIdle(ByVal value As Boolean)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108065503), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.LogMessage(StringResolver.Lookup(-2108065535), _geometries.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' The root is cleared, so every call rebuilds all arrays from _geometries.
        GetRoot().Files.Clear()
        GetRoot().Subdirs.Clear()
        Dim arrayIndex As Integer = 0
        For Each pair In _geometries
            TraceLog.LogMessage(StringResolver.Lookup(-2108065306), pair.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The index is incremented before the call, so arrays are numbered from 1 to
            ' _geometries.Count.
            arrayIndex += 1
            AnalyzeArray(arrayIndex, _geometries.Count, pair.Key, pair.Value)
        Next

        FlattenTree()
        ' Both counters are reset here because ValidateChunkCoverage only ever increments them.
        _bytesProcessed = 0
        _bytesTotal = 0
        ValidateChunkCoverage(GetRoot())

        ' When diagnostics are off, the counts are always logged. The results panel opens only at
        ' 1000 or more entries with a missing first item.
        If _diagnostics = False Then
            If _bytesProcessed < 1000 Then
                TraceLog.LogMessage(StringResolver.Lookup(-2108065285), _bytesProcessed, _bytesTotal, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                TraceLog.LogMessage(StringResolver.Lookup(-2108065393), _bytesProcessed, _bytesTotal, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ShowResultsPanel()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the array count as four bytes, lowest first. For example, 258 is written as 02 01 00
    ''' 00. Each geometry follows as its 16-byte GUID and then its serialized data.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        Dim count As Integer = _geometries.Count
        Dim buffer As Byte() = BinaryIo.Buffer
        buffer(0) = CByte(count And 255)
        buffer(1) = CByte((count >> 8) And 255)
        buffer(2) = CByte((count >> 16) And 255)
        buffer(3) = CByte((count >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        For Each pair In _geometries
            Dim arrayId As Guid = pair.Key
            BinaryIo.Output.Write(arrayId.ToByteArray(), 0, 16)
            pair.Value.Serialize()
        Next
    End Sub

    Friend Overrides Sub ReadHeader()
        MyBase.ReadHeader()

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        ' BitConverter.ToInt32 uses the machine's byte order, which matches the low-byte-first
        ' count written by WriteHeader on little-endian machines.
        For arrayIndex As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
            BinaryIo.ReadExact(BinaryIo.GuidBuffer, 0, 16)
            Dim arrayId As New Guid(BinaryIo.GuidBuffer)
            Dim geometry As New ArrayGeometry(arrayId, Me)
            geometry.Load()

            ' TryAdd leaves an existing entry in place, so a GUID that repeats keeps its first
            ' geometry.
            _geometries.TryAdd(arrayId, geometry)
        Next
    End Sub

    Private Sub VerifyBufferAt(ByVal index As Integer)
        ' Reads the buffer at index from the host's queue 9, slot 0, and stores its checksum
        ' result in _levelFlags at the same index.
        Dim buffer As TimeConversion.ScanBuffer = GetHost()._nextQueues(9)(0)(index)
        _levelFlags(index) = VerifyBlockChecksum(buffer.Data)
    End Sub
End Class
