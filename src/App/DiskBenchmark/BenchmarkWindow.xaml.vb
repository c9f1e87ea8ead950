' Measures how data is laid out across several disks. It reads matching 4 MiB blocks from every
' disk, computes a per-sector entropy value for each disk and for the XOR of all disks, and keeps
' one DiskTrace per block. From these traces it builds curves that reveal a repeating stripe size
' and offset, then gathers per-cell statistics that link the end of each chunk to the start of the
' next. AnalyzeLayout and ApplyPermutation use those links to derive a disk order. StartBenchmark
' starts RunBenchmarkLoop on a background thread, and that loop hands off to StartRun on the
' dispatcher, which calls ComputeCurves. DiskOrder, Mapping, _traces, _stride and _offset are
' shared by every stage, so a change to any of them affects all later results.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Namespace App.DiskBenchmark

    Partial Public NotInheritable Class BenchmarkWindow
        Inherits BenchmarkBase

        ''' <summary>
        ''' Wrapper that gives access to the window's named controls and commands. Every stride,
        ''' offset, toggle and button read in this class goes through it.
        ''' </summary>
        Private _controls As New WindowControls(Me)
        ''' <summary>
        ''' One graph per row of Mapping's disk count. BuildDiskRows replaces the whole array, so
        ''' other code must not keep references to old panels.
        ''' </summary>
        Private _diskPanels() As GraphPanel = {}
        ''' <summary>
        ''' Number of positions in each curve. ComputeCurves uses sampleCount - 1 as a bit mask in
        ''' place of a modulo, so the value must stay a power of two. With 4096, sector 8193 lands
        ''' in slot 8193 And 4095 = 1.
        ''' </summary>
        Friend _sampleCount As Long = 4096L
        ''' <summary>
        ''' Stride and offset in sectors, taken raw from the combo tag and the offset box.
        ''' ReadSelectedStride and ReadSelectedOffset return the same inputs multiplied by 512, so
        ''' in bytes.
        ''' </summary>
        Private _stride As Long
        Private _offset As Long
        ''' <summary>
        ''' Mean of all per-disk curves, shifted so that its smallest value is 0.
        ''' SelectLikelyStrides and ShowBestOffset read it.
        ''' </summary>
        Private _averageCurve() As Single = {}
        ''' <summary>
        ''' One curve per position in DiskOrder, each also shifted to a minimum of 0.
        ''' </summary>
        Private _diskCurves()() As Single = New Single(-1)() {}
        ''' <summary>
        ''' Per-worker accumulators for ComputeCurves, indexed by the worker number that
        ''' ParallelRunner passes in, so that parallel trace passes never add into the same array.
        ''' </summary>
        Private _sampleBuffers() As SampleBuffer = {}
        ''' <summary>
        ''' A field rather than a local because ComputeCurves uses it as its loop variable and the
        ''' parallel lambda reads it to know which disk column to take.
        ''' </summary>
        Private _currentDisk As Integer
        ''' <summary>
        ''' Strides tried from largest to smallest. SelectLikelyStrides stops at the first stride
        ''' that fits the curve and has a matching combo item.
        ''' </summary>
        Private _strideCandidates() As Integer = {2048, 1024, 512, 256, 128, 64, 32, 16, 8, 4, 2, 1}
        Private _candidates As New List(Of Object)
        ''' <summary>
        ''' Most frequent successor cell for each flat cell index (stripe * diskCount + disk),
        ''' filled by CollectStatistics and consumed by AnalyzeLayout.
        ''' </summary>
        Private _links As New List(Of Integer)
        Private _cellAverages(,) As Double = New Double(-1, -1) {}
        ''' <summary>
        ''' One DiskSampleSet per worker. CollectStatistics replaces them before each run, and
        ''' AnalyzeTrace indexes them by worker index.
        ''' </summary>
        Private _sampleSets(BenchmarkEngine.ThreadCount - 1) As DiskSampleSet
        ''' <summary>
        ''' One trace per analysed block that was not entirely zero. RunBenchmarkLoop clears the
        ''' list at the start of a run.
        ''' </summary>
        Friend _traces As New List(Of DiskTrace)
        ''' <summary>
        ''' Double buffers, one pair per disk. The background reads fill _readBuffers while the loop
        ''' measures _workBuffers, and the two are swapped at the top of every pass.
        ''' </summary>
        Private _readBuffers()() As Byte
        Private _workBuffers()() As Byte
        ''' <summary>
        ''' Largest usable byte offset: the smallest disk size minus 8 MiB, so that a 4 MiB read at
        ''' any chosen block stays inside every disk.
        ''' </summary>
        Private _maxOffset As Long
        Friend _totalPasses As Integer
        Friend _completedPasses As Integer
        ''' <summary>
        ''' Polled by RunBenchmarkLoop before each pass and inside the random block search.
        ''' RequestCancel only sets it.
        ''' </summary>
        Friend _cancelRequested As Boolean
        Private _sampleGigabytes As Long
        Private _orderMode As OrderMode
        ''' <summary>
        ''' Ticks once per second while a run is active to refresh the progress display from the
        ''' pass counters.
        ''' </summary>
        Private _timer As New DispatcherTimer()
        ''' <summary>
        ''' Set while the benchmark thread runs. IsIdle tests it, and RunBenchmarkLoop clears it in
        ''' its Finally block.
        ''' </summary>
        Private _thread As Thread = Nothing
        ''' <summary>
        ''' Byte offsets of the data in the read and work buffers. A value of -1 means that buffer
        ''' set has never been filled.
        ''' </summary>
        Private _readOffset As Long
        Private _workOffset As Long
        ''' <summary>
        ''' One event per disk, set when that disk's read task ends. The loop waits on all of them
        ''' before swapping buffers.
        ''' </summary>
        Private _readDone() As AutoResetEvent
        ''' <summary>
        ''' A 512-byte scratch buffer for each worker, so that concurrent MeasureXorSector calls
        ''' never XOR into the same array.
        ''' </summary>
        Private _xorBuffers()() As Byte = New Byte(-1)() {}
        ''' <summary>
        ''' Shared inputs for MeasureSector. They are reassigned before each blocking Parallel.For
        ''' and must not change while one is running.
        ''' </summary>
        Private _currentBuffer() As Byte
        Private _currentValues() As Single
        Private _currentIndex As Integer
        Private _currentTrace As DiskTrace
        ''' <summary>
        ''' Per disk: the number of sectors measured and, in _matchCounts, the number of those
        ''' sectors that were entirely zero. Both are updated with Interlocked because the sectors
        ''' run in parallel.
        ''' </summary>
        Private _sectorCounts() As Long
        Friend _matchCounts() As Long
        ''' <summary>
        ''' Number of sectors whose XOR across all disks was entirely zero. With two disks that
        ''' means the two sectors were identical.
        ''' </summary>
        Friend _identicalCount As Long

        ''' <summary>
        ''' Chunk sizes in sectors, from 1 to 2048, that BuildCandidates combines with every start
        ''' phase.
        ''' </summary>
        Private Shared _stepSizes() As Long = {1L, 2L, 4L, 8L, 16L, 32L, 64L, 128L, 256L, 512L, 1024L, 2048L}

        ''' <summary>
        ''' Takes DiskDevice objects, sets DiskOrder to the identity order, sizes the per-disk
        ''' buffers and counters, and sets Mapping to one stripe per disk before building the rows.
        ''' </summary>
        Public Sub New(devices As List(Of Object))
            InitializeComponent()
            CType(_controls.GetTitleElement(), FrameworkElement).Tag = ResourceStrings.Translate(727027127)

            For index As Integer = 0 To devices.Count - 1
                DiskOrder.Add(index)
            Next
            ' Starts at Long.MaxValue so that the first disk's value wins the Math.Min. For
            ' example, disks of 100 GiB and 80 GiB give 80 GiB minus 8 MiB.
            _maxOffset = Long.MaxValue
            For diskIndex As Integer = 0 To devices.Count - 1
                Disks.Add(DirectCast(devices(diskIndex), DiskDevice))
                _maxOffset = Math.Min(_maxOffset, Disks(diskIndex).GetSize() - 8388608L)
            Next
            ReDim _matchCounts(devices.Count - 1)
            ReDim _sectorCounts(devices.Count - 1)
            ReDim _readBuffers(devices.Count - 1)
            ReDim _workBuffers(devices.Count - 1)
            For bufferIndex As Integer = 0 To devices.Count - 1
                ' 4194304 + 512 = 4194816 bytes, which is 8193 sectors. The extra sector lets
                ' MeasureSector and MeasureXorSector process sector 8192, so each trace holds 8193
                ' values.
                Dim readBuffer((4194304 + 512) - 1) As Byte
                Dim workBuffer((4194304 + 512) - 1) As Byte
                _readBuffers(bufferIndex) = readBuffer
                _workBuffers(bufferIndex) = workBuffer
            Next
            _timer.Interval = New TimeSpan(0, 0, 1)
            AddHandler _timer.Tick, AddressOf Timer_Tick
            ' Stripe count and disk count both start equal to the number of devices. ToggleDisk
            ' later moves them together.
            Mapping.StripeCount = devices.Count
            Mapping.SetDiskCount(devices.Count)
            BuildDiskRows()
            _controls.UpdateCommands(Nothing, Nothing)
        End Sub

        Public Overrides Function GetControls() As WindowControlsBase
            Return _controls
        End Function

        ''' <summary>
        ''' Only raises the flag. The running loop sees it at the start of its next pass or while
        ''' searching for a random block, so the current reads still finish.
        ''' </summary>
        Public Overrides Sub RequestCancel()
            _cancelRequested = True
        End Sub

        Public Overrides Function IsIdle() As Boolean
            Return _thread Is Nothing
        End Function

        Public Overrides Function GetCurrentMapping() As PermutationState
            Return Mapping
        End Function

        ''' <summary>
        ''' The combo item's Tag holds a sector count, and multiplying by 512 gives bytes. A Tag of
        ''' 128 returns 65536.
        ''' </summary>
        Protected Overrides Function ReadSelectedStride() As Long
            Return Long.Parse(DirectCast(DirectCast(_controls.GetStrideBox(), Selector).SelectedItem, ComboBoxItem).Tag.ToString) * 512
        End Function

        ''' <summary>
        ''' The offset box holds sectors. Surrounding spaces are trimmed, and text that is not an
        ''' integer makes Long.Parse throw.
        ''' </summary>
        Protected Overrides Function ReadSelectedOffset() As Long
            Return Long.Parse(_controls.GetOffsetBox().Text.Trim) * 512
        End Function

        ''' <summary>
        ''' Rebuilds the grid with one row per Mapping disk: a read-only name box in column 0 and a
        ''' stretching graph in column 1. The new panels hold no data until ComputeCurves sets their
        ''' values.
        ''' </summary>
        Private Sub BuildDiskRows()
            Dim state = Mapping
            ReDim _diskPanels(CInt(state.GetDiskCount() - 1L))
            DiskRowsGrid.RowDefinitions.Clear()
            DiskRowsGrid.Children.Clear()
            For row As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                DiskRowsGrid.RowDefinitions.Add(New RowDefinition)
                Dim panel As New GraphPanel With {
                    .VerticalAlignment = System.Windows.VerticalAlignment.Stretch,
                    .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch,
                    .Padding = New Thickness(2)
                }
                DiskRowsGrid.Children.Add(panel)
                Grid.SetColumn(panel, 1)
                Grid.SetRow(panel, row)
                _diskPanels(row) = panel

                Dim descriptionText = String.Empty
                ' An entry of -1 in DiskOrder is the extra entry added by ToggleDisk. It has no
                ' device, so it shows the fixed placeholder text instead of a display name.
                If DiskOrder(row) >= 0 Then
                    descriptionText = OrderedDisk(row).DisplayName
                Else
                    descriptionText = ResourceStrings.Translate(727027075)
                End If
                Dim label = New TextBox With {
                    .Text = descriptionText,
                    .VerticalAlignment = System.Windows.VerticalAlignment.Center,
                    .Padding = New Thickness(3, 3, 10, 3),
                    .IsReadOnly = True,
                    .BorderThickness = New Thickness(0)
                }
                DiskRowsGrid.Children.Add(label)
                Grid.SetColumn(label, 0)
                Grid.SetRow(label, row)
            Next
        End Sub

        ''' <summary>
        ''' Switching the virtual-disk mode from 0 to 1 appends a -1 entry and grows both the stripe
        ''' count and the disk count by one. Switching from 1 to 0 removes the first -1 entry and
        ''' shrinks both. Any other combination only stores the new mode. The rows and curves are
        ''' then rebuilt, so the extra entry immediately contributes the XOR curve through
        ''' DiskTrace.Reorder.
        ''' </summary>
        Friend Sub ToggleDisk(diskIndex As Integer, newIndex As Integer)
            Dim state = Mapping
            state.SetEditedDisk(diskIndex)
            If state.GetVirtualDiskMode() = 0L AndAlso newIndex = 1 Then
                DiskOrder.Add(-1)
                state.StripeCount += 1L
                state.SetDiskCount(state.GetDiskCount() + 1L)
            ElseIf state.GetVirtualDiskMode() = 1L AndAlso newIndex = 0 Then
                DiskOrder.Remove(-1)
                state.StripeCount -= 1L
                state.SetDiskCount(state.GetDiskCount() - 1L)
            End If
            state.SetVirtualDiskMode(newIndex)
            BuildDiskRows()
            ComputeCurves(False)
        End Sub

        ''' <summary>
        ''' most interface elements are disabled during data processing
        ''' </summary>
        Private Sub SetBusy(busy As Boolean)
            ' Before disabling the controls, the report launch in OpenCalculator runs only when
            ' entering the busy state.
            If busy Then
                OpenCalculator()
            End If
            CType(_controls.GetStartButton(), UIElement).IsEnabled = Not busy
            CType(_controls.GetStopButton(), UIElement).IsEnabled = busy
            CType(_controls.GetOrderModeBox(), UIElement).IsEnabled = Not busy
            CType(_controls.GetSampleSizeBox(), UIElement).IsEnabled = Not busy
            CType(_controls.GetComputeButton(), UIElement).IsEnabled = Not busy
            CType(_controls.GetSelectStrideButton(), UIElement).IsEnabled = Not busy
            CType(_controls.GetOffsetButton(), UIElement).IsEnabled = Not busy
            CType(_controls.GetSearchButton(), UIElement).IsEnabled = Not busy
            CType(_controls.GetPermuteButton(), UIElement).IsEnabled = Not busy
            CType(_controls.GetAddDiskButton(), UIElement).IsEnabled = Not busy
            CType(_controls.GetApplyButton(), UIElement).IsEnabled = Not busy
        End Sub

        ''' <summary>
        ''' Runs on the dispatcher when RunBenchmarkLoop finishes. It re-enables the controls, takes
        ''' stride and offset in sectors, computes curves while letting SelectLikelyStrides pick a
        ''' stride, and then launches the graph report.
        ''' </summary>
        Friend Sub StartRun()
            SetBusy(False)
            _stride = Long.Parse(DirectCast(DirectCast(_controls.GetStrideBox(), Selector).SelectedItem, ComboBoxItem).Tag.ToString)
            ' CLng rounds any fractional text, unlike the Long.Parse used in ReadSelectedOffset,
            ' which rejects it.
            _offset = CLng(_controls.GetOffsetBox().Text)
            ComputeCurves(True)
            OpenGraph()
        End Sub

        ''' <summary>
        ''' Recomputes curves under the current DiskOrder without changing the stride selection.
        ''' ApplyPermutation calls it after reordering the disks.
        ''' </summary>
        Friend Sub FinishRun()
            ComputeCurves(False)
        End Sub

        ''' <summary>
        ''' For each disk position it sums the absolute change between consecutive sector values of
        ''' every trace into the slot given by sector mod _sampleCount. It averages each slot per
        ''' worker, lowers the curve to a minimum of 0, then averages across disks and lowers again.
        ''' Peaks therefore mark sector positions where the data changes sharply, repeating with the
        ''' stripe size. The results are logged, optionally used to choose a stride, and pushed to
        ''' the panels.
        ''' </summary>
        Friend Sub ComputeCurves(selectStride As Boolean)
            Dim state = Mapping
            ' ReDim gives zeroed arrays, which the += accumulation further down relies on.
            ReDim _averageCurve(CInt(_sampleCount - 1L))
            ReDim _diskCurves(CInt(state.GetDiskCount() - 1L))
            ReDim _sampleBuffers(BenchmarkEngine.ThreadCount - 1)
            For _currentDisk = 0 To CInt(state.GetDiskCount() - 1L)
                Dim curve(CInt(_sampleCount - 1L)) As Single
                ' Fresh buffers for each disk, so that sums from the previous disk do not carry
                ' over into this curve.
                For worker As Integer = 0 To BenchmarkEngine.ThreadCount - 1
                    _sampleBuffers(worker) = New SampleBuffer(_sampleCount)
                Next
                ParallelRunner.ForRange(ResourceStrings.Translate(727027094), 0, _traces.Count,
                    Sub(traceIndex As Integer, worker As Integer)
                        ' Reorder aligns the trace's sample arrays with DiskOrder, so position
                        ' _currentDisk selects the same physical disk (or the XOR entry) for every
                        ' trace.
                        Dim ordered = _traces(traceIndex).Reorder(DiskOrder)
                        Dim values = ordered._samples(_currentDisk)
                        Dim previous = values(0)
                        ' _startBlock is a byte offset, so \ 512 gives the sector number of
                        ' values(0). The +1 matches the loop, which starts at index 1. For a trace
                        ' at 4194304, the first difference belongs to sector 8193.
                        Dim sector = ordered._startBlock \ 512L + 1L
                        Dim mask = _sampleCount - 1L
                        Dim sums = _sampleBuffers(worker)._values
                        Dim counts = _sampleBuffers(worker)._sampleCounts
                        For index As Integer = 1 To values.Length - 1
                            Dim current = values(index)
                            ' A pair is skipped when either value is exactly 0, so sectors with
                            ' zero values add nothing to the sums or the counts.
                            If current <> 0.0F AndAlso previous <> 0.0F Then
                                Dim difference = Math.Abs(current - previous)
                                Dim slot = CInt(sector And mask)
                                sums(slot) += difference
                                counts(slot) += 1L
                            End If
                            previous = current
                            sector += 1L
                        Next
                    End Sub, ParallelRunner.RunOptions.None)
                ' Each worker's mean for the slot is added and the total is divided by
                ' ThreadCount. A worker with no samples for a slot still counts in that divisor.
                For position As Integer = 0 To CInt(_sampleCount - 1L)
                    For worker As Integer = 0 To BenchmarkEngine.ThreadCount - 1
                        Dim count = _sampleBuffers(worker)._sampleCounts(position)
                        If count > 0L Then
                            curve(position) += _sampleBuffers(worker)._values(position) / count
                        End If
                    Next
                    curve(position) /= BenchmarkEngine.ThreadCount
                    'that is not correct in a technical way,
                    'but to divide at this place somehow takes out the
                    'different average values when the length of the splits
                    'are different, while dividing where performing the addition adds values of
                    'higher ranks to the average
                Next
                ' Lowering by the minimum makes every curve start from 0, so curves of disks with
                ' different overall levels can be averaged and compared directly.
                Dim minimum = curve(0)
                For position As Integer = 1 To CInt(_sampleCount - 1L)
                    minimum = Math.Min(curve(position), minimum)
                Next
                For position As Integer = 0 To CInt(_sampleCount - 1L)
                    curve(position) -= minimum
                Next
                _diskCurves(_currentDisk) = curve
            Next
            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                Dim curve() = _diskCurves(disk)
                For position As Integer = 0 To CInt(_sampleCount - 1L)
                    ' Each disk contributes curve / diskCount, so the sum is the plain mean across
                    ' disk positions, including any virtual entry.
                    _averageCurve(position) += curve(position) / state.GetDiskCount()
                Next
            Next
            Dim lowest = _averageCurve(0)
            For position As Integer = 1 To CInt(_sampleCount - 1L)
                lowest = Math.Min(_averageCurve(position), lowest)
            Next
            For position As Integer = 0 To CInt(_sampleCount - 1L)
                _averageCurve(position) -= lowest
            Next
            ' Writes one log line per curve position, holding every disk's value followed by the
            ' average value.
            For position As Integer = 0 To CInt(_sampleCount - 1L)
                Dim line = String.Format(ResourceStrings.Translate(727026795), position)
                For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                    line &= String.Format(ResourceStrings.Translate(727026808), _diskCurves(disk)(position))
                Next
                line &= String.Format(ResourceStrings.Translate(727026762), _averageCurve(position))
                Logger.Log(ResourceStrings.Translate(726968435), line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
            ' The counters are indexed by physical disk, so this loops over Disks and not over
            ' Mapping's disk count, which may include the virtual entry.
            For diskIndex As Integer = 0 To Disks.Count - 1
                Logger.Log(ResourceStrings.Translate(727026777), diskIndex, _matchCounts(diskIndex), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
            Logger.Log(ResourceStrings.Translate(727026720), _identicalCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For diskIndex As Integer = 0 To Disks.Count - 1
                Logger.Log(ResourceStrings.Translate(727026697), diskIndex, _sectorCounts(diskIndex), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
            If selectStride Then
                SelectLikelyStrides()
            End If
            ResultPanel.SetValues(_averageCurve)
            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                _diskPanels(disk).SetValues(_diskCurves(disk))
            Next
            ApplyDisplaySettings()
        End Sub

        ''' <summary>
        ''' Reads the stride, lets ShowBestOffset overwrite the offset box with the best phase for
        ''' that stride, and only then reads the offset back. Whatever was typed into the offset box
        ''' is therefore replaced before it is applied to the panels.
        ''' </summary>
        Friend Sub ApplyDisplaySettings()
            _stride = Long.Parse(DirectCast(DirectCast(_controls.GetStrideBox(), Selector).SelectedItem, ComboBoxItem).Tag.ToString)
            ShowBestOffset()
            _offset = CLng(_controls.GetOffsetBox().Text)
            ResultPanel.SetStride(_stride)
            ResultPanel.SetOffset(_offset)
            For disk As Integer = 0 To CInt(Mapping.GetDiskCount() - 1L)
                _diskPanels(disk).SetStride(_stride)
                _diskPanels(disk).SetOffset(_offset)
            Next
            ShowSelectedView()
        End Sub

        ''' <summary>
        ''' Toggles are checked in order: average, per disk, matrix. Only the first checked one
        ''' acts.
        ''' </summary>
        Private Sub ShowSelectedView()
            If DirectCast(_controls.GetAverageToggle(), ToggleButton).IsChecked Then
                ResultPanel.ShowDetails()
            ElseIf DirectCast(_controls.GetPerDiskToggle(), ToggleButton).IsChecked Then
                For disk As Integer = 0 To CInt(Mapping.GetDiskCount() - 1L)
                    _diskPanels(disk).ShowDetails()
                Next
            ElseIf DirectCast(_controls.GetMatrixToggle(), ToggleButton).IsChecked Then
                OpenMatrix()
            End If
        End Sub

        ''' <summary>
        ''' For each candidate stride no longer than the curve, and each start phase, it tests
        ''' whether every position start, start + stride, … is a local peak. A position is a peak
        ''' when none of the next stride - 1 values, wrapping past the end, exceeds 80% of its
        ''' value. The first stride and phase where every tested position is a peak selects the
        ''' matching combo item. If no stride passes, or no item matches, the selection is left
        ''' unchanged.
        ''' </summary>
        Friend Sub SelectLikelyStrides()
            Dim stride As Integer
            Dim length = _averageCurve.Length
            For candidateIndex As Integer = 0 To _strideCandidates.Length - 1
                stride = _strideCandidates(candidateIndex)
                If stride <= length Then
                    For start As Integer = 0 To stride - 1
                        Dim total = 0
                        Dim peaks = 0
                        Dim higher As Boolean
                        ' Example with stride 4 and start 2: positions 2, 6, 10, … are tested,
                        ' each against the three values after it.
                        For position As Integer = start To length - 1 Step stride
                            total += 1
                            higher = False
                            ' A value of 0 gives a threshold of 0, so a flat all-zero curve passes
                            ' at the very first candidate, stride 2048 and start 0.
                            Dim threshold = CSng(_averageCurve(position) * 0.8)
                            For distance As Integer = 1 To stride - 1
                                If _averageCurve((position + distance) Mod length) > threshold Then
                                    higher = True
                                    Exit For
                                End If
                            Next
                            If Not higher Then
                                peaks += 1
                            End If
                        Next
                        ' Every sampled position has to be a peak. A single failure rejects this
                        ' phase.
                        If peaks = total Then
                            Logger.LogDetail(ResourceStrings.Translate(727026704), stride, start, total, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            For itemIndex As Integer = 0 To DirectCast(_controls.GetStrideBox(), ItemsControl).Items.Count - 1
                                If Long.Parse(DirectCast(DirectCast(_controls.GetStrideBox(), ItemsControl).Items(itemIndex), ComboBoxItem).Tag.ToString) = stride Then
                                    DirectCast(_controls.GetStrideBox(), Selector).SelectedIndex = itemIndex
                                    Return
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Folds the average curve modulo the stride and writes the phase with the largest total
        ''' into the offset box, in sectors. With stride 4, sums(1) = curve(1) + curve(5) + …. On
        ''' ties the lowest phase wins. If no total is above 0, the result is 0.
        ''' </summary>
        Friend Sub ShowBestOffset()
            _stride = Long.Parse(DirectCast(DirectCast(_controls.GetStrideBox(), Selector).SelectedItem, ComboBoxItem).Tag.ToString)

            Dim sums(CInt(_stride - 1L)) As Single
            For position As Integer = 0 To CInt(_sampleCount - 1L)
                sums(CInt(position Mod _stride)) += _averageCurve(position)
            Next
            Dim best = 0.0F
            Dim bestIndex As Integer
            For index As Integer = 0 To CInt(_stride - 1L)
                If sums(index) > best Then
                    bestIndex = index
                    best = sums(index)
                End If
            Next
            _controls.GetOffsetBox().Text = CStr(bestIndex)
        End Sub

        ''' <summary>
        ''' choose the preferred disk for the analysis
        ''' </summary>
        Private Sub SummaryList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            ' Stores the list's selected index as the preferred disk. WPF reports -1 when nothing
            ' is selected.
            Mapping.PreferredDisk = SummaryList.SelectedIndex
        End Sub

        ''' <summary>
        ''' Creates one candidate for every step size, every start phase below it, index 0, and
        ''' variants 0 and 1. That gives (1 + 2 + … + 2048) × 2 = 4095 × 2 = 8190 candidates.
        ''' </summary>
        Private Sub BuildCandidates()
            _candidates.Clear()
            For Each stepSize In _stepSizes
                For start As Long = 0 To stepSize - 1
                    For index As Integer = 0 To 0
                        For variantIndex As Integer = 0 To 1
                            _candidates.Add(New CandidatePair() With {._step = stepSize, ._start = start, ._index = index, ._variant = variantIndex})
                        Next
                    Next
                Next
            Next
            Logger.Log(ResourceStrings.Translate(727026907), _candidates.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' For one candidate chunk size, it treats the cells as a size × size grid of columns
        ''' (chunks) by disks. Each cell votes for the cell whose first sector best matches the
        ''' cell's own last sector. It then tries to follow the votes as one chain through all
        ''' cells. Failures and the resulting order matrix go only to the log.
        ''' </summary>
        Private Sub TestCandidate(worker As Object, candidate As CandidatePair, workerIndex As Integer)
            Dim bestTarget As Long
            ' Only candidates with variant 0 or below and index 1 or below are examined. Others
            ' return without logging.
            If candidate._variant <= 0L AndAlso candidate._index <= 1L Then
                ' The grid has Disks.Count + variant columns and disks. Each trace holds
                ' Disks.Count sample arrays, and that count bounds the disk index.
                Dim size = candidate._variant + Disks.Count
                Dim cellCount = size * size
                Dim buckets(CInt(cellCount - 1L)) As Bucket(Of Long)
                For cell As Integer = 0 To CInt(cellCount - 1L)
                    buckets(cell) = New Bucket(Of Long)
                Next
                Dim totals(CInt(size - 1L), CInt(size - 1L)) As Double
                Dim maxima(CInt(size - 1L), CInt(size - 1L)) As Boolean
                Dim excluded(CInt(cellCount - 1L)) As Boolean
                ' With _index above 0, each column's totals are summed over all traces, and the
                ' largest entry in each row is marked as excluded from voting.
                If candidate._index > 0L Then
                    For traceIndex As Integer = 0 To _traces.Count - 1
                        Dim traceItem = _traces(traceIndex)
                        ' _startBlock is a byte offset, and \ 512 turns it into a sector number
                        ' for the column arithmetic.
                        Dim block = traceItem._startBlock \ 512L
                        While block < 0L
                            block += candidate._step
                        End While
                        For sample As Long = 0 To 8191
                            ' Chunks of _step sectors cycle through the size columns: sector block
                            ' belongs to chunk block \ step, and its column is that chunk number
                            ' mod size.
                            Dim column = block \ candidate._step Mod size
                            For disk As Integer = 0 To CInt(size - 1L)
                                Dim value = traceItem._samples(disk)(CInt(sample))
                                totals(CInt(column), disk) += value
                            Next
                            block += 1L
                        Next
                    Next
                    For row As Integer = 0 To CInt(size - 1L)
                        Dim maximum = totals(row, 0)
                        Dim maxColumn = 0
                        For col As Integer = 1 To CInt(size - 1L)
                            If totals(row, col) > maximum Then
                                maximum = totals(row, col)
                                maxColumn = col
                            End If
                        Next
                        maxima(row, maxColumn) = True
                    Next
                    Dim flat = 0
                    For row As Integer = 0 To CInt(size - 1L)
                        For col As Integer = 0 To CInt(size - 1L)
                            excluded(flat) = maxima(row, col)
                            flat += 1
                        Next
                    Next
                End If

                ' Voting pass over every trace, one sample at a time.
                For traceIndex As Integer = 0 To _traces.Count - 1
                    Dim traceItem = _traces(traceIndex)
                    Dim block = traceItem._startBlock \ 512L
                    While block < 0L
                        block += candidate._step
                    End While
                    For sample As Long = 0 To 8191
                        ' Continue For leaves through the Finally block, so block still advances
                        ' on skipped samples. Moving the increment out of the Finally block would
                        ' stop the column from tracking the sample.
                        Try
                            Dim column = block \ candidate._step Mod size
                            ' Only the last sector of each chunk votes, that is, where block mod
                            ' step equals step - 1.
                            If Not (block Mod candidate._step + 1L = candidate._step) Then
                                Continue For
                            End If
                            ' prior is the first sample of the same chunk, and following is the
                            ' first sample of the next chunk. A chunk that started before this
                            ' trace is skipped.
                            Dim prior = sample - candidate._step + 1L
                            Dim following = sample + 1L
                            If prior < 0L Then
                                Continue For
                            End If
                            ' following can reach 8192, which is still valid because each sample
                            ' array has 8193 entries.
                            Trace.Assert(following <= 8192L)
                            For disk As Integer = 0 To CInt(size - 1L)
                                ' Flat cell index column * size + disk, which is the same
                                ' numbering used for the order matrix.
                                Dim cell = column * size + disk
                                If Not excluded(CInt(cell)) Then
                                    Dim value = traceItem._samples(disk)(CInt(sample))
                                    Dim bestDistance = Double.MaxValue
                                    ' First candidates: the first sector of the same chunk on
                                    ' every other disk.
                                    For other As Integer = 0 To CInt(size - 1L)
                                        If other <> disk Then
                                            Dim otherCell = column * size + other
                                            If Not excluded(CInt(otherCell)) Then
                                                Dim distance = Math.Abs(traceItem._samples(other)(CInt(prior)) - value)
                                                If distance < bestDistance Then
                                                    bestDistance = distance
                                                    bestTarget = otherCell
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Then the first sector of the next column on every disk. The
                                    ' smallest absolute difference across both groups decides the
                                    ' vote.
                                    For other As Integer = 0 To CInt(size - 1L)
                                        Dim nextCell = ((column + 1L) Mod size) * size + other
                                        If Not excluded(CInt(nextCell)) Then
                                            Dim distance = Math.Abs(traceItem._samples(other)(CInt(following)) - value)
                                            If distance < bestDistance Then
                                                bestDistance = distance
                                                bestTarget = nextCell
                                            End If
                                        End If
                                    Next
                                    buckets(CInt(cell)).Add(bestTarget)
                                End If
                            Next
                        Finally
                            block += 1L
                        End Try
                    Next
                Next
                ' The last row of cells holds the last column. Exactly one of those cells must
                ' vote for a cell in column 0 (target < size), and that target starts the chain.
                ' Zero or several such cells end the test with a log entry.
                Dim firstCell = cellCount - size
                Dim start As Long = -1L
                For cell As Long = firstCell To cellCount - 1L
                    If Not excluded(CInt(cell)) Then
                        Dim target = buckets(CInt(cell)).MostFrequent()
                        If target < size Then
                            If start >= 0L Then
                                Logger.Log(ResourceStrings.Translate(727026823), candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Return
                            End If
                            start = target
                        End If
                    End If
                Next
                If start < 0L Then
                    Logger.Log(ResourceStrings.Translate(727053154), candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
                ' With index 0 the chain must cover all size² cells. For 3 disks it must visit 9
                ' cells without revisiting any.
                Dim chainLength = size * (size - candidate._index)
                Dim order(CInt(cellCount - 1L)) As Long
                For cell As Integer = 0 To CInt(cellCount - 1L)
                    order(cell) = -1L
                Next
                ' Each step moves to the cell's most frequent vote and stores the step number in
                ' order. Reaching a cell that already has a number ends the test.
                Dim current = start
                For position As Long = 0 To chainLength - 1L
                    If order(CInt(current)) >= 0L Then
                        Logger.Log(ResourceStrings.Translate(727053150), candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                    order(CInt(current)) = position
                    current = buckets(CInt(current)).MostFrequent()
                Next
                ' Rejects the order if any cell's successor is the cell directly one column below
                ' it on the same disk, that is, cell + size.
                For cell As Integer = 0 To CInt(cellCount - size - 1L)
                    If order(cell) >= 0L AndAlso order(cell) + 1L = order(CInt(cell + size)) Then
                        Logger.Log(ResourceStrings.Translate(727053090), candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                Next
                ' Formats the order matrix row by row, with a separator between rows, for the log.
                Dim flatIndex = 0
                Dim text = String.Empty
                For row As Integer = 0 To CInt(size - 1L)
                    For col As Integer = 0 To CInt(size - 1L)
                        text = text & ResourceStrings.Translate(726974289) & order(flatIndex).ToString
                        flatIndex += 1
                    Next
                    If row <> size - 1L Then
                        text &= ResourceStrings.Translate(727053058)
                    End If
                Next
                Logger.Log(ResourceStrings.Translate(727053080), candidate, text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' try to find the sequence of disks
        ''' </summary>
        Friend Sub RunCandidateSearch()
            ' The candidates are rebuilt on every call. This blocks until ParallelRunner has run
            ' TestCandidate on all of them.
            BuildCandidates()
            ParallelRunner.WaitFor(ParallelRunner.StartForEach(ResourceStrings.Translate(727053259), _candidates, Nothing,
                Sub(worker As Object, item As Object, index As Integer)
                    TestCandidate(worker, DirectCast(item, CandidatePair), index)
                End Sub, ParallelRunner.RunOptions.None))
        End Sub

        ''' <summary>
        ''' Runs AnalyzeTrace over every trace in parallel with fresh per-worker sample sets, then
        ''' merges them. Per-cell sums and counts become _cellAverages, and each worker's top link
        ''' vote per cell is added, weighted by its count, into a bucket whose winner goes into
        ''' _links. It resets all cell states and, in a parity mode, marks the cells with the
        ''' highest averages as parity.
        ''' </summary>
        Private Sub CollectStatistics()
            Dim state = Mapping
            Dim started = DateTime.Now
            Dim linkBuckets As New List(Of Bucket(Of Long))
            _cellAverages = New Double(CInt(state.GetDiskCount() - 1L), CInt(state.StripeCount - 1L)) {}
            Dim cellCounts(CInt(state.GetDiskCount() - 1L), CInt(state.StripeCount - 1L)) As Long
            _links.Clear()
            For cell As Integer = 0 To CInt(state.CellCount - 1L)
                linkBuckets.Add(New Bucket(Of Long))
            Next
            Dim items As New List(Of Object)
            items.AddRange(_traces)
            For worker As Integer = 0 To BenchmarkEngine.ThreadCount - 1
                _sampleSets(worker) = New DiskSampleSet(CInt(state.GetDiskCount()), CInt(state.StripeCount))
            Next
            ParallelRunner.WaitFor(ParallelRunner.StartForEach(ResourceStrings.Translate(727053269), items, Nothing,
                Sub(worker As Object, item As Object, index As Integer)
                    AnalyzeTrace(worker, DirectCast(item, DiskTrace), index)
                End Sub, ParallelRunner.RunOptions.None))
            For worker As Integer = 0 To BenchmarkEngine.ThreadCount - 1
                Dim sampleSet = _sampleSets(worker)
                For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                    For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                        ' Sums are merged before dividing, so every sample carries equal weight no
                        ' matter which worker handled it.
                        _cellAverages(disk, stripe) += sampleSet._sums(disk, stripe)
                        cellCounts(disk, stripe) += sampleSet._counts(disk, stripe)
                    Next
                Next
                For cell As Integer = 0 To CInt(state.CellCount - 1L)
                    linkBuckets(cell).Add(sampleSet._positions(cell).MostFrequent(), sampleSet._positions(cell).MostFrequentCount())
                Next
            Next
            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                    ' A cell that received no samples divides 0 by 0 and becomes NaN in Double
                    ' arithmetic.
                    _cellAverages(disk, stripe) = _cellAverages(disk, stripe) / cellCounts(disk, stripe)
                Next
            Next

            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                    state.SetCellState(stripe, disk, PermutationState.CellState.Unknown)
                Next
            Next

            ' The arrays hold diskCount² entries, so this branch needs StripeCount to equal the
            ' disk count. ApplyPermutation requires the same equality in mode 1.
            If state.GetParityMode() > 0L Then
                Dim diskCount = CInt(state.GetDiskCount())
                Dim order(diskCount * diskCount - 1) As Integer
                Dim averages(diskCount * diskCount - 1) As Double
                Dim position = 0
                For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                    For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                        ' Flat index stripe * diskCount + disk, the same numbering that
                        ' AnalyzeLayout and the link values use.
                        order(position) = stripe * diskCount + disk
                        averages(position) = _cellAverages(disk, stripe)
                        position += 1
                    Next
                Next
                ' Sorting the averages while carrying the cell indices, then reversing both
                ' arrays, lists the cells from the highest average to the lowest.
                Array.Sort(averages, order)
                Array.Reverse(averages)
                Array.Reverse(order)

                For index As Integer = 0 To diskCount - 1
                    Logger.Log(ResourceStrings.Translate(727053216), order(index), averages(index), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next
                ' Mode 1 marks the diskCount highest cells as P. Mode 2 marks the highest
                ' diskCount as Q and the next diskCount as P. Any other positive mode throws.
                Select Case state.GetParityMode()
                    Case 1L
                        For index As Integer = 0 To diskCount - 1
                            state.SetCellState(order(index), PermutationState.CellState.P)
                        Next
                    Case 2L
                        For index As Integer = 0 To diskCount - 1
                            state.SetCellState(order(index), PermutationState.CellState.Q)
                        Next
                        For index As Integer = diskCount To 2 * diskCount - 1
                            state.SetCellState(order(index), PermutationState.CellState.P)
                        Next
                    Case Else
                        Throw New BenchmarkEngine.EngineException()
                End Select
            End If
            For cell As Integer = 0 To CInt(state.CellCount - 1L)
                _links.Add(CInt(linkBuckets(cell).MostFrequent()))
            Next
            Logger.Log(ResourceStrings.Translate(727053206), Now.Subtract(started).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Logger.Log(ResourceStrings.Translate(727052912), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                Dim line = String.Format(ResourceStrings.Translate(727052891), stripe)
                For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                    line &= String.Format(ResourceStrings.Translate(727052843), cellCounts(disk, stripe))
                Next
                Logger.Log(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                Dim line = String.Format(ResourceStrings.Translate(727052891), stripe)
                For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                    line &= String.Format(ResourceStrings.Translate(727052863), _cellAverages(disk, stripe))
                Next
                Logger.Log(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
        End Sub

        ''' <summary>
        ''' For one trace, it finds the first sector at or after the trace start whose position
        ''' matches offset mod stride. It adds every sample of each whole stripe into that disk's
        ''' and stripe's sums. It then records link votes from the last sector of each stripe chunk
        ''' to the nearest-valued first sector, either of the same chunk on another disk or of the
        ''' next chunk on any disk. All results go into the calling worker's DiskSampleSet.
        ''' </summary>
        Private Sub AnalyzeTrace(worker As Object, item As DiskTrace, workerIndex As Integer)
            Dim state = Mapping
            Dim ordered = item.Reorder(DiskOrder)
            Dim sampleSet = _sampleSets(workerIndex)
            Dim firstBlock = ordered._startBlock \ 512L
            Dim stride = _stride
            Dim offset = _offset
            Dim positiveBlock As Long = 0L
            Dim positiveOffset As Long = 0L
            Dim aligned As Long = 0L
            Dim shift As Long = 0L
            positiveBlock = firstBlock
            positiveOffset = offset
            ' VB's Mod keeps the sign of the dividend, so negative values are first raised by
            ' whole strides to make the phase comparison below work.
            If positiveOffset < 0L Then
                positiveOffset += ((0L - positiveOffset) \ stride + 1L) * stride
            End If
            If positiveBlock < 0L Then
                positiveBlock += ((0L - positiveBlock) \ stride + 1L) * stride
            End If
            If positiveBlock Mod stride = positiveOffset Mod stride Then
                aligned = firstBlock
            Else
                ' Example with stride 128, offset 5 and firstBlock 8192: the phases 0 and 5
                ' differ, so shift = 8315 mod 128 = 123, and aligned = 8192 + 128 - 123 = 8197,
                ' which is 5 mod 128.
                shift = (firstBlock + stride - offset) Mod stride
                Dim candidate = firstBlock + stride - shift
                Trace.Assert(candidate Mod stride = offset Mod stride)
                Trace.Assert(candidate >= firstBlock)
                aligned = candidate
            End If
            'look at all the stripes
            Dim position = aligned
            ' Only whole stripes that end inside the 8192 samples are counted. The last index read
            ' is at most 8191.
            Do While position + _stride <= firstBlock + 8192L
                ' Adding StripeCount before the second Mod keeps the stripe number non-negative
                ' when position is below the offset. With position 8197, offset 5, stride 128 and
                ' 4 stripes, the result is stripe 0.
                Dim stripe = ((position - _offset) \ _stride Mod state.StripeCount + state.StripeCount) Mod state.StripeCount
                For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                    For sector As Integer = 0 To CInt(_stride - 1L)
                        sampleSet._sums(disk, CInt(stripe)) += ordered._samples(disk)(CInt(position + sector - firstBlock))
                        sampleSet._counts(disk, CInt(stripe)) += 1L
                    Next
                Next
                position += _stride
            Loop
            ' Tracks the current chunk as sample indexes: its first sector, its last sector, and
            ' the first sector of the following chunk, together with their stripe columns.
            Dim stripeStart = aligned
            Dim stripeEnd = aligned + _stride - 1L
            Dim nextStart = aligned + _stride
            Dim column = ((stripeStart - _offset) \ _stride Mod state.StripeCount + state.StripeCount) Mod state.StripeCount
            Dim nextColumn = (column + 1L) Mod Mapping.StripeCount
            Dim startIndex = stripeStart - firstBlock
            Dim endIndex = stripeEnd - firstBlock
            Dim nextIndex = nextStart - firstBlock
            ' Runs while the next chunk's first sample exists. Index 8192 is allowed because each
            ' array has 8193 entries.
            While nextIndex <= 8192L
                For disk As Long = 0 To Mapping.GetDiskCount() - 1L
                    Dim cell = column * state.GetDiskCount() + disk
                    Dim value = ordered._samples(CInt(disk))(CInt(endIndex))
                    ' Disks whose last-sector value is exactly 0 cast no vote for this chunk.
                    If value <> 0.0F Then
                        Dim bestDistance = Single.PositiveInfinity
                        Dim bestCell As Long = -1L
                        For other As Long = 0 To state.GetDiskCount() - 1L
                            If other <> disk Then
                                Dim otherValue = ordered._samples(CInt(other))(CInt(startIndex))
                                Dim distance = Math.Abs(value - otherValue)
                                ' Not (distance > best) lets an equal distance replace the current
                                ' best, so ties go to the candidate examined later, which is the
                                ' next column and the higher disk.
                                If Not (distance > bestDistance) Then
                                    bestDistance = distance
                                    bestCell = column * state.GetDiskCount() + other
                                End If
                            End If
                        Next
                        ' Candidates from the next column include the same disk, unlike the loop
                        ' above.
                        For other As Long = 0 To state.GetDiskCount() - 1L
                            Dim nextValue = ordered._samples(CInt(other))(CInt(nextIndex))
                            Dim distance = Math.Abs(value - nextValue)
                            If Not (distance > bestDistance) Then
                                bestDistance = distance
                                bestCell = nextColumn * state.GetDiskCount() + other
                            End If
                        Next
                        ' bestCell stays -1 only when no candidate was compared, for example when
                        ' there is just one disk and no next-column candidate was reached.
                        If bestCell >= 0L Then
                            sampleSet._positions(CInt(cell)).Add(bestCell, 1L)
                        End If
                    End If
                Next
                column = (column + 1L) Mod state.StripeCount
                nextColumn = (nextColumn + 1L) Mod state.StripeCount
                startIndex += _stride
                endIndex += _stride
                nextIndex += _stride
            End While
        End Sub

        ''' <summary>
        ''' Collects fresh statistics, copies each cell's link into Mapping (-2 for P cells, -3 for
        ''' Q cells), and follows the links from the single last-stripe cell that points into stripe
        ''' 0. Apply is enabled only when that walk passes through exactly ChainLength cells and
        ''' arrives back where it started.
        ''' </summary>
        Private Sub AnalyzeLayout()
            CType(_controls.GetAnalyzeButton(), UIElement).IsEnabled = False
            _controls.GetAnalyzeCommand().DisableReason = ResourceStrings.Translate(727052848)
            CollectStatistics()
            Dim state = Mapping
            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                    Dim cell = stripe * state.GetDiskCount() + disk
                    Mapping.SetLink(cell, -1L)
                    ' Parity cells keep their P or Q state with a negative link. Every other cell
                    ' is reset to Unknown and takes the link from _links.
                    If state.GetParityMode() = 1L AndAlso state.GetCellState(stripe, disk) = PermutationState.CellState.P Then
                        state.SetLink(cell, -2L)
                    ElseIf Mapping.GetParityMode() = 2L AndAlso state.GetCellState(stripe, disk) = PermutationState.CellState.P Then
                        state.SetLink(cell, -2L)
                    ElseIf state.GetParityMode() = 2L AndAlso state.GetCellState(stripe, disk) = PermutationState.CellState.Q Then
                        state.SetLink(cell, -3L)
                    Else
                        state.SetLink(cell, _links(CInt(cell)))
                        state.SetCellState(stripe, disk, PermutationState.CellState.Unknown)
                    End If
                Next
            Next
            Dim current As Integer = -1
            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                Dim lastCell = CInt((state.StripeCount - 1L) * state.GetDiskCount() + disk)
                Dim target = CInt(state.GetLink(lastCell))
                ' The start is the target of the one last-stripe cell whose link falls in stripe 0
                ' (target \ diskCount = 0). A second such cell makes the start -1, which ends the
                ' walk at once.
                If target >= 0 AndAlso CInt(target \ state.GetDiskCount()) = 0 Then
                    If current >= 0 Then
                        current = -1
                        Exit For
                    End If
                    current = target
                End If
            Next
            Dim first As Integer = current
            Dim chainLength = CInt(state.ChainLength)
            Dim position As Integer
            For position = 1 To chainLength
                ' The walk stops at a missing start, at a cell that is no longer Unknown (already
                ' numbered, or parity), or at a cell with a negative link.
                If current < 0 OrElse state.GetCellState(current) <> PermutationState.CellState.Unknown OrElse state.GetLink(current) < 0L Then
                    Exit For
                End If
                state.SetCellState(current, CType(position, PermutationState.CellState))
                Dim row = CInt(current \ state.GetDiskCount())
                Dim col = CInt(current Mod state.GetDiskCount())
                state.SetCellState(row, col, CType(position - 1, PermutationState.CellState))
                current = CInt(state.GetLink(current))
            Next
            CType(_controls.GetApplyButton(), UIElement).IsEnabled = False
            _controls.GetApplyCommand().DisableReason = ResourceStrings.Translate(727053032)
            ' A For loop that finishes normally leaves position at ChainLength + 1. An Exit For
            ' leaves it lower, so this test separates a complete chain from an interrupted one.
            If first = current AndAlso first >= 0 AndAlso position = state.ChainLength + 1L Then
                If state.GetParityMode() < 2L Then
                    CType(_controls.GetAnalyzeButton(), UIElement).IsEnabled = DirectCast(_controls.GetMatrixToggle(), ToggleButton).IsChecked.Equals(True)
                End If
                CType(_controls.GetApplyButton(), UIElement).IsEnabled = True
            End If
            Mapping.Refresh()
        End Sub

        ''' <summary>
        ''' Derives a new disk order from the cell states and rewrites DiskOrder through it, then
        ''' recomputes the curves. Inconsistent states raise PermutationException, which is shown in
        ''' a message box and leaves DiskOrder unchanged. Other exceptions are not caught here.
        ''' </summary>
        Friend Sub ApplyPermutation()
            Dim state = Mapping
            Try
                Dim order(CInt(state.GetDiskCount() - 1L)) As Integer
                Select Case state.GetParityMode()
                    Case 0L
                        ' Mode 0: the disks are sorted by their stripe-0 cell state, and every
                        ' other stripe must sort them into the same order. Otherwise the exception
                        ' names the first stripe that differs.
                        Dim keys(CInt(state.GetDiskCount() - 1L)) As Integer
                        For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                            order(disk) = disk
                        Next
                        For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                            keys(disk) = CInt(state.GetCellState(0L, disk))
                        Next
                        Array.Sort(keys, order)
                        For stripe As Integer = 1 To CInt(state.StripeCount - 1L)
                            Dim stripeOrder(CInt(state.GetDiskCount() - 1L)) As Integer
                            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                                stripeOrder(disk) = disk
                            Next
                            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                                keys(disk) = CInt(state.GetCellState(stripe, disk))
                            Next
                            Array.Sort(keys, stripeOrder)

                            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                                If stripeOrder(disk) <> order(disk) Then
                                    Throw New PermutationException(String.Format(ResourceStrings.Translate(727052996), stripe))
                                End If
                            Next
                        Next
                    Case 1L
                        ' Mode 1 requires a square grid, and every value state(disk) must be a
                        ' distinct non-negative number. Each value also indexes used, so it must
                        ' be below StripeCount.
                        If state.GetDiskCount() <> state.StripeCount Then
                            Throw New PermutationException(ResourceStrings.Translate(727052932))
                        End If
                        For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                            If state(disk) < 0L Then
                                Throw New PermutationException(ResourceStrings.Translate(727052606))
                            End If
                        Next
                        Dim used(CInt(state.StripeCount - 1L)) As Boolean
                        For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                            If used(CInt(state(disk))) Then
                                Throw New PermutationException(ResourceStrings.Translate(727052784))
                            End If
                            used(CInt(state(disk))) = True
                        Next
                        For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                            ' Places each disk by its value counted from the end. For 3 disks with
                            ' values 0, 2 and 1, this gives order(2) = 0, order(0) = 1 and
                            ' order(1) = 2.
                            order(CInt(state.GetDiskCount() - state(disk) - 1L)) = disk
                        Next

                        Dim values(CInt(state.StripeCount - 1L), CInt(state.GetDiskCount() - 1L)) As Long
                        For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                            For disk As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                                values(stripe, disk) = CInt(state.GetCellState(stripe, order(disk)))
                            Next
                        Next
                        ' Counts how often neighbouring disks' cell states rise or fall, ignoring
                        ' negative states. If falling pairs win, the order is reversed.
                        Dim ascending = 0
                        Dim descending = 0
                        For stripe As Integer = 0 To CInt(state.StripeCount - 1L)
                            For disk As Integer = 0 To CInt(state.GetDiskCount() - 2L)
                                Dim current = values(stripe, disk)
                                Dim following = values(stripe, disk + 1)
                                If Not (current < 0L Or following < 0L) Then
                                    If current < following Then
                                        ascending += 1
                                    Else
                                        descending += 1
                                    End If
                                End If
                            Next
                        Next
                        Logger.Log(ResourceStrings.Translate(727052685), ascending, descending, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        If descending > ascending Then
                            Array.Reverse(order)
                        End If
                    Case Else
                        Throw New PermutationException(ResourceStrings.Translate(727052405))
                End Select
                ' order has Mapping's disk count entries, so DiskOrder.Count must equal it. The
                ' constructor and ToggleDisk change both together. Each new entry takes the old
                ' entry at the chosen position, so -1 entries move as well.
                Dim reordered(DiskOrder.Count - 1) As Integer
                For index As Integer = 0 To DiskOrder.Count - 1
                    reordered(index) = DiskOrder(order(index))
                Next
                DiskOrder.Clear()
                DiskOrder.AddRange(reordered)
                FinishRun()
            Catch ex As PermutationException
                MessageBox.Show(ex.Message, ResourceStrings.Translate(726973857), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
        End Sub

        ''' <summary>
        ''' Builds one summary entry per disk position: a label using a different format from 10
        ''' disks on, markers on the first and last entries, and the disk's display name or the
        ''' placeholder for a -1 entry.
        ''' </summary>
        Private Sub FillSummaryList()
            Dim state = Mapping
            Dim items As New List(Of SummaryEntry)
            For index As Integer = 0 To CInt(state.GetDiskCount() - 1L)
                Dim label As String
                If state.GetDiskCount() < 10L Then
                    label = String.Format(ResourceStrings.Translate(726968435), index)
                Else
                    label = String.Format(ResourceStrings.Translate(727052342), index)
                End If
                Dim descriptionText = String.Empty
                If DiskOrder(index) >= 0 Then
                    descriptionText = Disks(DiskOrder(index)).DisplayName
                Else
                    descriptionText = ResourceStrings.Translate(727027075)
                End If
                items.Add(New SummaryEntry(String.Format(ResourceStrings.Translate(727052297), label, IIf(index = 0, ResourceStrings.Translate(727052313), String.Empty), IIf(index = state.GetDiskCount() - 1L, ResourceStrings.Translate(727052523), String.Empty)), descriptionText))
            Next
            SummaryList.ItemsSource = items
        End Sub

        Private Sub OpenMatrix()
            ReportLauncher.GetLauncher().Launch(ReportLauncher.GetDefaultReport(), "", New Object() {Me})
        End Sub

        ''' <summary>
        ''' Converts the pass counters into permille, clamped to 0–1000, and shows whole percent.
        ''' Passes 25 of 200 give 125 permille, shown as 12. Completed at or beyond the total, or a
        ''' total of 0, shows 1000. Nothing is updated while the engine is closing.
        ''' </summary>
        Private Sub Timer_Tick(sender As Object, e As EventArgs)
            Dim reporter = ProgressReporter
            Dim completed As Long = _completedPasses
            Dim total As Long = _totalPasses
            Dim description As String = Nothing
            Dim state As ProgressIndicator.ProgressState
            Dim ratio As Double = 0
            Dim value As Integer = 0
            Dim clamped As Integer = 0

            state = New ProgressIndicator.ProgressState()
            state.Owner = reporter
            If Not BenchmarkEngine.IsClosing Then
                state.Permille = 0
                If completed >= total Or total = 0L Then
                    state.Permille = 1000
                Else
                    ratio = completed / total * 1000.0
                    value = CInt(ratio)
                    If value > 1000 Then
                        clamped = 1000
                    ElseIf value < 0 Then
                        clamped = 0
                    Else
                        clamped = value
                    End If
                    state.Permille = clamped
                End If
                state.Text = String.Format(ResourceStrings.Translate(726951496), state.Permille \ 10)
                If Not String.IsNullOrWhiteSpace(description) Then
                    state.Text = state.Text & ResourceStrings.Translate(726940507) & description
                End If
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf state.Apply))
            End If
        End Sub

        ''' <summary>
        ''' Resets cancellation, reads the sample size and the order mode, sets the pass target, and
        ''' shows 0 progress (0 of 1) before starting the timer and the background thread.
        ''' </summary>
        Friend Sub StartBenchmark()
            _cancelRequested = False
            _sampleGigabytes = CLng(DirectCast(DirectCast(_controls.GetSampleSizeBox(), Selector).SelectedItem, ComboBoxItem).Tag)
            _orderMode = CType(DirectCast(_controls.GetOrderModeBox(), Selector).SelectedIndex, OrderMode)

            ' The target is the smaller of the sample size in 4 MiB blocks and half the blocks
            ' below _maxOffset. For 8 GiB on 100 GiB disks: min(2048, 25598 \ 2 = 12799) = 2048
            ' passes.
            _totalPasses = CInt(Math.Min(_sampleGigabytes * 1073741824L \ 4194304L, _maxOffset \ 4194304L \ 2L))
            _completedPasses = 0
            Dim reporter = ProgressReporter
            Dim completed As Long = 0L
            Dim total As Long = 1L
            Dim description As String = Nothing
            Dim state As ProgressIndicator.ProgressState
            Dim ratio As Double = 0
            Dim value As Integer = 0
            Dim clamped As Integer = 0

            state = New ProgressIndicator.ProgressState()
            state.Owner = reporter
            If Not BenchmarkEngine.IsClosing Then
                state.Permille = 0
                If completed >= total Or total = 0L Then
                    state.Permille = 1000
                Else
                    ratio = completed / total * 1000.0
                    value = CInt(ratio)
                    If value > 1000 Then
                        clamped = 1000
                    ElseIf value < 0 Then
                        clamped = 0
                    Else
                        clamped = value
                    End If
                    state.Permille = clamped
                End If
                state.Text = String.Format(ResourceStrings.Translate(726951496), state.Permille \ 10)
                If Not String.IsNullOrWhiteSpace(description) Then
                    state.Text = state.Text & ResourceStrings.Translate(726940507) & description
                End If
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf state.Apply))
            End If

            _timer.Start()
            SetBusy(True)
            _thread = New Thread(AddressOf RunBenchmarkLoop)
            _thread.Start()
        End Sub

        ''' <summary>
        ''' Runs on its own thread as a two-stage pipeline. Each pass waits for the previous reads,
        ''' swaps buffers, picks and starts reading the next block, then measures the block read one
        ''' pass earlier while the new reads are in flight. A block counts as a pass only if at
        ''' least one disk has a non-zero byte in it.
        ''' </summary>
        Friend Sub RunBenchmarkLoop()
            Dim block As Long
            Dim maxBlock As Long
            Dim newTrace As DiskTrace
            Dim tracking As New ProgressTracking.ProgressTask(ResourceStrings.Translate(727052540), Disks)
            Try
                Dim positions As PositionSet
                Dim allZero As Boolean
                Dim started As DateTime = DateTime.Now
                _traces.Clear()

                ' Number of whole 4 MiB blocks below _maxOffset. Block numbers are multiplied by
                ' 4194304 to give read offsets.
                maxBlock = _maxOffset \ 4194304L
                _completedPasses = 0
                positions = New PositionSet

                ' Both offsets start at -1, so after the first swap _workOffset is still -1 and
                ' nothing is measured until a real read has completed.
                _readOffset = -1L
                _workOffset = -1L
                If _readDone IsNot Nothing Then
                    For Each doneEvent As AutoResetEvent In _readDone
                        doneEvent.Dispose()
                    Next
                End If
                ReDim _readDone(Disks.Count - 1)
                For disk As Integer = 0 To Disks.Count - 1
                    ' Created signalled, so the first WaitOne for each disk returns at once.
                    _readDone(disk) = New AutoResetEvent(True)
                Next
                ReDim _xorBuffers(BenchmarkEngine.ThreadCount - 1)
                For worker As Integer = 0 To BenchmarkEngine.ThreadCount - 1
                    Dim buffer(512 - 1) As Byte
                    _xorBuffers(worker) = buffer
                Next

                ' -1 makes the first sequential block 0.
                block = -1L
                While _completedPasses < _totalPasses AndAlso Not _cancelRequested
                    Dim done As Long = _completedPasses
                    Dim total As Long = _totalPasses
                    Dim progressText As String = String.Empty
                    Dim progress As Double = 0.0
                    If total = 0L Then
                        total = 1L
                    End If
                    Dim fraction As Double = done / total
                    If fraction <= 0.0 Then
                        progress = 0.0
                    ElseIf fraction >= 1.0 Then
                        progress = 1.0
                    Else
                        progress = fraction
                    End If
                    tracking.Report(progress, progressText)

                    ' After every disk's event has been set, the pending reads are complete, so
                    ' their buffers can become work buffers.
                    For disk As Integer = 0 To Disks.Count - 1
                        _readDone(disk).WaitOne()
                    Next
                    BenchmarkEngine.Swap(_readOffset, _workOffset)
                    BenchmarkEngine.Swap(_readBuffers, _workBuffers)

                    ' Random mode keeps drawing until the block is outside every stored range. A
                    ' cancel request ends the search with the last block drawn, even if it was
                    ' already covered.
                    If _orderMode = OrderMode.Random Then
                        Do
                            block = BenchmarkEngine.RandomBlock(maxBlock)
                            Dim found As Boolean = False
                            Dim searchIndex As Integer = 0
                            If positions.Boundaries.Count = 0 Then
                                found = False
                            Else
                                ' Boundaries is sorted as start/end pairs. The complement of a
                                ' negative BinarySearch result is the insertion index, and an odd
                                ' index means the block lies inside a pair. With {10, 12}, block
                                ' 11 gives index 1 (covered), block 13 gives index 2 (free), and
                                ' block 10 is an exact match.
                                searchIndex = positions.Boundaries.BinarySearch(block)
                                If searchIndex >= 0 Then
                                    found = True
                                Else
                                    searchIndex = Not searchIndex
                                    found = searchIndex Mod 2 = 1
                                End If
                            End If
                            If Not found Then
                                Exit Do
                            End If
                        Loop While Not _cancelRequested
                    ElseIf _orderMode = OrderMode.Sequential Then
                        ' Sequential mode can step past maxBlock. That last step starts no read
                        ' and ends the loop after the previous block has been measured.
                        block += 1L
                    Else
                        Throw New BenchmarkEngine.EngineException()
                    End If

                    ' If the last boundary equals the block, nothing is stored. If it is one
                    ' below, it is moved up to the block and the cached index is reset. Otherwise
                    ' AddRange records a new range starting at the block.
                    Dim added As Boolean = False
                    Dim boundaryCount As Integer = positions.Boundaries.Count
                    If boundaryCount > 0 Then
                        Dim lastBoundary = CInt(positions.Boundaries(boundaryCount - 1))
                        If lastBoundary = block Then
                            added = True
                        ElseIf lastBoundary + 1 = block Then
                            positions.CachedIndex = -1L
                            positions.Boundaries(boundaryCount - 1) = block
                            added = True
                        End If
                    End If
                    If Not added Then
                        positions.AddRange(block, 1L)
                    End If

                    _readOffset = block * 4194304L

                    ' Blocks past maxBlock start no read, so their events stay unset. That is why
                    ' the final wait further down is skipped in that case.
                    If block <= maxBlock Then
                    For disk As Integer = 0 To Disks.Count - 1
                        ' The disk index is passed as the task argument instead of being captured
                        ' from the loop variable.
                        ParallelRunner.StartTask(ResourceStrings.Translate(727052488),
                            Sub(diskIndex As Integer)
                                ' A failed read is only logged. The event is still set, so the
                                ' main loop never waits forever on that disk.
                                If Not Disks(diskIndex).Read(_readOffset, _readBuffers(diskIndex), _readBuffers(diskIndex).Length, 0, 0) Then
                                    Logger.Log(ResourceStrings.Translate(727053923), diskIndex, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                End If
                                _readDone(diskIndex).Set()
                            End Sub, disk)
                    Next
                    End If
                    If _workOffset >= 0L Then
                        ' A block where every disk is entirely zero is skipped. The test is the
                        ' same all-zero check as in MeasureSector, applied to the whole
                        ' 4194816-byte buffer.
                        allZero = True
                        For disk As Integer = 0 To Disks.Count - 1
                            Dim buffer = _workBuffers(disk)
                            Dim start As Long = 0L
                            Dim length As Long = buffer.Length
                            Dim isZero As Boolean = False
                            Dim handle As GCHandle
                            Dim basePointer As IntPtr
                            Dim first As IntPtr
                            Dim second As IntPtr
                            Dim rest As IntPtr
                            Trace.Assert(start + length <= buffer.Length)
                            If length = 0L Then
                                isZero = True
                            ElseIf buffer(CInt(start)) <> 0 Then
                                isZero = False
                            ElseIf length = 1L Then
                                isZero = True
                            Else
                                handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                                basePointer = handle.AddrOfPinnedObject()
                                first = New IntPtr(basePointer.ToInt64() + start)
                                second = New IntPtr(first.ToInt64() + 1L)
                                rest = New IntPtr(length - 1L)
                                ' The range is compared with itself shifted by one byte. When the
                                ' two views match, every byte equals the next one, and since the
                                ' first byte is 0, the whole range is 0.
                                Dim result = NativeMemory.CompareMemory(first, second, rest)
                                handle.Free()
                                isZero = result = 0
                            End If
                            If Not isZero Then
                                allZero = False
                                Exit For
                            End If
                        Next

                        ' Skipped blocks and cancelled passes do not increase _completedPasses.
                        ' The loop therefore keeps reading until enough non-zero blocks are found.
                        If Not (allZero Or _cancelRequested) Then
                            ' The trace stores the work buffer's byte offset. Its consumers divide
                            ' it by 512 to get a sector number.
                            newTrace = New DiskTrace(_workOffset, Disks.Count)
                            ' MeasureXorSector writes into _currentTrace, so it must be set before
                            ' the runner below starts.
                            _currentTrace = newTrace
                            Dim runner As ParallelRunner
                            ' The XOR pass runs in the background over the same 8193 sectors while
                            ' the per-disk passes below run. It only reads the work buffers and
                            ' writes to the trace's separate combined array.
                            runner = ParallelRunner.StartRange(ResourceStrings.Translate(727052463), 0, 8193, New ParallelRunner.RangeAction(AddressOf MeasureXorSector), ParallelRunner.RunOptions.None)

                            For disk As Integer = 0 To Disks.Count - 1
                                _currentBuffer = _workBuffers(disk)
                                _currentValues = newTrace._samples(disk)
                                _currentIndex = disk
                                ' Parallel.For blocks until sectors 0 through 8192 are done, so
                                ' the shared _current fields can safely be reassigned for the next
                                ' disk.
                                Parallel.For(0, 8193, New Action(Of Integer)(AddressOf MeasureSector))
                            Next

                            ParallelRunner.WaitFor(runner)

                            ' The trace is stored only after the XOR runner has finished, so its
                            ' combined values are complete.
                            _traces.Add(newTrace)
                            _completedPasses += 1
                        End If
                    End If
                    If block > maxBlock Then
                        Exit While
                    End If
                End While
                ' Consumes the signals of the reads still running for the last chosen block, so
                ' that none are left writing into the buffers after the thread ends.
                If block <= maxBlock Then
                    For disk As Integer = 0 To Disks.Count - 1
                        _readDone(disk).WaitOne()
                    Next
                End If

                tracking.Complete()
                Logger.Log(ResourceStrings.Translate(727052465), Disks.Count, _sampleGigabytes, DateTime.Now.Subtract(started).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' Dispatcher.Invoke waits for StartRun to finish on the UI thread. _thread is
                ' still set at that point, so IsIdle reports False during StartRun.
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf StartRun))
            Finally
                _thread = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Stores the entropy of one 512-byte sector of the current disk buffer and counts the
        ''' sector if it is entirely zero. Sector 8192 uses bytes 4194304–4194815, the extra 512
        ''' bytes in each buffer.
        ''' </summary>
        Private Sub MeasureSector(sector As Integer)
            Interlocked.Increment(_sectorCounts(_currentIndex))

            _currentValues(sector) = CSng(NativeMemory.Entropy(_currentBuffer, sector * 512, 512))
            Dim buffer = _currentBuffer
            Dim start As Long = sector * 512
            Dim length As Long = 512L
            Dim isZero As Boolean = False
            Dim handle As GCHandle
            Dim first As IntPtr
            Dim basePointer As IntPtr
            Dim second As IntPtr
            Dim rest As IntPtr
            Trace.Assert(start + length <= buffer.Length)
            If length = 0L Then
                isZero = True
            ElseIf buffer(CInt(start)) <> 0 Then
                isZero = False
            ElseIf length = 1L Then
                isZero = True
            Else
                handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                basePointer = handle.AddrOfPinnedObject()
                first = New IntPtr(basePointer.ToInt64() + start)
                second = New IntPtr(first.ToInt64() + 1L)
                rest = New IntPtr(length - 1L)
                Dim result = NativeMemory.CompareMemory(first, second, rest)
                handle.Free()
                isZero = result = 0
            End If
            If isZero Then
                Interlocked.Increment(_matchCounts(_currentIndex))
            End If
        End Sub

        ''' <summary>
        ''' XORs the same sector of every disk's work buffer into the worker's scratch buffer, which
        ''' is cleared first. It counts the result if it is entirely zero and stores its entropy in
        ''' the trace's combined array, which Reorder supplies for -1 DiskOrder entries.
        ''' </summary>
        Private Sub MeasureXorSector(sector As Integer, worker As Integer)
            Dim position = sector * 512
            Dim buffer = _xorBuffers(worker)
            NativeMemory.Clear(buffer, 0, 512)

            For disk As Integer = 0 To Disks.Count - 1
                NativeMemory.XorInto(buffer, _workBuffers(disk), 0, position, 512)
            Next
            Dim start As Long = 0L
            Dim length As Long = 512L
            Dim isZero As Boolean = False
            Dim handle As GCHandle
            Dim first As IntPtr
            Dim basePointer As IntPtr
            Dim second As IntPtr
            Dim rest As IntPtr
            Trace.Assert(start + length <= buffer.Length)
            If length = 0L Then
                isZero = True
            ElseIf buffer(CInt(start)) <> 0 Then
                isZero = False
            ElseIf length = 1L Then
                isZero = True
            Else
                handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                basePointer = handle.AddrOfPinnedObject()
                first = New IntPtr(basePointer.ToInt64() + start)
                second = New IntPtr(first.ToInt64() + 1L)
                rest = New IntPtr(length - 1L)
                Dim result = NativeMemory.CompareMemory(first, second, rest)
                handle.Free()
                isZero = result = 0
            End If
            If isZero Then
                Interlocked.Increment(_identicalCount)
            End If
            _currentTrace._buffer(sector) = CSng(NativeMemory.Entropy(buffer, 0, 512))
        End Sub

        ''' <summary>
        ''' While the progress grid is visible, all four commands get the same disable reason and
        ''' nothing else changes. Otherwise compute and search get a different reason. If the
        ''' running panel is also hidden, analyze is disabled and analyze and apply get their own
        ''' reasons.
        ''' </summary>
        Private Sub UpdateCommandStates()
            If ProgressGrid.Visibility = System.Windows.Visibility.Visible Then
                _controls.GetComputeCommand().DisableReason = ResourceStrings.Translate(727054176)
                _controls.GetSearchCommand().DisableReason = ResourceStrings.Translate(727054176)
                _controls.GetAnalyzeCommand().DisableReason = ResourceStrings.Translate(727054176)
                _controls.GetApplyCommand().DisableReason = ResourceStrings.Translate(727054176)
                Return
            End If
            _controls.GetComputeCommand().DisableReason = ResourceStrings.Translate(727054145)
            _controls.GetSearchCommand().DisableReason = ResourceStrings.Translate(727054145)
            If RunningPanel.Visibility <> System.Windows.Visibility.Visible Then
                CType(_controls.GetAnalyzeButton(), UIElement).IsEnabled = False
                _controls.GetAnalyzeCommand().DisableReason = ResourceStrings.Translate(727054142)
                _controls.GetApplyCommand().DisableReason = ResourceStrings.Translate(727054313)
            End If
        End Sub

        ''' <summary>
        ''' Each Open method launches the default report with this window as its only argument.
        ''' </summary>
        Friend Sub OpenCalculator()
            ReportLauncher.GetLauncher().Launch(ReportLauncher.GetDefaultReport(), "", New Object() {Me})
        End Sub

        Friend Sub OpenGraph()
            ReportLauncher.GetLauncher().Launch(ReportLauncher.GetDefaultReport(), "", New Object() {Me})
        End Sub

        Friend Sub OpenSummary()
            ReportLauncher.GetLauncher().Launch(ReportLauncher.GetDefaultReport(), "", New Object() {Me})
        End Sub

        Friend Sub OpenHistory()
            ReportLauncher.GetLauncher().Launch(ReportLauncher.GetDefaultReport(), "", New Object() {Me})
        End Sub

        Friend Sub OpenExport()
            ReportLauncher.GetLauncher().Launch(ReportLauncher.GetDefaultReport(), "", New Object() {Me})
        End Sub

        ''' <summary>
        ''' A search candidate for TestCandidate: chunk size in sectors, start phase, index, and
        ''' grid variant. ToString formats all four for the log.
        ''' </summary>
        Private NotInheritable Class CandidatePair
            Friend _step As Long
            Friend _start As Long
            Friend _index As Long
            Friend _variant As Long

            Public Overrides Function ToString() As String
                Return String.Format(ResourceStrings.Translate(727027144), _step, _start, _index, _variant)
            End Function
        End Class

        ''' <summary>
        ''' Samples of one block: _startBlock is the byte offset, _samples holds one array of sector
        ''' values per disk, and _buffer holds the values for the XOR of all disks.
        ''' </summary>
        Friend Class TraceData
            Friend _startBlock As Long
            Friend _samples()() As Single
            Friend _buffer() As Single
        End Class

        ''' <summary>
        ''' contains analysis information for each cell
        ''' </summary>
        Private NotInheritable Class DiskSampleSet
            Friend _sums(,) As Single = New Single(-1, -1) {}
            Friend _counts(,) As Long = New Long(-1, -1) {}
            Friend _positions() As Bucket(Of Long) = {}

            Public Sub New(length As Integer, height As Integer)
                Dim count As Integer = length * height
                ReDim _sums(length - 1, height - 1)
                ReDim _counts(length - 1, height - 1)
                ReDim _positions(count - 1)
                For index As Integer = 0 To count - 1
                    _positions(index) = New Bucket(Of Long)
                Next
            End Sub
        End Class

        Friend NotInheritable Class DiskTrace
            Inherits TraceData

            ''' <summary>
            ''' Dim values(8192) gives 8193 entries, one for each sector in a 4194816-byte buffer.
            ''' </summary>
            Public Sub New(start As Long, diskCount As Integer)
                _startBlock = start
                ReDim _samples(diskCount - 1)
                For index As Integer = 0 To diskCount - 1
                    Dim values(8192) As Single
                    _samples(index) = values
                Next
                Dim combined(8192) As Single
                _buffer = combined
            End Sub

            ''' <summary>
            ''' The result shares the trace's arrays, in pattern order. An entry of -1 maps to the
            ''' combined XOR array, and any other negative entry throws. Writing into the result's
            ''' arrays therefore changes this trace.
            ''' </summary>
            Friend Function Reorder(pattern As List(Of Integer)) As TraceData
                Dim result As New TraceData()
                'shallow copy
                result._startBlock = _startBlock
                ReDim result._samples(pattern.Count - 1)
                For index As Integer = 0 To pattern.Count - 1
                    If pattern(index) >= 0 Then
                        result._samples(index) = _samples(pattern(index))
                    ElseIf pattern(index) = -1 Then
                        result._samples(index) = _buffer
                    Else
                        Throw New BenchmarkEngine.EngineException()
                    End If
                Next

                Return result
            End Function
        End Class

        Private NotInheritable Class SampleBuffer
            'these arrays store the average levels for the specific given lengths of splitting
            Friend _values() As Single = {}
            ''' <summary>
            ''' One slot per curve position. ComputeCurves divides each slot's sum by its count.
            ''' </summary>
            Friend _sampleCounts() As Long = {}

            Public Sub New(length As Long)
                ReDim _values(CInt(length - 1L))
                ReDim _sampleCounts(CInt(length - 1L))
            End Sub
        End Class

    End Class
End Namespace
