' Groups the scanner's nodes into clusters and prepares one build context per cluster. A first
' pass takes each digest that has extra data, feeds its entries from the five indexes into a
' ClusterBuffer and runs that digest's BuildContext. The method then rebuilds the cluster data in
' _nodes from scratch. It links nodes to parents through the object map, turns grouped matches
' into similarity ratios, floods cluster ids from level-1 nodes, places leftover nodes by majority
' vote and merges clusters that mostly overlap. The stages must run in this order because each one
' reads what the previous one left in _nodes. State.OffsetGroups and state.Contexts are filled
' last, before the final callbacks and per-cluster builds run.
Partial Friend NotInheritable Class ApfsScanner
    Inherits AnalysisBase
    Implements IScanner

    Private Sub BuildClusters()
        Dim state As ScanState = Nothing
        Dim buffer As ClusterBuffer = Nothing
        state = New ScanState(state)
        Dim reportIndex As Integer
        ' Only digests with extra data are counted, so the progress text reads "n of total" over
        ' the digests that are actually processed.
        Dim reportTotal As Integer = 0
        reportIndex = 0
        Dim progressText As String = String.Empty
        Dim digestKey As CacheKey
        Dim digest As FileDigest

        ' phase 0 - count digests with extra data
        For i As Integer = 0 To _digests.Count - 1
            If _digests(i).extra IsNot Nothing Then
                reportTotal += 1
            End If
        Next

        ' phase 1 - process each digest
        For i As Integer = 0 To _digests.Count - 1
            ' A new buffer is built from the previous one on every iteration, including iterations
            ' whose digest is then skipped.
            buffer = New ClusterBuffer(buffer)
            digest = _digests(i)
            If digest.extra IsNot Nothing Then
                ' The digest key limits the five ForEachEntry walks below to entries filed under
                ' this digest.
                digestKey = digest.ComputeDigest()
                reportIndex += 1
                progressText = String.Format(StringResolver.Lookup(-2108087496), reportIndex, reportTotal)
                RecordMetric(StringResolver.Lookup(-2108082476), String.Format(StringResolver.Lookup(-2108087526), progressText), -1.0)
                ' The context and its digest are attached before the index walks call back into
                ' buffer, and ProcessInput runs only after all five walks have finished.
                buffer.Context = New BuildContext(Me)
                buffer.Context.digest = digest
                _stringIndex.ForEachEntry(digestKey, AddressOf buffer.OnString)
                _fragmentIndex.ForEachEntry(digestKey, AddressOf buffer.OnFragment)
                _fragmentEntryIndex.ForEachEntry(digestKey, AddressOf buffer.OnFragmentEntry)
                _recordIndex.ForEachEntry(digestKey, AddressOf buffer.OnRecord)
                _referenceIndex.ForEachEntry(digestKey, AddressOf buffer.OnReference)
                buffer.Context.ProcessInput(progressText)
            End If
        Next

        ' Both are cleared here and rebuilt only near the end, once the final clusters exist.
        state.OffsetGroups = Nothing
        state.Contexts = Nothing

        Dim orphanCount As Integer = 0
        Dim leafCount As Integer = 0
        Dim clusterCount As Integer = 0

        ' reset node state
        For Each pair As KeyValuePair(Of Long, NodeInfo) In _nodes
            Dim node As NodeInfo = pair.Value
            ' Clusters, parent ids and similarities are recomputed below from nothing, so a
            ' repeated call does not mix in results from an earlier run.
            node.Clusters.Clear()
            node.ParentIds = Nothing
            node.Similarity.Clear()
        Next
        _rootKeys.Clear()

        ' collect root keys from every index
        Dim stringKeys As SortedDictionary(Of SortedIndex(Of ULong, InternedString).IndexKey, List(Of SortedIndex(Of ULong, InternedString).IndexEntry)) = Nothing
        ' Only groups filed under CacheKey.Empty add root keys. The same pattern repeats for each
        ' of the five indexes. Every root offset later gets a NodeStats entry and an OffsetGroups
        ' row.
        If _stringIndex.Groups.TryGetValue(CacheKey.Empty, stringKeys) Then
            For Each key As SortedIndex(Of ULong, InternedString).IndexKey In stringKeys.Keys
                _rootKeys.Add(key.Offset)
            Next
        End If

        Dim fragmentKeys As SortedDictionary(Of SortedIndex(Of FragmentKey, FragmentValue).IndexKey, List(Of SortedIndex(Of FragmentKey, FragmentValue).IndexEntry)) = Nothing
        If _fragmentIndex.Groups.TryGetValue(CacheKey.Empty, fragmentKeys) Then
            For Each key As SortedIndex(Of FragmentKey, FragmentValue).IndexKey In fragmentKeys.Keys
                _rootKeys.Add(key.Offset)
            Next
        End If

        Dim entryKeys As SortedDictionary(Of SortedIndex(Of ULong, FragmentIndexEntry).IndexKey, List(Of SortedIndex(Of ULong, FragmentIndexEntry).IndexEntry)) = Nothing
        If _fragmentEntryIndex.Groups.TryGetValue(CacheKey.Empty, entryKeys) Then
            For Each key As SortedIndex(Of ULong, FragmentIndexEntry).IndexKey In entryKeys.Keys
                _rootKeys.Add(key.Offset)
            Next
        End If

        Dim recordKeys As SortedDictionary(Of SortedIndex(Of ULong, CacheRecord).IndexKey, List(Of SortedIndex(Of ULong, CacheRecord).IndexEntry)) = Nothing
        If _recordIndex.Groups.TryGetValue(CacheKey.Empty, recordKeys) Then
            For Each key As SortedIndex(Of ULong, CacheRecord).IndexKey In recordKeys.Keys
                _rootKeys.Add(key.Offset)
            Next
        End If

        Dim referenceKeys As SortedDictionary(Of SortedIndex(Of ULong, EntryReference).IndexKey, List(Of SortedIndex(Of ULong, EntryReference).IndexEntry)) = Nothing
        If _referenceIndex.Groups.TryGetValue(CacheKey.Empty, referenceKeys) Then
            For Each key As SortedIndex(Of ULong, EntryReference).IndexKey In referenceKeys.Keys
                _rootKeys.Add(key.Offset)
            Next
        End If

        ' link nodes to their parents
        Dim linkClock As New UptimeClock()
        Dim hitCount As Long = 0
        Dim missCount As Long = 0
        For Each pair As KeyValuePair(Of Long, NodeInfo) In _nodes
            Dim node As NodeInfo = pair.Value
            ' Each cell key resolves to at most one parent, so the list never needs more room than
            ' the cell-key list.
            node.ParentIds = New List(Of Long)(node.CellKeys.Capacity)
            For j As Integer = 0 To node.CellKeys.Count - 1
                Dim cellKey As ULong = node.CellKeys(j)
                Dim cell As Cell = Nothing
                Dim found As Boolean = False
                Dim candidates As SortedList(Of ULong, CacheKey) = Nothing
                ' The match order is an exact transaction id first, then a lone candidate, then
                ' the candidate with the nearest transaction id. For example, a node at
                ' transaction 10 with candidates 7 and 12 gets 12, at distance 2 against 3. On a
                ' tie, such as 8 and 12, the lower key wins because only a strictly smaller
                ' distance replaces the best.
                If Not _objectMap._buckets.TryGetValue(cellKey, candidates) Then
                    found = False
                Else
                    Dim exactKey As CacheKey = Nothing
                    If candidates.TryGetValue(node.TransactionId, exactKey) Then
                        cell = _objectMap._resolver.GetItem(exactKey)
                        found = True
                    ElseIf candidates.Count = 1 Then
                        cell = _objectMap._resolver.GetItem(candidates.Values(0))
                        found = True
                    Else
                        Dim bestDistance As Long = Long.MaxValue
                        Dim bestKey As CacheKey = Nothing
                        For k As Integer = 0 To candidates.Count - 1
                            Dim distance As Long = Math.Abs(CLng(node.TransactionId) - CLng(candidates.Keys(k)))
                            If distance < bestDistance Then
                                bestDistance = distance
                                bestKey = candidates.Values(k)
                            End If
                        Next
                        cell = _objectMap._resolver.GetItem(bestKey)
                        found = True
                    End If
                End If

                If found Then
                    hitCount += 1
                Else
                    missCount += 1
                    ' An unresolved cell key adds no parent id and no child link; it only counts
                    ' as a miss.
                    Continue For
                End If

                ' The block number becomes a byte offset in the same form as the keys of _nodes.
                ' For example, block 5 with a block size of 4096 and a base of 0 gives 20480.
                Dim parentId As Long = cell.Block * BlockSize + BaseOffset
                ' The parent id is kept even when _nodes has no node at that offset; the flood
                ' below skips such ids.
                node.ParentIds.Add(parentId)
                ' Level-0 nodes are never added to a Children list. A child link is made only when
                ' the parent sits exactly one level higher; any other level gap is logged instead.
                If node.Level > 0 Then
                    Dim parent As NodeInfo = Nothing
                    If _nodes.TryGetValue(parentId, parent) Then
                        If parent.Level = node.Level - 1 Then
                            parent.Children.Add(pair.Key)
                        Else
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108084623), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                    End If
                End If
            Next
        Next
        ' The logged miss ratio is misses over all lookups; for example, 5 misses out of 200 gives
        ' 0.025.
        TraceLog.LogMessage(StringResolver.Lookup(-2108084641), missCount, missCount + hitCount, missCount / (missCount + hitCount), linkClock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' gather group statistics
        Dim stageClock As New UptimeClock()
        Dim groups As GroupContext = Nothing
        groups = New GroupContext(groups)
        ' Each root key gets one NodeStats, and all five grouping passes below add to these same
        ' objects.
        groups.Stats = New Dictionary(Of Long, NodeStats)()
        For Each rootKey As Long In _rootKeys
            groups.Stats.Add(rootKey, New NodeStats())
        Next

        RecordMetric(StringResolver.Lookup(-2108082476), StringResolver.Lookup(-2108087852), -1.0)
        groups.StringGroups = New Dictionary(Of CacheKey, List(Of Long))()
        ' Each pass groups one index's CacheKey.Empty entries into offset lists by key, then
        ' processes those lists in parallel against the shared Stats. The string pass uses
        ' ForEachEntry, while the other four use ForEachBinding.
        _stringIndex.ForEachEntry(CacheKey.Empty, AddressOf groups.OnString)
        ProcessGroupsInParallel(StringResolver.Lookup(-2108087876), groups.Stats, groups.StringGroups.Values)

        RecordMetric(StringResolver.Lookup(-2108082476), StringResolver.Lookup(-2108087936), -1.0)
        groups.FragmentGroups = New Dictionary(Of CacheKey, List(Of Long))()
        _fragmentIndex.ForEachBinding(CacheKey.Empty, AddressOf groups.OnFragment)
        ProcessGroupsInParallel(StringResolver.Lookup(-2108088216), groups.Stats, groups.FragmentGroups.Values)

        RecordMetric(StringResolver.Lookup(-2108082476), StringResolver.Lookup(-2108088194), -1.0)
        groups.EntryGroups = New Dictionary(Of CacheKey, List(Of Long))()
        _fragmentEntryIndex.ForEachBinding(CacheKey.Empty, AddressOf groups.OnFragmentEntry)
        ProcessGroupsInParallel(StringResolver.Lookup(-2108088282), groups.Stats, groups.EntryGroups.Values)

        RecordMetric(StringResolver.Lookup(-2108082476), StringResolver.Lookup(-2108088277), -1.0)
        groups.RecordGroups = New Dictionary(Of CacheKey, List(Of Long))()
        _recordIndex.ForEachBinding(CacheKey.Empty, AddressOf groups.OnRecord)
        ProcessGroupsInParallel(StringResolver.Lookup(-2108088301), groups.Stats, groups.RecordGroups.Values)

        RecordMetric(StringResolver.Lookup(-2108082476), StringResolver.Lookup(-2108088095), -1.0)
        groups.ReferenceGroups = New Dictionary(Of CacheKey, List(Of Long))()
        _referenceIndex.ForEachBinding(CacheKey.Empty, AddressOf groups.OnReference)
        ProcessGroupsInParallel(StringResolver.Lookup(-2108088119), groups.Stats, groups.ReferenceGroups.Values)

        RecordMetric(StringResolver.Lookup(-2108082476), StringResolver.Lookup(-2108088155), -1.0)

        ' turn match counts into similarity ratios
        Dim similarityLabel As String = StringResolver.Lookup(-2108088183)
        Dim similarityClock As New UptimeClock()
        For Each statPair As KeyValuePair(Of Long, NodeStats) In groups.Stats
            Dim stats As NodeStats = statPair.Value
            ' Only roots that collected matches get similarities. A Total of zero falls back to
            ' the node's cell-key count, so the ratio is a share of its cells. For example, 30
            ' matches over 120 cell keys gives 0.25.
            If stats.Matches IsNot Nothing Then
                If stats.Total = 0 Then
                    stats.Total = _nodes(statPair.Key).CellKeys.Count
                End If
                Dim target As NodeInfo = _nodes(statPair.Key)
                For Each match As KeyValuePair(Of Long, Integer) In stats.Matches
                    Dim ratio As Double = match.Value / stats.Total
                    ' Similarity was cleared at the start, so Add here never meets a key left over
                    ' from an earlier run.
                    target.Similarity.Add(match.Key, ratio)
                Next
            End If
        Next
        TraceLog.LogMessage(StringResolver.Lookup(-2108087471), similarityLabel, similarityClock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.LogMessage(StringResolver.Lookup(-2108084494), stageClock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Resetting the start time makes the next log measure only the pruning below.
        stageClock.StartedUtc = DateTime.UtcNow

        ' drop weak similarities
        Parallel.ForEach(Of KeyValuePair(Of Long, NodeInfo), List(Of Long))(
            _nodes,
            Function() New List(Of Long)(),
            Function(pair As KeyValuePair(Of Long, NodeInfo), loopState As ParallelLoopState, removed As List(Of Long)) As List(Of Long)
                Dim node As NodeInfo = pair.Value
                If node.Similarity.Count = 0 Then
                    Return removed
                End If
                removed.Clear()
                For Each weight As KeyValuePair(Of Long, Double) In node.Similarity
                    If weight.Value < 0.2 Then
                        removed.Add(weight.Key)
                    End If
                Next
                For k As Integer = 0 To removed.Count - 1
                    node.Similarity.Remove(removed(k))
                Next
                Return removed
            End Function,
            Sub(removed As List(Of Long))
            End Sub)
        TraceLog.LogMessage(StringResolver.Lookup(-2108084576), stageClock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108084464), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' seed clusters and spread them through parents and children
        Dim frontier As New HashSet(Of Long)()
        Dim changed As Boolean
        Do
            Dim seeded As Boolean = False
            frontier.Clear()
            For Each pair As KeyValuePair(Of Long, NodeInfo) In _nodes
                If pair.Value.Level = 1 AndAlso pair.Value.Clusters.Count = 0 Then
                    frontier.Add(pair.Key)
                    pair.Value.Clusters.Add(clusterCount)
                    seeded = True
                    Exit For
                End If
            Next
            If Not seeded Then
                Exit Do
            End If

            ' Each pass tags the children of the frontier nodes, and the ParentIds of non-leaf
            ' frontier nodes that exist in _nodes, with the current id. HashSet.Add returns True
            ' only for a newly tagged node, and only those form the next frontier. The loop stops
            ' after a pass that tags nothing. For example, from seed A with children B and C, pass
            ' 1 tags B and C, and pass 2 finds A already tagged.
            Do
                Dim spreadClock As New UptimeClock()
                changed = False
                Dim visited As New List(Of Long)(frontier.Count)
                Dim added As New HashSet(Of Long)()
                Dim frontierSize As Integer = frontier.Count
                For Each nodeKey As Long In frontier
                    Dim current As NodeInfo = _nodes(nodeKey)
                    visited.Add(nodeKey)
                    ' New nodes go into added and visited nodes into visited, because changing
                    ' frontier while it is being enumerated would throw.
                    For Each childKey As Long In current.Children
                        If _nodes(childKey).Clusters.Add(clusterCount) Then
                            changed = True
                            added.Add(childKey)
                        End If
                    Next
                    If current.Level > 0 Then
                        For Each parentKey As Long In current.ParentIds
                            Dim parent As NodeInfo = Nothing
                            If _nodes.TryGetValue(parentKey, parent) Then
                                If parent.Clusters.Add(clusterCount) Then
                                    changed = True
                                    added.Add(parentKey)
                                End If
                            End If
                        Next
                    End If
                Next
                Dim elapsed As Double = spreadClock.ElapsedSeconds
                For Each addedKey As Long In added
                    frontier.Add(addedKey)
                Next
                added.Clear()
                For k As Integer = 0 To visited.Count - 1
                    frontier.Remove(visited(k))
                Next
                visited.Clear()
                TraceLog.LogMessage(StringResolver.Lookup(-2108084261), clusterCount, elapsed, frontierSize, frontier.Count, changed, Nothing, Nothing, Nothing, Nothing, Nothing)
            Loop While changed

            clusterCount += 1
        Loop

        ' Cluster ids run from 0 to clusterCount-1. Their sets are filled later with leaf offsets
        ' only.
        Dim clusters As New SortedList(Of Integer, HashSet(Of Long))()
        For k As Integer = 0 To clusterCount - 1
            clusters.Add(k, New HashSet(Of Long)())
        Next

        orphanCount = 0
        leafCount = 0
        For Each pair As KeyValuePair(Of Long, NodeInfo) In _nodes
            Dim node As NodeInfo = pair.Value
            ' Leaves without a cluster are counted before voting, so the two logged orphan ratios
            ' show what the vote adds.
            If node.Level = 0 Then
                leafCount += 1
                If node.Clusters.Count = 0 Then
                    orphanCount += 1
                End If
            End If
        Next
        TraceLog.LogMessage(StringResolver.Lookup(-2108084597), orphanCount, leafCount, orphanCount / leafCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108084464), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' assign remaining nodes by majority vote of similar nodes
        Dim voteClock As New UptimeClock()
        Dim assigned As Boolean = False
        Dim votes As New Dictionary(Of Integer, Integer)()
        Dim passCount As Integer = 0
        ' A node takes part only if it has similarities and no cluster. Each similar neighbour
        ' gives one vote for each cluster it belongs to, with no weight from the ratio. A cluster
        ' wins only with more than half the votes. For example, neighbours in {1}, {1} and {2}
        ' give 2 of 3 votes to cluster 1, so the node joins 1. Neighbours in {1} and {2} give 1 of
        ' 2, which is not enough. Passes repeat because a node placed in one pass can sway its
        ' neighbours in the next.
        Do
            assigned = False
            passCount += 1
            For Each pair As KeyValuePair(Of Long, NodeInfo) In _nodes
                Dim node As NodeInfo = pair.Value
                ' Once a node gets a cluster it is skipped in later passes, so every pass either
                ' places at least one new node or ends the loop.
                If node.Similarity.Count <> 0 AndAlso node.Clusters.Count <= 0 Then
                    Dim voteTotal As Integer = 0
                    Dim bestCluster As Integer = -1
                    Dim bestVotes As Integer = 0
                    votes.Clear()
                    For Each weight As KeyValuePair(Of Long, Double) In node.Similarity
                        Dim neighbour As NodeInfo = _nodes(weight.Key)
                        For Each clusterId As Integer In neighbour.Clusters
                            voteTotal += 1
                            Dim count As Integer = 0
                            votes.TryGetValue(clusterId, count)
                            votes(clusterId) = count + 1
                            If count + 1 > bestVotes Then
                                bestCluster = clusterId
                                bestVotes = count + 1
                            End If
                        Next
                    Next
                    If bestVotes > voteTotal / 2 AndAlso bestVotes > 0 Then
                        node.Clusters.Add(bestCluster)
                        assigned = True
                    End If
                End If
            Next
        Loop While assigned
        TraceLog.LogMessage(StringResolver.Lookup(-2108087986), voteClock.ElapsedSeconds, passCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Leaves that no index node reaches and no vote placed, such as the root leaf of a small
        ' volume's tree, make one cluster together.
        For Each pair As KeyValuePair(Of Long, NodeInfo) In _nodes
            If pair.Value.Level = 0 AndAlso pair.Value.Clusters.Count = 0 Then
                ' This catch-all cluster takes id clusterCount, one past the last flooded id, and
                ' its set is created only once.
                If Not clusters.ContainsKey(clusterCount) Then clusters.Add(clusterCount, New HashSet(Of Long)())
                pair.Value.Clusters.Add(clusterCount)
            End If
        Next

        orphanCount = 0
        leafCount = 0
        ' Only leaves are written into the cluster sets. The cluster ids on higher-level nodes
        ' serve only to spread clusters and to vote.
        For Each pair As KeyValuePair(Of Long, NodeInfo) In _nodes
            Dim node As NodeInfo = pair.Value
            If node.Level = 0 Then
                leafCount += 1
                If node.Clusters.Count = 0 Then
                    orphanCount += 1
                Else
                    For Each clusterId As Integer In node.Clusters
                        clusters(clusterId).Add(pair.Key)
                    Next
                End If
            End If
        Next
        TraceLog.LogMessage(StringResolver.Lookup(-2108088007), orphanCount, leafCount, orphanCount / leafCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' remove empty clusters
        Dim emptyClusters As New List(Of Integer)()
        For Each cluster As KeyValuePair(Of Integer, HashSet(Of Long)) In clusters
            If cluster.Value.Count = 0 Then
                emptyClusters.Add(cluster.Key)
            End If
        Next
        TraceLog.LogMessage(StringResolver.Lookup(-2108087818), emptyClusters.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        For Each clusterId As Integer In emptyClusters
            clusters.Remove(clusterId)
        Next

        ' merge clusters that mostly overlap
        Dim merged As List(Of Integer)
        ' Overlap(a)(b) is the share of a's leaves that also lie in b. For example, a with 10
        ' leaves, b with 40 and 9 in common gives 0.9 one way and 0.225 the other, so a is copied
        ' into b. The matrix is indexed by position in the SortedList, which stays valid because
        ' removals wait until after the pass. Passes repeat until one merges nothing.
        Do
            TraceLog.WriteToFile(StringResolver.Lookup(-2108084464), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For Each cluster As KeyValuePair(Of Integer, HashSet(Of Long)) In clusters
                TraceLog.WriteToFile(StringResolver.Lookup(-2108084284), cluster.Key, cluster.Value.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            Dim overlap As Double()() = New Double(clusters.Count - 1)() {}
            For k As Integer = 0 To clusters.Count - 1
                overlap(k) = New Double(clusters.Count - 1) {}
            Next

            For first As Integer = 0 To clusters.Count - 1
                For second As Integer = first + 1 To clusters.Count - 1
                    Dim firstSet As HashSet(Of Long) = clusters.Values(first)
                    Dim secondSet As HashSet(Of Long) = clusters.Values(second)
                    Dim firstCount As Integer = firstSet.Count
                    Dim secondCount As Integer = secondSet.Count
                    Dim common As Integer = firstSet.Intersect(secondSet).Count()
                    overlap(first)(second) = common / firstCount
                    overlap(second)(first) = common / secondCount
                Next
            Next

            Dim absorbed As New HashSet(Of Integer)()
            merged = New List(Of Integer)()
            For first As Integer = 0 To clusters.Count - 1
                If Not absorbed.Contains(first) Then
                    For second As Integer = 0 To clusters.Count - 1
                        If second <> first AndAlso Not absorbed.Contains(second) AndAlso overlap(first)(second) > 0.8 Then
                            ' A pass marks both the receiving and the giving cluster as absorbed.
                            ' The giving cluster (first) is removed after the pass, and it may be
                            ' copied into several receivers in the same pass. Its key can then
                            ' appear in merged more than once; SortedList.Remove does nothing for
                            ' a key that is already gone.
                            absorbed.Add(second)
                            absorbed.Add(first)
                            ' Merged holds cluster keys, not positions, because the removal loop
                            ' below works by key.
                            merged.Add(clusters.Keys(first))
                            clusters.Values(second).UnionWith(clusters.Values(first))
                        End If
                    Next
                End If
            Next

            For Each clusterId As Integer In merged
                clusters.Remove(clusterId)
            Next
        Loop While merged.Count > 0

        ' map each root key to the clusters holding it
        Dim rootIds As Long() = _rootKeys.ToArray()
        ' Sorting first means the SortedList receives keys in ascending order. Each root offset
        ' maps to the ids of every cluster whose leaf set contains it, or to an empty array if no
        ' cluster does.
        Array.Sort(rootIds)
        state.OffsetGroups = New SortedList(Of Long, Integer())(rootIds.Length)
        Dim memberships As New List(Of Integer)()
        For k As Integer = 0 To rootIds.Length - 1
            Dim rootId As Long = rootIds(k)
            memberships.Clear()
            For Each cluster As KeyValuePair(Of Integer, HashSet(Of Long)) In clusters
                If cluster.Value.Contains(rootId) Then
                    memberships.Add(cluster.Key)
                End If
            Next
            state.OffsetGroups.Add(rootId, memberships.ToArray())
        Next

        ' One fresh BuildContext is made for each surviving cluster, keyed by cluster id. Ids may
        ' have gaps after empty and merged clusters are removed.
        state.Contexts = New SortedList(Of Integer, BuildContext)()
        Dim contextCount As Integer = Contexts.Length
        For Each clusterId As Integer In clusters.Keys
            state.Contexts.Add(clusterId, New BuildContext(Me))
            contextCount += 1
        Next

        Dim stringHits As Integer = 0
        Dim fragmentHits As Integer = 0
        Dim entryHits As Integer = 0
        ' The counters are zeroed before the five state callbacks walk every CacheKey.Empty entry,
        ' and their ratios are logged after all five walks finish.
        state.MatchedCount = 0
        state.UnmatchedCount = 0
        state.LinkedCount = 0
        state.UnlinkedCount = 0
        _stringIndex.ForEachEntry(CacheKey.Empty, AddressOf state.OnString)
        _fragmentIndex.ForEachEntry(CacheKey.Empty, AddressOf state.OnFragment)
        _fragmentEntryIndex.ForEachEntry(CacheKey.Empty, AddressOf state.OnFragmentEntry)
        _recordIndex.ForEachEntry(CacheKey.Empty, AddressOf state.OnRecord)
        _referenceIndex.ForEachEntry(CacheKey.Empty, AddressOf state.OnReference)
        TraceLog.LogMessage(StringResolver.Lookup(-2108087306), stringHits / (0 + stringHits), fragmentHits / (0 + fragmentHits), entryHits / (0 + entryHits), state.MatchedCount / (state.UnmatchedCount + state.MatchedCount), state.LinkedCount / (state.UnlinkedCount + state.LinkedCount), Nothing, Nothing, Nothing, Nothing, Nothing)

        ' build each cluster
        reportIndex = 0
        ' Each cluster context is built in ascending cluster-id order, with its own progress text
        ' of "n of total" clusters.
        reportTotal = state.Contexts.Count
        For Each entry As KeyValuePair(Of Integer, BuildContext) In state.Contexts
            reportIndex += 1
            progressText = String.Format(StringResolver.Lookup(-2108087408), reportIndex, reportTotal)
            entry.Value.ProcessInput(progressText)
        Next
    End Sub

End Class
