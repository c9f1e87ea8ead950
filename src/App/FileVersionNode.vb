' An abstract tree node for a file that has one or more versions, held in a VersionList. Its
' display properties read the first version, and its check state is pushed down to every version.
' Reference-counted add and remove requests are passed to subclass hooks under a private lock, so
' the hooks for one node never run at the same time. Two protected helpers let subclasses serve
' reads: one clips a range and pads the clipped window with a fill pattern, and the other copies
' bytes from a sorted block-segment map through a ChunkWriter.
Namespace App
    Public MustInherit Class FileVersionNode
        Inherits CheckableItem

        <DebuggerBrowsable(DebuggerBrowsableState.Never)>
        Private versions As VersionList
        ''' <summary>
        ''' Per-index counts for AddVersionRef. The field is Nothing whenever no index is counted:
        ''' ReleaseRef drops the empty dictionary and AddRef creates it again.
        ''' </summary>
        Private addedRefs As Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Per-index counts for RemoveVersionRef, kept apart from addedRefs and handled the same
        ''' way.
        ''' </summary>
        Private removedRefs As Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Taken by the ref, write, release and path methods, so subclass hooks called from them
        ''' never overlap on one node.
        ''' </summary>
        Private syncObject As SizeFormatter.LockHandle

        ''' <summary>
        ''' The values go to New Date(ticks) in DisplayCTime and DisplayMTime, so they must be Date
        ''' tick counts.
        ''' </summary>
        Friend MustOverride Function GetCreationTicks() As Long
        Friend MustOverride Sub SetCreationTicks(ByVal value As Long)
        Friend MustOverride Function GetModifiedTicks() As Long
        Friend MustOverride Sub SetModifiedTicks(ByVal value As Long)
        ''' <summary>
        ''' Called only for the first AddVersionRef of an index, while syncObject is held.
        ''' </summary>
        Protected MustOverride Sub NotifyAdded(ByVal context As DragContext, ByVal index As Integer)
        Protected MustOverride Sub NotifyRemoved(ByVal context As DragContext, ByVal index As Integer)
        Protected MustOverride Sub NotifyWriteData(ByVal context As DragContext, ByVal position As Long, ByVal count As Long, ByVal buffer() As Byte, ByVal bufferOffset As Long, ByVal flags As Integer)
        Protected MustOverride Sub NotifyReleased(ByVal context As DragContext, ByVal index As Integer)
        Protected MustOverride Function TryGetPath(ByVal context As DragContext, ByRef path As String, ByVal index As Integer) As Boolean

        Public Sub New(ByVal context As DragContext)
            MyBase.New(context)
            SetVersions(New VersionList)
            addedRefs = Nothing
            removedRefs = Nothing
            syncObject = New SizeFormatter.LockHandle
            ' The handler is attached only to the list created here; a list set later through
            ' SetVersions is not subscribed.
            AddHandler GetVersions().CollectionChanged, AddressOf OnVersionsChanged
        End Sub

        ''' <summary>
        ''' Clips a window (offset, count, bufferOffset) to the range 0 to length and returns False
        ''' if nothing is left. For example, with length 100, offset -10, count 30 and bufferOffset
        ''' 0, the window becomes offset 0, count 20, bufferOffset 10, and the function returns
        ''' True. Because clipping happened, buffer bytes 0 to 29 are pre-filled, and the caller
        ''' writes real data over the in-range part only.
        ''' </summary>
        Protected Function FillPatternRange(ByVal length As Long, ByRef offset As Long, ByRef count As Long, ByRef bufferOffset As Long, ByVal buffer() As Byte) As Boolean
            ' These copies are taken before the ByRef arguments change, so the Finally block fills
            ' the caller's full original window.
            Dim fillOffset As Long = bufferOffset
            Dim fillCount As Long = count
            Dim clipped As Boolean = False
            Try
                If offset < 0 Then
                    count += offset
                    bufferOffset -= offset
                    offset = 0

                    clipped = True
                    If count <= 0 Then Return False
                End If
                If offset + count > length Then
                    count = length - offset
                    clipped = True
                    If count <= 0 Then Return False
                End If
                Return True
            Finally
                ' Finally also runs on the early Return False paths, so a window lying wholly out
                ' of range is still filled completely.
                If clipped Then
                    If FillPattern.Pattern.Length = 0 Then
                        ByteFiller.Fill(buffer, CInt(fillOffset), CInt(fillCount))
                    Else
                        ' The pattern restarts at the start of the window; it is not aligned to
                        ' the file offset.
                        Dim patternIndex As Integer = 0
                        For i As Long = fillOffset To fillOffset + fillCount - 1
                            buffer(CInt(i)) = FillPattern.Pattern(patternIndex)
                            patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                        Next
                    End If
                End If
            End Try
        End Function

        ''' <summary>
        ''' Copies count bytes at logical byte position into buffer. It looks up the segment that
        ''' holds each block, reads that segment's run, and moves on until count is used up.
        ''' BinarySearch needs segments sorted by StartBlock. key is a reusable probe whose
        ''' StartBlock is overwritten on each pass.
        ''' </summary>
        Protected Sub CopySegments(ByVal segments As SegmentList, ByVal reader As ChunkWriter, ByVal blockSize As Long, ByVal baseOffset As Long, ByVal position As Long, ByVal count As Long, ByVal buffer() As Byte, ByVal bufferOffset As Long, ByVal flags As Integer, ByVal key As SegmentList.Segment)
            ' A zero blockSize returns with the buffer untouched, which avoids dividing by zero
            ' below.
            If blockSize = 0 Then Return
            ' With no segments at all, the message is logged and the whole window is filled with
            ' the pattern.
            If segments.Count = 0 Then
                Dim message As String = Strings2.Get(-1211229558)
                If DiagnosticLog.IsEnabled Then
                    ' Any logging failure is swallowed, so a read never fails because of the log.
                    Try
                        SyncLock DiagnosticLog.SyncObject
                            Dim writer As System.IO.StreamWriter = DiagnosticLog.Writer
                            Dim line As String
                            Try
                                Dim elapsed As TimeSpan = Date.Now.Subtract(DiagnosticLog.StartTime)
                                Dim prefix As String = String.Empty
                                If DiagnosticLog.ShowTimings Then
                                    prefix = String.Format(Strings2.Get(-1211207208), elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, System.Threading.Thread.CurrentThread.ManagedThreadId)
                                End If
                                ' The message is formatted with ten null arguments, so
                                ' placeholders up to index 9 resolve to empty text.
                                line = prefix & String.Format(message, New Object() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing})
                            Catch formatEx As Exception
                                ' If formatting fails, a fallback line holding the error, the raw
                                ' message and the stack trace is written instead.
                                line = String.Format(Strings2.Get(-1211207275), formatEx.Message, message, formatEx.StackTrace)
                            End Try
                            writer.WriteLine(line)
                        End SyncLock
                    Catch ex As Exception
                    End Try
                End If
                If FillPattern.Pattern.Length = 0 Then
                    ByteFiller.Fill(buffer, CInt(bufferOffset), CInt(count))
                Else
                    Dim patternIndex As Integer = 0
                    For i As Long = bufferOffset To bufferOffset + count - 1
                        buffer(CInt(i)) = FillPattern.Pattern(patternIndex)
                        patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                    Next
                End If
            Else
                Dim blockIndex As Long
                Dim chunk As Long
                Dim index As Integer
                While count > 0
                    blockIndex = position \ blockSize
                    key.StartBlock = CULng(blockIndex)
                    index = segments.BinarySearch(key)
                    ' When there is no exact match, BinarySearch returns the complement of the
                    ' insertion point, and this picks the segment before it. For example, with
                    ' StartBlocks 0, 8 and 20, block 10 gives -3, then -3 Xor -1 gives 2, and
                    ' minus 1 gives index 1, the segment starting at block 8.
                    If index < 0 Then index = (index Xor -1) - 1
                    ' A position before the first segment stops the copy and leaves the rest of
                    ' the buffer untouched.
                    If index < 0 Then Exit While
                    Dim segment As SegmentList.Segment = segments(index)
                    Dim segmentOffset As Long = CLng(position - segment.StartBlock * blockSize)
                    ' The chunk stops at the segment's end. For example, with blockSize 512, a
                    ' segment at block 8 of 4 blocks and position 4200, segmentOffset is 104 and
                    ' at most 2048 - 104 = 1944 bytes are taken.
                    chunk = CLng(Math.Min(segment.BlockCount * blockSize - segmentOffset, count))
                    ' A position past the end of the found segment (a gap before the next one)
                    ' ends the loop and leaves the remaining bytes as they were.
                    If chunk <= 0 Then Exit While
                    ' A negative PhysicalBlock marks a hole with no stored data, so its bytes read
                    ' as zero.
                    If segment.PhysicalBlock < 0 Then
                        System.Array.Clear(buffer, CInt(bufferOffset), CInt(chunk))
                    Else
                        ' The source byte address is PhysicalBlock * blockSize + baseOffset +
                        ' segmentOffset.
                        reader.Read(segment.PhysicalBlock * blockSize + baseOffset + segmentOffset, buffer, chunk, CInt(bufferOffset), 0)
                    End If
                    bufferOffset += chunk
                    position += chunk
                    count -= chunk
                End While
            End If
        End Sub

        ''' <summary>
        ''' Shown with the current culture's default Date format. The setter throws, so bindings can
        ''' only read it.
        ''' </summary>
        Public Property DisplayCTime As String
            Get
                Dim created As Date = New Date(GetCreationTicks())
                Return created.ToString()
            End Get
            Set(ByVal value As String)
                Throw New InvalidOperationException
            End Set
        End Property
        Public Property DisplayMTime As String
            Get
                Dim modified As Date = New Date(GetModifiedTicks())
                Return modified.ToString()
            End Get
            Set(ByVal value As String)
                Throw New InvalidOperationException
            End Set
        End Property

        Friend Function GetVersions() As VersionList
            Return Me.versions
        End Function

        Friend Sub SetVersions(ByVal value As VersionList)
            versions = value
        End Sub

        Friend Function GetVersionCount() As Integer
            Return GetVersions().GetCount()
        End Function
        ''' <summary>
        ''' Size, deleted state and validation colour all come from the first version only.
        ''' </summary>
        Public Property DisplaySize As String
            Get
                Return GetVersions().GetItem(0).DisplaySize
            End Get
            Set(ByVal value As String)
                Throw New InvalidOperationException
            End Set
        End Property
        Public Property HasMultipleVersions As Boolean
            Get
                Return GetVersionCount() > 1
            End Get
            Set(ByVal value As Boolean)
                Throw New InvalidOperationException
            End Set
        End Property
        Public Property ExtraVersions As VersionCollection(Of FileVersionItem)
            Get
                Return GetVersions().ExtraVersions
            End Get
            Set(ByVal value As VersionCollection(Of FileVersionItem))
                Throw New InvalidOperationException
            End Set
        End Property
        Public Property ValidationColorBrush As System.Windows.Media.Brush
            Get
                Dim state As BrushPalette.PaletteIndex = GetVersions().GetItem(0).GetTestState()
                ' Brushes are cached per palette state in the shared BrushPalette.Brushes array,
                ' built on first use and reused by every node.
                Dim cached As System.Windows.Media.Brush = BrushPalette.Brushes(state)
                If cached Is Nothing Then
                    cached = New System.Windows.Media.SolidColorBrush(BrushPalette.BrushColors(state))
                    BrushPalette.Brushes(state) = cached
                End If
                Return cached
            End Get
            Set(ByVal value As System.Windows.Media.Brush)
                Throw New InvalidOperationException
            End Set
        End Property


        Public Overrides Property DisplayIsDeleted As System.Windows.Visibility
            Get
                Return GetVersions().GetItem(0).DisplayIsDeleted
            End Get
            Set(value As System.Windows.Visibility)
                Throw New InvalidOperationException
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return String.Format(Strings2.Get(-1211229332), GetName(), Me.DisplaySize)
        End Function
        ''' <summary>
        ''' refs is ByRef so a newly created dictionary is stored back into the field. The result is
        ''' True only when the count for index goes from 0 to 1.
        ''' </summary>
        Private Function AddRef(ByRef refs As Dictionary(Of Integer, Integer), ByVal index As Integer) As Boolean
            If refs Is Nothing Then
                refs = New Dictionary(Of Integer, Integer)
                refs(index) = 1
                Return True
            Else
                Dim current As Integer = 0
                refs.TryGetValue(index, current)
                refs(index) = current + 1
                Return current = 0
            End If
        End Function
        ''' <summary>
        ''' Decrements the count for index, removes the entry at zero, and sets the field to Nothing
        ''' once no entries are left. An index that was never added makes the Dictionary indexer
        ''' throw KeyNotFoundException.
        ''' </summary>
        Private Sub ReleaseRef(ByRef refs As Dictionary(Of Integer, Integer), ByVal index As Integer)
            Trace.Assert(refs IsNot Nothing, Strings2.Get(-1211229370))
            Dim current As Integer = refs(index)
            current -= 1
            If current = 0 Then
                refs.Remove(index)
            Else
                refs(index) = current
            End If
            If refs.Count = 0 Then
                refs = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Later calls for an index that is already counted only raise its count and do not notify
        ''' again.
        ''' </summary>
        Friend Sub AddVersionRef(ByVal context As DragContext, ByVal index As Integer)
            SyncLock Me.syncObject
                If Me.AddRef(addedRefs, index) Then
                    Me.NotifyAdded(context, index)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removals have their own counter, so an index can be both added and removed at once.
        ''' NotifyRemoved fires only on the first removal.
        ''' </summary>
        Friend Sub RemoveVersionRef(context As DragContext, index As Integer)
            SyncLock Me.syncObject
                If Me.AddRef(removedRefs, index) Then
                    Me.NotifyRemoved(context, index)
                End If
            End SyncLock
        End Sub

        Friend Sub WriteVersionData(context As DragContext, position As Long, ByVal count As Long, ByVal buffer() As Byte, ByVal bufferOffset As Long, ByVal flags As Integer)
            SyncLock Me.syncObject
                Me.NotifyWriteData(context, position, count, buffer, bufferOffset, flags)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Decrements both counters, so each index must already be present in addedRefs and in
        ''' removedRefs when it is released.
        ''' </summary>
        Friend Sub ReleaseVersion(context As DragContext, index As Integer)
            SyncLock Me.syncObject
                Me.ReleaseRef(addedRefs, index)
                Me.ReleaseRef(removedRefs, index)
            End SyncLock
        End Sub

        Friend Function TryGetVersionPath(context As DragContext, ByRef path As String, ByVal index As Integer) As Boolean
            SyncLock Me.syncObject
                ' path is reset first, so callers see an empty string if the subclass leaves it
                ' unset.
                path = String.Empty
                Return Me.TryGetPath(context, path, index)
            End SyncLock

        End Function

        Public Overrides Property IsChecked As Boolean?
            Get
                Return MyBase.IsChecked
            End Get
            Set(value As Boolean?)
                ApplyCheckState(value)
            End Set
        End Property
        ''' <summary>
        ''' Null is rejected, so the indeterminate state cannot be set directly. Setting the current
        ''' value does nothing. Otherwise the counters are reset so that every version counts as
        ''' checked or every version counts as unchecked, and the value is then pushed to each
        ''' version.
        ''' </summary>
        Friend Overrides Sub ApplyCheckState(ByVal value As Boolean?)
            If Not value.HasValue Then Throw New System.ArgumentException
            If value.Equals(Me.IsChecked) Then Return
            PreviousIsChecked = Me.IsChecked
            CheckedValue = value.Value
            CheckedCount = 0
            UncheckedCount = 0
            IndeterminateCount = 0
            If value.GetValueOrDefault() Then
                CheckedCount = GetVersions().GetCount()
            Else
                UncheckedCount = GetVersions().GetCount()
            End If
            'Collapse any version changes into one event
            CheckStateCoordinator.UpdateDepth += 1
            For i As Integer = 0 To GetVersions().GetCount() - 1
                GetVersions().GetItem(i).ApplyCheckedState(value)
            Next

            CheckStateCoordinator.UpdateDepth -= 1
            ' A nested call, one made while an outer update is still in progress, returns without
            ' raising the event unless IsUpdating is set. Only the outermost call reports the
            ' change, and only if the effective state changed.
            If CheckStateCoordinator.UpdateDepth > 0 AndAlso Not IsUpdating Then Return
            If Not PreviousIsChecked.Equals(Me.IsChecked) Then
                Me.OnPropertyChanged(Strings2.Get(-1211225096))
            End If
        End Sub

        ''' <summary>
        ''' Puts IsUpdating on this node and copies the same value to every version in the list.
        ''' </summary>
        Friend Sub SetHiddenState(ByVal value As Boolean)
            IsUpdating = value
            For i As Integer = 0 To GetVersions().GetCount() - 1
                GetVersions().GetItem(i).SetIsUpdating(value)
            Next
        End Sub
    End Class
End Namespace
