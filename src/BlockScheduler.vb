' Rebuilds a record that starts at a given offset by joining the bytes from that offset up to the
' next block boundary with a tail taken from a block elsewhere. CheckPendingBlock starts a match
' only for a pending entry that sits exactly 32 bytes before a boundary. MatchRecord works out the
' head and tail lengths from BaseOffset and BlockSize, and collects block starts whose following
' 32-byte entries are all Full. It checks every candidate in parallel. It writes the record and
' marks the consumed offsets only when exactly one distinct verified record comes out.
Option Explicit On
Option Strict On

Partial Friend NotInheritable Class BlockScheduler
    Inherits BlockStage

    ''' <summary>
    ''' Only offsets present in pendingBlocks are considered. Example with BaseOffset 0 and
    ''' BlockSize 512: offset 480 is not aligned, so remainder is (480 + 512 - 0) Mod 512 = 480 and
    ''' aligned is 480 + 512 - 480 = 512. Since 480 + 32 = 512, the entry is matched with state
    ''' Head.
    ''' </summary>
    Private Sub CheckPendingBlock(ByVal offset As Long)
        Dim pending As PendingBlock = Nothing
        If Me.pendingBlocks.TryGetValue(offset, pending) Then
            Dim value As Long = offset
            Dim origin As Long = Me.Geometry.BaseOffset
            Dim modulus As Long = Me.Geometry.BlockSize
            Dim normalizedValue As Long = value
            Dim normalizedOrigin As Long = origin
            ' Adding whole multiples of modulus turns a negative value into a non-negative one
            ' with the same remainder, because Mod keeps the sign of the dividend. For example,
            ' -100 with modulus 512 becomes -100 + 512 = 412.
            If normalizedOrigin < 0 Then
                normalizedOrigin += ((0L - normalizedOrigin) \ modulus + 1L) * modulus
            End If
            If normalizedValue < 0 Then
                normalizedValue += ((0L - normalizedValue) \ modulus + 1L) * modulus
            End If
            Dim aligned As Long
            ' An offset already on a boundary is its own aligned value. That gives a head length
            ' of zero and never passes the offset + 32 test below.
            If normalizedValue Mod modulus = normalizedOrigin Mod modulus Then
                aligned = value
            Else
                ' Rounds up to the next boundary by subtracting the distance past the last
                ' boundary from value + modulus.
                Dim remainder As Long = (value + modulus - origin) Mod modulus
                Dim candidate As Long = value + modulus - remainder
                Trace.Assert(candidate Mod modulus = origin Mod modulus)
                Trace.Assert(candidate >= value)
                aligned = candidate
            End If
            If offset + 32L = aligned Then
                Me.MatchRecord(offset, EntryState.Head, pending.EntryIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a record of (entryIndex + 1) * 32 bytes at offset, so entryIndex 3 gives 128 bytes.
    ''' The head runs from offset to the next boundary and is read from the source; the tail fills
    ''' the rest from a candidate block. With offset 480 and 512-byte blocks, the head is 32 bytes
    ''' and the tail is 96 bytes, so a candidate needs Full entries at +32 and +64.
    ''' </summary>
    Private Sub MatchRecord(ByVal offset As Long, ByVal state As EntryState, ByVal entryIndex As Integer)

        Me.recordLength = (entryIndex + 1) * 32
        ' Same alignment as in CheckPendingBlock; aligned is the first boundary at or after
        ' offset.
        Dim value As Long = offset
        Dim origin As Long = Me.Geometry.BaseOffset
        Dim modulus As Long = Me.Geometry.BlockSize
        Dim normalizedValue As Long = value
        Dim normalizedOrigin As Long = origin
        If normalizedOrigin < 0 Then
            normalizedOrigin += ((0L - normalizedOrigin) \ modulus + 1L) * modulus
        End If
        If normalizedValue < 0 Then
            normalizedValue += ((0L - normalizedValue) \ modulus + 1L) * modulus
        End If
        Dim aligned As Long
        If normalizedValue Mod modulus = normalizedOrigin Mod modulus Then
            aligned = value
        Else
            Dim remainder As Long = (value + modulus - origin) Mod modulus
            Dim candidate As Long = value + modulus - remainder
            Trace.Assert(candidate Mod modulus = origin Mod modulus)
            Trace.Assert(candidate >= value)
            aligned = candidate
        End If
        Me.headLength = aligned - offset

        ' A negative tail means the record would end before the boundary. The method then logs and
        ' returns after storing only the three lengths.
        Me.tailLength = Me.recordLength - Me.headLength
        Dim blockCount As Integer = CInt(Me.tailLength \ 32L)
        If Me.tailLength < 0 Then
            Logger.LogInfo(StringTable.GetString(36954086), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        Logger.LogInfo(StringTable.GetString(36952121), Me.tailLength, Me.tailLength \ 32L, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Me.candidateOffsets.Clear()
        For Each entry As KeyValuePair(Of Long, EntryState) In Me.entryStates
            ' Candidates are block-aligned entries in the requested state. The inner loop also
            ' requires entries at +32 up to (blockCount - 1) * 32 to exist and be Full. With
            ' blockCount 0 or 1 the loop does not run, so any aligned entry in that state
            ' qualifies.
            If entry.Value = state AndAlso entry.Key Mod Me.Geometry.BlockSize = Me.Geometry.BaseOffset Mod Me.Geometry.BlockSize Then
                Dim allFull As Boolean = True
                For i As Integer = 1 To blockCount - 1
                    Dim nextOffset As Long = entry.Key + i * 32
                    allFull = allFull AndAlso Me.entryStates.ContainsKey(nextOffset) AndAlso Me.entryStates(nextOffset) = EntryState.Full
                Next
                If allFull Then
                    Me.candidateOffsets.Add(entry.Key)
                End If
            End If
        Next

        ' Ascending order makes the index logged by workers refer to a fixed ordering of
        ' candidates, whatever order the workers finish in.
        Me.candidateOffsets.Sort()

        ' Each call starts from an empty match, and the zeroed resultBuffer is what the first
        ' verified candidate is compared against.
        Array.Clear(Me.resultBuffer, 0, Me.resultBuffer.Length)
        Me.matchCount = 0
        Me.matchedOffset = 0
        ' The head is read once and copied into every worker's buffer, so each worker only appends
        ' its candidate's tail after headLength bytes.
        SourceReader.ReadAt(offset, Me.headBytes, Me.headLength, 0, 0)
        For i As Integer = 0 To ByteUtilities.WorkerCount - 1
            Array.Copy(Me.headBytes, Me.workBuffers(i), Me.headLength)
        Next

        ByteBufferPool.ParallelFor(StringTable.GetString(36952158), 0, Me.candidateOffsets.Count, Sub(index, worker)

                                                                                                    Dim candidateOffset As Long = Me.candidateOffsets(index), work As Byte() = Me.workBuffers(worker)
                                                                                                    ' Each worker reuses its own workBuffers entry: the
                                                                                                    ' head prefix stays intact while only the tail
                                                                                                    ' region is overwritten per candidate.
                                                                                                    Array.Copy(Me.blockData(candidateOffset), 0, work, Me.headLength, Me.tailLength)
                                                                                                    Dim valid As Boolean = Me.VerifyRecord(work, CInt(Me.recordLength))
                                                                                                    If Not valid Then
                                                                                                        Exit Sub
                                                                                                    End If

                                                                                                    ' resultBuffer, matchCount and matchedOffset are
                                                                                                    ' shared by all workers and are touched only under
                                                                                                    ' syncRoot.
                                                                                                    SyncLock Me.syncRoot
                                                                                                        Dim same As Boolean = True
                                                                                                        For i As Integer = 0 To CInt(Me.recordLength - 1)
                                                                                                            same = same AndAlso Me.resultBuffer(i) = work(i)
                                                                                                        Next

                                                                                                        ' A candidate giving the same bytes as the most
                                                                                                        ' recently accepted record is not counted again, so
                                                                                                        ' several tails producing one identical record leave
                                                                                                        ' matchCount at 1. A different record raises the
                                                                                                        ' count and replaces resultBuffer.
                                                                                                        If same Then
                                                                                                            Logger.LogInfo(StringTable.GetString(36952163), Me.matchedOffset, candidateOffset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                                                                            Exit Sub
                                                                                                        Else

                                                                                                            Logger.LogInfo(StringTable.GetString(36952247), index, Me.candidateOffsets.Count, candidateOffset, valid, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                                                                            Array.Copy(work, Me.resultBuffer, Me.recordLength)

                                                                                                            Me.matchCount += 1
                                                                                                            Me.matchedOffset = candidateOffset
                                                                                                        End If
                                                                                                    End SyncLock

                                                                                                End Sub, ByteBufferPool.RunMode.Normal)

        Logger.LogInfo(StringTable.GetString(36952138), Me.matchCount, Me.matchedOffset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' With no match or with two or more distinct records, nothing is written and no offsets
        ' are marked.
        If Me.matchCount = 1 Then
            Me.WriteRecord(offset, Me.resultBuffer, CInt(Me.recordLength), 0)

            ' Marks the head blocks from offset up to the boundary and the tail blocks from
            ' matchedOffset as used. Example: a head at 480 and a 96-byte tail from a candidate at
            ' 1024 add 480, 1024, 1056 and 1088.
            Me.recoveredOffsets.Add(offset)
            For blockOffset As Long = offset To aligned - 1 Step 32
                Me.usedOffsets.Add(blockOffset)
            Next
            For blockOffset As Long = Me.matchedOffset To Me.matchedOffset + Me.tailLength - 1 Step 32
                Me.usedOffsets.Add(blockOffset)
            Next
            Me.foundMatch = True
        End If
    End Sub
End Class
