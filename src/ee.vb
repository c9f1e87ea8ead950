' Builds per-source document and tree structures from pages and ranges. The shared constructor
' first checks four checksum routines against fixed results for all-zero and all-0xFF 4096-byte
' buffers. BuildTree calls BuildDocument, which scores and filters ranges, lets each key entry
' vote for a (Guid, position) pair per slot, keeps the best-scoring slot per Guid and stores an
' ee.ek built from the chosen documents and ranges. It then makes one node per volume, an
' "unknown" node and per-parent nodes, and links each node under its parent. ee.ek maps offsets
' back to document indexes and rebuilds a failed 4096-byte page from its other copies.
#Region "Class ee"

Partial Public NotInheritable Class ee
    Inherits aax

    Shared Sub New()
        bpg = New ee.gj()
        bqg = New LongList()

        ' Two 4096-byte buffers, one all zero and one all 0xFF, give each routine two fixed inputs
        ' whose low 32 bits must equal the constants below.
        Dim zeros As Byte() = New Byte(4095) {}
        Dim ones As Byte() = New Byte(4095) {}

        For index As Integer = 0 To 4095
            ones(index) = 255
        Next

        ' Only the low 32 bits of the 64-bit results are compared, so higher bits may differ
        ' without failing the check.
        Trace.Assert(853064667UI = CUInt(NativeMethods.khn(zeros, 0, zeros.Length, 0UL) And &HFFFFFFFFUL))
        Trace.Assert(1115828767UI = CUInt(NativeMethods.khn(ones, 0, ones.Length, 0UL) And &HFFFFFFFFUL))
        Trace.Assert(2997649325UI = CUInt(amt.kvz(zeros, 0UI, CUInt(zeros.Length)) And &HFFFFFFFFUL))
        Trace.Assert(3280894708UI = CUInt(amt.kvz(ones, 0UI, CUInt(ones.Length)) And &HFFFFFFFFUL))
        Trace.Assert(2464050792UI = ajx.kdu(zeros, 0, zeros.Length))
        Trace.Assert(2496799518UI = ajx.kdu(ones, 0, ones.Length))
        Trace.Assert(2566472073UI = yt.hql(0UI, zeros, 0, zeros.Length))
        Trace.Assert(633470483UI = yt.hql(0UI, ones, 0, ones.Length))
    End Sub

    ''' <summary>
    ''' Cuts source into up to three pieces around [start, end), where cdm acts as the start, cdn as
    ''' the length and cdq() as the end. Example: cdm 100, cdn 50, start 120, end 130 gives before
    ''' (100, 20), middle (120, 10), after (130, 20). before and after stay Nothing when their
    ''' length is zero.
    ''' </summary>
    Private Shared Sub SplitRange(Of T As ee.gk)(ByVal source As T, ByVal start As Long, ByVal [end] As Long, ByRef before As T, ByRef middle As T, ByRef after As T)
        Trace.Assert(start >= source.cdm, StringTable.asl(36945756))
        Trace.Assert([end] <= source.cdq(), StringTable.asl(36945736))
        before = Nothing
        after = Nothing

        Dim beforeLength As Long = start - source.cdm
        Dim middleLength As Long = [end] - start
        Dim afterLength As Long = source.cdq() - [end]

        Trace.Assert(beforeLength >= 0L)
        ' The middle piece must be non-empty, so start = end fails here even though both bounds
        ' checks pass.
        Trace.Assert(middleLength > 0L)
        Trace.Assert(afterLength >= 0L)

        If beforeLength > 0L Then
            ' Each piece comes from source's __n54066af1ff638c84ae5c8d2a() and is then adjusted.
            ' before keeps the source start and only has its length cut.
            before = DirectCast(source.__n54066af1ff638c84ae5c8d2a(), T)
            before.cdn = beforeLength
        End If

        middle = DirectCast(source.__n54066af1ff638c84ae5c8d2a(), T)
        middle.cdm += beforeLength
        ' cdo is shifted by the same amount as cdm, so the two offsets keep the same distance
        ' apart in every piece.
        middle.cdo += beforeLength
        middle.cdn = middleLength

        If afterLength > 0L Then
            after = DirectCast(source.__n54066af1ff638c84ae5c8d2a(), T)
            after.cdm += (beforeLength + middleLength)
            after.cdo += (beforeLength + middleLength)
            after.cdn = afterLength
        End If
    End Sub

    ''' <summary>
    ''' Walks the ranges in list order and folds each one into the previous kept range when bsa says
    ''' they may join, so the input should already be sorted. Example: kept (0, 4096) and current
    ''' (4096, 8192) become (0, 12288).
    ''' </summary>
    Private Sub MergeAdjacent(ByVal ranges As List(Of ee.gz))
        Dim merged As New List(Of ee.gz)(ranges.Count)

        For index As Integer = 0 To ranges.Count - 1
            Dim current As ee.gz = ranges(index)

            If merged.Count > 0 AndAlso bsa(current, merged(merged.Count - 1)) Then
                ' The kept range is extended to the current range's end. Because the list holds
                ' the same objects, this changes a range that came from the input list.
                merged(merged.Count - 1).cdn = current.cdq() - merged(merged.Count - 1).cdm
                Trace.Assert(merged(merged.Count - 1).cdn > 0L)
            Else
                merged.Add(current)
            End If
        Next

        ' BuildDocument reads extraRanges again after this call, so the merged result has to reach
        ' ranges through this call.
        ByteUtilities.dkz(merged, ranges)
    End Sub

    ''' <summary>
    ''' ranges must be empty on entry. It is filled from source.cez, filtered, voted over and
    ''' finally handed to the new ee.ek together with the chosen documents.
    ''' </summary>
    Private Sub BuildDocument(ByVal source As ee.gq, ByVal ranges As List(Of ee.gz))
        Dim buildState As ee.fm = New ee.fm(Nothing)
        buildState.bww = source
        buildState.bwv = ranges

        Trace.Assert(buildState.bwv.Count = 0)

        Logger.ktj(StringTable.asl(36944595), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim usedGuids As New HashSet(Of Guid)()

        buildState.bww.cfo(True)
        ' Sorting before grouping keeps each key's list in sorted cfg order.
        buildState.bww.cfg.Sort()

        ' Groups entries by chg so that the vote loop can find every entry for a key with one
        ' lookup.
        Dim entriesByKey As New Dictionary(Of Long, List(Of ee.gy))(buildState.bww.cfg.Count)

        For index As Integer = 0 To buildState.bww.cfg.Count - 1
            Dim entry As ee.gy = buildState.bww.cfg(index)
            Dim entries As List(Of ee.gy) = Nothing

            If Not entriesByKey.TryGetValue(entry.chg, entries) Then
                entries = New List(Of ee.gy)()
                entriesByKey.Add(entry.chg, entries)
            End If

            entries.Add(entry)
        Next

        buildState.bwv.AddRange(buildState.bww.cez)
        brj(buildState.bwv)

        Dim extraRanges As New List(Of ee.gz)()

        ' With bpi set, a range is kept only when bqn scores it above 0.5 over its whole length.
        If bpi Then
            bsc(buildState.bww)

            Dim rejected As New List(Of ee.gz)()
            Dim pages As New LongList(buildState.bww.cfc)
            Dim accepted As Integer = 0
            Dim started As DateTime = Now

            For Each range As ee.gz In buildState.bwv
                If bqn(buildState.bww, range, 0L, range.cdn) > 0.5 Then
                    If Not bpj Then
                        ' Range start and length are passed as 4096-byte page counts, so cdm 8192
                        ' and cdn 12288 give (2, 3). Integer division drops any partial page.
                        pages.hqr(range.cdm \ 4096L, range.cdn \ 4096L)
                    End If

                    accepted += 1
                Else
                    rejected.Add(range)
                End If
            Next

            Logger.kte(StringTable.asl(36944637), Now.Subtract(started).TotalSeconds, pages.npc, pages.npd, accepted, buildState.bwv.Count, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Rejected ranges are removed after the loop, because removing them from the list
            ' inside its own For Each would throw.
            For Each range As ee.gz In rejected
                buildState.bwv.Remove(range)
            Next

            ' The new ranges from bre are sorted first, because MergeAdjacent only joins
            ' neighbours in list order.
            bre(buildState.bww, pages, extraRanges)
            extraRanges.Sort()
            MergeAdjacent(extraRanges)
        End If

        If bpj Then
            buildState.bwv.Sort()
            extraRanges.Sort()

            brx(StringTable.asl(36944754), buildState.bwv, Nothing)
            brx(StringTable.asl(36944776), extraRanges, buildState.bwv)

            ' Clearing bwv after brx makes the per-range passes and the voting below see no
            ' ranges, so only extraRanges can reach the result.
            buildState.bwv.Clear()
        End If

        buildState.bwx = buildState.bww.cfa.ToArray()
        Array.Sort(buildState.bwx)

        ' bwz runs once per range index in parallel. The Guid collection below reads chn only
        ' after Parallel.For has finished.
        Parallel.For(0, buildState.bwv.Count, New Action(Of Integer)(AddressOf buildState.bwz))

        For index As Integer = 0 To buildState.bwv.Count - 1
            Dim range As ee.gz = buildState.bwv(index)

            If range.chn IsNot Nothing Then
                For slot As Integer = 0 To range.chn.Length - 1
                    usedGuids.Add(range.chn(slot).cgy)
                Next
            End If
        Next

        Logger.ktj(StringTable.asl(36944819), usedGuids.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' One vote tally per ido slot. Each entry's chh picks the tally it votes into.
        Dim votes As ajt(Of ee.hc)() = New ajt(Of ee.hc)(ido.Length - 1) {}

        For index As Integer = 0 To votes.Length - 1
            votes(index) = New ajt(Of ee.hc)()
        Next

        For index As Integer = 0 To buildState.bwv.Count - 1
            Dim range As ee.gz = buildState.bwv(index)

            If range.chn IsNot Nothing AndAlso range.cho.Count <> 0 Then
                Dim guids As New List(Of Guid)()
                Dim offsets As New List(Of Long)()

                For keyIndex As Integer = 0 To range.cho.Count - 1
                    Dim key As Long = range.cho(keyIndex)
                    ' The indexer throws if a key in cho has no entry in cfg.
                    Dim entries As List(Of ee.gy) = entriesByKey(key)

                    guids.Clear()
                    offsets.Clear()
                    range.chq(key, guids, offsets)

                    For offsetIndex As Integer = 0 To offsets.Count - 1
                        For entryIndex As Integer = 0 To entries.Count - 1
                            ' The voted position is the entry's chi minus the range's offset for
                            ' that Guid. Example: chi 10000 and offset 4000 give 6000.
                            Dim position As Long = entries(entryIndex).chi - offsets(offsetIndex)
                            votes(entries(entryIndex).chh).kcj(New ee.hc(guids(offsetIndex), position))
                        Next
                    Next
                Next
            End If
        Next

        Dim bestDocuments As New Dictionary(Of Guid, Document)()
        Dim bestScores As New Dictionary(Of Guid, Long)()

        For slot As Integer = 0 To votes.Length - 1
            Dim tally As ajt(Of ee.hc) = votes(slot)

            Logger.kte(StringTable.asl(36944861), slot, tally.kck(), tally.kcl(), tally.kcm(), tally.kcn(), Nothing, Nothing, Nothing, Nothing, Nothing)

            ' A slot with no votes adds no document.
            If tally.kcl() = 0L Then
                Logger.ktj(StringTable.asl(36942876), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                Dim documentId As Guid = tally.kck().cif
                Dim chosen As Document = Nothing
                Dim candidate As Document

                ' A winning position of 0 uses the slot's ido document as is. Any other position
                ' wraps it in SegmentCandidateCollector at that position.
                If tally.kck().cig = 0L Then
                    candidate = ido(slot)
                Else
                    candidate = New SegmentCandidateCollector(ido(slot), tally.kck().cig)
                End If

                ' Per Guid only the slot with the highest kcl() is kept. Because the test is a
                ' strict less-than, a tie keeps the earlier slot. Example: slot 0 and slot 2 with
                ' 5 votes each keep slot 0, and slot 3 with 7 votes then replaces it.
                If Not bestScores.ContainsKey(documentId) Then
                    Logger.ktj(StringTable.asl(36942854), documentId, slot, tally.kck().cig, tally.kcl(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    chosen = candidate
                ElseIf bestScores(documentId) < tally.kcl() Then
                    Logger.ktj(StringTable.asl(36942973), documentId, slot, tally.kck().cig, tally.kcl(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    chosen = candidate
                Else
                    Logger.ktj(StringTable.asl(36943030), documentId, slot, tally.kck().cig, tally.kcl(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If

                If chosen IsNot Nothing Then
                    bestDocuments(documentId) = chosen
                    bestScores(documentId) = tally.kcl()
                End If
            End If
        Next

        Dim documents As New List(Of Document)()
        ' bwy maps each chosen Guid to its index in documents, so the two always agree.
        buildState.bwy = New Dictionary(Of Guid, Integer)()

        For Each pair As KeyValuePair(Of Guid, Document) In bestDocuments
            buildState.bwy.Add(pair.Key, documents.Count)
            documents.Add(pair.Value)
        Next

        Logger.ktj(StringTable.asl(36943078), documents.Count, buildState.bwv.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' bxa runs after bwy is built. CollectPages also turns Guids into document indexes through
        ' a map.
        Parallel.For(0, buildState.bwv.Count, New Action(Of Integer)(AddressOf buildState.bxa))

        If extraRanges.Count > 0 Then
            ' The full ido list is appended after the chosen documents, so non-negative cgz
            ' indexes in extra ranges are shifted by that count. Example: with 3 chosen documents,
            ' cgz 1 becomes 4, which is ido(1). Negative values are left unchanged. chn is read
            ' without a null check here.
            Dim offset As Integer = documents.Count

            For index As Integer = 0 To extraRanges.Count - 1
                Dim range As ee.gz = extraRanges(index)

                For slot As Integer = 0 To range.chn.Length - 1
                    If range.chn(slot).cgz >= 0 Then
                        range.chn(slot).cgz += offset
                    End If
                Next
            Next

            documents.AddRange(ido)
            buildState.bwv.AddRange(extraRanges)
            brj(buildState.bwv)
        End If

        brh(buildState.bwv)

        buildState.bww.cev = New ee.ek(buildState.bww, buildState.bwy, documents.ToArray(), buildState.bwv.ToArray())
    End Sub

    ''' <summary>
    ''' Does all of its work only when cfh() is false. It builds the document first, then creates
    ''' and links the nodes, and finally runs the bsh, bwd and bsk passes in that order.
    ''' </summary>
    Private Sub BuildTree(ByVal source As ee.gq)
        Dim treeState As ee.fi = New ee.fi(Nothing)
        treeState.bwc = Me
        treeState.bvy = source

        Dim volumeState As ee.fl = Nothing
        Dim parentInfo As ee.fz = Nothing
        Dim nodeInfo As ee.fz = Nothing

        If Not treeState.bvy.cfh() Then
            bsj(treeState.bvy)

            Dim ranges As New List(Of ee.gz)()

            BuildDocument(treeState.bvy, ranges)
            bsg(treeState.bvy, ranges)

            Dim pagesByVolume As Dictionary(Of Long, ade(Of Long)) = bsm(treeState.bvy)

            Dim nodes As New Dictionary(Of Long, Dictionary(Of Long, ee.fv))()
            treeState.bvz = New Dictionary(Of Long, ee.fv)()
            treeState.bwa = New Dictionary(Of Long, ee.fv)()

            ' Each volume gets a numbered volume node under the root and an "unknown" node under
            ' that volume node. Every link pairs the parent's lpm.Add with the child's jfs call.
            For Each volume As KeyValuePair(Of Long, LongPairMap(Of Long, ee.fz)) In treeState.bvy.cex
                Dim volumeId As Long = volume.Key

                If Not nodes.ContainsKey(volumeId) Then
                    nodes.Add(volumeId, New Dictionary(Of Long, ee.fv)())

                    Dim volumeNode As New ee.fv(Me, volumeId) With {.kb = String.Format(StringTable.asl(36931198), volumeId)}
                    Dim unknownNode As New ee.fv(Me, volumeId) With {.kb = StringTable.asl(36943516)}

                    treeState.bvz.Add(volumeId, volumeNode)
                    treeState.bwa.Add(volumeId, unknownNode)
                    treeState.bvz(volumeId).lpm.Add(unknownNode)

                    unknownNode.jfs(volumeNode)
                    __ne233a55cac8aab97af53deac().lpm.Add(volumeNode)

                    volumeNode.jfs(__ne233a55cac8aab97af53deac())
                End If

                Dim children As Dictionary(Of Long, ee.fv) = nodes(volumeId)
                ' lastParent skips repeated work when consecutive entries share the same cbb.
                ' Entries whose key or cbb equals 256 get no parent node here.
                Dim lastParent As Long = 0L

                For Each entry As KeyValuePair(Of Long, ee.fz) In volume.Value
                    Dim entryKey As Long = entry.Key
                    Dim info As ee.fz = entry.Value

                    If entryKey <> 256L AndAlso info.cbb <> 256L AndAlso lastParent <> info.cbb Then
                        lastParent = info.cbb

                        If Not children.ContainsKey(info.cbb) Then
                            Dim node As New ee.fv(Me, volumeId)

                            children.Add(info.cbb, node)

                            ' The node is labelled from parentInfo.cbc through jfv when cfl finds
                            ' the parent. Otherwise the label is the formatted parent number.
                            If treeState.bvy.cfl(volumeId, info.cbb, parentInfo) Then
                                node.jfv(parentInfo.cbc)
                            Else
                                node.kb = String.Format(StringTable.asl(36931198), info.cbb)
                            End If
                        End If
                    End If
                Next
            Next

            ' This repeats the node setup for volumes that only appear in the page map, so both
            ' blocks must stay the same. Afterwards every page-map volume has an entry in nodes,
            ' which the assertion below relies on.
            For Each volumeId As Long In pagesByVolume.Keys
                If Not nodes.ContainsKey(volumeId) Then
                    nodes.Add(volumeId, New Dictionary(Of Long, ee.fv)())

                    Dim volumeNode As New ee.fv(Me, volumeId) With {.kb = String.Format(StringTable.asl(36931198), volumeId)}
                    Dim unknownNode As New ee.fv(Me, volumeId) With {.kb = StringTable.asl(36943516)}

                    treeState.bvz.Add(volumeId, volumeNode)
                    treeState.bwa.Add(volumeId, unknownNode)
                    treeState.bvz(volumeId).lpm.Add(unknownNode)

                    unknownNode.jfs(volumeNode)
                    __ne233a55cac8aab97af53deac().lpm.Add(volumeNode)

                    volumeNode.jfs(__ne233a55cac8aab97af53deac())
                End If
            Next

            ' Gives treeState 128 separate NumberNameCheck.bf instances.
            treeState.bwb = New NumberNameCheck.bf(127) {}

            For index As Integer = 0 To 127
                treeState.bwb(index) = New NumberNameCheck.bf()
            Next

            For Each volumePages As KeyValuePair(Of Long, ade(Of Long)) In pagesByVolume
                ' A new ee.fl is made for each volume and receives the previous one.
                ' Parallel.ForEach finishes before the next volume starts, so the per-page bwu
                ' calls only see the current volume's fields.
                volumeState = New ee.fl(volumeState)
                volumeState.bwt = treeState
                volumeState.bwq = volumePages.Key

                Trace.Assert(nodes.ContainsKey(volumeState.bwq), StringTable.asl(36943497))

                volumeState.bws = nodes(volumeState.bwq)
                volumeState.bwr = Nothing

                ' A volume missing from cex or cey gets an empty map, so bwu always sees non-null
                ' maps.
                If Not volumeState.bwt.bvy.cex.TryGetValue(volumeState.bwq, volumeState.bwr) Then
                    volumeState.bwr = New LongPairMap(Of Long, ee.fz)()
                End If

                volumeState.bwp = Nothing

                If Not volumeState.bwt.bvy.cey.TryGetValue(volumeState.bwq, volumeState.bwp) Then
                    volumeState.bwp = New LongPairMap(Of Long, ee.hb)()
                End If

                Parallel.ForEach(volumePages.Value, New Action(Of Long)(AddressOf volumeState.bwu))
            Next

            For Each volumeNodes As KeyValuePair(Of Long, Dictionary(Of Long, ee.fv)) In nodes
                Dim volumeId As Long = volumeNodes.Key

                For Each child As KeyValuePair(Of Long, ee.fv) In volumeNodes.Value
                    Dim parent As ee.fv = Nothing
                    Dim childKey As Long = child.Key

                    ' A node whose cbb is 256 goes directly under the volume node. A node goes
                    ' under another node only when cbb names a different node that exists.
                    ' Everything else, including nodes that cfl does not find, goes under the
                    ' unknown node.
                    If treeState.bvy.cfl(volumeId, childKey, nodeInfo) Then
                        If nodeInfo.cbb = 256L Then
                            parent = treeState.bvz(volumeId)
                        ElseIf nodeInfo.cbb <> childKey AndAlso nodes(volumeId).ContainsKey(nodeInfo.cbb) Then
                            parent = nodes(volumeId)(nodeInfo.cbb)
                        End If
                    End If

                    If parent Is Nothing Then
                        parent = treeState.bwa(volumeId)
                    End If

                    parent.lpm.Add(child.Value)
                    child.Value.jfs(parent)
                Next
            Next

            ' bsh runs on all nodes first. Then bwd and bsk run per volume node, each pass
            ' finishing before the next starts.
            For Each volumeNodes As KeyValuePair(Of Long, Dictionary(Of Long, ee.fv)) In nodes
                Parallel.ForEach(volumeNodes.Value, Sub(pair As KeyValuePair(Of Long, ee.fv))
                                                        bsh(pair.Value)
                                                    End Sub)
            Next

            Parallel.ForEach(treeState.bvz, New Action(Of KeyValuePair(Of Long, ee.fv))(AddressOf treeState.bwd))
            Parallel.ForEach(treeState.bvz, Sub(pair As KeyValuePair(Of Long, ee.fv))
                                                bsk(pair.Value)
                                            End Sub)
        End If
    End Sub

    Partial Private NotInheritable Class ek
        Inherits Document

        ''' <summary>
        ''' Adds one document index and offset for each Guid of the range holding offset that bsy
        ''' knows. Unknown Guids are skipped, so the two output lists stay parallel. Offsets outside
        ''' [0, __n6a286ce7be832205414c2197()) add nothing.
        ''' </summary>
        Friend Sub CollectPages(ByVal offset As Long, ByVal documentIndexes As List(Of Integer), ByVal documentOffsets As List(Of Long))
            If offset >= 0L AndAlso offset < __n6a286ce7be832205414c2197() Then
                Dim index As Integer
                Dim range As ee.gz
                Dim slot As Integer = btk(offset)

                ' The lock on bta(slot) covers the shared btb(slot) search key while its cdm is
                ' set and used.
                SyncLock bta(slot)
                    btb(slot).cdm = offset
                    Array.BinarySearch(bsw, btb(slot))
                End SyncLock

                range = btm(offset)
                ' Any offset in the valid span must be covered by some range, or this assertion
                ' fails.
                Trace.Assert(range IsNot Nothing, StringTable.asl(36932282))

                If range.chn IsNot Nothing AndAlso range.chn.Length <> 0 Then
                    Dim guids As New List(Of Guid)()
                    Dim offsets As New List(Of Long)()

                    range.chq(offset, guids, offsets)

                    For index = 0 To guids.Count - 1
                        Dim documentIndex As Integer

                        If bsy.TryGetValue(guids(index), documentIndex) Then
                            documentIndexes.Add(documentIndex)
                            documentOffsets.Add(offsets(index))
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only acts when state.buo() is true. The first loop marks copies to read, and the second
        ''' loop issues the reads, so the order of the two loops matters.
        ''' </summary>
        Friend Overrides Sub ApplyPlan(ByVal plan As Document.qq)
            Dim group As ee.ek.eq
            Dim request As ee.ek.es
            Dim state As ee.ek.er = DirectCast(plan, ee.ek.er)

            If state.buo() Then
                For index As Integer = 0 To bsv.Length - 1
                    bsv(index).ezx()
                Next

                For groupIndex As Integer = 0 To state.buk.Count - 1
                    group = state.buk(groupIndex)

                    ' A group with no copies must already be marked Failed.
                    If group.bui.Count = 0 Then
                        Trace.Assert(group.bua = ee.ek.en.Failed)
                    ElseIf group.bui(group.buh).but.fam Then
                        group.bua = ee.ek.en.Resolved
                        group.bug = group.bui(group.buh).bus
                    Else
                        For copyIndex As Integer = 0 To group.bui.Count - 1
                            group.bui(copyIndex).buu = True
                        Next
                    End If
                Next

                For requestIndex As Integer = 0 To state.bul.Count - 1
                    request = state.bul(requestIndex)

                    ' A request is issued only when it is marked and has no result object yet. It
                    ' reads 4096 bytes into bus through the bsv entry picked by buq.
                    If request.buu AndAlso request.but Is Nothing Then
                        request.but = New Document.qp()
                        bsv(request.buq).ezw(request.bur, 4096L, request.bus, 0L, request.but)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds a group's target page from its other copies when at most two copies failed.
        ''' Otherwise the group is marked Failed.
        ''' </summary>
        Private Shared Sub ReconstructPage(ByVal group As ee.ek.eq)
            Dim copyIndex, failedCount, copyCount, sourceIndex, blockIndex As Integer
            Dim page As Byte() = New Byte(4095) {}
            Dim summary As String = String.Format(StringTable.asl(36932278), group.bui.Count)

            failedCount = 0

            Dim otherFailed As Integer
            Dim blocks As Byte()()
            Dim targetIndex As Integer = group.buh

            otherFailed = 0
            copyCount = group.bui.Count

            For copyIndex = 0 To copyCount - 1
                ' A copy counts as failed when its but value is false. otherFailed holds the last
                ' failed copy index other than the target.
                summary &= String.Format(StringTable.asl(36932315), IIf(CBool(group.bui(copyIndex).but), StringTable.asl(36932303), StringTable.asl(36932295)), copyIndex, IIf(CBool(group.bui(copyIndex).but), StringTable.asl(36932303), StringTable.asl(36932295)))

                If Not group.bui(copyIndex).but Then
                    failedCount += 1

                    If copyIndex <> targetIndex Then
                        otherFailed = copyIndex
                    End If
                End If
            Next

            Logger.ktj(StringTable.asl(36932351), summary, failedCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Trace.Assert(failedCount > 0)

            ' And binds tighter than Or, so this means one failure, or two failures where the
            ' other one is the last copy. Example: 4 copies, target 1, copies 1 and 3 failed, so
            ' copies 0 and 2 are combined.
            If failedCount = 1 Or failedCount = 2 And otherFailed = copyCount - 1 Then
                ' The last copy is never combined here, and neither is the target.
                For sourceIndex = 0 To copyCount - 2
                    If sourceIndex <> group.buh Then
                        NativeMethods.kho(page, group.bui(sourceIndex).bus, 0, 0, 4096)
                    End If
                Next

                group.bug = page
                group.bua = ee.ek.en.Resolved
                Return
            End If

            ' Any other two-failure case goes through ee.gs.cgm with both failed indexes and all
            ' copy buffers. The target's buffer is then copied into page.
            If failedCount = 2 Then
                blocks = New Byte(copyCount - 1)() {}

                For blockIndex = 0 To copyCount - 1
                    blocks(blockIndex) = group.bui(blockIndex).bus
                Next

                ee.gs.cgm(copyCount, targetIndex, otherFailed, blocks)
                Array.Copy(blocks(group.buh), page, 4096)

                group.bug = page
                group.bua = ee.ek.en.Resolved
                Return
            End If

            group.bua = ee.ek.en.Failed
        End Sub
    End Class

End Class

#End Region
