' Builds, for one version, a tree of nodes from the scanner's shared indices. BuildAll first walks
' the fragment entries object by object, and FlushPendingRanges turns each object's block ranges
' into arrays of block-pool keys over common boundaries, stored per object in groupsByKey. Two
' parallel passes then run VisitKey and VisitUnseenKey over object ids. ResolveItem works on
' reusable per-thread ScanState: it merges the per-address hints, kinds, compression records and
' references of one object, fills gaps from neighbouring addresses, and passes the distinct
' records to FillMissingValues and CreateGroups, which attach nodes under folders. The constructor
' registers the context in the scanner's Contexts array.
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class ApfsScanner
    Inherits AnalysisBase
    Implements IScanner

    ''' <summary>
    ''' Stores everything regarding a particular version
    ''' </summary>
    Partial Friend NotInheritable Class BuildContext
        ''' <summary>Constructor</summary>
        Public Sub New(scanner As ApfsScanner)
            ' The working collections start empty. The five bucket indices created below reuse the
            ' resolvers of the scanner's matching indices, so the keys they hold resolve against
            ' data the scanner shares across versions.
            pendingRanges = New List(Of Sample)
            blockPool = New KeyedRegistry(Of Record)
            dirtyFlags = New PartitionedHashSet(Of ULong)
            levelsByKey = New Dictionary(Of ULong, SortedList(Of ULong, LongPairRecord))
            groupsByKey = New SplitDictionary(Of ULong, SortedList(Of ULong, CacheKey()))
            groupLookup = New Dictionary(Of CacheKey, NodeBase)
            owner = scanner
            ' The version number is the index this context takes in scanner.Contexts. The array
            ' grows by one slot and this context fills it, so with two contexts already present
            ' this one becomes version 2. CreateGroups finds that number again with Array.IndexOf.
            Dim version As Integer = scanner.Contexts.Length
            ReDim Preserve scanner.Contexts(version)
            scanner.Contexts(version) = Me
            ' Two separate folders are created. rootNode receives groups whose parent has no entry
            ' in levelsByKey. fallbackNode, whose name embeds the version number, receives groups
            ' whose ParentId is 2.
            Dim root As New LongPairRecord(scanner, 1UL, 0UL)
            Call root.SetName(StringResolver.Lookup(-2108082290))
            rootNode = root
            Dim versionRoot As New LongPairRecord(scanner, 1UL, 0UL)
            Call versionRoot.SetName(String.Format(StringResolver.Lookup(-2108082285), version))
            fallbackNode = versionRoot
            tileIndex = New OrderedBucketIndex(Of ULong, InternedString)(scanner._stringIndex._resolver)
            tileData = New OrderedBucketIndex(Of FragmentKey, FragmentValue)(scanner._fragmentIndex._resolver)
            tileHints = New OrderedBucketIndex(Of ULong, FragmentIndexEntry)(scanner._fragmentEntryIndex._resolver)
            stateMap = New OrderedBucketIndex(Of ULong, AnalysisBase.CacheRecord)(scanner._recordIndex._resolver)
            patchMap = New OrderedBucketIndex(Of ULong, EntryReference)(scanner._referenceIndex._resolver)
        End Sub

#Region "Clean-up and dispose"
        ''' <summary>
        ''' Clears internal collections
        ''' </summary>
        Private Sub ReleaseBuffers()
            ' This drops the working indices and collections so they can be collected. It must not
            ' run before BuildAll and the resolution passes finish, because those read these
            ' fields. blockPool, levelsByKey, rootNode and fallbackNode are kept.
            tileIndex = Nothing
            tileData = Nothing
            tileHints = Nothing
            stateMap = Nothing
            patchMap = Nothing
            pendingRanges = Nothing
            dirtyFlags = Nothing
            groupsByKey = Nothing
            groupLookup = Nothing
        End Sub
#End Region

#Region "Make dense"
        ''' <summary>
        ''' Runs through all pending ranges of the current object and assembles their block keys per version
        ''' </summary>
        Private Sub FlushPendingRanges()
            ' currentObject is ULong.MaxValue until BuildAll has seen its first entry, so the
            ' first call from BuildAll does nothing.
            If currentObject <> ULong.MaxValue Then
                Try
                    Dim denseRanges() As Long
                    ' The boundary set always holds 0 plus the start and end block of every
                    ' pending range. After sorting, consecutive boundaries define the slots that
                    ' every per-ObjectId array indexes. Example: ranges starting at 0 for 8 blocks
                    ' and at 4 for 2 blocks give boundaries 0,4,6,8 and three slots: [0,4), [4,6)
                    ' and [6,8).
                    Dim denseRangesHash As New HashSet(Of Long)
                    Call denseRangesHash.Add(0L)
                    Dim listOfVirtualInstances As New HashSet(Of ULong)
                    For i = 0 To pendingRanges.Count - 1
                        Call listOfVirtualInstances.Add(pendingRanges(i).ObjectId)
                        Call denseRangesHash.Add(pendingRanges(i).LogicalBlock + pendingRanges(i).BlockCount)
                        Call denseRangesHash.Add(pendingRanges(i).LogicalBlock)
                    Next
                    denseRanges = denseRangesHash.ToArray
                    Dim virtualInstances() As ULong = listOfVirtualInstances.ToArray
                    Array.Sort(denseRanges)
                    Array.Sort(virtualInstances)
                    Dim denseAssembly As New SortedList(Of ULong, CacheKey())
                    ' Each distinct Sample.ObjectId gets one key array with one slot per interval
                    ' between consecutive boundaries, which is boundary count minus one slots.
                    ' Slots start as CacheKey.Empty.
                    For i = 0 To virtualInstances.Length - 1
                        Dim keys(denseRanges.Length - 2) As CacheKey
                        Call denseAssembly.Add(virtualInstances(i), keys)
                    Next

                    ' Split every range at the first boundary inside it until nothing changes
                    Do
                        ' Each pass splits a range only at its first interior boundary, so a range
                        ' spanning several slots needs several passes. With the example above,
                        ' pass 1 cuts 0..8 at 4, pass 2 cuts 4..8 at 6, and pass 3 changes nothing
                        ' and ends the loop. Pieces keep their physical offset in step with the
                        ' logical one.
                        Dim splitRanges As New List(Of Sample)(pendingRanges.Count * 2)
                        For i = 0 To pendingRanges.Count - 1
                            Dim range As Sample = pendingRanges(i)
                            Dim splitAt As Long = Long.MinValue
                            For j = 0 To denseRanges.Length - 1
                                Dim boundary As Long = denseRanges(j)
                                If boundary > range.LogicalBlock AndAlso boundary < range.EndBlock Then
                                    splitAt = boundary
                                    Exit For
                                End If
                            Next
                            ' splitAt stays at the Long.MinValue sentinel when no boundary lies
                            ' strictly inside the range.
                            If splitAt < 0 Then
                                Call splitRanges.Add(range)
                            Else
                                Dim firstLength As Long = splitAt - range.LogicalBlock
                                Call splitRanges.Add(New Sample(range.ObjectId, range.LogicalBlock, range.PhysicalBlock, firstLength, range.Flags))
                                Call splitRanges.Add(New Sample(range.ObjectId, range.LogicalBlock + firstLength, range.PhysicalBlock + firstLength, range.BlockCount - firstLength, range.Flags))
                            End If
                        Next
                        If splitRanges.Count = pendingRanges.Count Then
                            Exit Do
                        End If
                        pendingRanges = splitRanges
                    Loop

                    ' This maps each slot's starting boundary to its slot index (0→0, 4→1, 6→2 in
                    ' the example). After splitting, every piece starts exactly on such a
                    ' boundary. The last boundary is left out because it is only ever an end.
                    Dim deltaIndex As New Dictionary(Of Long, Integer)
                    For i = 0 To denseRanges.Length - 2
                        Call deltaIndex.Add(denseRanges(i), i)
                    Next
                    For i = 0 To pendingRanges.Count - 1
                        Dim delta As Sample = pendingRanges(i)
                        Dim chunk As New Record(delta.LogicalBlock, delta.PhysicalBlock, delta.BlockCount, delta.Flags)
                        ' Each piece is registered in blockPool, and the returned key fills its
                        ' slot. If two pieces of the same ObjectId land in one slot, the later one
                        ' overwrites the earlier.
                        Dim physicalLocation As CacheKey = blockPool.Register(chunk)
                        denseAssembly(delta.ObjectId)(deltaIndex(chunk.LogicalBlock)) = physicalLocation
                    Next
                    ' Fill gaps from the previous version
                    For i = 1 To denseAssembly.Count - 1
                        Dim previousSparse() As CacheKey = denseAssembly.Values(i - 1)
                        Dim thisSparse() As CacheKey = denseAssembly.Values(i - 0)
                        For j = 0 To previousSparse.Length - 1
                            If thisSparse(j) = CacheKey.Empty Then thisSparse(j) = previousSparse(j)
                        Next
                    Next
                    ' Fill gaps from the next version
                    For i = denseAssembly.Count - 2 To 0 Step -1
                        Dim previousSparse() As CacheKey = denseAssembly.Values(i + 1)
                        Dim thisSparse() As CacheKey = denseAssembly.Values(i + 0)
                        For j = 0 To previousSparse.Length - 1
                            If thisSparse(j) = CacheKey.Empty Then thisSparse(j) = previousSparse(j)
                        Next
                    Next
                    ' Pare down identical neighbours
                    Dim currentIndex As Integer = 0
                    While currentIndex < denseAssembly.Count - 1
                        Dim allIdentical As Boolean = True
                        Dim sparse0() As CacheKey = denseAssembly.Values(currentIndex + 0)
                        Dim sparse1() As CacheKey = denseAssembly.Values(currentIndex + 1)
                        For j = 0 To sparse0.Length - 1
                            If sparse0(j) <> sparse1(j) Then
                                allIdentical = False
                                Exit For
                            End If
                        Next
                        If allIdentical Then
                            denseAssembly.RemoveAt(currentIndex)
                        Else
                            currentIndex += 1
                        End If
                    End While
                    ' Assigning the result replaces any earlier assembly for this object.
                    groupsByKey(currentObject) = denseAssembly
                Finally
                    ' This clears the list now in pendingRanges, which may be the last split list,
                    ' even when assembly throws. The next object therefore starts empty.
                    pendingRanges.Clear()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Collects and merges all records of a given object
        ''' </summary>
        ''' <param name="state">Per-thread working storage</param>
        ''' <param name="objectId">The object to resolve</param>
        Private Sub ResolveItem(state As ScanState, objectId As ULong)
            Dim records As SortedList(Of ULong, NodeRecord)
            Dim compressedRecord As AnalysisBase.CacheRecord
            ' Every collection comes from the per-thread ScanState, so nothing is allocated per
            ' object. They must be empty on entry, and state.Reset in the Finally block restores
            ' that for the next object.
            Dim keys As List(Of ULong) = state.KeyList
            Dim compressionByAddress As SortedList(Of ULong, AnalysisBase.CacheRecord)
            Dim keySet As HashSet(Of ULong)
            Dim distinctRecords As SortedList(Of ULong, NodeRecord)
            Dim referencesByAddress As SortedList(Of ULong, EntryReference)
            Dim storedRecord As AnalysisBase.CacheRecord
            Dim sourceGroups As SortedList(Of ULong, CacheKey())
            Dim headerBytes() As Byte
            Dim referenceGroups As SortedList(Of ULong, CacheKey())
            Dim ownGroups As SortedList(Of ULong, CacheKey())
            Dim referenceExtentsByAddress As SortedList(Of ULong, CacheKey()) = state.ReferenceExtents
            compressionByAddress = state.CompressionRecords
            keySet = state.KeySet
            records = state.Records
            distinctRecords = state.DistinctRecords
            Dim hintsByAddress As SortedList(Of ULong, FragmentIndexEntry)
            Dim indexByAddress As SortedList(Of ULong, InternedString)
            Dim stateKeysByAddress As SortedList(Of ULong, CacheKey)
            Dim extents() As CacheKey
            Dim header As AnalysisBase.CompressionHeader
            Try
                ' Each bucket is keyed by address within the object. The union of these addresses,
                ' plus the object's own group keys, becomes the set of records below.
                hintsByAddress = tileHints.GetBucketValues(objectId)
                indexByAddress = tileIndex.GetBucketValues(objectId)
                Dim bucket As SortedList(Of ULong, CacheKey) = Nothing
                ' The bucket values are keys into owner._recordIndex._resolver. A missing object uses the
                ' shared empty bucket, which must stay empty for every caller.
                If stateMap._buckets.TryGetValue(objectId, bucket) Then
                    stateKeysByAddress = bucket
                Else
                    Trace.Assert(OrderedBucketIndex(Of ULong, AnalysisBase.CacheRecord)._emptyBucket.Count = 0)
                    stateKeysByAddress = OrderedBucketIndex(Of ULong, AnalysisBase.CacheRecord)._emptyBucket
                End If
                referencesByAddress = patchMap.GetBucketValues(objectId)

                ' Compression records, read from the object itself or from another object's data
                For Each entry As KeyValuePair(Of ULong, CacheKey) In stateKeysByAddress
                    storedRecord = Nothing
                    ' A key that does not resolve is skipped, and no compression entry is made for
                    ' that address.
                    If owner._recordIndex._resolver.TryGetItem(entry.Value, storedRecord) Then
                        ' A SourceObject of 0 means the stored record is used as is. Otherwise the
                        ' record's data lies in another object's extents, and its header has to be
                        ' read from there.
                        If storedRecord.SourceObject = 0 Then
                            Call compressionByAddress.Add(entry.Key, storedRecord)
                        Else
                            extents = Nothing
                            sourceGroups = Nothing
                            ' The source object's extents are looked up at this exact address. If
                            ' that address is absent, the last (highest-keyed) array is used. A
                            ' source object with no entry in groupsByKey gives no compression
                            ' entry.
                            If groupsByKey.TryGetValue(storedRecord.SourceObject, sourceGroups) Then
                                If Not sourceGroups.TryGetValue(entry.Key, extents) Then
                                    extents = sourceGroups.Values(sourceGroups.Count - 1)
                                End If
                                compressedRecord = New AnalysisBase.CacheRecord
                                compressedRecord.Extents = New EntryList
                                Dim entries As EntryList = compressedRecord.Extents
                                ' Empty slots and keys missing from blockPool are skipped. The
                                ' resulting ChunkRange list therefore covers only the known
                                ' pieces, in slot order.
                                If extents IsNot Nothing Then
                                    For i = 0 To extents.Length - 1
                                        Dim key As CacheKey = extents(i)
                                        Dim block As Record = Nothing
                                        If key <> CacheKey.Empty AndAlso blockPool.TryGetItem(key, block) Then
                                            Dim chunk As New ChunkRange
                                            chunk.Offset = block.LogicalBlock
                                            chunk.Address = block.PhysicalBlock
                                            chunk.Flags = block.Flags
                                            Call chunk.SetLength(block.BlockCount)
                                            Call entries.Add(chunk)
                                        End If
                                    Next
                                End If
                                ' This reads exactly as many bytes as the CompressionHeader
                                ' structure occupies, starting at offset 0 of the source extents.
                                ' The buffer is then pinned so Marshal.PtrToStructure can map it,
                                ' and freed right after.
                                headerBytes = New Byte(Marshal.SizeOf(GetType(AnalysisBase.CompressionHeader)) - 1) {}
                                Call NodeBase.ReadData(Me, compressedRecord.Extents, 0L, headerBytes.Length, headerBytes, 0L)
                                Dim position As Long = 0
                                Trace.Assert(headerBytes.Length >= position + Marshal.SizeOf(GetType(AnalysisBase.CompressionHeader)))
                                Dim handle As GCHandle = GCHandle.Alloc(headerBytes, GCHandleType.Pinned)
                                Dim pointer As IntPtr = handle.AddrOfPinnedObject()
                                header = CType(Marshal.PtrToStructure(New IntPtr(pointer.ToInt64() + position), GetType(AnalysisBase.CompressionHeader)), AnalysisBase.CompressionHeader)
                                handle.Free()
                                Dim isValid As Boolean = False
                                ' The header is accepted only if its magic matches, its
                                ' compression type fits in a byte, and its uncompressed size lies
                                ' between 0 and the fixed upper bound. A rejected header is logged
                                ' and not added, so the address may later inherit a neighbour's
                                ' compression.
                                If header.Magic <> 1668116582UI Then
                                    isValid = False
                                ElseIf header.CompressionType > 255 Then
                                    isValid = False
                                ElseIf header.UncompressedSize < 0 Then
                                    isValid = False
                                ElseIf header.UncompressedSize > 4503599627370496L Then
                                    isValid = False
                                Else
                                    isValid = True
                                End If
                                If Not isValid Then
                                    Call TraceLog.WriteToFile(StringResolver.Lookup(-2108082592), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Else
                                    compressedRecord.CompressionType = header.CompressionType
                                    compressedRecord.UncompressedSize = header.UncompressedSize
                                    ' Offsets and the block index start at zero because the
                                    ' compressed data is addressed from the start of the source
                                    ' extents.
                                    compressedRecord.DataOffset = 0
                                    compressedRecord.DataLength = 0
                                    compressedRecord.BlockIndex = 0
                                    Call compressionByAddress.Add(entry.Key, compressedRecord)
                                End If
                            End If
                        End If
                    End If
                Next

                ' Extents of referenced objects
                For Each referencePair As KeyValuePair(Of ULong, EntryReference) In referencesByAddress
                    Dim address As ULong = referencePair.Key
                    referenceGroups = Nothing
                    ' Each reference takes the target object's extents at the same address, or the
                    ' target's last array if that address is absent. Targets without groups add
                    ' nothing.
                    If groupsByKey.TryGetValue(referencePair.Value.TargetObject, referenceGroups) Then
                        Dim referenceExtents() As CacheKey = Nothing
                        If Not referenceGroups.TryGetValue(address, referenceExtents) Then
                            referenceExtents = referenceGroups.Values(referenceGroups.Count - 1)
                        End If
                        Call referenceExtentsByAddress.Add(address, referenceExtents)
                    End If
                Next

                ownGroups = Nothing
                ' An object without assembled ranges uses an empty list, so the key union and the
                ' loop below still work.
                If Not groupsByKey.TryGetValue(objectId, ownGroups) Then
                    ownGroups = New SortedList(Of ULong, CacheKey())
                End If
                Call keys.AddRange(hintsByAddress.Keys)
                Call keys.AddRange(indexByAddress.Keys)
                Call keys.AddRange(stateKeysByAddress.Keys)
                Call keys.AddRange(referencesByAddress.Keys)
                Call keys.AddRange(ownGroups.Keys)
                For i = 0 To keys.Count - 1
                    Call keySet.Add(keys(i))
                Next
                Dim count As Integer = keySet.Count
                ' The sort buffer grows only when it is too small, with 1000 spare slots. Only the
                ' first count entries are sorted and used, because later slots may hold values
                ' left from a previous object.
                If state.SortedKeys.Length < count Then
                    state.SortedKeys = New ULong(count + 1000) {}
                End If
                Call keySet.CopyTo(state.SortedKeys)
                Array.Sort(state.SortedKeys, 0, count)
                For i = 0 To count - 1
                    ' Size -1 marks an unknown size, and ParentId, times and kind start at zero.
                    ' The fill passes and FillMissingValues treat these values as missing.
                    Call records.Add(state.SortedKeys(i), New NodeRecord(-1L, 0UL, 0))
                Next

                For Each hintPair As KeyValuePair(Of ULong, FragmentIndexEntry) In hintsByAddress
                    Dim address As ULong = hintPair.Key
                    records(address).Size = hintPair.Value.changeTime
                    ' A hint whose inode is 1 leaves ParentId at 0. The parent is then inherited
                    ' from a neighbouring address.
                    If hintPair.Value.inode <> 1UL Then
                        records(address).ParentId = hintPair.Value.inode
                    End If
                    records(address).AccessTime = hintPair.Value.accessTime
                    records(address).ModifyTime = hintPair.Value.modifyTime
                Next
                For Each indexPair As KeyValuePair(Of ULong, InternedString) In indexByAddress
                    records(indexPair.Key).Kind = indexPair.Value.GetValue()
                Next
                For Each compressionPair As KeyValuePair(Of ULong, AnalysisBase.CacheRecord) In compressionByAddress
                    records(compressionPair.Key).Compression = compressionPair.Value
                Next
                For Each referencePair As KeyValuePair(Of ULong, EntryReference) In referencesByAddress
                    records(referencePair.Key).Reference = referencePair.Value
                Next
                For Each groupPair As KeyValuePair(Of ULong, CacheKey()) In ownGroups
                    records(groupPair.Key).Extents = groupPair.Value
                Next
                For Each extentsPair As KeyValuePair(Of ULong, CacheKey()) In referenceExtentsByAddress
                    records(extentsPair.Key).ReferenceExtents = extentsPair.Value
                Next

                ' Fill missing values from the previous record
                For i = 1 To records.Count - 1
                    Dim previousRecord As NodeRecord = records.Values(i - 1)
                    Dim thisRecord As NodeRecord = records.Values(i - 0)
                    If thisRecord.Size < 0 Then thisRecord.Size = previousRecord.Size
                    ' A Kind of zero or below counts as missing.
                    If thisRecord.Kind <= 0 Then thisRecord.Kind = previousRecord.Kind
                    If thisRecord.ParentId = 0 Then thisRecord.ParentId = previousRecord.ParentId
                    If thisRecord.AccessTime = 0 Then thisRecord.AccessTime = previousRecord.AccessTime
                    If thisRecord.ModifyTime = 0 Then thisRecord.ModifyTime = previousRecord.ModifyTime
                    If thisRecord.Compression Is Nothing Then thisRecord.Compression = previousRecord.Compression
                    If thisRecord.Extents Is Nothing Then thisRecord.Extents = previousRecord.Extents
                    If thisRecord.ReferenceExtents Is Nothing Then thisRecord.ReferenceExtents = previousRecord.ReferenceExtents
                    If thisRecord.Reference Is Nothing Then thisRecord.Reference = previousRecord.Reference
                Next
                ' Fill missing values from the next record
                For i = records.Count - 2 To 0 Step -1
                    Dim nextRecord As NodeRecord = records.Values(i + 1)
                    Dim thisRecord As NodeRecord = records.Values(i + 0)
                    If thisRecord.Size < 0 Then thisRecord.Size = nextRecord.Size
                    If thisRecord.Kind <= 0 Then thisRecord.Kind = nextRecord.Kind
                    If thisRecord.ParentId = 0 Then thisRecord.ParentId = nextRecord.ParentId
                    If thisRecord.AccessTime = 0 Then thisRecord.AccessTime = nextRecord.AccessTime
                    If thisRecord.ModifyTime = 0 Then thisRecord.ModifyTime = nextRecord.ModifyTime
                    If thisRecord.Compression Is Nothing Then thisRecord.Compression = nextRecord.Compression
                    If thisRecord.Extents Is Nothing Then thisRecord.Extents = nextRecord.Extents
                    If thisRecord.ReferenceExtents Is Nothing Then thisRecord.ReferenceExtents = nextRecord.ReferenceExtents
                    If thisRecord.Reference Is Nothing Then thisRecord.Reference = nextRecord.Reference
                Next

                ' Keep only records that differ from their predecessor
                Trace.Assert(distinctRecords.Count = 0)
                If records.Count <> 0 Then
                    Call distinctRecords.Add(records.Keys(0), records.Values(0))
                    Dim lastKey As CacheKey = records.Values(0).ComputeKey()
                    For i = 1 To records.Count - 1
                        Dim currentKey As CacheKey = records.Values(i).ComputeKey()
                        If Not (currentKey = lastKey) Then
                            lastKey = currentKey
                            Call distinctRecords.Add(records.Keys(i), records.Values(i))
                        End If
                    Next
                End If
                ' Sizes are derived first, then nodes are built, so every NodeData is created with
                ' its final size.
                Call FillMissingValues(distinctRecords)
                Call CreateGroups(distinctRecords)
            Finally
                Call state.Reset()
            End Try
        End Sub

        ''' <summary>
        ''' Derives unknown sizes from the last known extent
        ''' </summary>
        Private Sub FillMissingValues(records As SortedList(Of ULong, NodeRecord))
            For i = 0 To records.Count - 1
                Dim record As NodeRecord = records.Values(i)
                ' This only applies to records with no size hint at any address. The code scans
                ' the extents from last to first and stops at the first key found in blockPool,
                ' giving its end block times the block size. Example: an end block of 12 with a
                ' block size of 4096 gives 49152. If no extent is found, the size stays 0.
                If record.Size < 0 Then
                    record.Size = 0
                    Dim index As Integer = record.Extents.Length - 1
                    ' An extent whose end block is 0 leaves Size at 0, so the scan moves on to
                    ' earlier extents.
                    Do While index >= 0 AndAlso record.Size = 0
                        Dim key As CacheKey = record.Extents(index)
                        Dim block As Record = Nothing
                        If key <> CacheKey.Empty AndAlso blockPool.TryGetItem(key, block) Then
                            record.Size = block.EndBlock * owner.BlockSize
                        End If
                        index -= 1
                    Loop
                End If
            Next
        End Sub

        ''' <summary>
        ''' Creates the nodes for the records and attaches them to their parent folders
        ''' </summary>
        Private Sub CreateGroups(records As SortedList(Of ULong, NodeRecord))
            ' The lock serialises access to groupLookup and the folder lists, because the parallel
            ' passes in BuildAll can run this for several objects at once.
            SyncLock groupLookup
                For i = 0 To records.Count - 1
                    Dim address As ULong = records.Keys(i)
                    Dim record As NodeRecord = records.Values(i)
                    Dim groupKey As CacheKey
                    ' One group node exists per pair of ParentId and Kind. Records that share both
                    ' pair are added to the same node as separate items.
                    groupKey.High = record.ParentId
                    groupKey.Low = CULng(record.Kind)
                    Dim group As NodeBase = Nothing
                    If Not groupLookup.TryGetValue(groupKey, group) Then
                        group = New NodeBase(owner, Array.IndexOf(owner.Contexts, Me), currentObject)
                        Call groupLookup.Add(groupKey, group)
                        Call group.SetKind(record.Kind)
                        Dim parentFolder As LongPairRecord = Nothing
                        If record.ParentId = 2UL Then
                            parentFolder = fallbackNode
                        Else
                            Dim levels As SortedList(Of ULong, LongPairRecord) = Nothing
                            If levelsByKey.TryGetValue(record.ParentId, levels) Then
                                ' The folder is chosen by exact address if present, or by the only
                                ' level if there is one. Otherwise it is the level with the
                                ' greatest key below the address, clamped to the first. Example:
                                ' with level keys 100,200,300, address 250 gives BinarySearch ~2,
                                ' hence index 1 (key 200). Address 50 gives -1, clamped to 0 (key
                                ' 100). Address 350 gives index 2 (key 300).
                                If Not levels.TryGetValue(address, parentFolder) Then
                                    If levels.Count = 1 Then
                                        parentFolder = levels.Values(0)
                                    Else
                                        Dim levelKeys As New List(Of ULong)(levels.Keys)
                                        Dim position As Integer = Not levelKeys.BinarySearch(address)
                                        position = position - 1
                                        If position < 0 Then
                                            position = 0
                                        End If
                                        parentFolder = levels.Values(position)
                                    End If
                                End If
                            Else
                                ' A parent with no levels entry places the group under rootNode.
                                parentFolder = rootNode
                            End If
                        End If
                        Call parentFolder.Files.Add(group)
                        Call group.SetParent(parentFolder)
                    End If
                    Dim data As New NodeData(group)
                    Call data.SetSize(record.Size)
                    data.Extents = record.Extents
                    If record.Reference IsNot Nothing Then
                        data.ReferenceSize = CLng(record.Reference.TargetSize)
                        data.ReferenceExtents = record.ReferenceExtents
                    End If
                    data.Compression = record.Compression
                    If data.Compression IsNot Nothing Then
                        ' A compression record replaces the size set from the record with the
                        ' uncompressed size.
                        Call data.SetSize(data.Compression.UncompressedSize)
                    End If
                    Call data.SetCreateTime(record.AccessTime)
                    Call data.SetModifyTime(record.ModifyTime)
                    Dim itemKey As CacheKey
                    ' The item key combines the address with the low half of the record's content
                    ' key. Adding the same pair again is ignored.
                    itemKey.High = address
                    itemKey.Low = record.ComputeKey().Low
                    If Not group.Contains2(itemKey) Then
                        Call group.Add2(itemKey, data)
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Makes dense all ranges and resolves all objects
        ''' </summary>
        ''' <param name="caption">Caption</param>
        Private Sub BuildAll(caption As String)
            Dim clock As New UptimeClock
            ' The first pass depends on tileData yielding all entries of one key.ObjectId
            ' together. A change of ObjectId flushes the ranges gathered for the previous object
            ' before the new one starts collecting.
            Call tileData.ForEachValue(Sub(key As FragmentKey, objectId As ULong, value As FragmentValue)
                                           If currentObject <> key.ObjectId Then
                                               Call FlushPendingRanges()
                                           End If
                                           currentObject = key.ObjectId
                                           ' Byte offsets and lengths become block numbers by
                                           ' integer division. Example: offset 8192 and length
                                           ' 12288 with a block size of 4096 give logical block 2
                                           ' and a count of 3.
                                           Call pendingRanges.Add(New Sample(objectId, key.LogicalOffset \ owner.BlockSize, CLng(value.PhysicalBlock), value.ByteLength \ owner.BlockSize, value.Flags))
                                       End Sub)
            ' The last object is flushed here because no change of ObjectId follows it.
            Call FlushPendingRanges()
            Call TraceLog.LogMessage(StringResolver.Lookup(-2108082563), caption, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Restarting the clock makes the second log message time only the resolution passes.
            clock.StartedUtc = DateTime.UtcNow

            ' Each partition is cleared under its own lock. The set is then refilled by passing
            ' every hint entry to TrackIfMarked.
            Dim flags As PartitionedHashSet(Of ULong) = dirtyFlags
            For i As Integer = 0 To ThreadSlot.SlotCount - 1
                SyncLock flags._partitions(i)
                    Call flags._partitions(i).Clear()
                End SyncLock
            Next

            Call tileHints.ForEachValue(AddressOf TrackIfMarked)

            ' Both parallel passes start only after every object has been flushed, because
            ' ResolveItem reads other objects' entries in groupsByKey. Each worker gets its own
            ' ScanState, and the final lambda has nothing to merge.
            Call Parallel.ForEach(Of ULong, ScanState)(dirtyFlags,
                                                       Function() New ScanState(),
                                                       AddressOf VisitKey,
                                                       Sub(state As ScanState)
                                                       End Sub)

            ' The second pass runs over every object that has assembled ranges.
            Call Parallel.ForEach(Of ULong, ScanState)(groupsByKey.Keys,
                                                       Function() New ScanState(),
                                                       AddressOf VisitUnseenKey,
                                                       Sub(state As ScanState)
                                                       End Sub)

            Call TraceLog.LogMessage(StringResolver.Lookup(-2108082649), caption, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub
#End Region

    End Class
End Class
