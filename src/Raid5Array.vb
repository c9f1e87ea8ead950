''' <summary>
''' Presents a set of member devices as one RAID 5 volume, mapping logical reads onto members and
''' rebuilding failed blocks from the same range on all the other members. TryReadAt splits a
''' request into per-block segments, queues them on members and flushes all members in parallel. It
''' then repairs failed segments by queuing and flushing extra reads. Segments and their list come
''' from object pools and are returned when the read ends, and the shared lock serializes reads on
''' one array.
''' </summary>
Friend NotInheritable Class Raid5Array
    Inherits Layouts

    Private _kind As StorageDevice2.DiskKind
    Private _displayModel As String
    Private _syncRoot As SizeFormatter.LockHandle
    Private Shared SegmentListPool As ObjectPool(Of CountedList(Of StripeSegment)) = New ObjectPool(Of CountedList(Of StripeSegment))(StringResolver.Lookup(-2108147020))

    Public Sub New()
        _kind = StorageDevice2.DiskKind.Raid5
        DisplayModel = StringResolver.Lookup(-2108147016)
        _syncRoot = New SizeFormatter.LockHandle()
    End Sub

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return _kind
    End Function

    Public Overrides Property DisplayModel As String
        Get
            Return _displayModel
        End Get
        Set(value As String)
            _displayModel = value
        End Set
    End Property

    ''' <summary>
    ''' Formats the template with block size, parity start, parity step and a string of member keys.
    ''' That string starts with one separator and has another after each key, so members A and B
    ''' give separator, A, separator, B, separator.
    ''' </summary>
    Friend Overrides Function GetDetectionKey() As String
        Dim template As String = StringResolver.Lookup(-2108147060)
        Dim args As Object() = New Object() {GetBlockSize(), ParityStart, ParityStep, Nothing}
        Dim memberKeys As String = StringResolver.Lookup(-2108082850)
        For i As Integer = 0 To Members.Count - 1
            memberKeys = memberKeys & Members(i).GetDetectionKey & StringResolver.Lookup(-2108082850)
        Next
        args(3) = memberKeys
        Return String.Format(template, args)
    End Function

    ''' <summary>
    ''' Capacity is one member's worth less than the total because each stripe row holds one parity
    ''' block, so four members give three times MinimumOrder.
    ''' </summary>
    Friend Overrides Function GetSize() As Long
        Return MinimumOrder * (Members.Count - 1)
    End Function

    Protected Overrides Function TryReadAt(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        Dim segment As StripeSegment
        Dim segments As CountedList(Of StripeSegment)
        Dim newSegment As StripeSegment
        Dim memberIndex As Long
        Dim queued As StripeSegment
        Dim otherMember As Integer
        Dim other As StripeSegment
        Dim parityIndex As Integer
        Dim memberCount As Long
        Dim chunk As Long
        Dim i As Integer
        Dim j As Integer
        Dim failed As Boolean
        Dim k As Integer
        Dim result As Boolean
        ' An empty request succeeds at once; otherwise TryReadFull must succeed first, and if it
        ' fails the read fails before any member is touched.
        If count = 0L Then
            result = True
        ElseIf Not TryReadFull(offset, buffer, count, bufferOffset, StorageDevice2.AccessMode.Normal) Then
            result = False
        Else
            Dim success As Boolean = True
            segments = SegmentListPool.Rent()
            SyncLock _syncRoot
                Try
                    memberCount = Members.Count
                    ' Pooled lists must come back empty, since segments are collected by Add and
                    ' walked by index.
                    Trace.Assert(segments.Count = 0, StringResolver.Lookup(-2108146309))
                    Dim stripeOffset As Long
                    Dim stripeRow As Long
                    Dim parityDisk As Long
                    Dim layout As Layouts.ParityMode
                    Dim found As Boolean
                    Dim parityBuffer As Byte()
                    Dim parityResult As StorageDevice2.BoolFlag
                    While count > 0L
                        ' Worked example with a 4096 block size (shift 12, mask 4095), four
                        ' members, ParityStart 0 and ParityStep 1: offset 20580 is block 5 at byte
                        ' 100, row 5\3 = 1, data slot 5 mod 3 = 2 and parity member 1. Symmetric
                        ' puts the data on member (1+1+2) mod 4 = 0. Asymmetric puts it on member
                        ' 3, since slot 2 is at or past the parity member. The disk offset is
                        ' 1*4096+100 = 4196.
                        Dim blockIndex As Long = offset >> _blockShift
                        stripeOffset = offset And _blockMask
                        ' A chunk never crosses a block boundary, so each segment lies on one
                        ' member.
                        chunk = Math.Min(count, GetBlockSize() - stripeOffset)
                        stripeRow = blockIndex \ (memberCount - 1L)
                        memberIndex = blockIndex Mod (memberCount - 1L)
                        parityDisk = (ParityStart + ParityStep * stripeRow) Mod memberCount
                        layout = ParityLayout
                        Select Case layout
                            Case Layouts.ParityMode.Symmetric
                                memberIndex = (parityDisk + 1L + memberIndex) Mod memberCount
                            Case Layouts.ParityMode.Asymmetric
                                If memberIndex >= parityDisk Then
                                    memberIndex = memberIndex + 1L
                                End If
                            Case Else
                                Throw New Helpers.EngineException()
                        End Select
                        Dim diskOffset As Long = stripeRow * GetBlockSize() + stripeOffset
                        newSegment = StripeSegment.SegmentPool.Rent()
                        newSegment.Buffer = buffer
                        newSegment.BufferOffset = bufferOffset
                        newSegment.DiskOffset = diskOffset
                        newSegment.Length = chunk
                        newSegment.MemberIndex = CInt(memberIndex)
                        ' Result is cleared before queuing so that a value left over from earlier
                        ' pool use is not read as success.
                        newSegment.Result.Value = False
                        segments.Add(newSegment)
                        offset = offset + chunk
                        bufferOffset = CInt(bufferOffset + chunk)
                        count = count - chunk
                    End While

                    For i = 0 To segments.Count - 1
                        queued = segments(i)
                        Members(queued.MemberIndex).QueueRead(queued.DiskOffset, queued.Length, queued.Buffer, queued.BufferOffset, queued.Result)
                    Next
                    ' Results are checked only after every member's FlushPendingWrites call has
                    ' returned.
                    Parallel.For(0, Members.Count, Sub(index As Integer) Members(index).FlushPendingWrites())

                    For j = 0 To segments.Count - 1
                        segment = segments(j)
                        If Not segment.Result.Value Then
                            ' The failed range is zeroed first, and then the same range from every
                            ' other member is passed into it through NativeCrypto.RX.
                            Array.Clear(segment.Buffer, CInt(segment.BufferOffset), CInt(segment.Length))
                            failed = False
                            For otherMember = 0 To Members.Count - 1
                                If otherMember <> segment.MemberIndex Then
                                    found = False
                                    For k = 0 To segments.Count - 1
                                        other = segments(k)
                                        ' A segment of this request that already covers the same
                                        ' disk offset and length on that member is used directly
                                        ' instead of being read again; if that segment failed too,
                                        ' the rebuild is abandoned.
                                        If other.DiskOffset = segment.DiskOffset AndAlso other.Length = segment.Length AndAlso other.MemberIndex = otherMember Then
                                            If Not other.Result.Value Then
                                                failed = True
                                                Exit For
                                            End If
                                            found = True
                                            NativeCrypto.RX(segment.Buffer, other.Buffer, CInt(segment.BufferOffset), CInt(other.BufferOffset), CInt(segment.Length))
                                            Exit For
                                        End If
                                    Next
                                    If failed Then
                                        Exit For
                                    End If
                                    ' Members with no such segment, including the row's parity
                                    ' member, get an extra read into a pooled buffer that is
                                    ' tracked on the segment for later use and return.
                                    If Not found Then
                                        parityBuffer = BufferPool.RentBuffer(CInt(segment.Length))
                                        parityResult = New StorageDevice2.BoolFlag()
                                        segment.ParityBuffers.Add(parityBuffer)
                                        segment.ParityResults.Add(parityResult)
                                        Members(otherMember).QueueRead(segment.DiskOffset, segment.Length, parityBuffer, 0L, parityResult)
                                    End If
                                End If
                            Next
                            ' A second parallel flush completes these extra reads, and any of them
                            ' that failed abandons the rebuild.
                            If segment.ParityBuffers.Count > 0 Then
                                Parallel.For(0, Members.Count, Sub(index As Integer) Members(index).FlushPendingWrites())
                                For parityIndex = 0 To segment.ParityBuffers.Count - 1
                                    If segment.ParityResults(parityIndex).Value Then
                                        NativeCrypto.RX(segment.Buffer, segment.ParityBuffers(parityIndex), CInt(segment.BufferOffset), 0, CInt(segment.Length))
                                    Else
                                        failed = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' A range that cannot be rebuilt is filled with FillPattern repeated
                            ' from its start, or with zeros when the pattern is empty. The whole
                            ' read then reports False, while later segments are still processed.
                            If failed Then
                                Dim fillBuffer As Byte() = segment.Buffer
                                Dim fillStart As Long = segment.BufferOffset
                                Dim fillLength As Long = segment.Length
                                Dim patternIndex As Integer = 0
                                If FillPattern.Pattern.Length = 0 Then
                                    NativeCrypto.Zerofill(fillBuffer, CInt(fillStart), CInt(fillLength))
                                Else
                                    patternIndex = 0
                                    For position As Long = fillStart To fillStart + fillLength - 1L
                                        fillBuffer(CInt(position)) = FillPattern.Pattern(patternIndex)
                                        patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                                    Next
                                End If
                                success = False
                            End If
                        End If
                    Next
                Finally
                    ' Runs even when an exception leaves the loop, so the pooled segments and the
                    ' list are always handed back.
                    StripeSegment.SegmentPool.ReturnRange(segments)
                    SegmentListPool.[Return](segments)
                End Try
            End SyncLock
            result = success
        End If
        Return result
    End Function

    ''' <summary>
    ''' One block-aligned piece of a request: which member it lands on and where, where it goes in
    ''' the caller's buffer, its read result, and any extra buffers used to rebuild it.
    ''' </summary>
    Private NotInheritable Class StripeSegment
        Implements IResettable, CacheItem

        Friend DiskOffset As Long
        Friend BufferOffset As Long
        Friend Length As Long
        Friend Buffer As Byte()
        Friend MemberIndex As Integer
        Friend Result As StorageDevice2.BoolFlag
        Friend ParityBuffers As List(Of Byte())
        Friend ParityResults As List(Of StorageDevice2.BoolFlag)
        Friend Shared SegmentPool As ObjectPool(Of StripeSegment) = New ObjectPool(Of StripeSegment)(StringResolver.Lookup(-2108147020))

        Public Sub New()
            Result = New StorageDevice2.BoolFlag()
            ParityBuffers = New List(Of Byte())()
            ParityResults = New List(Of StorageDevice2.BoolFlag)()
        End Sub

        ''' <summary>
        ''' Hands each rebuild buffer back to BufferPool and empties both lists, so a reused segment
        ''' starts with no rebuild reads; Result is left for TryReadAt to clear.
        ''' </summary>
        Private Sub Reset() Implements IResettable.Reset
            Buffer = Nothing
            For i As Integer = 0 To ParityBuffers.Count - 1
                BufferPool.ReturnBuffer(ParityBuffers(i))
            Next
            ParityBuffers.Clear()
            ParityResults.Clear()
        End Sub

        Private Sub Prepare() Implements IResettable.RefreshFromPool
        End Sub

        ''' <summary>
        ''' Reports a fixed 64 whatever buffers are referenced.
        ''' </summary>
        Private Function GetEstimatedSize() As Long Implements CacheItem.GetByteSize
            Return 64L
        End Function
    End Class
End Class
