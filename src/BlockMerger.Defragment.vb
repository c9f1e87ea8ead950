' Extends the block list by repeatedly building new blocks from used space that is still
' uncovered, then stretching one new block forward over units whose stored header already matches
' the on-disk checksum. Each round collects used intervals at or after lasttarget, up to a
' 16,000,000-unit budget, and hands them to RebuildStripes to get candidate blocks. It then tries
' to extend the last candidate after sorting, removes every candidate's range from usedBlocks and
' appends the candidates to buf. lasttarget only moves forward, so the rounds sweep the address
' space once, and the first round that yields no candidates ends the loop. Begin2, End2 and Length
' are byte values while usedBlocks counts 4096-byte units, which is why the code shifts by 12 and
' divides by 4096.
Option Strict On

Partial Public NotInheritable Class BlockMerger


    ''' <summary>
    ''' Consumes usedBlocks: on return it holds only the units that no candidate covered, and buf
    ''' holds the incoming blocks plus every candidate, sorted. pStart and pStop are used only in
    ''' the progress metric text.
    ''' </summary>
    Private Sub Defragment2(pStart As Integer, pStop As Integer, pVolumeSession As ArrayGeometry, usedBlocks As IntervalSet2, buf As List(Of Block))

        Dim MatchingStartAddress As Long
        Dim MatchingSourceUsedBlocks As Long
        Dim BackTrack As Long

        Dim CandidateSourceList As List(Of Block)
        Dim SourceFreeBlocks As IntervalSet2

        Dim buffersize As Long
        Dim lasttarget As Long
        Dim totalLength As Long

        Dim clock As New UptimeClock

        usedBlocks.GetTotalLength()
        ' Starting at Long.MinValue lets the first round take intervals from the very beginning
        ' without any clipping.
        lasttarget = Long.MinValue
        ' This is the used length at entry, which is the denominator of the progress fraction
        ' reported after each round.
        totalLength = usedBlocks.GetTotalLength()

        Do

            CandidateSourceList = (New List(Of Block))
            SourceFreeBlocks = New IntervalSet2
            ' The per-round budget is in units, and each interval taken is trimmed to what is left
            ' of it, so one round never collects more than 16,000,000 units.
            buffersize = 16000 * 1000

            For Each interval In usedBlocks

                MatchingStartAddress = interval.Key
                MatchingSourceUsedBlocks = interval.Value
                ' Intervals that end before lasttarget are skipped, and one that straddles it is
                ' clipped. With lasttarget 100 and an interval at 90 of length 20, BackTrack is
                ' 10, so 10 units from 100 are taken and lasttarget becomes 110.
                If MatchingStartAddress + MatchingSourceUsedBlocks >= lasttarget Then

                    If MatchingStartAddress < lasttarget Then
                        BackTrack = lasttarget - MatchingStartAddress
                        MatchingSourceUsedBlocks = MatchingSourceUsedBlocks - BackTrack
                        MatchingStartAddress = MatchingStartAddress + BackTrack
                    End If
                    MatchingSourceUsedBlocks = Math.Min(MatchingSourceUsedBlocks, buffersize)
                    buffersize = buffersize - MatchingSourceUsedBlocks
                    SourceFreeBlocks.AddInterval(MatchingStartAddress, MatchingSourceUsedBlocks)
                    lasttarget = Math.Max(lasttarget, MatchingStartAddress + MatchingSourceUsedBlocks)
                    ' Once the budget is spent, the rest waits for a later round, which resumes
                    ' from the advanced lasttarget.
                    If buffersize = 0 Then Exit For
                End If
            Next

            ' If nothing was collected, CandidateSourceList stays empty, and that ends the outer
            ' loop.
            If SourceFreeBlocks.GetIntervalCount() > 0 Then

                ' The rest of the round works only on what CandidateSourceList holds after this
                ' call.
                RebuildStripes(pVolumeSession, SourceFreeBlocks, buf, CandidateSourceList)

                Dim FirstSourceSector As Block = Nothing
                Dim AllDone As Boolean = False
                Dim intervalStart As Long = 0
                Dim header As BlockHeader = Nothing
                Dim FirstTargetSector As Long = 0
                Dim resind As List(Of Integer) = Nothing
                Dim physOffsets As List(Of Long) = Nothing
                Dim lastSourceIndex As Integer = 0
                Dim maxreqsize As Long = 0
                Dim partialmatchCounter As Long = 0
                Dim checksum As ChecksumRecord = Nothing
                Dim TooSmallFiles As Long = 0
                Dim LastTargetSectors As Long = 0
                Dim SourceEndAddressModulo As Long = 0
                Dim FixupSectorsLeft As Long = 0
                Dim physOffset As Long = 0
                Dim SecToRead As Long = 0
                Dim stripeFirst As Long = 0
                Dim stripeLast As Long = 0

                If CandidateSourceList.Count <> 0 Then
                    CandidateSourceList.Sort()
                    ' After sorting, the last entry by Block's own ordering is the only candidate
                    ' considered for extension, and the others are kept as built.
                    FirstSourceSector = CandidateSourceList(CandidateSourceList.Count - 1)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108093340), FirstSourceSector, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    For stripeIndex = 0 To FirstSourceSector.Stripes.Length - 1

                        TraceLog.WriteToFile(StringResolver.Lookup(-2108093372), stripeIndex, FirstSourceSector.Stripes(stripeIndex), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Next
                    ' Of these outputs, only SecToRead is used below, as the alignment step for
                    ' the extension and as the divisor in the length check.
                    ComputeStripeGeometry(FirstSourceSector, stripeFirst, SecToRead, stripeLast, True)

                    ' maxreqsize comes back as the number of bytes the chosen block may grow past
                    ' End2. Zero or less means there is no room, and no extension is attempted.
                    ComputeBackwardGap(Long.MaxValue, FirstSourceSector, CandidateSourceList, buf, maxreqsize)

                    If maxreqsize <= 0 Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108093357), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Else
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108093379), maxreqsize, SizeFormatter.FormatSize(maxreqsize), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        ' This is only logged, because a length that is not a multiple of
                        ' SecToRead does not stop the extension.
                        If (FirstSourceSector.Length Mod SecToRead <> 0) Then
                            TraceLog.LogMessage(StringResolver.Lookup(-2108093193), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If

                        ' Byte ends are converted to 4096-byte units, so the scan starts at the
                        ' block's end unit and stops before the unit that contains End2 +
                        ' maxreqsize.
                        FirstTargetSector = FirstSourceSector.End2 >> 12
                        LastTargetSectors = (FirstSourceSector.End2 + maxreqsize) >> 12
                        resind = New List(Of Integer)
                        physOffsets = New List(Of Long)

                        ' Used intervals are walked in order. One starting at or beyond the window
                        ' end stops the walk, and one ending at or before FirstTargetSector is
                        ' skipped.
                        For Each GarbageKeyPair In usedBlocks
                            intervalStart = GarbageKeyPair.Key
                            If intervalStart >= LastTargetSectors Then Exit For

                            partialmatchCounter = GarbageKeyPair.Value
                            SourceEndAddressModulo = intervalStart + partialmatchCounter
                            If (SourceEndAddressModulo > FirstTargetSector) Then
                                ' An interval that begins before the current scan point is
                                ' clipped, so units already verified are not read again.
                                If (intervalStart < FirstTargetSector) Then
                                    FixupSectorsLeft = FirstTargetSector - intervalStart

                                    intervalStart = intervalStart + FixupSectorsLeft

                                    partialmatchCounter = partialmatchCounter - FixupSectorsLeft
                                End If

                                AllDone = False

                                ' Units in a gap between used intervals are never visited, so a
                                ' match after a gap moves FirstTargetSector across that gap.
                                For unit = intervalStart To SourceEndAddressModulo - 1
                                    If unit >= LastTargetSectors Then
                                        Exit For
                                    End If
                                    resind.Clear()
                                    physOffsets.Clear()

                                    ' The unit's byte address is mapped through the block's layout
                                    ' to source indices and physical offsets, one pair per
                                    ' mapping. A unit with no mapping is skipped without moving
                                    ' FirstTargetSector.
                                    FirstSourceSector.Resolve(unit << 12, Nothing, resind, physOffsets)
                                    Trace.Assert(resind.Count = physOffsets.Count)


                                    If physOffsets.Count = 0 Then
                                        Continue For
                                    End If
                                    lastSourceIndex = -1
                                    physOffset = -1


                                    ' The first mapping with a non-negative source index is taken.
                                    ' If no mapping has one, the unit is neither compared nor
                                    ' counted.
                                    For mappingIndex = 0 To resind.Count - 1
                                        lastSourceIndex = resind(mappingIndex)
                                        physOffset = physOffsets(mappingIndex)
                                        If lastSourceIndex >= 0 Then
                                            Exit For
                                        End If

                                    Next
                                    If lastSourceIndex >= 0 Then
                                        ' The checksum record is indexed in 512-byte steps of the
                                        ' physical offset, while the header store is indexed by
                                        ' unit.
                                        _checksumRecords(lastSourceIndex).ReadElement(physOffset >> 9, checksum)

                                        pVolumeSession.HeaderStore.ReadElement(unit, header)

                                        AllDone = False

                                        Dim headerEmpty As Boolean = False
                                        ' A header counts as empty when all three lengths are
                                        ' zero, or when any slot with a positive length holds 0 or
                                        ' a listed value, because a failed ElseIf falls through to
                                        ' check the next slot.
                                        If header.Gen4 = 0 AndAlso header.Gen8 = 0 AndAlso header.Gen32 = 0 Then
                                            headerEmpty = True
                                        ElseIf header.Gen4 > 0 AndAlso (header.Sum4 = 0UI OrElse header.Sum4 = 2566472073UI OrElse header.Sum4 = 633470483UI) Then
                                            headerEmpty = True
                                        ElseIf header.Gen8 > 0 AndAlso (header.Sum8 = 0UI OrElse header.Sum8 = 853064667UI OrElse header.Sum8 = 1115828767UI) Then
                                            headerEmpty = True
                                        ElseIf header.Gen32 > 0 AndAlso (header.Sum32 = 0UI OrElse header.Sum32 = 2464050792UI OrElse header.Sum32 = 2496799518UI OrElse header.Sum32 = 2997649325UI OrElse header.Sum32 = 3280894708UI) Then
                                            headerEmpty = True
                                        End If

                                        ' A checksum counts as empty if any of its four hashes is
                                        ' 0 or a listed value. Sha256 shares the 32-byte slot with Hash64.
                                        Dim checksumEmpty As Boolean =
                                            checksum.Crc32c = 0UI OrElse checksum.Crc32c = 2566472073UI OrElse checksum.Crc32c = 633470483UI OrElse
                                            checksum.XxHash = 0UI OrElse checksum.XxHash = 853064667UI OrElse checksum.XxHash = 1115828767UI OrElse
                                            checksum.Hash64 = 0UI OrElse checksum.Hash64 = 2464050792UI OrElse checksum.Hash64 = 2496799518UI OrElse
                                            checksum.Sha256 = 0UI OrElse checksum.Sha256 = 2997649325UI OrElse checksum.Sha256 = 3280894708UI

                                        ' Both empty counts as a match, and only one empty as a
                                        ' mismatch. Otherwise any slot with a positive length
                                        ' whose hash equals the checksum's matches, and slot C is
                                        ' also checked against Sha256.
                                        If headerEmpty AndAlso checksumEmpty Then
                                            AllDone = True
                                        ElseIf headerEmpty OrElse checksumEmpty Then
                                            AllDone = False
                                        Else
                                            If ((header.Gen4 > 0) AndAlso (header.Sum4 = checksum.Crc32c)) Then
                                                AllDone = True
                                            End If
                                            If ((header.Gen8 > 0) AndAlso (header.Sum8 = checksum.XxHash)) Then
                                                AllDone = True
                                            End If
                                            If ((header.Gen32 > 0) AndAlso (header.Sum32 = checksum.Hash64)) Then
                                                AllDone = True
                                            End If
                                            If ((header.Gen32 > 0) AndAlso (header.Sum32 = checksum.Sha256)) Then
                                                AllDone = True
                                            End If
                                        End If

                                        ' The first mismatch ends the unit loop, and AllDone still
                                        ' being False then ends the interval loop too, so the
                                        ' extension stops just after the last matched unit.
                                        If Not AllDone Then
                                            Exit For
                                        End If
                                        ' Holds the unit after the last one that matched, which
                                        ' also moves the clipping point for later intervals.
                                        FirstTargetSector = unit + 1
                                    End If
                                Next
                                ' An interval whose units were all skipped also leaves AllDone
                                ' False, so it ends the walk as well.
                                If Not AllDone Then
                                    Exit For
                                End If
                            End If
                        Next

                        ' Example: End2 40960 (unit 10) with units 10 to 12 matching leaves
                        ' FirstTargetSector 13. That is a difference of 12288 bytes before rounding
                        ' up to SecToRead. With no match, the difference is zero or negative.
                        TooSmallFiles = SizeFormatter.AlignUp((FirstTargetSector << 12) - FirstSourceSector.End2, SecToRead)

                        ' Length grows here, before the removal loop below, so the extended range
                        ' leaves usedBlocks together with the block.
                        If TooSmallFiles > 0 Then
                            FirstSourceSector.Length += TooSmallFiles
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108093263), FirstSourceSector, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108093298), SizeFormatter.FormatSize(TooSmallFiles), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Else
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108093285), FirstSourceSector, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                    End If
                End If

                ' Every candidate's range is removed from usedBlocks and lasttarget moves to its
                ' end, so later rounds never collect these units again.
                For Each cur In CandidateSourceList
                    usedBlocks.RemoveRange(cur.Begin2 \ 4096L, cur.Length \ 4096L)
                    lasttarget = Math.Max(lasttarget, cur.End2 \ 4096L)
                Next
                buf.AddRange(CandidateSourceList)
            End If

            ' This reports the fraction of the starting used length that is still uncovered after
            ' the round.
            RecordMetric(StringResolver.Lookup(-2108090962), String.Format(StringResolver.Lookup(-2108092956), pStart + 1, pStop), usedBlocks.GetTotalLength() / totalLength)

        Loop While CandidateSourceList.Count <> 0

        ' buf holds the incoming blocks followed by candidates in round order, so it is sorted
        ' once here at the end.
        buf.Sort()

        For bufferIndex = 0 To buf.Count - 1
            TraceLog.WriteToFile(StringResolver.Lookup(-2108092981), bufferIndex, buf(bufferIndex), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        TraceLog.WriteToFile(StringResolver.Lookup(-2108093002), clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub


End Class
