' Reads 4194304-byte-aligned blocks from several channels on a worker thread and turns each
' 512-byte sector into one number per channel, plus one number for the sector combined across all
' channels; each block's numbers are kept as a frame. Analyze folds the frames into a profile of
' how much neighbouring sectors differ, keyed by sector number modulo SampleCount. From that
' profile it picks a repeat length and an offset, and draws the profiles as bar charts in one row
' per lane. ScorePlan and AccumulateCells vote, for each cell of a rows-by-lanes grid, on which
' cell's data continues where that cell ends; ScorePlan then follows the winning votes into an
' ordering that it logs. Reading, sample building and lane summing run as Persistence jobs that
' share instance fields such as _currentLane, _currentBuffer and _currentFrame, so each job must
' finish before those fields are changed for the next one.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace App.Analysis
    Partial Public NotInheritable Class AnalysisWindow
        Inherits ViewBase
        Implements System.Windows.Markup.IComponentConnector

        Friend Views As New ViewElements(Me)
        ''' <summary>
        ''' One chart per displayed lane, rebuilt by BuildRows whenever the lane count from igl()
        ''' changes.
        ''' </summary>
        Private _diskSpectra As SpectrumPanel() = New SpectrumPanel(-1) {}
        ''' <summary>
        ''' Length of every profile and the modulus for sector slots. SumLane masks with SampleCount
        ''' - 1, so this must stay a power of two: 4096 - 1 keeps the low 12 bits of the sector
        ''' number.
        ''' </summary>
        Friend SampleCount As Long = 4096

        ''' <summary>
        ''' _period is the repeat length taken from the combo box Tag; _offset is read back from the
        ''' offset text box, which EstimateWindow fills.
        ''' </summary>
        Private _period, _offset As Long

        ''' <summary>
        ''' _averageProfile is the mean of the per-lane profiles in _diskProfiles; both are shifted
        ''' so that their smallest entry is zero.
        ''' </summary>
        Private _averageProfile() As Double = New Double(-1) {}, _diskProfiles()() As Double = New Double(-1)() {}
        ''' <summary>
        ''' One accumulator per worker slot (AppState.fex of them), so SumLane calls running in
        ''' parallel never add into the same arrays.
        ''' </summary>
        Private _accumulators() As LaneAccumulator = New LaneAccumulator(-1) {}
        ''' <summary>
        ''' Lane that SumLane reads. Analyze uses it as its loop variable, so it must not change
        ''' while a SumLane pass is still running.
        ''' </summary>
        Private _currentLane As Integer
        ''' <summary>
        ''' SelectBestWindow tries these largest first, so the longest qualifying period wins.
        ''' </summary>
        Private _candidateSizes() As Integer = {2048, 1024, 512, 256, 128, 64, 32, 16, 8, 4, 2, 1}
        ''' <summary>
        ''' Filled by BuildPlans with WindowPlan objects, which ScorePlan handles one at a time.
        ''' </summary>
        Private _plans As New List(Of Object)
        Private _alignment As New List(Of Integer)
        Private _matrix(,) As Double = New Double(-1, -1) {}
        ''' <summary>
        ''' One grid per worker slot, picked by the gridIndex passed to AccumulateCells.
        ''' </summary>
        Private _cellGrids(AppState.fex - 1) As CellGrid
        ''' <summary>
        ''' RunAnalysis adds one frame per block that fails the all-done check; Analyze and
        ''' ScorePlan read these frames.
        ''' </summary>
        Friend Frames As New List(Of RecordedFrame)
        ''' <summary>
        ''' Two buffers per disk: reads land in _readBuffers while the previous block in
        ''' _writtenBuffers is analysed. Each buffer holds 4194816 bytes, which is 8193 sectors of
        ''' 512 bytes and one sector more than the 4194304-byte block step.
        ''' </summary>
        Private _readBuffers()() As Byte, _writtenBuffers()() As Byte

        ''' <summary>
        ''' Smallest channel value minus 8388608, which is two blocks. RunAnalysis divides it by
        ''' 4194304 to get the last block index it may read.
        ''' </summary>
        Friend MinTime As Long
        ''' <summary>
        ''' Counters behind the timer-driven progress text. ProgressDone counts stored frames, and
        ''' the run stops when it reaches ProgressTotal.
        ''' </summary>
        Friend ProgressTotal, ProgressDone As Integer
        ''' <summary>
        ''' RunAnalysis polls this flag between blocks. Cancel only sets it, so the worker stops at
        ''' its next loop check.
        ''' </summary>
        Friend Cancelled As Boolean
        Friend ScannedCount As Long
        Friend Mode As RunMode
        Friend UpdateTimer As New System.Windows.Threading.DispatcherTimer
        ''' <summary>
        ''' Nothing when no run is active. RunAnalysis clears it in its Finally block, and IsStopped
        ''' tests it.
        ''' </summary>
        Friend _worker As System.Threading.Thread = Nothing
        ''' <summary>
        ''' _readBlock and _writtenBlock are byte offsets (block index times 4194304) and are -1
        ''' before the first read. _readDone holds one event per disk, set when that disk's read
        ''' finishes.
        ''' </summary>
        Private _readBlock, _writtenBlock As Long, _readDone() As AutoResetEvent

        ''' <summary>
        ''' _parityBuffers gives each worker slot its own 512-byte scratch sector for
        ''' BuildParitySample. The _current fields pass inputs to ReadDiskSample and
        ''' BuildParitySample through the instance rather than as arguments.
        ''' </summary>
        Private _parityBuffers(-1)() As Byte, _currentBuffer() As Byte
        Private _currentSamples() As Double
        Private _currentDisk As Integer
        Private _currentFrame As RecordedFrame
        ''' <summary>
        ''' Per-disk counts of sectors sampled and of sectors that passed AppState.fft. They are
        ''' increased with Interlocked because ReadDiskSample runs on several workers.
        ''' </summary>
        Private _sampledCounts() As Long
        Friend _successCounts() As Long
        Friend TotalSuccess As Long

        Private _rootGrid As System.Windows.Controls.Grid
        Private _progressModel As ProgressTracker
        Private _detailGrid As System.Windows.Controls.Grid
        Private _spectrum As SpectrumPanel
        Private _headerGrid As System.Windows.Controls.Grid
        Private _rowGrid As System.Windows.Controls.Grid
        Private _sideGrid As System.Windows.Controls.Grid
        Private _planData As PlanData
        Private _planList As System.Windows.Controls.ListView
        Private _contentLoaded As Boolean

        ''' <summary>
        ''' Window sizes in sectors that BuildPlans walks through, smallest first.
        ''' </summary>
        Private Shared StepSizes() As Long = {1L, 2L, 4L, 8L, 16L, 32L, 64L, 128L, 256L, 512L, 1024L, 2048L}

        ''' <summary>
        ''' Per-lane sample arrays for one block. StartSample holds the block's byte offset, and
        ''' callers divide it by 512 to get a sector number. ZeroLane holds the combined samples.
        ''' </summary>
        Friend Class SampleFrame
            Friend StartSample As Long
            Friend Lanes()() As Double, ZeroLane() As Double
        End Class

        ''' <summary>
        ''' One candidate layout: chunks of WindowSize sectors, with Step running over every offset
        ''' below WindowSize. ScorePlan adds Extra to the disk count. When Index is above zero,
        ''' ScorePlan excludes one peak cell per row and shortens the chain by Index rows.
        ''' </summary>
        Private NotInheritable Class WindowPlan
            Friend WindowSize As Long
            Friend [Step] As Long
            Friend Index As Long
            Friend Extra As Long

            Public Overrides Function ToString() As String
                Return String.Format(StringTable.bph(-423697668), WindowSize, [Step], Index, Extra)
            End Function
        End Class

        ''' <summary>
        ''' Per-slot running sums of absolute differences, and how many sample pairs fed each slot.
        ''' Analyze divides Sums by Counts to get each slot's average.
        ''' </summary>
        Private NotInheritable Class LaneAccumulator
            Friend Sums() As Double = New Double(-1) {}
            Friend Counts() As Long = New Long(-1) {}

            Public Sub New(ByVal count As Long)
                ReDim Sums(count - 1)
                ReDim Counts(count - 1)
            End Sub
        End Class

        ''' <summary>
        ''' Per-worker tallies for AccumulateCells. Values and Hits are indexed by (lane, row).
        ''' Trackers is a flat array of laneCount * rowCount vote counters, which AccumulateCells
        ''' indexes as row times the lane count plus lane.
        ''' </summary>
        Private NotInheritable Class CellGrid
            Friend Values(,) As Double = New Double(-1, -1) {}
            Friend Hits(,) As Long = New Long(-1, -1) {}
            Friend Trackers() As CountTracker(Of Long) = New CountTracker(Of Long)(-1) {}

            Public Sub New(ByVal laneCount As Integer, ByVal rowCount As Integer)
                Dim totalCount As Integer = laneCount * rowCount
                ReDim Values(laneCount - 1, rowCount - 1)
                ReDim Hits(laneCount - 1, rowCount - 1)
                ReDim Trackers(totalCount - 1)
                For i As Integer = 0 To totalCount - 1
                    Trackers(i) = New CountTracker(Of Long)()
                Next
            End Sub
        End Class

        ''' <summary>
        ''' A frame built from one block. Every lane and ZeroLane get 8193 samples, one per 512-byte
        ''' sector of a 4194816-byte buffer.
        ''' </summary>
        Friend NotInheritable Class RecordedFrame
            Inherits SampleFrame

            Public Sub New(ByVal firstByte As Long, ByVal diskCount As Integer)
                StartSample = firstByte
                ReDim Lanes(diskCount - 1)
                For diskIndex As Integer = 0 To diskCount - 1
                    Dim samples(8192) As Double
                    Lanes(diskIndex) = samples
                Next
                ReDim ZeroLane(8192)
            End Sub

            ''' <summary>
            ''' Builds a view in the given lane order: entry i of order names the source lane for
            ''' position i, and -1 selects ZeroLane. Lanes are array references, so the view shares
            ''' its samples with this frame. Example: order {2, 0, -1} yields lanes (Lanes(2),
            ''' Lanes(0), ZeroLane).
            ''' </summary>
            Friend Function Reorder(ByVal order As List(Of Integer)) As SampleFrame
                Dim arranged As New SampleFrame
                arranged.StartSample = StartSample
                ReDim arranged.Lanes(order.Count - 1)
                For diskIndex As Integer = 0 To order.Count - 1
                    If order(diskIndex) >= 0 Then
                        arranged.Lanes(diskIndex) = Lanes(order(diskIndex))
                    ElseIf order(diskIndex) = -1 Then
                        arranged.Lanes(diskIndex) = ZeroLane
                    Else
                        ' Any value below -1 has no lane to map to.
                        Throw New AppState.AccessFailure
                    End If
                Next
                Return arranged
            End Function
        End Class

        ''' <summary>
        ''' Builds the identity lane order in dop and registers the channels in doo. Sizes the
        ''' per-disk counters and the two 4194816-byte buffers per disk, passes the channel count to
        ''' igk and igm, and lays out the rows.
        ''' </summary>
        Public Sub New(ByVal channels As List(Of Object))
            InitializeComponent()
            CType(Views.__nb07599c12c04f1058ade2bfe(), FrameworkElement).Tag = StringTable.bph(-423697617)

            Dim diskIndex, bufferIndex As Integer
            ' dop starts as 0..n-1, so each displayed lane shows its own channel until
            ' ChangeSelection appends -1.
            For volumeIndex As Integer = 0 To channels.Count - 1
                dop.Add(volumeIndex)
            Next

            ' Example: with a smallest channel value of 1000000000, MinTime is 991611392, and
            ' RunAnalysis gets lastBlock = 991611392 \ 4194304 = 236.
            MinTime = Long.MaxValue
            For diskIndex = 0 To channels.Count - 1
                doo.Add(CType(channels(diskIndex), Channel))
                MinTime = Math.Min(MinTime, doo(diskIndex).__n9651cd731c528a7af9334fb7() - 8388608L)
            Next

            ReDim _successCounts(channels.Count - 1)
            ReDim _sampledCounts(channels.Count - 1)

            ReDim _readBuffers(channels.Count - 1)
            ReDim _writtenBuffers(channels.Count - 1)
            ' Separate arrays per disk, so a read in progress never writes into the block being
            ' analysed.
            For bufferIndex = 0 To channels.Count - 1
                Dim readBuffer(4194815) As Byte
                Dim writtenBuffer(4194815) As Byte
                _readBuffers(bufferIndex) = readBuffer
                _writtenBuffers(bufferIndex) = writtenBuffer
            Next

            ' Ticks once a second on the dispatcher to refresh the progress bar from ProgressDone
            ' and ProgressTotal.
            UpdateTimer.Interval = New TimeSpan(0, 0, 1)
            AddHandler UpdateTimer.Tick, AddressOf OnTimerTick

            ' BuildRows takes its row count from igl(), so the plan data must be set up before it
            ' runs.
            GetPlanData().igk(channels.Count)
            GetPlanData().igm(channels.Count)
            BuildRows()
            Views.iox(Nothing, Nothing)
        End Sub

        Public Overrides Function GetViews() As ElementNode
            Return Views
        End Function
        ''' <summary>
        ''' Only raises the flag; the run ends when RunAnalysis next checks it.
        ''' </summary>
        Public Overrides Sub Cancel()
            Cancelled = True
        End Sub
        Public Overrides Function IsStopped() As Boolean
            Return _worker Is Nothing
        End Function
        Public Overrides Function GetPlanState() As PlanData
            Return GetPlanData()
        End Function
        ''' <summary>
        ''' The selected item's Tag times 512; for example, a Tag of 128 gives 65536 bytes.
        ''' </summary>
        Protected Overrides Function ReadStepBytes() As Long
            Return Long.Parse(CType(CType(Views.__n07c494406a771bbc398acb4f(), Selector).SelectedItem, ComboBoxItem).Tag.ToString()) * 512L
        End Function
        ''' <summary>
        ''' The text box value times 512; for example, 5 gives 2560 bytes. Long.Parse throws on text
        ''' that is not a whole number.
        ''' </summary>
        Protected Overrides Function ReadLengthBytes() As Long
            Return Long.Parse(Views.__n75d6f7863feb5881a4ce8480().Text.Trim()) * 512L
        End Function

        ''' <summary>
        ''' Rebuilds the lane rows from scratch: one row per igl() lane, with a read-only name box
        ''' in column 0 and a new SpectrumPanel in column 1 stored in _diskSpectra. The old panels
        ''' are discarded, so the new ones stay empty until Analyze fills them through kas.
        ''' </summary>
        Private Sub BuildRows()
            Dim sourceRec As PlanData = GetPlanData()

            ReDim _diskSpectra(sourceRec.igl() - 1)
            GetRowGrid().RowDefinitions.Clear()
            GetRowGrid().Children.Clear()
            For r As Integer = 0 To sourceRec.igl() - 1
                GetRowGrid().RowDefinitions.Add(New RowDefinition)
                Dim panel As New SpectrumPanel() With {
                    .VerticalAlignment = VerticalAlignment.Stretch,
                    .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch,
                    .Padding = New Thickness(2)
                }
                GetRowGrid().Children.Add(panel)
                System.Windows.Controls.Grid.SetColumn(panel, 1)
                System.Windows.Controls.Grid.SetRow(panel, r)
                _diskSpectra(r) = panel

                Dim displayName As String = String.Empty
                ' A -1 entry in dop is the combined lane. It has no channel of its own, so it gets
                ' a fixed label.
                If dop(r) >= 0 Then
                    displayName = doq(r).DisplayName
                Else
                    displayName = StringTable.bph(-423697661)
                End If

                Dim label As New System.Windows.Controls.TextBox() With {
                    .Text = displayName,
                    .VerticalAlignment = VerticalAlignment.Center,
                    .Padding = New Thickness(3, 3, 10, 3),
                    .IsReadOnly = True,
                    .BorderThickness = New Thickness(0)
                }
                GetRowGrid().Children.Add(label)
                System.Windows.Controls.Grid.SetColumn(label, 0)
                System.Windows.Controls.Grid.SetRow(label, r)
            Next
            sourceRec = Nothing
        End Sub

        ''' <summary>
        ''' Adds or removes the combined lane (-1 in dop) when the value flips from 0 to 1 or back,
        ''' passing the igj() and igl() counts plus or minus one to igk and igm. It then stores the
        ''' value, rebuilds the rows and reruns Analyze without picking a new period. The igq()
        ''' checks stop a repeated call with the same value from adding a second -1.
        ''' </summary>
        Friend Sub ChangeSelection(ByVal index As Integer, ByVal value As Integer)
            Dim sourceRec As PlanData = GetPlanData()
            sourceRec.igp(index)

            If sourceRec.igq() = 0 AndAlso value = 1 Then
                dop.Add(-1)
                sourceRec.igk(sourceRec.igj() + 1)
                sourceRec.igm(sourceRec.igl() + 1)

            ElseIf sourceRec.igq() = 1 AndAlso value = 0 Then
                ' List.Remove drops only the first -1 it finds.
                dop.Remove(-1)
                sourceRec.igk(sourceRec.igj() - 1)
                sourceRec.igm(sourceRec.igl() - 1)
            End If

            sourceRec.igr(value)

            BuildRows()
            Analyze(False)
            sourceRec = Nothing
        End Sub

        ''' <summary>
        ''' While a run is active, one control is enabled and the rest are disabled. Switching to
        ''' running also sends the begun notification.
        ''' </summary>
        Friend Sub SetControlsEnabled(ByVal isProcRunning As Boolean)
            If isProcRunning Then
                NotifyBegun()
            End If
            CType(Views.__n9c565123f5aa2180d9ecb674(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__n77b905b37bcdafc6efd9c30e(), UIElement).IsEnabled = isProcRunning
            CType(Views.__n1f325d1b5f17cf992c292cf8(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__n098211c5e0fcdf1de22b0042(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__n74297e7be93f3d904df2c933(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__n381906b3e5b92c0868694452(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__nbe6538df3e93a646999151d1(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__ncee4d5639647042d6a0f4092(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__ncaa5bc2b660223951e896fd9(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__nc8625db7898ec354321d62dd(), UIElement).IsEnabled = Not isProcRunning
            CType(Views.__n7a254fb90608a1bb1c79014a(), UIElement).IsEnabled = Not isProcRunning
        End Sub

        ''' <summary>
        ''' Called on the UI thread at the end of RunAnalysis. It re-enables the controls, reads the
        ''' period and offset, runs Analyze with period selection, then sends the progress
        ''' notification.
        ''' </summary>
        Friend Sub Start()
            SetControlsEnabled(False)

            _period = Long.Parse(CType(CType(Views.__n07c494406a771bbc398acb4f(), Selector).SelectedItem, ComboBoxItem).Tag.ToString())
            ' The assignment converts the text to a Long.
            _offset = Views.__n75d6f7863feb5881a4ce8480().Text

            Analyze(True)
            NotifyProgress()
        End Sub

        Friend Sub [Stop]()
            Analyze(False)
        End Sub

        ''' <summary>
        ''' Runs once per frame for the lane in _currentLane, on worker slot workerIndex. It adds
        ''' |current - previous| to the current sector's slot only when both samples are non-zero,
        ''' so a zero sample adds to neither side. Slot = absolute sector And (SampleCount - 1).
        ''' Example: a frame at byte 4194304 starts at sector 8192, so sample 1 is sector 8193 and
        ''' lands in slot 1.
        ''' </summary>
        Private Sub SumLane(ByVal frameIndex As Integer, ByVal workerIndex As Integer)
            Dim arranged As SampleFrame = Frames(frameIndex).Reorder(dop)

            Dim lane As Double() = arranged.Lanes(_currentLane), previous As Double = lane(0)
            ' Index 0 serves only as the first previous value, so counting starts at the sector of
            ' index 1.
            Dim sampleIndex As Long = arranged.StartSample \ 512L + 1L
            Dim current As Double
            Dim slot As Integer
            Dim mask As Long = SampleCount - 1L
            Dim sums() As Double = _accumulators(workerIndex).Sums
            Dim counts() As Long = _accumulators(workerIndex).Counts
            For index As Integer = 1 To lane.Length - 1
                current = lane(index)

                If current <> 0.0# AndAlso previous <> 0.0# Then
                    Dim delta As Double = Math.Abs(current - previous)
                    slot = CInt(sampleIndex And mask)
                    sums(slot) += delta
                    counts(slot) += 1
                End If

                previous = current
                sampleIndex += 1
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds every profile from all stored frames. For each lane, SumLane fills the worker
        ''' accumulators; each slot's per-worker averages are summed, divided by the worker count,
        ''' and shifted so the minimum is 0. The lane profiles are then averaged into
        ''' _averageProfile and shifted again. Finally they are logged with the disk counters,
        ''' optionally used to pick a period, and pushed into the charts.
        ''' </summary>
        Friend Sub Analyze(ByVal selectBest As Boolean)
            Dim sourceRec As PlanData = GetPlanData()

            ReDim _averageProfile(SampleCount - 1)
            ReDim _diskProfiles(sourceRec.igl() - 1)
            ReDim _accumulators(AppState.fex - 1)
            For workerIndex As Integer = 0 To AppState.fex - 1
                _accumulators(workerIndex) = New LaneAccumulator(SampleCount)
            Next

            Dim minimum As Double
            For _currentLane = 0 To sourceRec.igl() - 1
                Dim profile(SampleCount - 1) As Double
                For workerIndex As Integer = 0 To AppState.fex - 1
                    ' Cleared for each lane because the same accumulators are reused across lanes.
                    Array.Clear(_accumulators(workerIndex).Sums, 0, _accumulators(workerIndex).Sums.Length)
                    Array.Clear(_accumulators(workerIndex).Counts, 0, _accumulators(workerIndex).Counts.Length)
                Next
                ' SumLane reads _currentLane, the loop variable above, so this pass has to finish
                ' before the loop advances.
                Persistence.gwq(StringTable.bph(-423697650), 0, Frames.Count, AddressOf SumLane, Persistence.wr.None)
                For sector As Integer = 0 To SampleCount - 1
                    For workerIndex As Integer = 0 To AppState.fex - 1
                        ' The division below is by AppState.fex whether or not each slot saw data
                        ' for this sector. Example: with 4 slots averaging 2.0, 2.0, 3.0 and one
                        ' empty, the entry becomes 7.0 / 4 = 1.75.
                        Dim sampleTotal As Long = _accumulators(workerIndex).Counts(sector)
                        If sampleTotal > 0 Then
                            profile(sector) += _accumulators(workerIndex).Sums(sector) / sampleTotal
                        End If
                    Next
                    profile(sector) /= AppState.fex
                Next

                ' Shifting by the minimum makes the lowest slot 0, so only the differences between
                ' sectors remain.
                minimum = profile(0)
                For sector As Integer = 1 To SampleCount - 1
                    minimum = Math.Min(profile(sector), minimum)
                Next

                For sector As Integer = 0 To SampleCount - 1
                    profile(sector) -= minimum
                Next
                _diskProfiles(_currentLane) = profile
            Next

            ' Takes the length of lane 0's profile (SampleCount), so at least one lane must exist.
            For sector As Integer = 0 To _diskProfiles(0).Length - 1
                Dim line As String = sector.ToString(StringTable.bph(-423652854))
                For laneIndex As Integer = 0 To sourceRec.igl() - 1
                    line &= String.Format(StringTable.bph(-423697637), _diskProfiles(laneIndex)(sector))
                Next
                WriteLog(StringTable.bph(-423697559), line)
            Next

            For laneIndex As Integer = 0 To sourceRec.igl() - 1
                Dim profile() As Double = _diskProfiles(laneIndex)
                For sector As Integer = 0 To SampleCount - 1
                    ' Each lane weighs 1 / igl(); for example, three lanes at 3, 6 and 9 give 6.
                    _averageProfile(sector) += profile(sector) / sourceRec.igl()
                Next
            Next

            minimum = _averageProfile(0)
            For sector As Integer = 1 To SampleCount - 1
                minimum = Math.Min(_averageProfile(sector), minimum)
            Next

            For sector As Integer = 0 To SampleCount - 1
                _averageProfile(sector) -= minimum
            Next

            For sector As Integer = 0 To SampleCount - 1
                Dim line As String = String.Format(StringTable.bph(-423697542), sector)
                For laneIndex As Integer = 0 To sourceRec.igl() - 1
                    line &= String.Format(StringTable.bph(-423697637), _diskProfiles(laneIndex)(sector))
                Next
                line &= String.Format(StringTable.bph(-423697585), _averageProfile(sector))
                WriteLog(StringTable.bph(-423637259), line)
            Next

            For diskIndex As Integer = 0 To doo.Count - 1
                WriteLog(StringTable.bph(-423697570), diskIndex, _successCounts(diskIndex))
            Next
            WriteLog(StringTable.bph(-423697479), TotalSuccess)
            For diskIndex As Integer = 0 To doo.Count - 1
                WriteLog(StringTable.bph(-423697522), diskIndex, _sampledCounts(diskIndex))
            Next

            ' Only Start passes True. ChangeSelection and Stop redraw with the period that is
            ' already selected.
            If selectBest Then
                SelectBestWindow()
            End If

            ' kas receives each profile; RefreshCharts then sets the period and offset and draws.
            GetSpectrum().kas(_averageProfile)
            For laneIndex As Integer = 0 To sourceRec.igl() - 1
                _diskSpectra(laneIndex).kas(_diskProfiles(laneIndex))
            Next
            RefreshCharts()
            sourceRec = Nothing
        End Sub

        ''' <summary>
        ''' Reads the selected period, lets EstimateWindow overwrite the offset box with the best
        ''' residue, and reads that value back. Both values go to the average chart and every lane
        ''' chart before drawing, so an offset typed into the box is replaced each time this runs.
        ''' </summary>
        Friend Sub RefreshCharts()
            _period = Long.Parse(CType(CType(Views.__n07c494406a771bbc398acb4f(), Selector).SelectedItem, ComboBoxItem).Tag.ToString())
            EstimateWindow()
            _offset = Views.__n75d6f7863feb5881a4ce8480().Text

            GetSpectrum().kau(_period)
            GetSpectrum().kaw(_offset)

            For laneIndex As Integer = 0 To GetPlanData().igl() - 1
                _diskSpectra(laneIndex).kau(_period)
                _diskSpectra(laneIndex).kaw(_offset)
            Next

            Redraw()
        End Sub

        ''' <summary>
        ''' Draws the view its toggle selects: the average chart, or all lane charts (also logging
        ''' each lane's kar() values by index). With the third toggle it only sends the update
        ''' notification.
        ''' </summary>
        Private Sub Redraw()
            Dim line As String
            If CType(Views.__n6f5c836c411e9a7d33178bc8(), ToggleButton).IsChecked Then
                RenderPanel(GetSpectrum())
            ElseIf CType(Views.__n1d759eeb67c7379122d253fc(), ToggleButton).IsChecked Then
                For laneIndex As Integer = 0 To GetPlanData().igl() - 1
                    RenderPanel(_diskSpectra(laneIndex))
                Next

                ' Lane 0's kar() length is used for every lane, so all lane charts must hold the
                ' same number of values.
                For sector As Integer = 0 To _diskSpectra(0).kar().Length - 1
                    line = String.Format(StringTable.bph(-423697431), sector)
                    For laneIndex As Integer = 0 To GetPlanData().igl() - 1
                        line &= String.Format(StringTable.bph(-423697637), _diskSpectra(laneIndex).kar()(sector))
                    Next
                    WriteLog(StringTable.bph(-423637259), line)
                Next
            ElseIf CType(Views.__n3dc8e6be9d09b3aff29e9932(), ToggleButton).IsChecked Then
                NotifyUpdate()
            End If
        End Sub

        ''' <summary>
        ''' Scales the panel's kac data so its peak reaches the plot height, maps it onto pixel
        ''' columns, and paints one bar per column into a new bitmap that becomes the panel image. A
        ''' 3-pixel margin on each side accounts for the 6 subtracted from width and height. Columns
        ''' matched by kat() and kav() are drawn with kan, the rest with kam.
        ''' </summary>
        Private Shared Sub RenderPanel(ByVal panel As SpectrumPanel)
            ' A zero-sized panel, as before layout, or empty data draws nothing and keeps the old
            ' image.
            If panel.kac.Length = 0 OrElse panel.ActualHeight = 0 OrElse panel.ActualWidth = 0 Then Return

            panel.kag = CInt(panel.ActualHeight - 6)
            panel.kah = CInt(panel.ActualWidth - 6)
            If panel.kah <= 0 Then Return

            Dim source() As Double = panel.kac
            Dim targetHeight As Double = panel.kag
            If source.Length <> panel.kaf.Length Then
                panel.kaf = New Double(source.Length - 1) {}
            End If
            Dim peak As Double = 0
            For index As Integer = 0 To source.Length - 1
                peak = Math.Max(source(index), peak)
            Next
            ' When no value is above zero the data is copied unscaled, which avoids dividing by a
            ' zero peak.
            If peak = 0 Then
                Array.Copy(source, panel.kaf, panel.kaf.Length)
            Else
                Dim factor As Double = targetHeight / peak
                For index As Integer = 0 To source.Length - 1
                    panel.kaf(index) = source(index) * factor
                Next
            End If

            If panel.kal IsNot Nothing Then
                panel.kal.Dispose()
            End If
            panel.kal = New System.Drawing.Bitmap(CInt(panel.ActualWidth), CInt(panel.ActualHeight), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            ' With at least one column per sample, kai is the whole number of columns per sample,
            ' and kah is trimmed to an exact multiple of it. Example: 256 samples on 994 columns
            ' gives kai 3 and 768 columns, each sample drawn three columns wide.
            If panel.kaf.Length <= panel.kah Then
                panel.kai = panel.kah \ panel.kaf.Length
                panel.kah = panel.kaf.Length * panel.kai
                If panel.kaj.Length <> panel.kah Then
                    panel.kaj = New Double(panel.kah - 1) {}
                    panel.kak = New Boolean(panel.kah - 1) {}
                Else
                    Array.Clear(panel.kaj, 0, panel.kaj.Length)
                    Array.Clear(panel.kak, 0, panel.kak.Length)
                End If
                For bar As Integer = 0 To panel.kaf.Length - 1
                    Dim first As Integer = bar * panel.kai
                    ' A bar is marked when its index modulo kat() equals kav().
                    Dim marked As Boolean = bar Mod panel.kat() = panel.kav()
                    For column As Integer = first To first + panel.kai - 1
                        panel.kaj(column) = panel.kaf(bar)
                        panel.kak(column) = marked
                    Next
                Next
            Else
                ' Otherwise kai is the number of samples per column, rounded up and stored negated
                ' to mark this mode. Example: 4096 samples on 994 columns gives 5 per column and
                ' 820 columns, each drawing the largest of its samples, the last one partly filled.
                panel.kai = panel.kaf.Length \ panel.kah
                If panel.kaf.Length Mod panel.kah <> 0 Then
                    panel.kai += 1
                End If
                panel.kah = (panel.kaf.Length + panel.kai - 1) \ panel.kai
                panel.kai = 0 - panel.kai
                If panel.kaj.Length <> panel.kah Then
                    panel.kaj = New Double(panel.kah - 1) {}
                    panel.kak = New Boolean(panel.kah - 1) {}
                Else
                    Array.Clear(panel.kaj, 0, panel.kaj.Length)
                    Array.Clear(panel.kak, 0, panel.kak.Length)
                End If
                For column As Integer = 0 To panel.kah - 1
                    ' kai is negative here, so (0 - column) * kai is the column number times the
                    ' samples per column, and first - kai - 1 is that column's last sample.
                    ' Example: column 2 at 5 per column covers samples 10 to 14.
                    Dim first As Integer = (0 - column) * panel.kai
                    If first >= panel.kaf.Length Then Exit For
                    Dim columnPeak As Double = 0
                    For sample As Integer = first To first - panel.kai - 1
                        If sample >= panel.kaf.Length Then Exit For
                        columnPeak = Math.Max(columnPeak, panel.kaf(sample))
                        ' A column is marked if any of its samples falls on the marked residue.
                        If sample Mod panel.kat() = panel.kav() Then
                            panel.kak(column) = True
                        End If
                    Next
                    panel.kaj(column) = columnPeak
                Next
            End If

            Dim canvas As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(panel.kal)
            canvas.FillRectangle(System.Drawing.Brushes.White, 0, 0, CInt(panel.ActualWidth), CInt(panel.ActualHeight))
            ' The border encloses the used width kah plus the margin, not the full bitmap.
            canvas.DrawRectangle(panel.kao, 1, 1, panel.kah + 3 + 1, CInt(panel.ActualHeight) - 2)
            For column As Integer = 0 To panel.kah - 1
                Dim pen As System.Drawing.Pen = panel.kam
                If panel.kak(column) Then
                    pen = panel.kan
                End If
                ' Bars grow upward from the baseline at kag + 3, so a value equal to kag reaches y
                ' = 3, the top margin.
                canvas.DrawLine(pen, column + 3, panel.kag + 3, column + 3, panel.kag - CInt(panel.kaj(column)) + 3)
            Next
            canvas.Dispose()

            ' The GDI bitmap handle becomes a WPF image source and is then passed to
            ' SpectrumPanel.kax.
            Dim bitmapHandle As IntPtr = panel.kal.GetHbitmap()
            panel.__n1395e69ca551b031f0e2fb02().Source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(bitmapHandle, IntPtr.Zero, Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
            SpectrumPanel.kax(bitmapHandle)
        End Sub

        ''' <summary>
        ''' Tries each candidate stride, largest first, with each start below it, over the positions
        ''' start, start + stride, ... of _averageProfile. A position is clear when none of the next
        ''' stride - 1 values, wrapping at the end, exceeds 80% of its own value. The first stride
        ''' with all positions clear for some start is selected in the combo box if an item's Tag
        ''' equals it; otherwise the search goes on. Stride 1 has nothing to compare and qualifies
        ''' whenever it is reached.
        ''' </summary>
        Friend Sub SelectBestWindow()
            Dim sampleTotal As Integer = _averageProfile.Length
            For sizeIndex As Integer = 0 To _candidateSizes.Length - 1
                Dim stride As Integer = _candidateSizes(sizeIndex)
                If stride <= sampleTotal Then
                    For startIndex As Integer = 0 To stride - 1
                        Dim scanned As Integer = 0
                        Dim clear As Integer = 0
                        Dim position As Integer = startIndex
                        Do While position < sampleTotal
                            scanned += 1

                            Dim hit As Boolean = False
                            ' Example: a profile of 0 with spikes of 10 every 128 sectors from
                            ' sector 5. Stride 256 fails because the window after 5 reaches the
                            ' spike at 133, which is above 8. Stride 128 from start 5 sees only
                            ' zeros after each spike, so every position is clear.
                            Dim threshold As Double = _averageProfile(position) * 0.8
                            For offset As Integer = 1 To stride - 1
                                If _averageProfile((position + offset) Mod sampleTotal) > threshold Then
                                    hit = True
                                    Exit For
                                End If
                            Next
                            If Not hit Then
                                clear += 1
                            End If

                            position += stride
                        Loop

                        ' Every position in this start's sequence was clear.
                        If clear = scanned Then
                            Logger.drj(StringTable.bph(-423697420), stride, startIndex, scanned, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                            For itemIndex As Integer = 0 To CType(Views.__n07c494406a771bbc398acb4f(), ItemsControl).Items.Count - 1
                                If Long.Parse(CType(CType(Views.__n07c494406a771bbc398acb4f(), ItemsControl).Items(itemIndex), ComboBoxItem).Tag.ToString()) = stride Then
                                    CType(Views.__n07c494406a771bbc398acb4f(), Selector).SelectedIndex = itemIndex
                                    Return
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sums _averageProfile by sector modulo the selected period and writes the residue with
        ''' the largest total into the offset text box. Only totals above 0 can win, so when none is
        ''' positive the offset becomes 0. Example: period 128 with spikes at sectors 5, 133, ...
        ''' gives offset 5.
        ''' </summary>
        Friend Sub EstimateWindow()
            _period = Long.Parse(CType(CType(Views.__n07c494406a771bbc398acb4f(), Selector).SelectedItem, ComboBoxItem).Tag.ToString())
            Dim totals(_period - 1) As Double
            For index As Integer = 0 To SampleCount - 1
                totals(CInt(index Mod _period)) += _averageProfile(index)
            Next

            Dim best As Double = 0
            Dim bestIndex As Integer
            For index As Integer = 0 To _period - 1
                If totals(index) > best Then
                    bestIndex = index
                    best = totals(index)
                End If
            Next
            Views.__n75d6f7863feb5881a4ce8480().Text = CStr(bestIndex)
        End Sub

        ''' <summary>
        ''' Pairs every window size in StepSizes with every offset below it and with Extra 0 and 1,
        ''' Index fixed at 0. That gives 2 × (1 + 2 + ... + 2048) = 2 × 4095 = 8190 plans.
        ''' </summary>
        Private Sub BuildPlans()
            _plans.Clear()
            For Each stepSize As Long In StepSizes
                For offset As Long = 0 To stepSize - 1
                    For orientation As Integer = 0 To 0
                        For value As Integer = 0 To 1
                            _plans.Add(New WindowPlan With {.WindowSize = stepSize, .[Step] = offset, .Index = orientation, .Extra = value})
                        Next
                    Next
                Next
            Next
            WriteLog(StringTable.bph(-423698389), _plans.Count)
        End Sub

        ''' <summary>
        ''' Scores one plan in four steps. At every chunk end in every frame, it votes for each
        ''' (row, disk) cell on the cell whose chunk start lies closest to that cell's last sample.
        ''' It then follows the top votes as a chain that starts from the last row's single link
        ''' back into row 0. It rejects inconsistent chains and logs the order of the rest. Plans
        ''' with Extra above 0 or Index above 1 are skipped.
        ''' </summary>
        Private Sub ScorePlan(ByVal state As Object, ByVal plan As WindowPlan, ByVal planIndex As Integer)
            Dim bestTarget As Long
            If plan.Extra <= 0L AndAlso plan.Index <= 1L Then
                ' With Extra 0, diskCount is the channel count. Cells are numbered row * diskCount
                ' + disk, so 3 disks give cells 0 to 8.
                Dim diskCount As Long = plan.Extra + doo.Count
                Dim cellCount As Long = diskCount * diskCount

                Dim trackers(cellCount - 1) As CountTracker(Of Long)
                For cell As Integer = 0 To cellCount - 1
                    trackers(cell) = New CountTracker(Of Long)
                Next

                Dim columnSums(diskCount - 1, diskCount - 1) As Double
                Dim isPeak(diskCount - 1, diskCount - 1) As Boolean
                Dim excluded(cellCount - 1) As Boolean

                ' With Index above zero, the disk with the largest summed samples in each row is
                ' marked excluded and takes no part in voting.
                If plan.Index > 0L Then
                    For frameIndex As Integer = 0 To Frames.Count - 1
                        Dim frame As RecordedFrame = Frames(frameIndex)
                        Dim sector As Long = frame.StartSample \ 512L
                        ' Negative starting sectors are raised by whole windows so the row
                        ' arithmetic stays non-negative.
                        Do While sector < 0L
                            sector += plan.WindowSize
                        Loop
                        Dim sampleIndex As Long = 0L
                        Do
                            ' Rows are chunk numbers modulo the disk count. Example: WindowSize 4
                            ' and 3 disks put sector 13 in chunk 3, which is row 0.
                            Dim row As Long = sector \ plan.WindowSize Mod diskCount
                            For disk As Integer = 0 To diskCount - 1
                                Dim sample As Double = frame.Lanes(disk)(CInt(sampleIndex))
                                columnSums(CInt(row), disk) += sample
                            Next
                            sector += 1L
                            sampleIndex += 1L
                        Loop While sampleIndex <= 8191L
                    Next

                    For row As Integer = 0 To diskCount - 1
                        Dim peak As Double = columnSums(row, 0)
                        Dim peakColumn As Integer = 0
                        For column As Integer = 1 To diskCount - 1
                            If columnSums(row, column) > peak Then
                                peak = columnSums(row, column)
                                peakColumn = column
                            End If
                        Next
                        isPeak(row, peakColumn) = True
                    Next

                    Dim flat As Integer = 0
                    For row As Integer = 0 To diskCount - 1
                        For column As Integer = 0 To diskCount - 1
                            excluded(flat) = isPeak(row, column)
                            flat += 1
                        Next
                    Next
                End If

                For frameIndex As Integer = 0 To Frames.Count - 1
                    Dim frame As RecordedFrame = Frames(frameIndex)
                    Dim sector As Long = frame.StartSample \ 512L
                    Do While sector < 0L
                        sector += plan.WindowSize
                    Loop
                    Dim sampleIndex As Long = 0L
                    Do
                        Try
                            Dim row As Long = sector \ plan.WindowSize Mod diskCount
                            ' True on the last sector of a chunk: with WindowSize 4, sector 7
                            ' gives 7 Mod 4 + 1 = 4.
                            If sector Mod plan.WindowSize + 1L = plan.WindowSize Then
                                ' previousIndex is the first sample of this chunk and nextIndex
                                ' the first sample of the next; for example, sampleIndex 7 with
                                ' WindowSize 4 gives 4 and 8. A chunk that started before this
                                ' frame (previousIndex < 0) is skipped.
                                Dim previousIndex As Long = sampleIndex - plan.WindowSize + 1L
                                Dim nextIndex As Long = sampleIndex + 1L
                                If previousIndex >= 0L Then
                                    ' nextIndex is at most 8192 because sampleIndex stops at 8191,
                                    ' and lanes hold 8193 samples.
                                    Trace.Assert(nextIndex <= 8192L)
                                    For disk As Integer = 0 To diskCount - 1
                                        Dim cell As Long = row * diskCount + disk
                                        If Not excluded(CInt(cell)) Then
                                            Dim reference As Double = frame.Lanes(disk)(CInt(sampleIndex))
                                            Dim bestDistance As Double = Double.MaxValue
                                            ' The candidates are the other disks' chunk starts in
                                            ' the same row, then every disk's start in the next
                                            ' row, which wraps to row 0 after the last. Only a
                                            ' strictly closer candidate replaces the current best,
                                            ' so on ties the earlier candidate stays.
                                            For other As Integer = 0 To diskCount - 1
                                                If other <> disk Then
                                                    Dim candidate As Long = row * diskCount + other
                                                    If Not excluded(CInt(candidate)) Then
                                                        Dim distance As Double = Math.Abs(frame.Lanes(other)(CInt(previousIndex)) - reference)
                                                        If distance < bestDistance Then
                                                            bestDistance = distance
                                                            bestTarget = candidate
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            For other As Integer = 0 To diskCount - 1
                                                Dim candidate As Long = ((row + 1L) Mod diskCount) * diskCount + other
                                                If Not excluded(CInt(candidate)) Then
                                                    Dim distance As Double = Math.Abs(frame.Lanes(other)(CInt(nextIndex)) - reference)
                                                    If distance < bestDistance Then
                                                        bestDistance = distance
                                                        bestTarget = candidate
                                                    End If
                                                End If
                                            Next
                                            AddCount(trackers(CInt(cell)), bestTarget)
                                        End If
                                    Next
                                End If
                            End If
                        Finally
                            sector += 1L
                        End Try
                        sampleIndex += 1L
                    Loop While sampleIndex <= 8191L
                Next

                ' Only last-row cells can point back into row 0, that is, to targets below
                ' diskCount. Exactly one cell must do so, and its target starts the chain; two
                ' such cells or none end the plan with a log line.
                Dim lastRowStart As Long = cellCount - diskCount
                Dim chainStart As Long = -1L
                For cell As Long = lastRowStart To cellCount - 1L
                    If Not excluded(CInt(cell)) Then
                        Dim target As Long = trackers(CInt(cell)).hvj()
                        If target < diskCount Then
                            If chainStart >= 0L Then
                                WriteLog(StringTable.bph(-423698401), plan)
                                Return
                            End If
                            chainStart = target
                        End If
                    End If
                Next
                If chainStart < 0L Then
                    WriteLog(StringTable.bph(-423698366), plan)
                    Return
                End If

                ' The chain visits diskCount × (diskCount - Index) cells, which is all of them
                ' when Index is 0. Reaching a cell a second time ends the plan.
                Dim chainLength As Long = diskCount * (diskCount - plan.Index)
                Dim order(cellCount - 1) As Long
                For cell As Integer = 0 To cellCount - 1
                    order(cell) = -1L
                Next
                Dim current As Long = chainStart

                For position As Long = 0L To chainLength - 1L
                    If order(CInt(current)) >= 0L Then
                        WriteLog(StringTable.bph(-423698266), plan)
                        Return
                    End If
                    order(CInt(current)) = position
                    ' Each step moves to the current cell's winning target as returned by hvj().
                    current = trackers(CInt(current)).hvj()
                Next

                ' A plan is rejected when a cell and the cell directly below it (same disk, next
                ' row) hold consecutive chain positions.
                For cell As Integer = 0 To cellCount - diskCount - 1
                    If order(cell) >= 0L AndAlso order(cell) + 1L = order(CInt(cell + diskCount)) Then
                        WriteLog(StringTable.bph(-423698302), plan)
                        Return
                    End If
                Next

                ' The summary lists each cell's chain position row by row, with -1 for cells the
                ' chain never reached.
                Dim flatIndex As Integer = 0
                Dim summary As String = String.Empty
                For row As Integer = 0 To diskCount - 1
                    For column As Integer = 0 To diskCount - 1
                        summary = summary & StringTable.bph(-423625816) & order(flatIndex).ToString()
                        flatIndex += 1
                    Next
                    If row <> diskCount - 1L Then
                        summary &= StringTable.bph(-423698206)
                    End If
                Next

                WriteLog(StringTable.bph(-423698196), plan, summary)
            End If
        End Sub

        ''' <summary>
        ''' Builds all plans, then runs ScorePlan over them through Persistence.gwj and passes the
        ''' result to gwt before returning.
        ''' </summary>
        Friend Sub ExecutePlans()
            BuildPlans()
            Persistence.gwt(Persistence.gwj(StringTable.bph(-423698213), _plans, Nothing, AddressOf ScorePlan, Persistence.wr.None))
        End Sub

        ''' <summary>
        ''' Handles one frame on worker slot gridIndex. It adds every lane's samples of each whole
        ''' period into Values and Hits of that period's row. Then, period by period, it votes for
        ''' each lane's cell on the cell whose first sample is closest to that lane's last sample in
        ''' the period. Rows are ((sector - _offset) \ _period) modulo igj(). Lane order comes from
        ''' dop, so the combined lane takes part when it is selected.
        ''' </summary>
        Private Sub AccumulateCells(ByVal state As Object, ByVal frame As RecordedFrame, ByVal gridIndex As Integer)
            Dim sourceRec As PlanData = GetPlanData()

            Dim firstSector As Long
            Dim lane As Integer
            Dim arranged As SampleFrame = frame.Reorder(dop)
            Dim position As Long
            Dim sampleOffset As Integer
            Dim reference As Double
            Dim bestDistance As Double
            Dim bestCell As Long
            Dim distance As Double
            Dim cells As CellGrid = _cellGrids(gridIndex)

            firstSector = arranged.StartSample \ 512L
            ' AppState.ffp gives the first period start from the frame's first sector, _offset and
            ' _period.
            Dim alignedStart As Long = AppState.ffp(firstSector, _offset, _period)

            position = alignedStart
            ' Only periods that end within the frame's 8192 sectors are summed.
            Do While position + _period <= firstSector + 8192L
                ' Example: _offset 5 and _period 128 put sector 389 in period 3, which is row 3
                ' when there are 4 rows.
                Dim row As Long = (position - _offset) \ _period Mod sourceRec.igj()
                For lane = 0 To sourceRec.igl() - 1
                    For sampleOffset = 0 To _period - 1
                        cells.Values(lane, CInt(row)) += arranged.Lanes(lane)(CInt(position + sampleOffset - firstSector))
                        cells.Hits(lane, CInt(row)) += 1L
                    Next
                Next
                position += _period
            Loop

            Dim startSector As Long = alignedStart
            Dim endSector As Long = alignedStart + _period - 1L
            Dim nextSector As Long = alignedStart + _period

            Dim currentRow As Long = (startSector - _offset) \ _period Mod sourceRec.igj()
            Dim nextRow As Long = (currentRow + 1L) Mod GetPlanData().igj()

            Dim startIndex As Long = startSector - firstSector
            Dim endIndex As Long = endSector - firstSector
            Dim nextIndex As Long = nextSector - firstSector

            ' startIndex and endIndex are the first and last sample of the current period and
            ' nextIndex is the first of the next, all relative to the frame. nextIndex may reach
            ' 8192, the last of the 8193 samples.
            Do While nextIndex <= 8192L
                For disk As Long = 0 To GetPlanData().igl() - 1L
                    Dim cell As Long = currentRow * sourceRec.igl() + disk

                    reference = arranged.Lanes(CInt(disk))(CInt(endIndex))
                    ' A zero sample casts no vote.
                    If reference <> 0.0# Then
                        bestDistance = Double.MaxValue
                        bestCell = -1L
                        For other As Long = 0 To sourceRec.igl() - 1L
                            If other <> disk Then
                                Dim candidate As Double = arranged.Lanes(CInt(other))(CInt(startIndex))
                                distance = Math.Abs(reference - candidate)
                                ' Not (distance > best) accepts ties, so later candidates win them
                                ' and a next-row match beats an equal same-row one.
                                If Not (distance > bestDistance) Then
                                    bestDistance = distance
                                    bestCell = currentRow * sourceRec.igl() + other
                                End If
                            End If
                        Next
                        For other As Long = 0 To sourceRec.igl() - 1L
                            Dim candidate As Double = arranged.Lanes(CInt(other))(CInt(nextIndex))
                            distance = Math.Abs(reference - candidate)
                            If Not (distance > bestDistance) Then
                                bestDistance = distance
                                bestCell = nextRow * sourceRec.igl() + other
                            End If
                        Next
                        If bestCell >= 0L Then AddCount(cells.Trackers(CInt(cell)), bestCell)
                    End If
                Next
                ' Rows advance together with the indexes and wrap at igj().
                currentRow = (currentRow + 1L) Mod sourceRec.igj()
                nextRow = (nextRow + 1L) Mod sourceRec.igj()
                startIndex += _period
                endIndex += _period
                nextIndex += _period
            Loop
            sourceRec = Nothing
        End Sub

        ''' <summary>
        ''' Adds one vote for key: it raises the total in hvg and the key's count in hvf. hvb/hvc
        ''' keep the highest count and its key, and hvd/hve keep the runner-up. Example: with A at 3
        ''' on top and B at 3 second, one more B makes B the top with 4 and moves A with 3 to
        ''' second.
        ''' </summary>
        Private Shared Sub AddCount(ByVal tracker As CountTracker(Of Long), ByVal key As Long)
            Dim amount As Long = 1L
            tracker.hvg += amount
            Dim current As Long = 0L
            If Not tracker.hvf.TryGetValue(key, current) Then
                current = 0L
            End If
            Dim total As Long = current + amount
            tracker.hvf(key) = total
            If total > tracker.hvb Then
                ' When the key is already on top, only its count rises and the runner-up stays.
                If Not key.Equals(tracker.hvc) Then
                    tracker.hvd = tracker.hvb
                    tracker.hve = tracker.hvc
                End If
                tracker.hvb = total
                tracker.hvc = key
            ElseIf total > tracker.hvd Then
                tracker.hvd = total
                tracker.hve = key
            End If
        End Sub

        ''' <summary>
        ''' Formats up to ten arguments into one line and writes it under Logger.dra's lock, but
        ''' only while Logger.dqx is set. When Logger.dqy is set, the line is prefixed with the time
        ''' since Logger.drc and the thread id. A bad format string logs the error in place of the
        ''' message, and exceptions while writing are dropped so logging cannot stop a run.
        ''' </summary>
        Private Shared Sub WriteLog(ByVal format As String, Optional ByVal arg0 As Object = Nothing, Optional ByVal arg1 As Object = Nothing, Optional ByVal arg2 As Object = Nothing, Optional ByVal arg3 As Object = Nothing, Optional ByVal arg4 As Object = Nothing, Optional ByVal arg5 As Object = Nothing, Optional ByVal arg6 As Object = Nothing, Optional ByVal arg7 As Object = Nothing, Optional ByVal arg8 As Object = Nothing, Optional ByVal arg9 As Object = Nothing)
            If Logger.dqx Then
                Try
                    SyncLock Logger.dra
                        Dim writer As System.IO.StreamWriter = Logger.dqz
                        Dim message As String
                        Try
                            Dim elapsed As TimeSpan = DateTime.Now.Subtract(Logger.drc)
                            Dim prefix As String = String.Empty
                            If Logger.dqy Then
                                prefix = String.Format(StringTable.bph(-423644777), elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, Thread.CurrentThread.ManagedThreadId)
                            End If
                            message = prefix & String.Format(format, arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
                        Catch ex As Exception
                            message = String.Format(StringTable.bph(-423644726), ex.Message, format, ex.StackTrace)
                        End Try
                        writer.WriteLine(message)
                    End SyncLock
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Each Notify method sends a message through Messenger with this window as its only
        ''' argument; only the key differs.
        ''' </summary>
        Private Sub NotifyUpdate()
            Dim args(0) As Object
            args(0) = Me
            Messenger.hdv().atb(Messenger.hdw(), "?smGRojq_K", args)
        End Sub

        ''' <summary>
        ''' Converts ProgressDone / ProgressTotal to a per-mille value clamped to 0..1000 and passes
        ''' the update to the UI thread through the dispatcher. Example: 37 of 120 gives 308, shown
        ''' as 30 in the text. Nothing happens while AppState.few is set.
        ''' </summary>
        Private Sub OnTimerTick(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim tracker As ProgressTracker = GetProgressModel()
            Dim done As Long = ProgressDone
            Dim total As Long = ProgressTotal
            Dim stage As String = Nothing

            Dim update As New ProgressTracker.acp()
            update.kcf = tracker
            If Not AppState.few Then
                update.kcd = 0
                ' A zero total counts as complete, which also avoids dividing by zero.
                If done >= total Or total = 0L Then
                    update.kcd = 1000
                Else
                    Dim ratio As Double = done / total * 1000.0
                    Dim permille As Integer = CInt(ratio)
                    If permille > 1000 Then
                        update.kcd = 1000
                    ElseIf permille < 0 Then
                        update.kcd = 0
                    Else
                        update.kcd = permille
                    End If
                End If

                update.kce = String.Format(StringTable.bph(-423672129), update.kcd \ 10)
                If Not String.IsNullOrWhiteSpace(stage) Then
                    update.kce = update.kce & StringTable.bph(-423653583) & stage
                End If

                ' Dispatcher.Invoke runs update.kcg on the UI thread and waits for it to finish.
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf update.kcg))
            End If
        End Sub

        ''' <summary>
        ''' Worker loop. Each pass picks a block index (random and not yet scanned, or simply the
        ''' next one) and starts one read per disk into _readBuffers. Meanwhile it turns the
        ''' previous pass's block in _writtenBuffers into a RecordedFrame, so reading and analysis
        ''' of consecutive blocks overlap. The per-disk events make each pass wait until the
        ''' previous pass's reads are done. The loop stops at ProgressTotal frames, on cancellation
        ''' or past lastBlock; it then waits for outstanding reads and calls Start on the UI thread.
        ''' </summary>
        Friend Sub RunAnalysis()
            Dim blockIndex As Long
            Dim lastBlock As Long
            Dim frame As RecordedFrame
            Dim progress As New xr.ProgressLog(StringTable.bph(-423690296), doo)
            Try
                Dim allDone As Boolean
                Dim started As DateTime = DateTime.Now
                Frames.Clear()

                lastBlock = MinTime \ 4194304L
                ProgressDone = 0
                Dim scanned As New SortedRuns
                ' -1 means no block, so the first pass has no written block to analyse.
                _readBlock = -1L
                _writtenBlock = -1L
                ' Events left from an earlier run are closed before new ones are made.
                If _readDone IsNot Nothing Then
                    For Each readEvent As AutoResetEvent In _readDone
                        readEvent.Close()
                    Next
                End If
                ReDim _readDone(doo.Count - 1)
                For diskIndex As Integer = 0 To doo.Count - 1
                    ' Created signalled so that the first wait does not block.
                    _readDone(diskIndex) = New AutoResetEvent(True)
                Next

                ReDim _parityBuffers(AppState.fex - 1)
                For workerIndex As Integer = 0 To AppState.fex - 1
                    Dim buffer(511) As Byte
                    _parityBuffers(workerIndex) = buffer
                Next
                blockIndex = -1L
                Do While ProgressDone < ProgressTotal AndAlso Not Cancelled AndAlso blockIndex <= lastBlock
                    progress.hdl(ProgressDone, ProgressTotal, String.Empty)

                    For diskIndex As Integer = 0 To doo.Count - 1
                        ' Waits until every disk's previous read has signalled, so no buffer is
                        ' still being filled.
                        _readDone(diskIndex).WaitOne()
                    Next

                    ' The read block and buffers go to AppState.fgw together with the written ones
                    ' before a new read starts into _readBuffers. The frame below is built from
                    ' _writtenBlock and _writtenBuffers.
                    AppState.fgw(_readBlock, _writtenBlock)
                    AppState.fgw(_readBuffers, _writtenBuffers)
                    If Mode = RunMode.Random Then
                        Do
                            blockIndex = AppState.ffr(lastBlock)
                            Dim found As Boolean
                            If scanned.dmv.Count = 0 Then
                                found = False
                            Else
                                ' A hit on a stored value counts as scanned. Otherwise the
                                ' complement gives the insertion point, and an odd insertion point
                                ' lies between a start and an end entry. Example: with dmv = {10,
                                ' 20}, 15 inserts at 1 and counts as scanned, while 25 inserts at
                                ' 2 and does not.
                                Dim position As Integer = scanned.dmv.BinarySearch(blockIndex)
                                If position >= 0 Then
                                    found = True
                                Else
                                    position = position Xor -1
                                    found = position Mod 2 = 1
                                End If
                            End If
                            If Not found Then Exit Do
                        Loop While Not Cancelled
                    ElseIf Mode = RunMode.Sequential Then
                        ' Starts at 0 because blockIndex begins at -1.
                        blockIndex += 1L
                    Else
                        Throw New AppState.AccessFailure
                    End If

                    ' Past the last block no read is started, but the previous pass's written
                    ' block is still analysed below.
                    If blockIndex <= lastBlock Then
                    ' Records the block in scanned. A block equal to the last stored value is
                    ' already there, one just after it extends the last entry in place, and
                    ' anything else goes through dmy.
                    Dim runCount As Integer = scanned.dmv.Count
                    Dim added As Boolean = False
                    If runCount > 0 Then
                        Dim lastValue As Integer = CInt(scanned.dmv(runCount - 1))
                        If lastValue = blockIndex Then
                            added = True
                        ElseIf lastValue + 1 = blockIndex Then
                            scanned.dmw = -1L
                            scanned.dmv(runCount - 1) = blockIndex
                            added = True
                        End If
                    End If
                    If Not added Then
                        scanned.dmy(blockIndex, 1L)
                    End If

                    ' Block index times 4194304 gives the byte offset. Each disk reads its whole
                    ' 4194816-byte buffer from there, so the extra 512 bytes overlap the next
                    ' block.
                    _readBlock = blockIndex * 4194304L
                    For diskIndex As Integer = 0 To doo.Count - 1
                        ' diskCopy is passed as the job argument, and the lambda uses its own disk
                        ' parameter, so each job reads its own disk.
                        Dim diskCopy As Integer = diskIndex
                        Persistence.gwy(StringTable.bph(-423690276), New Persistence.wv(Sub(disk As Integer)
                                                                                            If Not doo(disk).cdc(_readBlock, _readBuffers(disk), _readBuffers(disk).Length, 0, 0) Then
                                                                                                WriteLog(StringTable.bph(-423690847), disk)
                                                                                            End If
                                                                                            ' Set even after a failed read so the next pass's
                                                                                            ' wait still returns; the failure is only logged.
                                                                                            _readDone(disk).Set()
                                                                                        End Sub), diskCopy)
                    Next
                    End If

                    If _writtenBlock >= 0L Then
                        allDone = True
                        For diskIndex As Integer = 0 To doo.Count - 1
                            ' When every disk's block passes AppState.fft, the block is skipped
                            ' and no frame is made.
                            If Not AppState.fft(_writtenBuffers(diskIndex)) Then
                                allDone = False
                                Exit For
                            End If
                        Next
                        If Not (allDone Or Cancelled) Then
                            frame = New RecordedFrame(_writtenBlock, doo.Count)
                            _currentFrame = frame
                            ' parityJob is created before the per-disk passes and handed to gwt
                            ' after them. BuildParitySample reads _writtenBuffers and
                            ' _currentFrame, not the _current fields that the loop below changes.
                            Dim parityJob As Persistence = Persistence.gwp(StringTable.bph(-423691209), 0, 8193, AddressOf BuildParitySample, Persistence.wr.None)
                            For diskIndex As Integer = 0 To doo.Count - 1
                                ' ReadDiskSample reads these fields, so each gwq pass must finish
                                ' before the next disk overwrites them.
                                _currentBuffer = _writtenBuffers(diskIndex)
                                _currentSamples = frame.Lanes(diskIndex)
                                _currentDisk = diskIndex
                                Persistence.gwq(StringTable.bph(-423691243), 0, 8193, AddressOf ReadDiskSample, Persistence.wr.None)
                            Next
                            Persistence.gwt(parityJob)
                            Frames.Add(frame)
                            ProgressDone += 1
                        End If
                    End If
                Loop

                ' If the loop ended with reads still in progress, waits for them so the buffers
                ' are no longer in use.
                If blockIndex <= lastBlock Then
                    For diskIndex As Integer = 0 To doo.Count - 1
                        _readDone(diskIndex).WaitOne()
                    Next
                End If

                progress.hdm()
                WriteLog(StringTable.bph(-423691149), doo.Count, ScannedCount, DateTime.Now.Subtract(started).TotalSeconds)
                ' Start works with controls, so it is invoked on the UI thread.
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf Start))
            Finally
                ' Cleared even when an exception is thrown, so IsStopped reports the end of the
                ' run.
                _worker = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Turns sector sampleIndex of _currentBuffer into one sample with Checksum.gkg and counts
        ''' it for _currentDisk. A second count is added when the sector passes AppState.fft. The
        ''' counters use Interlocked because workers share them.
        ''' </summary>
        Private Sub ReadDiskSample(ByVal sampleIndex As Integer, ByVal workerIndex As Integer)
            Interlocked.Increment(_sampledCounts(_currentDisk))
            _currentSamples(sampleIndex) = Checksum.gkg(_currentBuffer, sampleIndex * 512, 512)
            If AppState.fft(_currentBuffer, CLng(sampleIndex * 512), 512L) Then
                Interlocked.Increment(_successCounts(_currentDisk))
            End If
        End Sub

        ''' <summary>
        ''' Builds the combined sample for sector sampleIndex. The worker's own 512-byte buffer is
        ''' reset with Checksum.gkd, and each disk's sector at the same offset is folded in with
        ''' Checksum.gkf. The result's Checksum.gkg value goes into ZeroLane, which Reorder returns
        ''' for lane -1. Using the worker's own buffer keeps parallel calls apart.
        ''' </summary>
        Private Sub BuildParitySample(ByVal sampleIndex As Integer, ByVal workerIndex As Integer)
            Dim offset As Integer = sampleIndex * 512
            Dim parity() As Byte = _parityBuffers(workerIndex)
            Checksum.gkd(parity, 0, 512)
            For diskIndex As Integer = 0 To doo.Count - 1
                Checksum.gkf(parity, _writtenBuffers(diskIndex), 0, offset, 512)
            Next

            ' TotalSuccess counts combined sectors that pass AppState.fft.
            If AppState.fft(parity, 0L, 512L) Then
                Interlocked.Increment(TotalSuccess)
            End If

            _currentFrame.ZeroLane(sampleIndex) = Checksum.gkg(parity, 0, 512)
        End Sub

        ''' <summary>
        ''' Sets the disable reasons on four controls. While the root grid is visible, all four get
        ''' one reason. Otherwise two get another reason, and when the side grid is hidden a further
        ''' control is disabled and the remaining two get their own reasons.
        ''' </summary>
        Private Sub UpdateButtonStates()
            If GetRootGrid().Visibility = Visibility.Visible Then
                Views.__n2ce1da7db9465173507cb1a2().DisableReason = StringTable.bph(-423691102)
                Views.__n0af6fb27380c15fb28c2a627().DisableReason = StringTable.bph(-423691102)
                Views.__n72708243d200f1eaa04132e4().DisableReason = StringTable.bph(-423691102)
                Views.__n452db9af0557076e88bcedf6().DisableReason = StringTable.bph(-423691102)
                Return
            End If
            Views.__n2ce1da7db9465173507cb1a2().DisableReason = StringTable.bph(-423691133)
            Views.__n0af6fb27380c15fb28c2a627().DisableReason = StringTable.bph(-423691133)

            If GetSideGrid().Visibility <> Visibility.Visible Then
                CType(Views.__n08bbf346c2d5b024b7a47b7a(), UIElement).IsEnabled = False
                Views.__n72708243d200f1eaa04132e4().DisableReason = StringTable.bph(-423691036)
                Views.__n452db9af0557076e88bcedf6().DisableReason = StringTable.bph(-423691045)
            End If
        End Sub

        Friend Sub NotifyBegun()
            Dim args(0) As Object
            args(0) = Me
            Messenger.hdv().atb(Messenger.hdw(), "?t3YUV.F7g", args)
        End Sub

        Friend Sub NotifyProgress()
            Dim args(0) As Object
            args(0) = Me
            Messenger.hdv().atb(Messenger.hdw(), "?t!MSdq*,D", args)
        End Sub

        Friend Sub NotifyCompleted()
            Dim args(0) As Object
            args(0) = Me
            Messenger.hdv().atb(Messenger.hdw(), "?smGRoOVWO", args)
        End Sub

        Friend Sub NotifyCancelled()
            Dim args(0) As Object
            args(0) = Me
            Messenger.hdv().atb(Messenger.hdw(), "?smGRF_,16", args)
        End Sub

        Friend Sub NotifyReset()
            Dim args(0) As Object
            args(0) = Me
            Messenger.hdv().atb(Messenger.hdw(), "?t3YU.:m+?", args)
        End Sub

        Friend Function GetRootGrid() As System.Windows.Controls.Grid
            Return _rootGrid
        End Function

        ''' <summary>
        ''' Synchronized locks on this instance, so the setters never run at the same time as each
        ''' other; the getters read without a lock.
        ''' </summary>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetRootGrid(ByVal value As System.Windows.Controls.Grid)
            _rootGrid = value
        End Sub

        Friend Function GetProgressModel() As ProgressTracker
            Return _progressModel
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetProgressModel(ByVal value As ProgressTracker)
            _progressModel = value
        End Sub

        Friend Function GetDetailGrid() As System.Windows.Controls.Grid
            Return _detailGrid
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetDetailGrid(ByVal value As System.Windows.Controls.Grid)
            _detailGrid = value
        End Sub

        Friend Function GetSpectrum() As SpectrumPanel
            Return _spectrum
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetSpectrum(ByVal value As SpectrumPanel)
            _spectrum = value
        End Sub

        Friend Function GetHeaderGrid() As System.Windows.Controls.Grid
            Return _headerGrid
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetHeaderGrid(ByVal value As System.Windows.Controls.Grid)
            _headerGrid = value
        End Sub

        Friend Function GetRowGrid() As System.Windows.Controls.Grid
            Return _rowGrid
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetRowGrid(ByVal value As System.Windows.Controls.Grid)
            _rowGrid = value
        End Sub

        Friend Function GetSideGrid() As System.Windows.Controls.Grid
            Return _sideGrid
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetSideGrid(ByVal value As System.Windows.Controls.Grid)
            _sideGrid = value
        End Sub

        Friend Function GetPlanData() As PlanData
            Return _planData
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetPlanData(ByVal value As PlanData)
            _planData = value
        End Sub

        Friend Function GetPlanList() As System.Windows.Controls.ListView
            Return _planList
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)>
        Friend Sub SetPlanList(ByVal value As System.Windows.Controls.ListView)
            _planList = value
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
            If _contentLoaded Then
                Return
            End If
            _contentLoaded = True
            Dim resourceLocater As New System.Uri(StringTable.bph(-423690988), System.UriKind.Relative)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
        End Sub

        ''' <summary>
        ''' Creates a delegate of the given type bound to this window's method named by handler.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Friend Function CreateHandler(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
            Return System.Delegate.CreateDelegate(delegateType, Me, handler)
        End Function

        ''' <summary>
        ''' Stores each connected element by its id from 1 to 9; any other id only marks the content
        ''' as loaded.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
        Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
            If connectionId = 1 Then
                SetRootGrid(CType(target, System.Windows.Controls.Grid))
                Return
            End If
            If connectionId = 2 Then
                SetProgressModel(CType(target, ProgressTracker))
                Return
            End If
            If connectionId = 3 Then
                SetDetailGrid(CType(target, System.Windows.Controls.Grid))
                Return
            End If
            If connectionId = 4 Then
                SetSpectrum(CType(target, SpectrumPanel))
                Return
            End If
            If connectionId = 5 Then
                SetHeaderGrid(CType(target, System.Windows.Controls.Grid))
                Return
            End If
            If connectionId = 6 Then
                SetRowGrid(CType(target, System.Windows.Controls.Grid))
                Return
            End If
            If connectionId = 7 Then
                SetSideGrid(CType(target, System.Windows.Controls.Grid))
                Return
            End If
            If connectionId = 8 Then
                SetPlanData(CType(target, PlanData))
                Return
            End If
            If connectionId = 9 Then
                SetPlanList(CType(target, System.Windows.Controls.ListView))
                Return
            End If
            _contentLoaded = True
        End Sub

    End Class
End Namespace
