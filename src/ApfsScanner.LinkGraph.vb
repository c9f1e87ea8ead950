' Builds the folder tree for one APFS scan from link records and saves or loads its block pool.
' BuildLinkGraph groups directory and file objects by their inode and device keys, fills missing
' parent and name values from neighbouring entries, and turns each distinct group into a
' LongPairRecord attached to its parent. ProcessInput runs it, then BuildAll, hangs the result
' under fallbackNode and the owner's root folder, labels untyped files from their first 512 bytes
' and records claimed block positions. WriteHeader and LoadRecords share one layout: a digest flag
' byte, an optional digest, a little-endian record count, then the records.
Imports Fluent

Partial Friend NotInheritable Class ApfsScanner

    Inherits AnalysisBase

    Implements IScanner

#Region " ЦИКЛ СБОРА ДАННЫХ О СТРУКТУРЕ "

#Region " - ПОДГОТОВКА ЭЛЕМЕНТОВ АРХИВАЦИИ "

    Partial Friend NotInheritable Class BuildContext

        ''' <summary>
        ''' Builds a map from group key to an ordered list of object ids, completes each Link's
        ''' ParentKey and NameId, and turns every distinct (group, parent, name) triple into one
        ''' LongPairRecord wired into the tree through levelsByKey, rootNode or fallbackNode.
        ''' </summary>
        Private Sub BuildLinkGraph(ByVal name As String)
            Dim i, j, k, m, n As Integer
            Dim current, target, candidate As Link
            Dim record As LongPairRecord
            Dim parentKey As ULong
            Dim parent As LongPairRecord
            Dim names As SortedList(Of ULong, InternedString)
            Dim slotLink As Link
            Dim groups As Dictionary(Of EntryKey, LongPairRecord)
            Dim key As EntryKey
            Dim entryLink As Link
            Dim level As SortedList(Of ULong, LongPairRecord)
            Dim child As LongPairRecord
            Dim nameKey As ULong
            Dim previous, following As Link
            Dim stable As Boolean
            Dim memberKey, childKey As ULong
            Dim clock As New UptimeClock()
            Dim links As SortedDictionary(Of ULong, SortedList(Of ULong, Link))
            ' Both levels are sorted, so within a group the object ids come in ascending order;
            ' the fill passes below depend on that order to copy values between neighbours.
            links = New SortedDictionary(Of ULong, SortedList(Of ULong, Link))()
            tileHints.ForEachValue(
                Sub(itemKey As ULong, objectId As ULong, info As FragmentIndexEntry)
                    If info.IsDirectory Or info.IsRegularFile Then
                        Dim bucket As SortedList(Of ULong, Link) = Nothing
                        ' Objects whose inode is 1 get no entry under that key; a directory among
                        ' them is still registered under its device key.
                        If info.inode <> 1UL Then
                            If Not links.TryGetValue(info.inode, bucket) Then
                                bucket = New SortedList(Of ULong, Link)()
                                links.Add(info.inode, bucket)
                            End If
                            If Not bucket.ContainsKey(objectId) Then
                                bucket.Add(objectId, New Link())
                            End If
                        End If
                        ' A directory also appears under its device key, and that Link's ParentKey
                        ' is set to the inode, so the inode becomes the group the directory hangs
                        ' under.
                        If info.IsDirectory Then
                            If Not links.TryGetValue(info.device, bucket) Then
                                bucket = New SortedList(Of ULong, Link)()
                                links.Add(info.device, bucket)
                            End If
                            Dim dirLink As Link = Nothing
                            If Not bucket.TryGetValue(objectId, dirLink) Then
                                dirLink = New Link()
                                bucket.Add(objectId, dirLink)
                            End If
                            dirLink.ParentKey = info.inode
                        End If
                    End If
                End Sub)
            Dim nameId As Integer
            ' Every group that already exists takes its names from the tileIndex bucket with the
            ' same key; name slots without a matching object get a fresh Link so the name can
            ' spread to neighbours.
            For Each pair As KeyValuePair(Of ULong, SortedList(Of ULong, Link)) In links
                names = tileIndex.GetBucketValues(pair.Key)
                For i = 0 To names.Count - 1
                    nameKey = names.Keys(i)
                    nameId = names.Values(i).GetValue()
                    slotLink = Nothing
                    If Not pair.Value.TryGetValue(nameKey, slotLink) Then
                        slotLink = New Link()
                        pair.Value.Add(nameKey, slotLink)
                    End If
                    slotLink.NameId = nameId
                Next
            Next
            ' Repeats until a closure pass adds no Link, because each addition can create new
            ' neighbours whose values still need filling.
            Do
                For Each pair As KeyValuePair(Of ULong, SortedList(Of ULong, Link)) In links
                    ' Forward pass: a zero ParentKey or NameId is copied from the entry before it,
                    ' and since that entry may itself have just been filled, one value spreads
                    ' along a whole run. Example: ids 10 (parent 0, name 7), 11 (parent 3, name
                    ' 0), 12 (0, 0) become 11 (3, 7) and 12 (3, 7).
                    For j = 1 To pair.Value.Count - 1
                        previous = pair.Value.Values(j - 1)
                        current = pair.Value.Values(j - 0)
                        If current.ParentKey = 0 Then
                            current.ParentKey = previous.ParentKey
                        End If
                        If current.NameId = 0 Then
                            current.NameId = previous.NameId
                        End If
                    Next
                    ' Backward pass: entries still at zero take values from the entry after them,
                    ' so in the example above id 10 now gets parent 3 from id 11.
                    For k = pair.Value.Count - 2 To 0 Step -1
                        following = pair.Value.Values(k + 1)
                        target = pair.Value.Values(k + 0)
                        If target.ParentKey = 0 Then
                            target.ParentKey = following.ParentKey
                        End If
                        If target.NameId = 0 Then
                            target.NameId = following.NameId
                        End If
                    Next
                Next
                stable = True
                ' Closure pass: each object with a real parent (not 0 or 1) must also appear under
                ' its parent's group key; every Link added there marks the map as not yet stable.
                For Each pair As KeyValuePair(Of ULong, SortedList(Of ULong, Link)) In links
                    m = 0
                    ' Count is read again on each turn, so a Link added to the list being walked,
                    ' when ParentKey equals its own group key, is also visited in this pass.
                    Do While m < pair.Value.Count
                        memberKey = pair.Value.Keys(m)
                        candidate = pair.Value.Values(m)
                        If candidate.ParentKey <> 0 AndAlso candidate.ParentKey <> 1UL AndAlso Not links(candidate.ParentKey).ContainsKey(memberKey) Then
                            links(candidate.ParentKey).Add(memberKey, New Link())
                            stable = False
                        End If
                        m += 1
                    Loop
                Next
            Loop Until stable
            ' Consecutive object ids that share group, parent and name after filling reduce to a
            ' single record, created from the first object id met with that key.
            groups = New Dictionary(Of EntryKey, LongPairRecord)()
            For Each pair As KeyValuePair(Of ULong, SortedList(Of ULong, Link)) In links
                For n = 0 To pair.Value.Count - 1
                    key.GroupKey = pair.Key
                    entryLink = pair.Value.Values(n)
                    key.ParentKey = entryLink.ParentKey
                    key.NameId = entryLink.NameId
                    childKey = pair.Value.Keys(n)
                    record = Nothing
                    If Not groups.TryGetValue(key, record) Then
                        record = New LongPairRecord(owner, pair.Key, childKey)
                        record.SetTextId(entryLink.NameId)
                        groups.Add(key, record)
                    End If
                    level = Nothing
                    If Not levelsByKey.TryGetValue(key.GroupKey, level) Then
                        level = New SortedList(Of ULong, LongPairRecord)()
                        levelsByKey.Add(key.GroupKey, level)
                    End If
                    ' Every object id in the group points at its group's record, so several ids
                    ' can map to the same record; levelsByKey is how parents are found below.
                    level(childKey) = record
                Next
            Next
            ' Parent keys 1, 2 and 0 are handled apart: 1 leaves the record unattached, 2 attaches
            ' it to fallbackNode, 0 to rootNode; any other key is looked up in levelsByKey by the
            ' child's _secondValue.
            For Each item As KeyValuePair(Of EntryKey, LongPairRecord) In groups
                parentKey = item.Key.ParentKey
                child = item.Value
                If parentKey <> 1UL Then
                    If parentKey = 2UL Then
                        parent = fallbackNode
                    ElseIf parentKey = 0 Then
                        parent = rootNode
                    Else
                        parent = levelsByKey(parentKey)(child._secondValue)
                    End If
                    parent.Subdirs.Add(child)
                    child.SetParent(parent)
                End If
            Next
            ' Logs the elapsed time of the graph build for this input name.
            TraceLog.LogMessage(StringResolver.Lookup(-2108082673), name, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Works depth-first, handling subfolders before the folder's own files; only files whose
        ''' GetTypeCount is zero or less are examined.
        ''' </summary>
        Private Sub ResolveEntries(ByVal folder As LongPairRecord)
            Dim file As NodeBase
            Dim i, j As Integer
            Dim buffer As Byte()
            Dim description As String
            For i = 0 To folder.Subdirs.Count - 1
                ResolveEntries(DirectCast(folder.Subdirs(i), LongPairRecord))
            Next
            For j = 0 To folder.Files.Count - 1
                file = DirectCast(folder.Files(j), NodeBase)
                If file.GetTypeCount() <= 0 Then
                    Dim data As NodeData = DirectCast(file.GetEntry(0), NodeData)
                    ' The pooled buffer is cleared so a file shorter than 512 bytes leaves zeros,
                    ' not earlier data, after its content.
                    buffer = BufferPool.RentBuffer(512)
                    Array.Clear(buffer, 0, 512)
                    file.BeginRead(owner, 0)
                    file.PrepareRead(owner, 0)
                    ' Reads from offset 0 at most 512 bytes of the first entry, bounded by its
                    ' size.
                    file.ReadData(owner, 0L, Math.Min(data.GetSize(), 512L), buffer, 0L, 0)
                    file.EndRead(owner, 0)
                    Dim detected As CountedList(Of LaunchOptions) = Nothing
                    description = Nothing
                    detected = AgTable.ResultPool.Rent()
                    Try
                        AgTable.Detect(buffer, 0, detected)
                        ' Only the first detection result with a non-empty Description is used;
                        ' the result list goes back to its pool in Finally even when Detect
                        ' throws.
                        For index As Integer = 0 To detected.Count - 1
                            If Not String.IsNullOrEmpty(detected(index).Description) Then
                                description = detected(index).Description
                                Exit For
                            End If
                        Next
                    Finally
                        AgTable.ResultPool.[Return](detected)
                    End Try
                    If Not String.IsNullOrEmpty(description) Then
                        ' The file is renamed through a format string built from its current name
                        ' and the detected description.
                        file.SetName(String.Format(StringResolver.Lookup(-2108082492), file.Name, description))
                    End If
                    BufferPool.ReturnBuffer(buffer)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Walks the whole tree and, for each entry whose first extent is set, claims the byte
        ''' position of that extent's physical block in the APFS set of the current stage's table.
        ''' </summary>
        Private Sub RecordHits(ByVal folder As Views.FolderNode)
            Dim i, j, k As Integer
            Dim entry As NodeData
            Dim file As NodeBase
            For i = 0 To folder.Subdirs.Count - 1
                RecordHits(folder.Subdirs(i))
            Next
            For j = 0 To folder.Files.Count - 1
                file = DirectCast(folder.Files(j), NodeBase)
                For k = 0 To file.GetEntryCount() - 1
                    entry = DirectCast(file.GetEntry(k), NodeData)
                    If entry.Extents IsNot Nothing AndAlso entry.Extents.Length <> 0 AndAlso Not (entry.Extents(0) = CacheKey.Empty) Then
                        ' Block number times block size plus the volume's base offset; e.g. block
                        ' 100 with 4096-byte blocks and base 1048576 gives 1458176.
                        Dim position As Long = blockPool.GetItem(entry.Extents(0)).PhysicalBlock * owner.BlockSize + owner.BaseOffset
                        Dim table As AgTable = owner.GetHost().RawStages(owner.GetDepth())
                        Dim hits As PartitionedHashSet(Of Long) = table.ClaimedPositions(CInt(TimeConversion.FileSystemType.APFS))
                        ' The set is split into partitions picked by hash masked with SlotMask,
                        ' and only that partition is locked, so threads adding different positions
                        ' seldom wait on each other.
                        Dim slot As Integer = CInt(position.GetHashCode() And ThreadSlot.SlotMask)
                        SyncLock hits._partitions(slot)
                            hits._partitions(slot).Add(position)
                        End SyncLock
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Runs the stages in order: the link graph must exist before BuildAll, and the tree must
        ''' be attached before ResolveEntries and RecordHits walk it from fallbackNode.
        ''' </summary>
        Friend Sub ProcessInput(ByVal name As String)
            owner.RecordMetric(StringResolver.Lookup(-2108082476), String.Format(StringResolver.Lookup(-2108082465), name), -1.0)
            BuildLinkGraph(name)
            groupLookup.Clear()
            owner.RecordMetric(StringResolver.Lookup(-2108082476), String.Format(StringResolver.Lookup(-2108082502), name), -1.0)
            BuildAll(name)
            ' rootNode is only placed under fallbackNode when it holds something, so an empty root
            ' never shows up in the tree.
            If rootNode.Files.Count > 0 OrElse rootNode.Subdirs.Count > 0 Then
                fallbackNode.Subdirs.Add(rootNode)
                rootNode.SetParent(fallbackNode)
            End If
            owner.GetRootFolder().Subdirs.Add(fallbackNode)
            fallbackNode.SetParent(owner.GetRootFolder())
            owner.RecordMetric(StringResolver.Lookup(-2108082476), String.Format(StringResolver.Lookup(-2108082529), name), -1.0)
            Dim clock As New UptimeClock()
            ResolveEntries(fallbackNode)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108085898), name, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Restarts the same clock so the second log entry times RecordHits and ReleaseBuffers
            ' alone.
            With clock
                .StartedUtc = DateTime.UtcNow
            End With
            ' Block positions are claimed only when no digest with extra data is present;
            ' otherwise this step is skipped.
            If digest Is Nothing OrElse digest.extra Is Nothing Then
                RecordHits(fallbackNode)
            End If
            ReleaseBuffers()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108085984), name, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Writes the flag byte (1 only when a digest with extra data exists, then its fields), the
        ''' block pool's item count as four little-endian bytes, then every item; LoadRecords reads
        ''' back exactly this order.
        ''' </summary>
        Friend Sub WriteHeader()
            Dim count As Integer
            Dim target As Byte()
            Dim offset, value As Integer
            Dim hasDigest As Boolean
            If digest IsNot Nothing AndAlso digest.extra IsNot Nothing Then
                hasDigest = True
                If hasDigest Then
                    BinaryIo.Buffer(0) = 1
                Else
                    BinaryIo.Buffer(0) = 0
                End If
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
                FileDigest.WriteFields(digest)
            Else
                hasDigest = False
                If hasDigest Then
                    BinaryIo.Buffer(0) = 1
                Else
                    BinaryIo.Buffer(0) = 0
                End If
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
            End If
            count = blockPool.ItemCount()
            target = BinaryIo.Buffer
            offset = 0
            value = count
            ' Least significant byte first; e.g. a count of 300 is written as 44, 1, 0, 0.
            target(offset + 0) = CByte(value And 255)
            target(offset + 1) = CByte(value >> 8 And 255)
            target(offset + 2) = CByte(value >> 16 And 255)
            target(offset + 3) = CByte(value >> 24 And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            blockPool.ForEachItem(Sub(item As Record) item.Write())
        End Sub

        ''' <summary>
        ''' Reads the layout written by WriteHeader into a new BuildContext: any flag byte other
        ''' than 0 or 1 raises an error, and a count of zero gives last = -1 so no records are read.
        ''' </summary>
        Friend Shared Sub LoadRecords(ByVal scanner As ApfsScanner)
            Dim context As New BuildContext(scanner)
            Dim last, i As Integer
            Dim item As Record
            Dim hasDigest As Boolean = False
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
            If BinaryIo.Buffer(0) = 0 Then
                hasDigest = False
            ElseIf BinaryIo.Buffer(0) = 1 Then
                hasDigest = True
            Else
                Throw New InvalidOperationException(StringResolver.Lookup(-2108160375))
            End If
            If hasDigest Then
                context.digest = FileDigest.Read()
            End If
            Dim source As Byte() = Nothing
            Dim start As Integer = 0
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            source = BinaryIo.Buffer
            start = 0
            ' BitConverter uses the host's byte order, which matches the little-endian count from
            ' WriteHeader on little-endian machines.
            last = BitConverter.ToInt32(source, start) - 1
            For i = 0 To last
                item = Record.Read()
                context.blockPool.Register(item)
            Next
        End Sub

        ''' <summary>
        ''' Marks regular files in dirtyFlags, using the same partition choice as VisitUnseenKey so
        ''' a key is always looked up in the partition it was added to.
        ''' </summary>
        Private Sub TrackIfMarked(ByVal key As ULong, ByVal id As ULong, ByVal entry As FragmentIndexEntry)
            If entry.IsRegularFile Then
                Dim flags As PartitionedHashSet(Of ULong) = dirtyFlags
                Dim slot As Integer = CInt(key.GetHashCode() And ThreadSlot.SlotMask)
                SyncLock flags._partitions(slot)
                    flags._partitions(slot).Add(key)
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Body for a parallel loop with per-thread state: resolves every key and passes the same
        ''' state on.
        ''' </summary>
        Private Function VisitKey(ByVal key As ULong, ByVal loopState As ParallelLoopState, ByVal state As ScanState) As ScanState
            ResolveItem(state, key)
            Return state
        End Function

        ''' <summary>
        ''' Resolves a key only if TrackIfMarked has not already put it in dirtyFlags; the check
        ''' holds the partition lock, but ResolveItem runs outside it.
        ''' </summary>
        Private Function VisitUnseenKey(ByVal key As ULong, ByVal loopState As ParallelLoopState, ByVal state As ScanState) As ScanState
            Dim flags As PartitionedHashSet(Of ULong) = dirtyFlags
            Dim slot As Integer = CInt(key.GetHashCode() And ThreadSlot.SlotMask)
            Dim seen As Boolean = False
            SyncLock flags._partitions(slot)
                seen = flags._partitions(slot).Contains(key)
            End SyncLock
            If Not seen Then
                ResolveItem(state, key)
            End If
            Return state
        End Function

        Partial Friend NotInheritable Class ScanState

            Public Sub New()
                ReferenceExtents = New SortedList(Of ULong, CacheKey())()
                CompressionRecords = New SortedList(Of ULong, AnalysisBase.CacheRecord)()
                KeyList = New List(Of ULong)()
                KeySet = New HashSet(Of ULong)()
                ' SortedKeys holds 1001 elements, since VB array bounds give the upper index, not
                ' the length.
                SortedKeys = New ULong(1000) {}
                Records = New SortedList(Of ULong, NodeRecord)()
                DistinctRecords = New SortedList(Of ULong, NodeRecord)()
            End Sub

            ''' <summary>
            ''' Reset clears the collections so a state can be reused without reallocation. SortedKeys
            ''' keeps its array.
            ''' </summary>
            Friend Sub Reset()
                ReferenceExtents.Clear()
                CompressionRecords.Clear()
                KeyList.Clear()
                KeySet.Clear()
                Records.Clear()
                DistinctRecords.Clear()
            End Sub

        End Class

    End Class

    Partial Friend NotInheritable Class NodeRecord

        Inherits CacheEntryBase

        ''' <summary>
        ''' The three reference members start as Nothing; only the scalar members are set from the
        ''' arguments, in the order assigned below.
        ''' </summary>
        Public Sub New(ByVal position As Long,
                       ByVal id As ULong,
                       ByVal size As Integer)
            Extents = Nothing
            Compression = Nothing
            Reference = Nothing
            Me.Size = position
            Me.ParentId = id
            Me.Kind = size
            Return
        End Sub

    End Class

#End Region

#End Region

End Class
