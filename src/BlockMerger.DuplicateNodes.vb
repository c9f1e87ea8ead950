' Merges device entries that share a name hash within a folder, drops duplicate chunk mappings
' inside each entry, picks an alignment threshold from extent statistics, and walks a folder tree
' in parallel to record the on-disk offsets each device's data occupies. ReduceDuplicateNodes
' moves mappings from one entry into its same-hashed neighbour and sets their Group to that
' neighbour. It then runs MergeEquivalentNodes on every remaining file. MergeEquivalentNodes,
' SelectCutoff and ProcessTreeInParallel reach extent lists through the owning BlockMerger's
' _geometries, indexed by an entry's Position, and then through Index.Map keyed by Key2 and
' SubKey. ProcessTreeInParallel adds offsets to the per-device ClaimedPositions sets, taking a
' lock on one partition for each add.
Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    ''' <summary>
    ''' Works in two passes over folder.Files. The first drops zero-sized placeholders. The second
    ''' folds each file into the next one with the same name hash. Files are matched by the hash
    ''' code of GetName only, so two names with equal hash codes are treated as the same file.
    ''' </summary>
    Private Sub ReduceDuplicateNodes(folder As Views.FolderNode)
        Dim lcn2 As DeviceEntry
        Dim removeindices As List(Of Integer)
        Dim l1sparse As Long
        Dim count As Integer = folder.Files.Count

        ' With fewer than two files there is nothing to pair, so the method returns before
        ' allocating anything.
        If count >= 2 Then

        Else
            Return
        End If

        removeindices = New List(Of Integer)
        Dim lcn1 As DeviceEntry
        Dim lcn0 As ChunkMapping
        Dim ns As Long
        Dim key As CacheKey
        Dim mapping As ChunkMapping
        ' Holds the name hashes of files whose first entry has a nonzero size. The next loop uses
        ' it to find zero-sized files that have a sized counterpart.
        Dim compressedsize As New HashSet(Of Integer)

        For i = 0 To folder.Files.Count - 1
            If folder.Files(i).GetEntry(0).GetSize() > 0 Then
                compressedsize.Add(folder.Files(i).GetName().GetHashCode())
            End If
        Next

        For i = 0 To folder.Files.Count - 1
            ' A file is queued for removal only when its first entry is empty and another file
            ' with the same name hash has a sized first entry. For example, with "a" at size 0 and
            ' "a" at size 4096, the first is queued; a lone "b" at size 0 is kept.
            If folder.Files(i).GetEntry(0).GetSize() = 0 AndAlso compressedsize.Contains(folder.Files(i).GetName().GetHashCode()) Then
                removeindices.Add(i)
            End If
        Next

        If removeindices.Count > 0 Then
            removeindices.Sort(ComparerCache.IntComparer)

            For i = 0 To removeindices.Count - 1
                Dim fragment As DeviceEntry = DirectCast(folder.Files(removeindices(i)), DeviceEntry)
                folder.Files.RemoveAt(removeindices(i))
            Next

            removeindices.Clear()
        End If

        ' The count is read again because the removals above may have shrunk the list, and the
        ' pairing below needs at least two files.
        count = folder.Files.Count
        If count < 2 Then
            Return
        End If

        ' sparsetailindices holds each file's name hash, and lcns holds its original index. The
        ' two arrays are sorted together just below.
        Dim sparsetailindices = New Integer(count - 1) {}
        Dim lcns = New Integer(count - 1) {}

        For i = 0 To count - 1
            sparsetailindices(i) = folder.Files(i).GetName().GetHashCode()
            lcns(i) = i
        Next
        ' Sorting the Ids with the index array as items puts equal Ids next to each other. lcns
        ' still points each sorted slot back to its position in folder.Files.
        Array.Sort(sparsetailindices, lcns)

        ' Compares each sorted slot with the next one. When three files share a hash, the first is
        ' merged into the second, and then the second, now holding both sets of mappings, is
        ' merged into the third. So everything ends up in the last file of the run.
        For i = 0 To count - 2

            If sparsetailindices(i) = sparsetailindices(i + 1) Then

                lcn1 = DirectCast(folder.Files(lcns(i + 0)), DeviceEntry)
                lcn2 = DirectCast(folder.Files(lcns(i + 1)), DeviceEntry)

                ' ns is the combined entry count of the two files, and l1sparse counts the
                ' zero-size entries across both. Together they tell whether the pair is all sized,
                ' all sparse, or mixed.
                ns = lcn1.GetEntryCount() + lcn2.GetEntryCount()

                l1sparse = 0

                For k = 0 To lcn1.GetEntryCount() - 1
                    If DirectCast(lcn1.GetEntry(k), ChunkMapping).GetSize() = 0 Then
                        l1sparse += 1
                    End If
                    lcn1.GetKey(k)
                Next

                For k = 0 To lcn2.GetEntryCount() - 1
                    If DirectCast(lcn2.GetEntry(k), ChunkMapping).GetSize() = 0 Then
                        l1sparse += 1
                    End If
                    lcn2.GetKey(k)
                Next

                For k = 0 To lcn1.GetEntryCount() - 1
                    mapping = DirectCast(lcn1.GetEntry(k), ChunkMapping)
                    ' A mapping moves into lcn2 when the pair has no zero-size entries, when every
                    ' entry is zero-size, or when the mapping itself has a size. With ns = 3 and
                    ' l1sparse = 1 (a mixed pair), only sized mappings from lcn1 move.
                    If l1sparse <= 0 OrElse l1sparse >= ns OrElse mapping.GetSize() <> 0 Then
                        key = lcn1.GetKey(k)
                        ' The key is decremented as a 128-bit number until lcn2 has no entry under
                        ' it. Low counts down first. When Low is 0, the step borrows from High, so
                        ' High=1, Low=0 becomes High=0, Low=ULong.MaxValue. Zero wraps to all ones
                        ' in both halves.
                        Do While lcn2.Contains2(key)
                            With key
                                If .Low > 0 Then
                                    .Low -= 1
                                ElseIf .High = 0 Then
                                    .High = ULong.MaxValue
                                    .Low = ULong.MaxValue
                                Else
                                    .High -= 1
                                    .Low = ULong.MaxValue
                                End If
                            End With
                        Loop
                        lcn2.Add2(key, mapping)
                        ' Group must point at the entry that now holds the mapping, because
                        ' MergeEquivalentNodes finds the geometry through Group's tag and
                        ' Position.
                        mapping.Group = lcn2
                    End If
                Next

                ' In the mixed case, the zero-size mappings already in lcn2 are dropped. n
                ' advances only when nothing was removed, because RemoveEntry shifts the next
                ' entry into slot n.
                If l1sparse > 0 AndAlso l1sparse < ns Then
                    Dim n As Integer = 0
                    Do While n < lcn2.GetEntryCount()
                        If lcn2.GetEntry(n).GetSize() = 0 Then
                            lcn2.RemoveEntry(n)
                        Else
                            n += 1
                        End If
                    Loop
                End If

                For k = 0 To lcn2.GetEntryCount() - 1
                    lcn0 = DirectCast(lcn2.GetEntry(k), ChunkMapping)
                    lcn2.GetKey(k)
                Next
                ' Only lcn1's original index is queued for removal. lcn2 stays in the folder
                ' holding the merged mappings.
                removeindices.Add(lcns(i))

            End If
        Next
        If removeindices.Count = 0 Then
            Return
        End If

        removeindices.Sort(ComparerCache.IntComparer)

        For i = 0 To removeindices.Count - 1
            folder.Files.RemoveAt(removeindices(i))
        Next

        ' Each remaining file is deduplicated on its own task. Each call removes entries only from
        ' the DeviceEntry it was given.
        Parallel.For(0, folder.Files.Count, Sub(idx) MergeEquivalentNodes(DirectCast(folder.Files(idx), DeviceEntry)))

    End Sub


    ''' <summary>
    ''' Removes every mapping in lcn whose extent layout equals that of an earlier mapping. The
    ''' first of each equal group is kept. Two mappings are equal when their sizes match and their
    ''' gap-filled extent lists match element by element.
    ''' </summary>
    Private Sub MergeEquivalentNodes(lcn As DeviceEntry)
        If lcn.GetEntryCount() >= 2 Then
            Dim k As Integer = 0
            ' j is advanced only when nothing was removed, so the entry that slides into slot j
            ' after a removal is still compared against l0.
            Do While k < lcn.GetEntryCount() - 1
                Dim l0 As ChunkMapping = DirectCast(lcn.GetEntry(k), ChunkMapping)
                Dim j As Integer = k + 1

                Do While j < lcn.GetEntryCount()
                    Dim l1 As ChunkMapping = DirectCast(lcn.GetEntry(j), ChunkMapping)

                    Dim equals As Boolean = False
                    Dim c1 As List(Of ExtentRecord) = Nothing
                    Dim c2 As List(Of ExtentRecord) = Nothing

                    ' Different sizes settle the comparison at once, without building either
                    ' extent list.
                    If l0.GetSize() <> l1.GetSize() Then
                        equals = False
                    Else
                        Dim geometry As ArrayGeometry
                        Dim subMap As SplitDictionary(Of Long, List(Of ExtentRecord)) = Nothing
                        Dim found As List(Of ExtentRecord) = Nothing
                        Dim source As List(Of ExtentRecord)
                        Dim runs As List(Of ExtentRecord)
                        Dim filled As List(Of ExtentRecord)
                        Dim lastEnd As Long
                        Dim pos As Long
                        Dim hasGaps As Boolean
                        Dim overlaps As Boolean
                        Dim kind As ChunkKind
                        Dim gap As ExtentRecord

                        ' The geometry comes from the BlockMerger stored as the group's tag, at
                        ' the group's Position. This depends on Group having been set for every
                        ' mapping, including the ones ReduceDuplicateNodes moved.
                        geometry = DirectCast(l0.Group.GetTag(), BlockMerger)._geometries(DirectCast(l0.Group, DeviceEntry).Position)
                        ' When either Key2 or SubKey is missing from the index, the mapping is
                        ' treated as having no extents. Its list then becomes a single gap
                        ' covering its whole size.
                        If Not geometry.Index.Map.TryGetValue(l0.Key2, subMap) Then
                            source = ChunkIndex.NoItems
                        Else
                            found = Nothing
                            If subMap.TryGetValue(l0.SubKey, found) Then
                                source = found
                            Else
                                source = ChunkIndex.NoItems
                            End If
                        End If
                        ' The list is copied so that gap filling below builds its result apart
                        ' from the list stored in the index.
                        runs = New List(Of ExtentRecord)(source)
                        lastEnd = 0
                        If runs.Count <> 0 Then
                            hasGaps = False
                            overlaps = False
                            ' Runs are classified in order. An end past the next begin means they
                            ' overlap; a start past 0 or a gap between neighbours means sparse;
                            ' otherwise they are contiguous. The loop stops at the first overlap,
                            ' since that outcome throws no matter what else is found.
                            If runs(0).Begin2 > 0 Then
                                hasGaps = True
                            End If
                            For v = 0 To runs.Count - 2
                                If runs(v).End2 > runs(v + 1).Begin2 Then
                                    overlaps = True
                                    Exit For
                                End If
                                If runs(v).End2 < runs(v + 1).Begin2 Then
                                    hasGaps = True
                                End If
                            Next
                            If overlaps Then
                                kind = ChunkKind.Overlapping
                            ElseIf hasGaps Then
                                kind = ChunkKind.Sparse
                            Else
                                kind = ChunkKind.Contiguous
                            End If
                            Select Case kind
                                Case ChunkKind.Contiguous
                                Case ChunkKind.Overlapping
                                    ' Overlapping runs cannot be compared as a layout, so the
                                    ' whole merge fails with an ArgumentException.
                                    Throw New ArgumentException(StringResolver.Lookup(-2108092878))
                                Case Else
                                    ' Rebuilds the list with gap records in the holes. For runs
                                    ' [0,100) and [150,200), the result is [0,100), gap [100,150),
                                    ' [150,200). The capacity of twice the run count covers one
                                    ' gap before each run.
                                    filled = New List(Of ExtentRecord)(runs.Count * 2)
                                    pos = 0
                                    For n = 0 To runs.Count - 1
                                        If runs(n).Begin2 > pos Then
                                            ' The gap record is created through runs(0), whatever
                                            ' the index of the run it precedes.
                                            filled.Add(DirectCast(runs(0).CreateGap(pos, runs(n).Begin2 - pos), ExtentRecord))
                                        End If
                                        filled.Add(runs(n))
                                        pos = runs(n).End2
                                    Next
                                    Helpers.CopyListContents(filled, runs)
                            End Select
                        End If
                        If runs.Count > 0 Then
                            lastEnd = runs(runs.Count - 1).End2
                        End If
                        ' Pads the list to the mapping's size. With size 300 and a last run ending
                        ' at 200, a gap of length 100 starting at 200 is appended. Two mappings
                        ' that differ only in trailing unmapped space therefore compare equal.
                        If lastEnd < l0.GetSize() Then
                            gap = New ExtentRecord(0L, BlockFlag.Regular)
                            gap.Begin2 = lastEnd
                            gap.Length = l0.GetSize() - lastEnd
                            gap.IsGap = True
                            runs.Add(gap)
                        End If
                        c1 = runs

                        ' Builds l1's list with exactly the same steps used for l0, so both lists
                        ' have the same shape before they are compared.
                        geometry = DirectCast(l1.Group.GetTag(), BlockMerger)._geometries(DirectCast(l1.Group, DeviceEntry).Position)
                        subMap = Nothing
                        If Not geometry.Index.Map.TryGetValue(l1.Key2, subMap) Then
                            source = ChunkIndex.NoItems
                        Else
                            found = Nothing
                            If subMap.TryGetValue(l1.SubKey, found) Then
                                source = found
                            Else
                                source = ChunkIndex.NoItems
                            End If
                        End If
                        runs = New List(Of ExtentRecord)(source)
                        lastEnd = 0
                        If runs.Count <> 0 Then
                            hasGaps = False
                            overlaps = False
                            If runs(0).Begin2 > 0 Then
                                hasGaps = True
                            End If
                            For v = 0 To runs.Count - 2
                                If runs(v).End2 > runs(v + 1).Begin2 Then
                                    overlaps = True
                                    Exit For
                                End If
                                If runs(v).End2 < runs(v + 1).Begin2 Then
                                    hasGaps = True
                                End If
                            Next
                            If overlaps Then
                                kind = ChunkKind.Overlapping
                            ElseIf hasGaps Then
                                kind = ChunkKind.Sparse
                            Else
                                kind = ChunkKind.Contiguous
                            End If
                            Select Case kind
                                Case ChunkKind.Contiguous
                                Case ChunkKind.Overlapping
                                    Throw New ArgumentException(StringResolver.Lookup(-2108092878))
                                Case Else
                                    filled = New List(Of ExtentRecord)(runs.Count * 2)
                                    pos = 0
                                    For n = 0 To runs.Count - 1
                                        If runs(n).Begin2 > pos Then
                                            filled.Add(DirectCast(runs(0).CreateGap(pos, runs(n).Begin2 - pos), ExtentRecord))
                                        End If
                                        filled.Add(runs(n))
                                        pos = runs(n).End2
                                    Next
                                    Helpers.CopyListContents(filled, runs)
                            End Select
                        End If
                        If runs.Count > 0 Then
                            lastEnd = runs(runs.Count - 1).End2
                        End If
                        If lastEnd < l1.GetSize() Then
                            gap = New ExtentRecord(0L, BlockFlag.Regular)
                            gap.Begin2 = lastEnd
                            gap.Length = l1.GetSize() - lastEnd
                            gap.IsGap = True
                            runs.Add(gap)
                        End If
                        c2 = runs

                        ' Lists of different lengths cannot match. Otherwise each pair of records
                        ' is checked with ExtentRecord.Equals, stopping at the first difference.
                        If c1.Count <> c2.Count Then
                            equals = False
                        Else
                            equals = True
                            For q = 0 To c1.Count - 1
                                If Not c1(q).Equals(c2(q)) Then
                                    equals = False
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' The later duplicate j is removed, and the earlier entry k is kept.
                    If equals Then
                        lcn.RemoveEntry(j)
                    Else
                        j += 1
                    End If
                Loop

                k += 1
            Loop
        End If

    End Sub


    ''' <summary>
    ''' Sets lcn.Threshold to the largest sector size that at least 80% of the sampled regular
    ''' extents align to, judged over consecutive sizes starting from the second one in SectorSizes.
    ''' If no regular extents are found, or no size falls below 80%, Threshold is left unchanged.
    ''' </summary>
    Private Sub SelectCutoff(lcn As ArrayGeometry)
        Dim incrementCounters = New Long(SectorSizes.Length - 1) {}

        For i = 0 To SectorSizes.Length - 1
            ' When SectorSizes(i) is a power of two, step minus one is a mask, and a zero
            ' AND means the value is a multiple of the step. For a step of 8 the mask is 7, so 24
            ' passes and 20 fails.
            incrementCounters(i) = SectorSizes(i) - 1
        Next

        Dim counters = New Long(SectorSizes.Length - 1) {}
        Dim totalPatterns As Long = 0

        ' Sampling is bounded per top-level key. Once a key's count passes 100000, both inner
        ' loops stop and the next key starts, so at most 100001 regular records are counted per
        ' key.
        For Each kv In lcn.Index.Map

            Dim count As Long = 0

            For Each kv2 In kv.Value
                For Each temp In kv2.Value

                    If temp.Type2 = BlockFlag.Regular Then
                        For i = 0 To SectorSizes.Length - 1
                            ' A record counts toward sector size i when its Mask has none of the
                            ' mask bits set, that is, when it is a multiple of that size.
                            If (temp.Mask And incrementCounters(i)) = 0 Then
                                counters(i) += 1
                            End If
                        Next

                        totalPatterns += 1
                        count += 1
                        If count > 100000 Then
                            Exit For
                        End If
                    End If
                Next

                If count > 100000 Then
                    Exit For
                End If
            Next

            TraceLog.WriteToFile(StringResolver.Lookup(-2108094529), kv.Key, count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next
        ' With no regular records the ratios below would divide by zero, so the method logs and
        ' stops.
        If totalPatterns = 0 Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108094869), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End If
        Dim StartChk = -1
        ' The scan starts at index 1, and the first size whose aligned share drops below 0.8
        ' selects the size just before it. With ratios 0.95, 0.9 and 0.6 at indices 1, 2 and 3,
        ' StartChk is 2.
        For i = 1 To SectorSizes.Length - 1
            TraceLog.LogMessage(StringResolver.Lookup(-2108094933), SectorSizes(i), counters(i) / totalPatterns, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            If counters(i) / totalPatterns < 0.8 AndAlso StartChk < 0 Then
                StartChk = i - 1
            End If

        Next

        TraceLog.LogMessage(StringResolver.Lookup(-2108094945), totalPatterns, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' When every tested size keeps at least 80% alignment, no cutoff is chosen and Threshold
        ' keeps its current value.
        If StartChk < 0 Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108094723), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Exit Sub
        End If

        lcn.Threshold = SectorSizes(StartChk)

    End Sub

    ''' <summary>
    ''' Processes the subtree bottom-up. All child folders are handled in parallel and
    ''' Parallel.ForEach returns only when they finish, then this node's files are handled. For each
    ''' mapping whose first extent starts at 0, the physical offsets it resolves to are added to the
    ''' owning device's ClaimedPositions set for BTRFS.
    ''' </summary>
    Private Sub ProcessTreeInParallel(node As ReadCursor)

        Parallel.ForEach(Of Views.FolderNode)(node.Subdirs, Sub(child) ProcessTreeInParallel(DirectCast(child, ReadCursor)))

        If node.Files.Count > 0 Then
            ' These scratch lists are local to this call, so the parallel recursive calls never
            ' share them.
            Dim devices As New List(Of Integer)
            Dim offsets As New List(Of Long)

            For lcni = 0 To node.Files.Count - 1
                Dim entry As DeviceEntry = DirectCast(node.Files(lcni), DeviceEntry)
                Dim chunks As SplitDictionary(Of Long, List(Of ExtentRecord)) = Nothing
                Dim geometry As ArrayGeometry = DirectCast(entry.GetTag(), BlockMerger)._geometries(entry.Position)

                For i = 0 To entry.GetEntryCount() - 1
                    Dim mapping As ChunkMapping = DirectCast(entry.GetEntry(i), ChunkMapping)

                    If geometry.Index.Map.TryGetValue(mapping.Key2, chunks) Then
                        Dim attached As List(Of ExtentRecord) = Nothing
                        If chunks.TryGetValue(mapping.SubKey, attached) AndAlso attached.Count <> 0 Then

                            Dim record As ExtentRecord = attached(0)
                            ' Only mappings whose first extent starts at offset 0 are examined,
                            ' and only that first record is resolved.
                            If record.Begin2 = 0 Then

                                If record.Type2 = BlockFlag.Inline AndAlso record.Origin >= 0 Then
                                    Dim device As Integer = record.Origin
                                    Dim offset As Long = record.Offset

                                    ' An index at or beyond Devices.Length refers to a combined
                                    ' partition in the table's members. It is translated to the
                                    ' position of the partition's first member in Devices, with
                                    ' the partition's offset added. An IndexOf result of -1 skips
                                    ' the claim.
                                    If device >= Me.Devices.Length Then
                                        Dim combined As CombinedPartition = DirectCast(geometry.Table.Members(device), CombinedPartition)
                                        device = Array.IndexOf(Me.Devices, combined.Members(0))
                                        offset += combined.Offset
                                    End If

                                    ' Inline data is claimed only at 512-byte alignment: offset
                                    ' And 511 is zero for 1024 but not for 1030.
                                    If device >= 0 AndAlso (offset And 511L) = 0 Then
                                        Dim table As AgTable = GetHost().RawStages(device)
                                        Dim hashSet As PartitionedHashSet(Of Long) = table.ClaimedPositions(CInt(TimeConversion.FileSystemType.BTRFS))
                                        ' The offset's hash chooses one partition of the set, and
                                        ' only that partition is locked. Threads adding offsets
                                        ' that land in different partitions do not block each
                                        ' other.
                                        Dim slot As Integer = CInt(offset.GetHashCode() And ThreadSlot.SlotMask)
                                        Dim lockObj As Object = hashSet._partitions(slot)
                                        SyncLock lockObj
                                            hashSet._partitions(slot).Add(offset)
                                        End SyncLock
                                    End If

                                ElseIf record.Type2 = BlockFlag.Regular Then
                                    ' The lists are cleared for each regular record, so claims
                                    ' from the previous mapping are not repeated.
                                    devices.Clear()
                                    offsets.Clear()
                                    ' An OverflowException anywhere in this block abandons the
                                    ' remaining claims for this mapping only. The loop carries on
                                    ' with the next mapping.
                                    Try
                                        Dim table As MergeResult = geometry.Table
                                        ' The logical address is the record's Offset plus
                                        ' Physical. It must fall within the table's size before
                                        ' the chunk lookup is tried.
                                        Dim logical As Long = record.Offset + record.Physical

                                        If logical >= 0 AndAlso logical < table.GetSize() Then
                                            Dim block As Block

                                            If table.Chunks.Length = 0 Then
                                                block = Nothing
                                            Else
                                                Dim found As Integer
                                                ' Bits 10 to 15 of the address choose one of 64
                                                ' locks and probe records. The probe is changed
                                                ' before the search, so it must be guarded against
                                                ' other threads using the same slot.
                                                Dim lockIndex As Integer = CInt((logical >> 10) And 63L)
                                                Dim lockObj As Object = table.Locks(lockIndex)
                                                SyncLock lockObj
                                                    table.Probes(lockIndex).Begin2 = logical
                                                    found = Array.BinarySearch(table.Chunks, table.Probes(lockIndex))
                                                End SyncLock
                                                ' A miss from BinarySearch is the complement of the
                                                ' insertion point, and minus one gives the chunk
                                                ' with the greatest begin below the address. For
                                                ' begins 0, 1000 and 5000 with address 3000, the
                                                ' result is -3, then 2, then 1, so the chunk at 1000
                                                ' is used.
                                                If found < 0 Then
                                                    found = (Not found) - 1
                                                End If
                                                block = table.Chunks(found)
                                            End If

                                            Trace.Assert(block IsNot Nothing, StringResolver.Lookup(-2108088597))
                                            If block.Stripes IsNot Nothing AndAlso block.Stripes.Length <> 0 Then
                                                ' Resolve fills devices and offsets with one entry
                                                ' per physical copy of the address. A block without
                                                ' stripes leaves both lists empty, and nothing is
                                                ' claimed.
                                                block.Resolve(logical, Nothing, devices, offsets)
                                            End If
                                        End If

                                        ' Every resolved copy is claimed. Unlike the inline case,
                                        ' no 512-byte alignment check is applied here.
                                        For j = 0 To devices.Count - 1
                                            Dim device As Integer = devices(j)
                                            Dim offset As Long = offsets(j)

                                            If device >= Me.Devices.Length Then
                                                Dim combined As CombinedPartition = DirectCast(geometry.Table.Members(device), CombinedPartition)
                                                device = Array.IndexOf(Me.Devices, combined.Members(0))
                                                offset += combined.Offset
                                            End If

                                            If device >= 0 Then
                                                Dim agTable As AgTable = GetHost().RawStages(device)
                                                Dim hashSet As PartitionedHashSet(Of Long) = agTable.ClaimedPositions(CInt(TimeConversion.FileSystemType.BTRFS))
                                                Dim slot As Integer = CInt(offset.GetHashCode() And ThreadSlot.SlotMask)
                                                Dim setLock As Object = hashSet._partitions(slot)
                                                SyncLock setLock
                                                    hashSet._partitions(slot).Add(offset)
                                                End SyncLock
                                            End If
                                        Next
                                    Catch ex As OverflowException
                                    End Try
                                End If

                            End If
                        End If
                    End If
                Next
            Next
        End If

    End Sub

End Class
