' Reads matching 4 MiB blocks from several disk sources, scores every 512-byte sector, and uses
' those scores to estimate a stripe size, a phase and a column order for the set. StartRead starts
' ReadWorker on its own thread. ReadWorker overlaps each round's per-source reads with processing
' of the previous round's buffers into BlockSeries objects, then invokes StartScan on the UI
' thread. ComputeSpectra bins score jumps between neighbouring sectors by position, and
' SelectBestPeriod and ComputeDominantPeriod turn the averaged spectrum into stride and phase box
' values. ComputeMatrix and SolveMatrix link stripe cells on the ArrowBoard into a chain, and
' ApplyPermutation turns the board into a new SourceOrder, where -1 stands for the XOR padding
' channel.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace App.Layout
Partial Public NotInheritable Class ScanWindow
    Inherits PageBase2

    Private _controls As New ScanControls(Me)
    ''' <summary>
    ''' One chart per board column, recreated by BuildRows; index i shows _diskSpectra(i).
    ''' </summary>
    Private _rowCharts As SampleChart() = New SampleChart(-1) {}
    ''' <summary>
    ''' Number of position bins per spectrum. AccumulateBlock uses _binCount - 1 as a bit mask, so
    ''' the value must stay a power of two (4096 gives mask 4095).
    ''' </summary>
    Friend _binCount As Long = 4096L
    ''' <summary>
    ''' Stride in sectors, parsed from the stride box tag; AccumulatePairs cuts each block into
    ''' stripes of this many sectors.
    ''' </summary>
    Private _stride As Long
    ''' <summary>
    ''' Phase in sectors, parsed from the phase box; stripe numbers are counted from this sector.
    ''' </summary>
    Private _phase As Long
    ''' <summary>
    ''' Mean of all column spectra, shifted so its smallest bin is zero; SelectBestPeriod and
    ''' ComputeDominantPeriod read it.
    ''' </summary>
    Private _average As Single() = New Single(-1) {}
    ''' <summary>
    ''' One spectrum per board column, each _binCount long, in display order.
    ''' </summary>
    Private _diskSpectra As Single()() = New Single(-1)() {}
    ''' <summary>
    ''' Per-worker bins for AccumulateBlock, so parallel workers never add into the same arrays;
    ''' recreated for every column.
    ''' </summary>
    Private _accumulators As Accumulator() = New Accumulator(-1) {}
    ''' <summary>
    ''' Column whose spectrum AccumulateBlock is building. It is set before each parallel run
    ''' because the work delegate only receives block and worker indices.
    ''' </summary>
    Private _currentDisk As Integer
    ''' <summary>
    ''' Candidate periods in bins, largest first, so SelectBestPeriod takes the largest period that
    ''' matches.
    ''' </summary>
    Private _periods As Integer() = New Integer() {2048, 1024, 512, 256, 128, 64, 32, 16, 8, 4, 2, 1}
    ''' <summary>
    ''' Candidate objects held as Object so they can be handed to ParallelRunner.StartForEach.
    ''' </summary>
    Private _candidates As New List(Of Object)()
    ''' <summary>
    ''' Stripe sizes in sectors tried by BuildCandidates; together they sum to 4095.
    ''' </summary>
    Private Shared SectorSizes As Long() = New Long() {1L, 2L, 4L, 8L, 16L, 32L, 64L, 128L, 256L, 512L, 1024L, 2048L}
    ''' <summary>
    ''' For each cell (row * columns + column), the top successor cell from ComputeMatrix;
    ''' SolveMatrix reads it.
    ''' </summary>
    Private _targets As New List(Of Integer)()
    ''' <summary>
    ''' Mean sector score per [column, stripe row], filled by ComputeMatrix.
    ''' </summary>
    Private _averages As Double(,) = New Double(-1, -1) {}
    ''' <summary>
    ''' Sized once from WorkerCount; ComputeMatrix replaces each slot with a fresh accumulator
    ''' before every run.
    ''' </summary>
    Private _pairAccumulators As PairAccumulator() = New PairAccumulator(AppState.WorkerCount - 1) {}
    ''' <summary>
    ''' Blocks kept by ReadWorker in read order; cleared at the start of each read and used by every
    ''' analysis pass.
    ''' </summary>
    Friend _readBlocks As New List(Of BlockSeries)()
    ''' <summary>
    ''' Buffer set that new reads are queued into; ReadWorker swaps it with _previousBuffers each
    ''' round.
    ''' </summary>
    Private _readBuffers As Byte()()
    ''' <summary>
    ''' Buffer set holding the data read in the previous round, which the sector and parity passes
    ''' read.
    ''' </summary>
    Private _previousBuffers As Byte()()
    ''' <summary>
    ''' Smallest source length minus 8 MiB; it bounds the block positions ReadWorker may choose.
    ''' </summary>
    Private _minLength As Long
    ''' <summary>
    ''' Target number of blocks to keep, not a thread count; set by StartRead and shown as the
    ''' progress total.
    ''' </summary>
    Friend _threadCount As Integer
    ''' <summary>
    ''' Blocks kept so far in the current read; blocks that are zero on every source do not count.
    ''' </summary>
    Friend _completedRounds As Integer
    ''' <summary>
    ''' Set by RequestStop; ReadWorker checks it between rounds and inside the random position
    ''' search.
    ''' </summary>
    Friend _stopRequested As Boolean
    ''' <summary>
    ''' Read size in GiB, taken from the size box tag.
    ''' </summary>
    Private _sizeGigabytes As Long
    Private _readMode As ReadMode
    ''' <summary>
    ''' Fires once a second during a read to refresh the progress display.
    ''' </summary>
    Private _progressTimer As New DispatcherTimer()
    ''' <summary>
    ''' Reading thread; it is Nothing when no read is running, which is what IsIdle reports.
    ''' </summary>
    Private _worker As Thread = Nothing
    ''' <summary>
    ''' Byte offset of the reads now in flight; -1 means none.
    ''' </summary>
    Private _readOffset As Long
    ''' <summary>
    ''' Byte offset of the data in _previousBuffers; -1 means none. It is swapped together with
    ''' _readOffset.
    ''' </summary>
    Private _pendingOffset As Long
    ''' <summary>
    ''' One event per source, set when that source's queued read finishes.
    ''' </summary>
    Private _readDone As AutoResetEvent()
    ''' <summary>
    ''' 512-byte scratch sector per worker for MeasureParity.
    ''' </summary>
    Private _xorBuffers As Byte()() = New Byte(-1)() {}
    ''' <summary>
    ''' Source buffer that MeasureSector scores. ReadWorker sets this and the next three fields
    ''' before each parallel run.
    ''' </summary>
    Private _currentBuffer As Byte()
    ''' <summary>
    ''' Sample array of the current block that MeasureSector writes into.
    ''' </summary>
    Private _currentValues As Single()
    ''' <summary>
    ''' Source index that MeasureSector uses for its counters.
    ''' </summary>
    Private _currentIndex As Integer
    ''' <summary>
    ''' Block whose padding channel MeasureParity fills.
    ''' </summary>
    Private _currentBlock As BlockSeries
    ''' <summary>
    ''' Per-source count of sectors scored.
    ''' </summary>
    Private _readCounts As Long()
    ''' <summary>
    ''' Per-source count of sectors that were entirely zero.
    ''' </summary>
    Friend _successCounts As Long()
    ''' <summary>
    ''' Count of sectors whose XOR across all sources was zero.
    ''' </summary>
    Friend _zeroBlockCount As Long

    ''' <summary>
    ''' Takes the sources in the given order, makes the board square with one row and one column per
    ''' source, and allocates both buffer sets before building the rows.
    ''' </summary>
    Public Sub New(disks As List(Of Object))
        InitializeComponent()

        ' Text for the tab label, taken from the string table.
        _controls.GetTab().Tag = Strings.Text(1821408569)

        ' Add disk indices
        For index As Integer = 0 To disks.Count - 1
            ' SourceOrder starts as the identity map: column i shows source i.
            SourceOrder.Add(index)
        Next

        ' Add all disks
        _minLength = Long.MaxValue
        For index As Integer = 0 To disks.Count - 1
            Sources.Add(CType(disks(index), DiskSource))

            ' Each source gives up 8 MiB of headroom. With limit = _minLength \ 4 MiB, a 4 MiB +
            ' 512 byte read at limit * 4 MiB still ends at least 4 MiB before the end of every
            ' source.
            _minLength = Math.Min(_minLength, Sources(index).GetLength() - 8388608L)
        Next

        ' Init arrays
        _successCounts = New Long(disks.Count - 1) {}
        ' Per-source read counter, updated by MeasureSector.
        _readCounts = New Long(disks.Count - 1) {}
        ' One 4 MiB + 512 byte buffer per source is allocated below for each of the two buffer
        ' sets.
        _readBuffers = New Byte(disks.Count - 1)() {}
        _previousBuffers = New Byte(disks.Count - 1)() {}

        For index As Integer = 0 To disks.Count - 1
            ' Init buffers
            Dim buffer As Byte() = New Byte(4194815) {}
            Dim previous As Byte() = New Byte(4194815) {}

            _readBuffers(index) = buffer
            _previousBuffers(index) = previous
        Next

        ' Init timer
        _progressTimer.Interval = New TimeSpan(0, 0, 1)
        ' The timer is started by StartRead.
        AddHandler _progressTimer.Tick, AddressOf OnProgressTick

        ' Rows and columns start equal. SetRowState changes them together, and ComputeMatrix
        ' relies on them staying equal.
        LayoutModel.SetRowCount(disks.Count)
        LayoutModel.SetColumnCount(disks.Count)

        ' Builds the chart and label rows for the starting column count.
        BuildRows()
        ' Puts the control host into its starting state.
        _controls.RefreshState(Nothing, Nothing)
    End Sub

    Public Overrides Function GetControls() As IControlHost
        ' Control host created with this page.
        Return _controls
    End Function

    Public Overrides Sub RequestStop()
        ' Only raises the flag; ReadWorker notices it at its next check.
        _stopRequested = True
    End Sub

    Public Overrides Function IsIdle() As Boolean
        ' The page is idle once ReadWorker has cleared _worker in its Finally block.
        Return _worker Is Nothing
    End Function

    Public Overrides Function GetLayout() As ArrowBoard
        ' The board shared with the matrix view.
        Return LayoutModel
    End Function

    Protected Overrides Function GetStrideLength() As Long
        ' The tag holds the stride in sectors, and multiplying by 512 gives bytes: tag 128 gives
        ' 65536.
        Return Long.Parse(CType(_controls.GetStrideBox().SelectedItem, ComboBoxItem).Tag.ToString()) * 512L
    End Function

    Protected Overrides Function GetStartOffset() As Long
        ' The phase box holds sectors, so phase 3 gives byte offset 1536.
        Return Long.Parse(_controls.GetPhaseBox().Text.Trim()) * 512L
    End Function

    ''' <summary>
    ''' Recreates one grid row per board column, with the column's chart in grid column 1 and a
    ''' read-only name box in grid column 0.
    ''' </summary>
    Private Sub BuildRows()
        Dim row As Integer
        Dim chart As SampleChart
        Dim board As ArrowBoard = LayoutModel

        ' The chart array is recreated, so earlier chart references are dropped along with the old
        ' grid children.
        _rowCharts = New SampleChart(CInt(board.GetColumnCount() - 1)) {}
        RowGrid.RowDefinitions.Clear()
        RowGrid.Children.Clear()

        Dim title As String
        Dim box As TextBox
        For row = 0 To CInt(board.GetColumnCount() - 1)
            RowGrid.RowDefinitions.Add(New RowDefinition())

            chart = New SampleChart() With {
                .VerticalAlignment = VerticalAlignment.Stretch,
                .HorizontalAlignment = HorizontalAlignment.Stretch,
                .Padding = New Thickness(2)
            }
            RowGrid.Children.Add(chart)
            Grid.SetColumn(chart, 1)
            Grid.SetRow(chart, row)
            _rowCharts(row) = chart

            title = String.Empty
            ' A negative SourceOrder entry has no source behind it, so a fixed label from the
            ' string table is shown.
            If SourceOrder(row) >= 0 Then
                title = GetSource(row).DisplayName
            Else
                title = Strings.Text(1821408533)
            End If

            box = New TextBox() With {
                .Text = title,
                .VerticalAlignment = VerticalAlignment.Center,
                .Padding = New Thickness(3, 3, 10, 3),
                .IsReadOnly = True,
                .BorderThickness = New Thickness(0)
            }
            RowGrid.Children.Add(box)
            Grid.SetColumn(box, 0)
            Grid.SetRow(box, row)
        Next

        board = Nothing
    End Sub

    ''' <summary>
    ''' Stores row as the board's cursor row and turns the padding column on (state 1) or off (state
    ''' 0). The cursor column remembers the current setting, so repeating the same state neither
    ''' adds a second column nor removes a missing one.
    ''' </summary>
    Friend Sub SetRowState(row As Integer, state As Integer)
        Dim board As ArrowBoard = LayoutModel

        board.SetCursorRow(row)

        ' Turning padding on when it is off appends -1 to SourceOrder and grows the board by one
        ' row and one column: with 3 sources the board becomes 4 by 4.
        If board.GetCursorColumn() = 0L AndAlso state = 1 Then
            SourceOrder.Add(-1)

            board.SetRowCount(board.GetRowCount() + 1L)
            board.SetColumnCount(board.GetColumnCount() + 1L)
        ElseIf board.GetCursorColumn() = 1L AndAlso state = 0 Then
            ' Remove drops the first -1 entry, which is the single padding column added above.
            SourceOrder.Remove(-1)

            board.SetRowCount(board.GetRowCount() - 1L)
            board.SetColumnCount(board.GetColumnCount() - 1L)
        End If

        ' Records the new padding setting for the next call.
        board.SetCursorColumn(state)

        ' Rows and spectra are rebuilt because the column count changed; ComputeSpectra(False)
        ' leaves the stride box selection as it is.
        BuildRows()
        ComputeSpectra(False)
        board = Nothing
    End Sub

    ''' <summary>
    ''' When running, every analysis control is disabled and only Stop is enabled; when not running,
    ''' the reverse.
    ''' </summary>
    Private Sub SetRunning(running As Boolean)
        If running Then
            ' The views are notified only when a read starts.
            NotifyViewChanged()
        End If

        _controls.GetStartButton().IsEnabled = Not running
        _controls.GetStopButton().IsEnabled = running

        _controls.GetModeBox().IsEnabled = Not running
        _controls.GetSizeBox().IsEnabled = Not running
        _controls.GetRefreshButton().IsEnabled = Not running
        _controls.GetPeriodButton().IsEnabled = Not running
        _controls.GetCandidatesButton().IsEnabled = Not running
        _controls.GetMatrixButton().IsEnabled = Not running
        _controls.GetOrderButton().IsEnabled = Not running
        _controls.GetResetButton().IsEnabled = Not running
        _controls.GetApplyButton().IsEnabled = Not running
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once ReadWorker finishes. It re-enables the controls, reads stride and
    ''' phase, and recomputes the spectra with automatic period selection.
    ''' </summary>
    Friend Sub StartScan()
        SetRunning(False)

        ' Get sector length
        _stride = Long.Parse(CType(_controls.GetStrideBox().SelectedItem, ComboBoxItem).Tag.ToString())

        ' Get start offset
        _phase = CLng(_controls.GetPhaseBox().Text)

        ' Passing True lets SelectBestPeriod replace the stride selection.
        ComputeSpectra(True)
        NotifySelectionChanged()
    End Sub

    Friend Sub RefreshView()
        ComputeSpectra(False)
    End Sub

    ''' <summary>
    ''' Adds, for one block, the absolute score change between each pair of neighbouring sectors of
    ''' column _currentDisk into this worker's bins, keyed by the sector's position modulo
    ''' _binCount.
    ''' </summary>
    Private Sub AccumulateBlock(blockIndex As Integer, worker As Integer)
        ' Remap returns the columns in display order, so column _currentDisk may be a source or
        ' the padding channel.
        Dim block As BlockData = _readBlocks(blockIndex).Remap(SourceOrder)

        Dim index As Integer
        Dim values As Single() = block.Values(_currentDisk)
        Dim previous As Single = values(0)
        ' StartSector holds a byte offset, so dividing by 512 gives the sector of values(0); the
        ' loop starts at values(1), hence the + 1.
        Dim position As Long = block.StartSector \ 512L + 1L
        Dim current As Single
        Dim slot As Integer

        ' A bit mask stands in for a modulo, which only works because _binCount is a power of two.
        Dim mask As Long = _binCount - 1L
        ' Each worker writes only to its own accumulator, so no locking is needed.
        Dim sums As Single() = _accumulators(worker).Sums
        Dim counts As Long() = _accumulators(worker).Counts

        For index = 1 To values.Length - 1
            current = values(index)

            ' A pair with a zero score on either side adds nothing to any bin.
            If current <> 0F AndAlso previous <> 0F Then
                Dim difference As Single = Math.Abs(current - previous)

                ' For non-negative positions, And mask equals modulo _binCount: with 4096 bins,
                ' sector 10000 falls in bin 1808.
                slot = CInt(position And mask)

                sums(slot) += difference
                counts(slot) += 1L
            End If

            previous = current
            position += 1L
        Next
    End Sub

    ''' <summary>
    ''' Builds one position spectrum per board column from all read blocks, averages them into
    ''' _average, logs the tables and counters, and passes the results to the charts. When
    ''' selectPeriod is True it also lets SelectBestPeriod choose the stride first.
    ''' </summary>
    Friend Sub ComputeSpectra(selectPeriod As Boolean)
        Dim board As ArrowBoard = LayoutModel

        _average = New Single(CInt(_binCount - 1L)) {}
        _diskSpectra = New Single(CInt(board.GetColumnCount() - 1L))() {}
        ' The accumulator array is recreated here, and each slot is recreated again for every
        ' column below, so no column sees another column's sums.
        _accumulators = New Accumulator(AppState.WorkerCount - 1) {}

        Dim spectrum As Single()
        Dim minimum As Single
        Dim line As String
        Dim count As Long

        ' The loop runs over display columns, including the padding column when it is present.
        Dim lastDisk As Integer = CInt(board.GetColumnCount() - 1L)
        _currentDisk = 0
        While _currentDisk <= lastDisk
            spectrum = New Single(CInt(_binCount - 1L)) {}
            For worker As Integer = 0 To AppState.WorkerCount - 1
                _accumulators(worker) = New Accumulator(_binCount)
            Next

            ' Calculate discrepancies for each block & disk
            ParallelRunner.RunFor(Strings.Text(1821408614), 0, _readBlocks.Count, New ParallelRunner.ChannelWork(AddressOf AccumulateBlock), ParallelRunner.ParallelOptions.None)

            ' Average over all workers
            For bin As Integer = 0 To CInt(_binCount - 1L)
                ' Each worker's sum is first turned into that worker's own mean. The means are
                ' then added and divided by the full worker count, which includes workers that saw
                ' no pair in this bin.
                For worker As Integer = 0 To AppState.WorkerCount - 1
                    count = _accumulators(worker).Counts(bin)
                    If count > 0L Then
                        spectrum(bin) += _accumulators(worker).Sums(bin) / count
                    End If
                Next

                spectrum(bin) /= AppState.WorkerCount
            Next

            ' Invert
            minimum = spectrum(0)
            ' Finds the smallest bin of this column's spectrum.
            For bin As Integer = 1 To CInt(_binCount - 1L)
                minimum = Math.Min(spectrum(bin), minimum)
            Next

            ' Subtracting the minimum makes the lowest bin zero: [3, 5, 4] becomes [0, 2, 1].
            For bin As Integer = 0 To CInt(_binCount - 1L)
                spectrum(bin) -= minimum
            Next

            ' Stored under the display column index that the charts use.
            _diskSpectra(_currentDisk) = spectrum

            _currentDisk += 1
        End While

        ' Show histograms
        For bin As Integer = 0 To _diskSpectra(0).Length - 1
            ' One log line per bin, listing every column's value.
            line = bin.ToString(Strings.Text(1821501524))
            For disk As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                line &= String.Format(Strings.Text(1821408621), _diskSpectra(disk)(bin))
            Next

            Logger.Log(Strings.Text(1821408639), line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        For disk As Integer = 0 To CInt(board.GetColumnCount() - 1L)
            Dim values As Single() = _diskSpectra(disk)

            For bin As Integer = 0 To CInt(_binCount - 1L)
                ' Each column adds its spectrum divided by the column count, so _average is the
                ' plain mean.
                _average(bin) += values(bin) / board.GetColumnCount()
            Next
        Next

        ' Invert again
        minimum = _average(0)
        ' The mean is shifted again so its smallest bin is zero.
        For bin As Integer = 1 To CInt(_binCount - 1L)
            minimum = Math.Min(_average(bin), minimum)
        Next

        For bin As Integer = 0 To CInt(_binCount - 1L)
            _average(bin) -= minimum
        Next

        ' Show results
        For bin As Integer = 0 To CInt(_binCount - 1L)
            ' A second table that also includes the average.
            line = String.Format(Strings.Text(1821408586), bin)

            For disk As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                line &= String.Format(Strings.Text(1821408621), _diskSpectra(disk)(bin))
            Next

            line &= String.Format(Strings.Text(1821408601), _average(bin))

            Logger.Log(Strings.Text(1821472323), line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        For disk As Integer = 0 To Sources.Count - 1
            ' Logs each source's count of zero-filled sectors.
            Logger.Log(Strings.Text(1821393590), disk, _successCounts(disk), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        ' Logs how many sectors had a zero XOR across all sources.
        Logger.Log(Strings.Text(1821393551), _zeroBlockCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        For disk As Integer = 0 To Sources.Count - 1
            ' Logs how many sectors were scored per source.
            Logger.Log(Strings.Text(1821393638), disk, _readCounts(disk), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        ' SelectBestPeriod may change the stride box, and PushToViews below reads that box again,
        ' so the selection has to happen first.
        If selectPeriod Then
            SelectBestPeriod()
        End If

        AverageView.SetSamples(_average)

        For disk As Integer = 0 To CInt(board.GetColumnCount() - 1L)
            ' Each row chart gets the spectrum of its own display column.
            _rowCharts(disk).SetSamples(_diskSpectra(disk))
        Next

        PushToViews()
        board = Nothing
    End Sub

    ''' <summary>
    ''' Reads the stride, lets ComputeDominantPeriod write the phase box, and only then reads the
    ''' phase, so all charts get the phase that belongs to the current stride.
    ''' </summary>
    Friend Sub PushToViews()
        ' The stride is read again here because SelectBestPeriod may have changed it.
        _stride = Long.Parse(CType(_controls.GetStrideBox().SelectedItem, ComboBoxItem).Tag.ToString())

        ComputeDominantPeriod()

        ' Picks up the value ComputeDominantPeriod just wrote.
        _phase = CLng(_controls.GetPhaseBox().Text)

        AverageView.SetStride(_stride)
        AverageView.SetPhase(_phase)

        For disk As Integer = 0 To CInt(LayoutModel.GetColumnCount() - 1L)
            _rowCharts(disk).SetStride(_stride)
            _rowCharts(disk).SetPhase(_phase)
        Next

        UpdateDisplay()
    End Sub

    ''' <summary>
    ''' Redraws only one view: the average toggle wins over the disks toggle, and the matrix toggle
    ''' is checked only when neither of the others is set.
    ''' </summary>
    Private Sub UpdateDisplay()
        If _controls.GetAverageToggle().IsChecked.GetValueOrDefault() Then
            AverageView.Redraw()
            Return
        End If

        Dim line As String
        If _controls.GetDisksToggle().IsChecked.GetValueOrDefault() Then
            For disk As Integer = 0 To CInt(LayoutModel.GetColumnCount() - 1L)
                _rowCharts(disk).Redraw()
            Next

            ' Logs the samples held by the charts, one line per bin.
            For bin As Integer = 0 To _rowCharts(0).GetSamples().Length - 1
                line = String.Format(Strings.Text(1821393663), bin)

                For disk As Integer = 0 To CInt(LayoutModel.GetColumnCount() - 1L)
                    line &= String.Format(Strings.Text(1821408621), _rowCharts(disk).GetSamples()(bin))
                Next

                Logger.Log(Strings.Text(1821472323), line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            Return
        End If

        If _controls.GetMatrixToggle().IsChecked.GetValueOrDefault() Then
            ' The matrix view is refreshed through the current command.
            NotifyMatrixChanged()
        End If
    End Sub

    ''' <summary>
    ''' Looks for the largest period whose bins, from some start offset, each stand out against the
    ''' bins that follow them, and selects the stride item with that value. Periods with no matching
    ''' stride item are passed over.
    ''' </summary>
    Friend Sub SelectBestPeriod()
        Dim period As Integer
        Dim start As Integer
        Dim position As Integer
        Dim index As Integer
        Dim rounds As Integer
        Dim offset As Integer
        Dim length As Integer = _average.Length
        Dim missed As Integer
        Dim hit As Boolean

        For p As Integer = 0 To _periods.Length - 1
            period = _periods(p)

            ' Periods longer than the spectrum are skipped.
            If period <= length Then
                For start = 0 To period - 1
                    ' Count number of samples that are not above threshold
                    rounds = 0
                    missed = 0
                    ' Each start offset visits start, start + period, start + 2 * period and so on
                    ' to the end of the spectrum.
                    position = start

                    While position < length
                        rounds += 1

                        ' Check position+1...position+period are below the threshold
                        hit = False
                        ' A position counts as missed when none of the next period - 1 bins exceed
                        ' 80% of its value; a value of 10 gives a threshold of 8.
                        Dim threshold As Single = CSng(_average(position) * 0.8)
                        For offset = 1 To period - 1
                            ' Mod length wraps the window past the end of the spectrum back to its
                            ' beginning.
                            If _average((position + offset) Mod length) > threshold Then
                                hit = True
                                Exit For
                            End If
                        Next

                        If Not hit Then
                            missed += 1
                        End If

                        ' Next minimum
                        position += period
                    End While

                    ' Every visited position dominated its window. For period 1 the window is
                    ' empty, so it matches whenever the search reaches it.
                    If missed = rounds Then
                        Logger.LogNotice(Strings.Text(1821393600), period, start, rounds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        ' Try to find one to fill in
                        For index = 0 To _controls.GetStrideBox().Items.Count - 1
                            If Long.Parse(CType(_controls.GetStrideBox().Items(index), ComboBoxItem).Tag.ToString()) = period Then
                                _controls.GetStrideBox().SelectedIndex = index
                                Return
                            End If
                        Next
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Folds _average modulo the stride and writes the fold index with the largest total into the
    ''' phase box.
    ''' </summary>
    Friend Sub ComputeDominantPeriod()
        _stride = Long.Parse(CType(_controls.GetStrideBox().SelectedItem, ComboBoxItem).Tag.ToString())

        ' One sum per sector offset within a stride.
        Dim sums As Single() = New Single(CInt(_stride - 1L)) {}
        For bin As Integer = 0 To CInt(_binCount - 1L)
            ' Bin b adds to sums(b Mod stride): with stride 4, bins 1, 5 and 9 all add to sums(1).
            sums(CInt(bin Mod _stride)) += _average(bin)
        Next

        ' Because the maximum starts at zero, best stays 0 when no folded sum is positive.
        Dim maximum As Single = 0F
        Dim best As Integer
        For index As Integer = 0 To CInt(_stride - 1L)
            If sums(index) > maximum Then
                best = index
                maximum = sums(index)
            End If
        Next

        _controls.GetPhaseBox().Text = CStr(best)
    End Sub

    Private Sub OnEntrySelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The board highlights the column that matches the list selection.
        LayoutModel.SetHighlightedColumn(EntryList.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Fills _candidates with every stripe size, offset within that size, flip value and bit value
    ''' to be tested by TestCandidate.
    ''' </summary>
    Private Sub BuildCandidates()
        _candidates.Clear()

        Dim offset As Long
        Dim flip As Integer
        Dim bit As Integer

        ' Build list of possible sector & offset combinations
        For Each size As Long In SectorSizes
            ' 12 sizes give 1 + 2 + ... + 2048 = 4095 offsets; with one Flip value and two Bit
            ' values that is 8190 candidates.
            For offset = 0L To size - 1L
                For flip = 0 To 0
                    For bit = 0 To 1
                        _candidates.Add(New Candidate() With {
                            .Size = size,
                            .Index = offset,
                            .Flip = flip,
                            .Bit = bit
                        })
                    Next
                Next
            Next
        Next

        Logger.Log(Strings.Text(1821393469), _candidates.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' For one candidate stripe size, links each stripe cell to the cell whose first sector best
    ''' continues the cell's last sector. It then walks those links from the last stripe row and
    ''' logs either a rejection reason or the visiting order of every cell.
    ''' </summary>
    Private Sub TestCandidate(state As Object, candidate As Candidate, worker As Integer)
        Dim bestIndex As Long

        ' Only candidates with Bit 0 and Flip at most 1 are tested; the rest return without
        ' logging anything.
        If candidate.Bit <= 0L AndAlso candidate.Flip <= 1L Then
            ' The stripe grid is square, with one row and one column per source, widened by Bit.
            Dim stripeWidth As Long = candidate.Bit + Sources.Count

            ' Total number of cells
            Dim cells As Long = stripeWidth * stripeWidth

            Dim position As Long
            Dim offset As Long
            Dim order As Long()
            Dim text As String
            ' links(cell) collects the cells judged to follow each cell; cells are numbered stripe
            ' * stripeWidth + column.
            Dim links As ItemChain(Of Long)() = New ItemChain(Of Long)(CInt(cells - 1L)) {}

            For index As Integer = 0 To CInt(cells - 1L)
                links(index) = New ItemChain(Of Long)()
            Next

            Dim scores As Double(,) = New Double(CInt(stripeWidth - 1L), CInt(stripeWidth - 1L)) {}
            Dim picked As Boolean(,) = New Boolean(CInt(stripeWidth - 1L), CInt(stripeWidth - 1L)) {}
            ' chosen marks cells that take no part in the linking; it stays all False unless Flip
            ' is positive.
            Dim chosen As Boolean() = New Boolean(CInt(cells - 1L)) {}

            ' Sums every column's scores per stripe and marks the highest-scoring column of each
            ' stripe as chosen, which keeps that cell out of the link search below.
            If candidate.Flip > 0L Then
                For blockIndex As Integer = 0 To _readBlocks.Count - 1
                    Dim block As BlockSeries = _readBlocks(blockIndex)

                    position = block.StartSector \ 512L
                    ' A negative start sector is raised by whole sizes until it is non-negative,
                    ' keeping the stripe arithmetic on non-negative numbers.
                    While position < 0L
                        position += candidate.Size
                    End While

                    For sample As Long = 0L To 8191L
                        ' \ binds tighter than Mod, so this is (position \ Size) Mod stripeWidth:
                        ' with Size 4 and 3 columns, sector 13 is in chunk 3, which is stripe 0.
                        Dim stripe As Long = position \ candidate.Size Mod stripeWidth

                        For disk As Integer = 0 To CInt(stripeWidth - 1L)
                            Dim value As Single = block.Values(disk)(CInt(sample))
                            scores(CInt(stripe), disk) += value
                        Next

                        position += 1L
                    Next
                Next

                For row As Integer = 0 To CInt(stripeWidth - 1L)
                    ' Check sector selected in stripe
                    Dim best As Double = scores(row, 0)
                    Dim bestColumn As Integer = 0
                    For column As Integer = 1 To CInt(stripeWidth - 1L)
                        If scores(row, column) > best Then
                            best = scores(row, column)
                            bestColumn = column
                        End If
                    Next

                    ' Exactly one cell per stripe row is marked.
                    picked(row, bestColumn) = True
                Next

                ' Collapse
                Dim flat As Integer = 0
                For row As Integer = 0 To CInt(stripeWidth - 1L)
                    For column As Integer = 0 To CInt(stripeWidth - 1L)
                        ' The grid is flattened row by row, matching the stripe * stripeWidth +
                        ' column cell numbering.
                        chosen(flat) = picked(row, column)
                        flat += 1
                    Next
                Next
            End If

            For blockIndex As Integer = 0 To _readBlocks.Count - 1
                Dim block As BlockSeries = _readBlocks(blockIndex)

                ' Sector and offset on disk
                offset = block.StartSector \ 512L
                ' Same non-negative adjustment as in the Flip branch.
                While offset < 0L
                    offset += candidate.Size
                End While

                For sample As Long = 0L To 8191L
                    ' The Finally block advances offset even when Continue For skips a sample, so
                    ' offset stays in step with sample.
                    Try
                        Dim stripe As Long = offset \ candidate.Size Mod stripeWidth

                        ' Last sector of the stripe?
                        If Not (offset Mod candidate.Size + 1L = candidate.Size) Then
                            Continue For
                        End If

                        ' previous is the first sector of the same chunk within this block and
                        ' following is the first sector of the next chunk: with Size 4 and sample
                        ' 7, they are 4 and 8.
                        Dim previous As Long = sample - candidate.Size + 1L
                        Dim following As Long = sample + 1L

                        ' Chunks that begin before this block cannot be compared, so they are
                        ' skipped.
                        If previous < 0L Then
                            Continue For
                        End If

                        ' following can reach 8192, the extra sector each block holds.
                        Trace.Assert(following <= 8192L)

                        ' All sectors inside the current stripe
                        For source As Integer = 0 To CInt(stripeWidth - 1L)
                            Dim cell As Long = stripe * stripeWidth + source

                            ' An unchosen cell's last value is compared with the first values of
                            ' the other columns in the same stripe and of every column in the next
                            ' stripe; the closest of these is added to this cell's chain.
                            If Not chosen(CInt(cell)) Then
                                Dim value As Single = block.Values(source)(CInt(sample))
                                Dim difference As Double = Double.MaxValue

                                ' Horizontal
                                For other As Integer = 0 To CInt(stripeWidth - 1L)
                                    If other <> source Then
                                        Dim leftCell As Long = stripe * stripeWidth + other
                                        If Not chosen(CInt(leftCell)) Then
                                            Dim gap As Single = Math.Abs(block.Values(other)(CInt(previous)) - value)
                                            If gap < difference Then
                                                difference = gap
                                                bestIndex = leftCell
                                            End If
                                        End If
                                    End If
                                Next

                                ' Next stripe
                                For nextDisk As Integer = 0 To CInt(stripeWidth - 1L)
                                    ' The stripe after the last one wraps to stripe 0.
                                    Dim rightCell As Long = ((stripe + 1L) Mod stripeWidth) * stripeWidth + nextDisk

                                    If Not chosen(CInt(rightCell)) Then
                                        Dim gap As Single = Math.Abs(block.Values(nextDisk)(CInt(following)) - value)
                                        If gap < difference Then
                                            difference = gap
                                            bestIndex = rightCell
                                        End If
                                    End If
                                Next

                                links(CInt(cell)).Add(bestIndex)
                            End If
                        Next
                    Finally
                        offset += 1L
                    End Try
                Next
            Next

            ' First cell of the last stripe row.
            Dim firstCell As Long = cells - stripeWidth

            ' Find first sector without predecessor
            Dim start As Long = -1L

            ' A cell in the last row whose top link points into stripe 0 is where the sequence
            ' wraps, so it gives the start of the walk.
            For cell As Long = firstCell To cells - 1L
                If Not chosen(CInt(cell)) Then
                    Dim target As Long = links(CInt(cell)).Top()

                    If target < stripeWidth Then
                        ' A second such cell makes the start ambiguous, and the candidate is
                        ' dropped with a log entry.
                        If start >= 0L Then
                            Logger.Log(Strings.Text(1821393513), candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Return
                        End If

                        start = target
                    End If
                End If
            Next

            If start < 0L Then
                ' No last-row cell links back to stripe 0, so there is no start.
                Logger.Log(Strings.Text(1821393490), candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If

            ' Sequence length
            Dim sequenceLength As Long = stripeWidth * (stripeWidth - candidate.Flip)

            ' order(cell) holds the step at which the walk reached that cell, or -1 if it never
            ' did.
            order = New Long(CInt(cells - 1L)) {}
            For index As Integer = 0 To CInt(cells - 1L)
                order(index) = -1L
            Next

            ' Iterate 'sequenceLength' steps
            Dim current As Long = start
            For stepIndex As Long = 0L To sequenceLength - 1L
                ' Reaching a cell twice within the sequence length rejects the candidate.
                If order(CInt(current)) >= 0L Then
                    ' Duplicate
                    Logger.Log(Strings.Text(1821393854), candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If

                order(CInt(current)) = stepIndex
                ' The walk always follows the top link of the current cell.
                current = links(CInt(current)).Top()
            Next

            ' A step from one cell straight to the same column in the next stripe rejects the
            ' candidate: with 3 columns, step 4 at cell 1 followed by step 5 at cell 4.
            For index As Integer = 0 To CInt(cells - stripeWidth - 1L)
                If order(index) >= 0L AndAlso order(index) + 1L = order(CInt(index + stripeWidth)) Then
                    Logger.Log(Strings.Text(1821393810), candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
            Next

            ' All points were visited only once, build the sequence
            Dim counter As Integer = 0

            ' The visiting order is written row by row, with a separator between rows.
            text = String.Empty
            For row As Integer = 0 To CInt(stripeWidth - 1L)
                For column As Integer = 0 To CInt(stripeWidth - 1L)
                    text = text & Strings.Text(1821459382) & order(counter).ToString()

                    counter += 1
                Next

                If row <> stripeWidth - 1L Then
                    text &= Strings.Text(1821393906)
                End If
            Next

            ' The accepted candidate is logged together with its order table.
            Logger.Log(Strings.Text(1821393912), candidate, text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Tests every candidate in parallel and waits for all of them to finish; the results only
    ''' appear in the log.
    ''' </summary>
    Friend Sub ShowCandidates()
        BuildCandidates()

        ParallelRunner.Wait(ParallelRunner.StartForEach(Strings.Text(1821393709), _candidates, Nothing,
            New ParallelRunner.ItemAction(Sub(state As Object, item As Object, worker As Integer)
                                              TestCandidate(state, CType(item, Candidate), worker)
                                          End Sub),
            ParallelRunner.ParallelOptions.None))
    End Sub

    ''' <summary>
    ''' Averages sector scores per column and stripe row and merges the workers' successor votes for
    ''' every cell. In cursor rows 1 and 2 it marks the highest-scoring cells on the board, then
    ''' stores each cell's top successor in _targets and logs count and average tables.
    ''' </summary>
    Private Sub ComputeMatrix()
        Dim board As ArrowBoard = LayoutModel
        Dim columns As Integer
        Dim cellOrder As Integer()
        Dim values As Double()
        Dim pairs As PairAccumulator
        Dim line As String

        Dim started As DateTime = DateTime.Now
        Dim chains As New List(Of ItemChain(Of Long))()

        ' _averages and counts are indexed [column, row], while chains and cells use row * columns
        ' + column.
        _averages = New Double(CInt(board.GetColumnCount() - 1L), CInt(board.GetRowCount() - 1L)) {}
        Dim counts As Long(,) = New Long(CInt(board.GetColumnCount() - 1L), CInt(board.GetRowCount() - 1L)) {}
        _targets.Clear()

        For cell As Integer = 0 To CInt(board.GetCellCount() - 1L)
            chains.Add(New ItemChain(Of Long)())
        Next

        ' StartForEach takes a list of Object, so the blocks are copied into one.
        Dim items As New List(Of Object)()
        items.AddRange(_readBlocks)

        For worker As Integer = 0 To AppState.WorkerCount - 1
            ' Each worker gets fresh sums, counts and chains sized to the current board.
            _pairAccumulators(worker) = New PairAccumulator(CInt(board.GetColumnCount()), CInt(board.GetRowCount()))
        Next

        ParallelRunner.Wait(ParallelRunner.StartForEach(Strings.Text(1821393671), items, Nothing,
            New ParallelRunner.ItemAction(Sub(state As Object, item As Object, worker As Integer)
                                              AccumulatePairs(state, CType(item, BlockSeries), worker)
                                          End Sub),
            ParallelRunner.ParallelOptions.None))

        ' Merges the per-worker results after every worker has finished.
        For worker As Integer = 0 To AppState.WorkerCount - 1
            pairs = _pairAccumulators(worker)

            For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
                    _averages(column, row) += pairs.Sums(column, row)
                    counts(column, row) += pairs.Counts(column, row)
                Next
            Next

            For cell As Integer = 0 To CInt(board.GetCellCount() - 1L)
                ' Only each worker's top entry and its count are carried into the merged chain,
                ' not the worker's whole chain.
                chains(cell).Add(pairs.Cells(cell).Top(), pairs.Cells(cell).TopCount())
            Next
        Next

        For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
            For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
                ' A zero count makes the Double division yield NaN rather than throw.
                _averages(column, row) = _averages(column, row) / counts(column, row)
            Next
        Next

        For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
            For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
                ' Every cell is reset before the modes below mark some of them.
                board.SetCell(row, column, ArrowBoard.CellState.Unknown)
            Next
        Next

        ' Cursor row 0 leaves every cell Unknown; rows 1 and 2 mark the highest-scoring cells.
        If board.GetCursorRow() > 0L Then
            columns = CInt(board.GetColumnCount())
            ' columns * columns entries cover every cell only because the board stays square.
            cellOrder = New Integer(columns * columns - 1) {}
            values = New Double(columns * columns - 1) {}

            Dim flat As Integer = 0
            For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
                    cellOrder(flat) = row * columns + column
                    values(flat) = _averages(column, row)
                    flat += 1
                Next
            Next

            ' Sorting values also reorders cellOrder; reversing both puts the highest average
            ' first.
            Array.Sort(values, cellOrder)
            Array.Reverse(values)
            Array.Reverse(cellOrder)

            For index As Integer = 0 To columns - 1
                Logger.Log(Strings.Text(1821393680), cellOrder(index), values(index), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            Select Case board.GetCursorRow()
                ' Row 1 opens the top columns cells. Row 2 closes the top columns cells and opens
                ' the next columns cells.
                Case 1L
                    For index As Integer = 0 To columns - 1
                        board.SetCellByIndex(cellOrder(index), ArrowBoard.CellState.Open)
                    Next
                Case 2L
                    For index As Integer = 0 To columns - 1
                        board.SetCellByIndex(cellOrder(index), ArrowBoard.CellState.Closed)
                    Next

                    For index As Integer = columns To 2 * columns - 1
                        board.SetCellByIndex(cellOrder(index), ArrowBoard.CellState.Open)
                    Next
                Case Else
                    ' Any other cursor row aborts with CancelException.
                    Throw New AppState.CancelException()
            End Select
        End If

        For cell As Integer = 0 To CInt(board.GetCellCount() - 1L)
            ' Each cell's top successor becomes its target for SolveMatrix.
            _targets.Add(CInt(chains(cell).Top()))
        Next

        Logger.Log(Strings.Text(1821393734), Now.Subtract(started).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Logger.Log(Strings.Text(1821393056), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Logs the count table and then the average table, one line per row.
        For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
            line = String.Format(Strings.Text(1821393085), row)
            For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                line &= String.Format(Strings.Text(1821393037), counts(column, row))
            Next

            Logger.Log(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
            line = String.Format(Strings.Text(1821393085), row)
            For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                line &= String.Format(Strings.Text(1821393041), _averages(column, row))
            Next

            Logger.Log(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        board = Nothing
    End Sub

    ''' <summary>
    ''' Works on one block in two passes: it adds each full stripe's scores to the worker's
    ''' per-column, per-row sums, then votes, for each column's last sector in a stripe, for the
    ''' cell whose first sector lies closest to it in value.
    ''' </summary>
    Private Sub AccumulatePairs(state As Object, series As BlockSeries, worker As Integer)
        Dim board As ArrowBoard = LayoutModel
        Dim block As BlockData = series.Remap(SourceOrder)
        Dim pairs As PairAccumulator = _pairAccumulators(worker)

        Dim blockStart As Long = block.StartSector \ 512L
        ' First sector at or after the block start that lines up with the phase and stride, as
        ' AlignToPhase returns it.
        Dim first As Long = AppState.AlignToPhase(blockStart, _phase, _stride)
        Dim position As Long
        Dim row As Long
        Dim value As Single
        Dim gap As Single
        Dim bestGap As Single
        Dim bestTarget As Long

        position = first
        ' Only stripes that fit wholly inside the block's 8192 sectors are summed.
        While position + _stride <= blockStart + 8192L
            ' (x Mod n + n) Mod n keeps the row non-negative: with 3 rows, stripe number -1 gives
            ' row 2.
            row = ((position - _phase) \ _stride Mod board.GetRowCount() + board.GetRowCount()) Mod board.GetRowCount()

            For disk As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                For offset As Integer = 0 To CInt(_stride - 1L)
                    ' position + offset - blockStart is the sample index within the block.
                    pairs.Sums(disk, CInt(row)) += block.Values(disk)(CInt(position + offset - blockStart))
                    pairs.Counts(disk, CInt(row)) += 1L
                Next
            Next

            position += _stride
        End While

        ' low and high are the first and last sectors of the first stripe, and beyond is the first
        ' sector of the next stripe.
        Dim low As Long = first
        Dim high As Long = first + _stride - 1L
        Dim beyond As Long = first + _stride

        Dim stripe As Long = ((low - _phase) \ _stride Mod board.GetRowCount() + board.GetRowCount()) Mod board.GetRowCount()
        Dim nextStripe As Long = (stripe + 1L) Mod LayoutModel.GetRowCount()
        ' The same three positions as sample indices within the block; all three move by one
        ' stride per round.
        Dim previousIndex As Long = low - blockStart
        Dim currentIndex As Long = high - blockStart
        Dim followingIndex As Long = beyond - blockStart

        ' followingIndex may reach 8192, the extra sector stored with every block.
        While followingIndex <= 8192L
            For source As Long = 0L To LayoutModel.GetColumnCount() - 1L
                Dim cell As Long = stripe * board.GetColumnCount() + source

                value = block.Values(CInt(source))(CInt(currentIndex))
                ' A zero score casts no vote.
                If value <> 0F Then
                    bestGap = Single.PositiveInfinity
                    bestTarget = -1L

                    ' Same stripe
                    For other As Long = 0L To board.GetColumnCount() - 1L
                        If other <> source Then
                            Dim leftValue As Single = block.Values(CInt(other))(CInt(previousIndex))
                            gap = Math.Abs(value - leftValue)

                            ' Not (gap > bestGap) lets a tie go to the later comparison, so the
                            ' next stripe wins a tie with the same stripe.
                            If Not (gap > bestGap) Then
                                bestGap = gap
                                bestTarget = stripe * board.GetColumnCount() + other
                            End If
                        End If
                    Next

                    ' Next stripe
                    For nextDisk As Long = 0L To board.GetColumnCount() - 1L
                        Dim rightValue As Single = block.Values(CInt(nextDisk))(CInt(followingIndex))
                        gap = Math.Abs(value - rightValue)

                        If Not (gap > bestGap) Then
                            bestGap = gap
                            bestTarget = nextStripe * board.GetColumnCount() + nextDisk
                        End If
                    Next

                    ' With at least one column, the next-stripe loop always sets bestTarget, since
                    ' every gap passes against an infinite starting gap.
                    If bestTarget >= 0L Then
                        pairs.Cells(CInt(cell)).Add(bestTarget, 1L)
                    End If
                End If
            Next

            ' Both stripe rows advance and wrap at the row count.
            stripe = (stripe + 1L) Mod board.GetRowCount()
            nextStripe = (nextStripe + 1L) Mod board.GetRowCount()
            previousIndex += _stride
            currentIndex += _stride
            followingIndex += _stride
        End While

        board = Nothing
    End Sub

    ''' <summary>
    ''' Recomputes the matrix, gives each cell a target (a sentinel for cells already fixed by the
    ''' cursor-row mode), and follows targets from the single last-row cell that wraps into row 0.
    ''' Apply is enabled only when that walk visits the remaining cells and returns to its start.
    ''' </summary>
    Private Sub SolveMatrix()
        _controls.GetSolveButton().IsEnabled = False
        ' Solve stays disabled, with a reason shown, while this runs.
        _controls.GetSolveCommand().DisableReason = Strings.Text(1821393120)

        ComputeMatrix()

        Dim board As ArrowBoard = LayoutModel
        Dim start As Integer
        Dim cell As Long
        Dim stepIndex As Integer
        Dim target As Integer
        Dim first As Integer

        For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
            For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
                ' Row-major cell index, matching _targets.
                cell = row * board.GetColumnCount() + column

                LayoutModel.SetTarget(cell, -1L)

                ' Open cells get sentinel target -2 and Closed cells in row 2 get -3; both end the
                ' walk below. Every other cell takes its target from ComputeMatrix and goes back
                ' to Unknown.
                If board.GetCursorRow() = 1L AndAlso board.GetCell(row, column) = ArrowBoard.CellState.Open Then
                    board.SetTarget(cell, -2L)
                ElseIf LayoutModel.GetCursorRow() = 2L AndAlso board.GetCell(row, column) = ArrowBoard.CellState.Open Then
                    board.SetTarget(cell, -2L)
                ElseIf board.GetCursorRow() = 2L AndAlso board.GetCell(row, column) = ArrowBoard.CellState.Closed Then
                    board.SetTarget(cell, -3L)
                Else
                    board.SetTarget(cell, _targets(CInt(cell)))
                    board.SetCell(row, column, ArrowBoard.CellState.Unknown)
                End If
            Next
        Next

        ' Find the single start cell in the last row
        start = -1
        For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
            Dim lastCell As Integer = CInt((board.GetRowCount() - 1L) * board.GetColumnCount() + column)
            target = CInt(board.GetTarget(lastCell))

            ' A last-row cell whose target lies in row 0 is where the sequence wraps; a second
            ' such cell clears start to -1 and stops the search.
            If target >= 0 AndAlso CInt(target \ board.GetColumnCount()) = 0 Then
                If start >= 0 Then
                    start = -1
                    Exit For
                End If

                start = target
            End If
        Next

        ' The walk has to end back at this cell to succeed.
        first = start

        ' Number of cells the walk must visit, as reported by the board.
        Dim remaining As Integer = CInt(board.GetRemainingCells())
        For stepIndex = 1 To remaining
            ' The walk stops at a missing start, at a cell that is no longer Unknown, or at a
            ' sentinel target.
            If start < 0 OrElse board.GetCellByIndex(start) <> ArrowBoard.CellState.Unknown OrElse board.GetTarget(start) < 0L Then
                Exit For
            End If

            ' The visited cell is written through both SetCellByIndex and SetCell. start \ columns
            ' and start Mod columns give its row and column: cell 7 with 3 columns is row 2,
            ' column 1.
            board.SetCellByIndex(start, CType(stepIndex, ArrowBoard.CellState))

            Dim startRow As Integer = CInt(start \ board.GetColumnCount())
            Dim startColumn As Integer = CInt(start Mod board.GetColumnCount())
            board.SetCell(startRow, startColumn, CType(stepIndex - 1, ArrowBoard.CellState))

            ' Move on to this cell's target.
            start = CInt(board.GetTarget(start))
        Next

        ' Apply stays disabled unless the check below succeeds.
        _controls.GetApplyButton().IsEnabled = False
        _controls.GetApplyCommand().DisableReason = Strings.Text(1821393096)

        ' Success needs the walk to end back at the first cell and the For loop to have completed:
        ' after a full loop stepIndex equals remaining + 1, while Exit For leaves it lower.
        If first = start AndAlso first >= 0 AndAlso stepIndex = board.GetRemainingCells() + 1L Then
            If board.GetCursorRow() < 2L Then
                ' Solve is enabled again only below cursor row 2 and only while the matrix toggle
                ' is checked.
                _controls.GetSolveButton().IsEnabled = _controls.GetMatrixToggle().IsChecked.Equals(True)
            End If

            _controls.GetApplyButton().IsEnabled = True
        End If

        board = Nothing
        ' The board grid is redrawn after the cell states changed.
        LayoutModel.RebuildGrid()
    End Sub

    ''' <summary>
    ''' Works out a column permutation from the solved board and applies it to SourceOrder. Board
    ''' states that are inconsistent raise LayoutException, which is shown in a message box and
    ''' leaves SourceOrder unchanged.
    ''' </summary>
    Friend Sub ApplyPermutation()
        ' Perform matrix ordering
        Dim board As ArrowBoard = LayoutModel

        Try
            Dim shift As Integer() = New Integer(CInt(board.GetColumnCount() - 1L)) {}

            Select Case board.GetCursorRow()
                ' Cursor row 0 orders the columns by the first row's cell values and requires
                ' every other row to give the same order.
                Case 0L
                    Dim keys As Integer() = New Integer(CInt(board.GetColumnCount() - 1L)) {}

                    For index As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                        shift(index) = index
                    Next

                    ' Sort according to first row
                    For index As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                        keys(index) = CInt(board.GetCell(0L, index))
                    Next

                    ' shift(i) becomes the column that holds the i-th smallest value in the first
                    ' row.
                    Array.Sort(keys, shift)

                    For row As Integer = 1 To CInt(board.GetRowCount() - 1L)
                        Dim rowOrder As Integer() = New Integer(CInt(board.GetColumnCount() - 1L)) {}
                        For index As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                            rowOrder(index) = index
                        Next

                        For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                            keys(column) = CInt(board.GetCell(row, column))
                        Next

                        ' Each row's column order is compared position by position with shift.
                        Array.Sort(keys, rowOrder)

                        ' All same?
                        For index As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                            If rowOrder(index) <> shift(index) Then
                                Throw New LayoutException(String.Format(Strings.Text(1821392948), row))
                            End If
                        Next
                    Next

                Case 1L
                    ' Cursor row 1 requires a square board.
                    If board.GetColumnCount() <> board.GetRowCount() Then
                        Throw New LayoutException(Strings.Text(1821393012))
                    End If

                    For index As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                        ' Every column needs an open cell.
                        If board.FindFirstOpenIndex(index) < 0L Then
                            Throw New LayoutException(Strings.Text(1821393310))
                        End If
                    Next

                    ' seen is indexed by the returned open index, which must differ from column to
                    ' column.
                    Dim seen As Boolean() = New Boolean(CInt(board.GetRowCount() - 1L)) {}

                    For index As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                        If seen(CInt(board.FindFirstOpenIndex(index))) Then
                            Throw New LayoutException(Strings.Text(1821393184))
                        End If

                        seen(CInt(board.FindFirstOpenIndex(index))) = True
                    Next

                    ' Shift array so that there will be at most 1 open cell per row or column
                    For index As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                        ' The column with open index k moves to position columns - k - 1: with 3
                        ' columns, open index 0 goes last and open index 2 goes first.
                        shift(CInt(board.GetColumnCount() - board.FindFirstOpenIndex(index) - 1L)) = index
                    Next

                    Dim cellsByRow As Long(,) = New Long(CInt(board.GetRowCount() - 1L), CInt(board.GetColumnCount() - 1L)) {}

                    For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
                        For column As Integer = 0 To CInt(board.GetColumnCount() - 1L)
                            ' Cell values rearranged into the new column order.
                            cellsByRow(row, column) = CInt(board.GetCell(row, shift(column)))
                        Next
                    Next

                    Dim ascending As Integer = 0
                    Dim descending As Integer = 0

                    For row As Integer = 0 To CInt(board.GetRowCount() - 1L)
                        For column As Integer = 0 To CInt(board.GetColumnCount() - 2L)
                            Dim current As Long = cellsByRow(row, column)
                            Dim following As Long = cellsByRow(row, column + 1)

                            ' Negative cell values are left out of the direction count.
                            If Not (current < 0L Or following < 0L) Then
                                If current < following Then
                                    ascending += 1
                                Else
                                    descending += 1
                                End If
                            End If
                        Next
                    Next

                    Logger.Log(Strings.Text(1821393263), ascending, descending, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    ' Flip the entire array
                    If descending > ascending Then
                        ' If more neighbouring pairs fall than rise, the whole order is reversed.
                        Array.Reverse(shift)
                    End If

                Case Else
                    ' Other cursor rows cannot be applied.
                    Throw New LayoutException(Strings.Text(1821394599))
            End Select

            ' Reorder the disks
            Dim reordered As Integer() = New Integer(SourceOrder.Count - 1) {}

            ' reordered(i) takes the source of column shift(i); both arrays have the same length
            ' because SourceOrder tracks the column count.
            For index As Integer = 0 To SourceOrder.Count - 1
                reordered(index) = SourceOrder(shift(index))
            Next

            ' SourceOrder is replaced only after every check has passed.
            SourceOrder.Clear()
            SourceOrder.AddRange(reordered)

            ' Rows and spectra are rebuilt in the new order.
            RefreshView()
        Catch ex As LayoutException
            ' Only LayoutException is caught and shown; other exceptions propagate to the caller.
            MessageBox.Show(ex.Message, Strings.Text(1821468901), MessageBoxButton.OK, MessageBoxImage.Hand)
            Return
        End Try

        board = Nothing
    End Sub

    ''' <summary>
    ''' Lists every board column with an index label and the name of its source or the padding
    ''' label.
    ''' </summary>
    Private Sub FillEntryList()
        Dim index As Integer
        Dim board As ArrowBoard = LayoutModel
        Dim title As String
        Dim entries As New List(Of ListEntry)()
        Dim label As String

        For index = 0 To CInt(board.GetColumnCount() - 1L)
            ' Counts of 10 or more use a different label format.
            If board.GetColumnCount() < 10L Then
                label = String.Format(Strings.Text(1821472323), index)
            Else
                label = String.Format(Strings.Text(1821394662), index)
            End If

            title = String.Empty
            If SourceOrder(index) >= 0 Then
                title = Sources(SourceOrder(index)).DisplayName
            Else
                title = Strings.Text(1821408533)
            End If

            ' The first and last entries get extra marker text from the string table.
            entries.Add(New ListEntry(String.Format(Strings.Text(1821394667), label,
                IIf(index = 0, Strings.Text(1821394683), String.Empty),
                IIf(index = board.GetColumnCount() - 1L, Strings.Text(1821394637), String.Empty)), title))
        Next

        EntryList.ItemsSource = entries
        board = Nothing
    End Sub

    ''' <summary>
    ''' Runs the current command with this page as its only argument.
    ''' </summary>
    Private Sub NotifyMatrixChanged()
        Dim args As Object() = New Object(0) {}
        args(0) = Me

        CommandRunner.Instance().Execute(CommandRunner.CurrentCommand(), "", args)
    End Sub

    Private Sub OnProgressTick(sender As Object, e As EventArgs)
        ' Shows kept blocks against the target count.
        StatusView.UpdateProgress(_completedRounds, _threadCount, Nothing)
    End Sub

    ''' <summary>
    ''' Reads the size and mode from the controls, computes the block target, starts the progress
    ''' timer, disables the controls, and starts ReadWorker on a new thread.
    ''' </summary>
    Friend Sub StartRead()
        _stopRequested = False

        _sizeGigabytes = CLng(CType(_controls.GetSizeBox().SelectedItem, ComboBoxItem).Tag)
        _readMode = CType(_controls.GetModeBox().SelectedIndex, ReadMode)

        ' The target is the smaller of the requested size in 4 MiB blocks and half the available
        ' block positions: 4 GiB gives 1024 blocks, but a 2 GiB _minLength gives 512 \ 2 = 256, so
        ' 256 blocks are read.
        _threadCount = CInt(Math.Min(_sizeGigabytes * 1073741824L \ 4194304L, _minLength \ 4194304L \ 2L))
        _completedRounds = 0

        StatusView.UpdateProgress(0L, 1L, Nothing)

        ' Init timer
        _progressTimer.Start()

        SetRunning(True)

        ' The worker is a separate thread so the UI stays responsive; it reports back through the
        ' dispatcher.
        _worker = New Thread(New ThreadStart(AddressOf ReadWorker))
        _worker.Start()
    End Sub

    ''' <summary>
    ''' Each round waits for the previous reads, swaps the buffer sets, queues reads of the next
    ''' block on every source, and meanwhile scores the previously read block. It stops when the
    ''' target count is reached, on a stop request, or past the last position, and then hands
    ''' control to StartScan on the UI thread.
    ''' </summary>
    Friend Sub ReadWorker()
        Dim position As Long
        Dim limit As Long
        Dim block As BlockSeries
        Dim reporter As New ProgressReporter(Strings.Text(1821394652), Sources)

        Try
            Dim cursor As ReadCursor
            Dim skip As Boolean
            Dim started As DateTime = DateTime.Now

            ' Blocks from an earlier read are discarded.
            _readBlocks.Clear()

            ' Highest block position that may be read.
            limit = _minLength \ 4194304L

            _completedRounds = 0
            ' Records the positions already chosen, so random mode can avoid repeats.
            cursor = New ReadCursor()
            _readOffset = -1L
            _pendingOffset = -1L

            ' Events from an earlier read are disposed before being replaced.
            If _readDone IsNot Nothing Then
                For Each doneEvent As AutoResetEvent In _readDone
                    doneEvent.Dispose()
                Next
            End If
            _readDone = New AutoResetEvent(Sources.Count - 1) {}
            For disk As Integer = 0 To Sources.Count - 1
                ' Events start signalled, so the first round's wait passes before any read has
                ' been queued.
                _readDone(disk) = New AutoResetEvent(True)
            Next

            _xorBuffers = New Byte(AppState.WorkerCount - 1)() {}
            For worker As Integer = 0 To AppState.WorkerCount - 1
                Dim buffer As Byte() = New Byte(511) {}
                _xorBuffers(worker) = buffer
            Next

            ' Starting at -1 makes sequential mode read block 0 first.
            position = -1L

            While _completedRounds < _threadCount AndAlso Not _stopRequested
                reporter.Report(_completedRounds, _threadCount, String.Empty)

                For disk As Integer = 0 To Sources.Count - 1
                    ' Waits for every source's read from the previous round.
                    _readDone(disk).WaitOne()
                Next

                ' After the swap, _previousBuffers holds the data just read and _pendingOffset its
                ' offset, while the other buffer set is free for new reads.
                AppState.Swap(_readOffset, _pendingOffset)
                AppState.Swap(_readBuffers, _previousBuffers)

                If _readMode = ReadMode.Random Then
                    Do
                        ' Draws positions until one has not been used yet; a stop request ends the
                        ' search even on a repeated position.
                        position = AppState.RandomBelow(limit)

                        If Not cursor.Contains(position) Then
                            Exit Do
                        End If
                    Loop While Not _stopRequested
                ElseIf _readMode = ReadMode.Sequential Then
                    position += 1L
                Else
                    ' Any other read mode aborts the read.
                    Throw New AppState.CancelException()
                End If

                cursor.Add(position)

                ' Block position converted to a byte offset.
                _readOffset = position * 4194304L

                ' No read is queued past the limit, but this round still processes the previous
                ' block.
                If position <= limit Then
                For disk As Integer = 0 To Sources.Count - 1
                    ' The index is passed to the queued action as an argument, so each action
                    ' reads its own source.
                    Dim current As Integer = disk
                    ParallelRunner.Queue(Strings.Text(1821394472), New ParallelRunner.IndexAction(
                        Sub(index As Integer)
                            ' A failed read is only logged; the event is still set, so the next
                            ' wait does not block forever.
                            If Not Sources(index).ReadAt(_readOffset, _readBuffers(index), _readBuffers(index).Length, 0, 0) Then
                                Logger.Log(Strings.Text(1821394103), index, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End If

                            _readDone(index).Set()
                        End Sub), current)
                Next
                End If

                ' Process the previous block
                If _pendingOffset >= 0L Then
                    ' A block that is zero on every source is skipped and does not count toward
                    ' the target.
                    skip = True

                    For disk As Integer = 0 To Sources.Count - 1
                        If Not AppState.IsZero(_previousBuffers(disk)) Then
                            skip = False
                            Exit For
                        End If
                    Next

                    If Not (skip Or _stopRequested) Then
                        block = New BlockSeries(_pendingOffset, Sources.Count)
                        _currentBlock = block

                        ' The parity pass runs at the same time as the per-source passes below;
                        ' all of them read _previousBuffers, which must not be swapped before the
                        ' Wait. The range covers 8193 sectors, including the extra sector.
                        Dim parity As ParallelRunner = ParallelRunner.StartFor(Strings.Text(1821394433), 0, 8193, New ParallelRunner.ChannelWork(AddressOf MeasureParity), ParallelRunner.ParallelOptions.None)

                        For disk As Integer = 0 To Sources.Count - 1
                            ' Shared fields are set before each RunFor, so each per-source run has
                            ' to finish before the next assignment.
                            _currentBuffer = _previousBuffers(disk)
                            _currentValues = block.Values(disk)
                            _currentIndex = disk

                            ParallelRunner.RunFor(Strings.Text(1821394531), 0, 8193, New ParallelRunner.ChannelWork(AddressOf MeasureSector), ParallelRunner.ParallelOptions.None)
                        Next

                        ' Wait for all
                        ParallelRunner.Wait(parity)

                        ' Only kept blocks are added and counted.
                        _readBlocks.Add(block)

                        _completedRounds += 1
                    End If
                End If

                ' In sequential mode the loop ends once the position passes the limit.
                If position > limit Then
                    ' Done
                    Exit While
                End If
            End While

            ' If reads are still queued, they are awaited so that no read writes into a buffer
            ' after the worker has finished.
            If position <= limit Then
                ' Wait for all reads to complete
                For disk As Integer = 0 To Sources.Count - 1
                    _readDone(disk).WaitOne()
                Next
            End If

            reporter.Finish()

            Logger.Log(Strings.Text(1821394501), Sources.Count, _sizeGigabytes, DateTime.Now.Subtract(started).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Update GUI
            Application.Current.Dispatcher.Invoke(New Action(AddressOf StartScan))
        Finally
            ' Cleared even after an exception, so IsIdle reports idle again.
            _worker = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Scores one sector of the current source buffer into the current block and updates that
    ''' source's counters.
    ''' </summary>
    Private Sub MeasureSector(index As Integer, worker As Integer)
        ' Interlocked because many workers update the same counter.
        Interlocked.Increment(_readCounts(_currentIndex))

        ' Sector index times 512 gives the byte offset within the buffer.
        _currentValues(index) = CSng(NativeMemory.Score(_currentBuffer, index * 512, 512))

        ' A sector that is entirely zero is counted for this source.
        If AppState.IsZero(_currentBuffer, index * 512, 512L) Then
            Interlocked.Increment(_successCounts(_currentIndex))
        End If
    End Sub

    ''' <summary>
    ''' XORs one sector across all sources in this worker's scratch buffer and stores the score of
    ''' the result as the padding channel sample.
    ''' </summary>
    Private Sub MeasureParity(index As Integer, worker As Integer)
        Dim offset As Integer = index * 512
        ' A per-worker buffer keeps parallel workers from overwriting each other's XOR.
        Dim buffer As Byte() = _xorBuffers(worker)

        ' The buffer is cleared first, so the result is the XOR of the sources alone.
        NativeMemory.Clear(buffer, 0, 512)
        For disk As Integer = 0 To Sources.Count - 1
            NativeMemory.XorInto(buffer, _previousBuffers(disk), 0, offset, 512)
        Next

        ' A zero XOR across the sources is counted.
        If AppState.IsZero(buffer, 0L, 512L) Then
            Interlocked.Increment(_zeroBlockCount)
        End If

        _currentBlock.PaddingChannel(index) = CSng(NativeMemory.Score(buffer, 0, 512))
    End Sub

    Private Sub UpdateReasons()
        ' While the main grid is visible, all four commands get the same disable reason.
        If MainGrid.Visibility = Visibility.Visible Then
            _controls.GetReadCommand().DisableReason = Strings.Text(1821394866)
            _controls.GetAnalyzeCommand().DisableReason = Strings.Text(1821394866)
            _controls.GetSolveCommand().DisableReason = Strings.Text(1821394866)
            _controls.GetApplyCommand().DisableReason = Strings.Text(1821394866)
            Return
        End If

        _controls.GetReadCommand().DisableReason = Strings.Text(1821394837)
        _controls.GetAnalyzeCommand().DisableReason = Strings.Text(1821394837)

        ' Without a visible footer grid, Solve is disabled and both Solve and Apply get their own
        ' reasons.
        If FooterGrid.Visibility <> Visibility.Visible Then
            _controls.GetSolveButton().IsEnabled = False

            _controls.GetSolveCommand().DisableReason = Strings.Text(1821394928)
            _controls.GetApplyCommand().DisableReason = Strings.Text(1821394733)
        End If
    End Sub

    Friend Sub NotifyViewChanged()
        Dim args As Object() = New Object(0) {}
        args(0) = Me

        ' Runs the DisplayFileColumns command with this page as its argument; the four
        ' notifications below run the same command.
        CommandRunner.Instance().Execute(CommandRunner.CommandKind.DisplayFileColumns, String.Empty, args)
    End Sub

    Friend Sub NotifySelectionChanged()
        Dim args As Object() = New Object(0) {}
        args(0) = Me

        CommandRunner.Instance().Execute(CommandRunner.CommandKind.DisplayFileColumns, String.Empty, args)
    End Sub

    Friend Sub NotifyProgressChanged()
        Dim args As Object() = New Object(0) {}
        args(0) = Me

        CommandRunner.Instance().Execute(CommandRunner.CommandKind.DisplayFileColumns, String.Empty, args)
    End Sub

    Friend Sub NotifyModeChanged()
        Dim args As Object() = New Object(0) {}
        args(0) = Me

        CommandRunner.Instance().Execute(CommandRunner.CommandKind.DisplayFileColumns, String.Empty, args)
    End Sub

    Friend Sub NotifyRefreshRequested()
        Dim args As Object() = New Object(0) {}
        args(0) = Me

        CommandRunner.Instance().Execute(CommandRunner.CommandKind.DisplayFileColumns, String.Empty, args)
    End Sub

    ''' <summary>
    ''' Sector data for one block: StartSector holds the block's byte offset, Values holds one
    ''' sample array per column, and PaddingChannel holds the XOR score of each sector across all
    ''' sources.
    ''' </summary>
    Friend Class BlockData
        Friend StartSector As Long
        Friend Values As Single()()
        Friend PaddingChannel As Single()
    End Class

    ''' <summary>
    ''' One sum and one count per bin, used by a single worker.
    ''' </summary>
    Private NotInheritable Class Accumulator
        Friend Sums As Single() = New Single(-1) {}
        Friend Counts As Long() = New Long(-1) {}

        Public Sub New(size As Long)
            Sums = New Single(CInt(size - 1L)) {}
            Counts = New Long(CInt(size - 1L)) {}
        End Sub
    End Class

    ''' <summary>
    ''' Per-worker sums and counts indexed [column, row], plus one successor chain per cell in
    ''' row-major order.
    ''' </summary>
    Private NotInheritable Class PairAccumulator
        Friend Sums As Single(,) = New Single(-1, -1) {}
        Friend Counts As Long(,) = New Long(-1, -1) {}
        Friend Cells As ItemChain(Of Long)() = New ItemChain(Of Long)(-1) {}

        Public Sub New(columns As Integer, rows As Integer)
            Dim total As Integer = columns * rows

            Sums = New Single(columns - 1, rows - 1) {}
            Counts = New Long(columns - 1, rows - 1) {}
            Cells = New ItemChain(Of Long)(total - 1) {}

            For index As Integer = 0 To total - 1
                Cells(index) = New ItemChain(Of Long)()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One stripe hypothesis for TestCandidate: stripe size in sectors, offset, flip value and bit
    ''' value.
    ''' </summary>
    Private NotInheritable Class Candidate
        Friend Size As Long
        Friend Index As Long
        Friend Flip As Long
        Friend Bit As Long

        Public Overrides Function ToString() As String
            ' Logged as the candidate's identity in every TestCandidate message.
            Return String.Format(Strings.Text(1821408712), New Object() {Size, Index, Flip, Bit})
        End Function
    End Class

    ''' <summary>
    ''' A block as read from the sources, with one sample array per source in source order.
    ''' </summary>
    Friend NotInheritable Class BlockSeries
        Inherits BlockData

        Public Sub New(start As Long, count As Integer)
            StartSector = start
            Values = New Single(count - 1)() {}

            For index As Integer = 0 To count - 1
                ' 8193 samples per source, one per sector in the read buffer.
                Dim samples As Single() = New Single(8192) {}
                Values(index) = samples
            Next

            PaddingChannel = New Single(8192) {}
        End Sub

        ''' <summary>
        ''' Builds a view in display order that shares the sample arrays rather than copying them.
        ''' An entry of -1 maps to the padding channel and any other negative entry throws
        ''' CancelException.
        ''' </summary>
        Friend Function Remap(order As List(Of Integer)) As BlockData
            Dim result As New BlockData()

            result.StartSector = StartSector
            result.Values = New Single(order.Count - 1)() {}

            For index As Integer = 0 To order.Count - 1
                If order(index) >= 0 Then
                    result.Values(index) = Values(order(index))
                ElseIf order(index) = -1 Then
                    result.Values(index) = PaddingChannel
                Else
                    Throw New AppState.CancelException()
                End If
            Next

            Return result
        End Function
    End Class
End Class
End Namespace
