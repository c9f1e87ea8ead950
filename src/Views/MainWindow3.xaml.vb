' Reads a 4 MiB block at a time from every device, scores each 512-byte sector, and uses those
' scores to find a repeating period and an order for the devices. StartSearch starts RunSearch on
' a worker thread. Each pass, RunSearch reads 4 MiB plus 16 KiB per device into one of two buffer
' sets. It turns each non-empty block into a SeriesView with one score per sector per device, plus
' a combined channel. While it runs, a DispatcherTimer reports progress from the shared Completed
' and MaxThreads counters. When the search ends, ComputeProfiles folds every series into per-slot
' profiles, SelectBestPeriod and EstimatePeriod set the ribbon's divisor and offset, and
' PushSettings redraws the view shown. The layout view runs ScoreLinks and ScoreSeries to link
' each stripe cell to a likely successor, and BuildLayout walks those links on the board.
' ApplyPermutation then reorders ItemIndices, which every Remap call uses to map board columns to
' devices, with -1 standing for the combined channel.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace Views
Partial Public NotInheritable Class MainWindow3
    Inherits ShapeResolver

    ''' <summary>
    ''' The ribbon owns every button, combo and tip this window enables, disables or reads; its
    ''' divisor combo Tag and value box hold the stripe length and offset in 512-byte sectors.
    ''' </summary>
    Private _ribbon As New MainRibbonView(Me)
    Private _label As String = StringResolver.Lookup(-2108114126)
    Private _command As Command = Command.ParityLayout
    ''' <summary>
    ''' One chart per board column, recreated by BuildRowCharts; chart i shows _rowProfiles(i).
    ''' </summary>
    Private _rowCharts As HistogramControl() = New HistogramControl() {}
    ''' <summary>
    ''' Number of sector slots a profile folds onto; AccumulateDifferences masks positions with
    ''' SliceLength - 1, so it must stay a power of two (4096 gives slots 0 to 4095).
    ''' </summary>
    Friend SliceLength As Long = 4096L
    ''' <summary>
    ''' Stripe length and offset in sectors, taken from the divisor combo and the value box;
    ''' ScoreSeries reads both from worker threads, so they must be set before ScoreLinks runs.
    ''' </summary>
    Private _stripeCount As Long
    Private _stripeIndex As Long
    ''' <summary>
    ''' Mean of all row profiles, shifted so its smallest slot is 0.
    ''' </summary>
    Private _profile As Single() = New Single() {}
    Private _rowProfiles As Single()() = New Single(-1)() {}
    ''' <summary>
    ''' For counter of ComputeProfiles' column loop; being a field, it tells AccumulateDifferences
    ''' which remapped channel to read.
    ''' </summary>
    Private _profileRow As Integer
    ''' <summary>
    ''' For each board cell, the FirstKey of that cell's successor tally from ScoreLinks;
    ''' BuildLayout copies these into the board's row values.
    ''' </summary>
    Private _bestLinks As New List(Of Integer)
    ''' <summary>
    ''' Mean sector score for each (column, stripe row) pair, filled by ScoreLinks and logged as a
    ''' table.
    ''' </summary>
    Private _linkScores As Double(,) = New Double(-1, -1) {}
    ''' <summary>
    ''' One SeriesView per scored non-empty block, filled by RunSearch and read in parallel by
    ''' ComputeProfiles and ScoreLinks.
    ''' </summary>
    Friend SeriesList As New List(Of SeriesView)
    ''' <summary>
    ''' RunSearch swaps these two buffer sets each pass: new reads land in _readBuffers, while
    ''' _workBuffers hold the block read in the pass before, which is the one scored.
    ''' </summary>
    Private _readBuffers As Byte()()
    Private _workBuffers As Byte()()
    ''' <summary>
    ''' Smallest device size less 8 MiB; RunSearch divides it by 4 MiB to get the last block index.
    ''' </summary>
    Private _usableSize As Long
    ''' <summary>
    ''' Number of non-empty blocks RunSearch scores before stopping; Completed counts them and
    ''' OnProgressTick shows their ratio.
    ''' </summary>
    Friend MaxThreads As Integer
    Friend Completed As Integer
    ''' <summary>
    ''' Set by Reset and cleared by StartSearch; RunSearch checks it at the top of each pass, while
    ''' drawing a random block and before scoring.
    ''' </summary>
    Friend CancelRequested As Boolean
    Private _memoryGigabytes As Long
    Private _searchMode As SearchMode
    Private _worker As Thread = Nothing
    Private _readOffset As Long
    Private _workOffset As Long
    ''' <summary>
    ''' One event per device; each is set once that device's read finishes, and RunSearch waits on
    ''' all of them before swapping buffers.
    ''' </summary>
    Private _readDone As AutoResetEvent()
    Private _spareBuffers As Byte()() = New Byte(-1)() {}
    ''' <summary>
    ''' Totals(d) counts the sectors of device d whose NativeCrypto.RE flag was 0, and ZeroCount
    ''' does the same for the combined channel. Both are added to through Interlocked from worker
    ''' threads and written to the trace log by ComputeProfiles.
    ''' </summary>
    Friend Totals As Long()
    Friend ZeroCount As Long
    ''' <summary>
    ''' Ticks once a second while a search runs, calling OnProgressTick; RunSearch stops it in its
    ''' Finally.
    ''' </summary>
    Private _progressTimer As New DispatcherTimer

    ''' <summary>
    ''' The order of the search-mode combo's items.
    ''' </summary>
    Friend Enum SearchMode
        Random
        Sequential
    End Enum

    ''' <summary>
    ''' Periods SelectBestPeriod tries, longest first, so the longest period that passes its peak
    ''' test wins; a period is only selected if some divisor combo Tag equals it.
    ''' </summary>
    Private Shared ReadOnly CandidatePeriods As Integer() = {2048, 1024, 512, 256, 128, 64, 32, 16, 8, 4, 2, 1}

    ''' <summary>
    ''' ItemIndices starts as the identity 0..n-1, so board column i shows device i until
    ''' ApplyPermutation or ToggleCell change it.
    ''' </summary>
    Public Sub New(devices As List(Of Object))
        InitializeComponent()

        For index As Integer = 0 To devices.Count - 1
            ItemIndices.Add(index)
        Next

        ' Example: devices of 100 GiB and 120 GiB leave _usableSize at 100 GiB - 8 MiB, so the
        ' last block index is 25598, and a 4 MiB + 16 KiB read at that block's offset still ends
        ' inside both devices.
        _usableSize = Long.MaxValue
        For index As Integer = 0 To devices.Count - 1
            Items.Add(DirectCast(devices(index), StorageDevice2))
            _usableSize = Math.Min(_usableSize, Items(index).GetSize() - 8388608L)
        Next

        Totals = New Long(devices.Count - 1) {}
        _readBuffers = New Byte(devices.Count - 1)() {}
        _workBuffers = New Byte(devices.Count - 1)() {}

        For index As Integer = 0 To devices.Count - 1
            ' 4210688 bytes is one 4 MiB block plus 16 KiB: 257 chunks of 16 KiB, or 8224 sectors,
            ' so ScoreSeries can look one stripe past the block's end.
            Dim readBuffer As Byte() = New Byte(4210687) {}
            Dim workBuffer As Byte() = New Byte(4210687) {}
            _readBuffers(index) = readBuffer
            _workBuffers(index) = workBuffer
        Next

        _progressTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler _progressTimer.Tick, AddressOf OnProgressTick

        ' The board starts square, with one row and one column per device.
        Board.Rows = devices.Count
        Board.SetColumns(devices.Count)
        BuildRowCharts()
        ' Runs the ribbon's first-button handler once, as if it were clicked.
        _ribbon.OnFirstButtonClick(Nothing, Nothing)
    End Sub

    Friend Overrides Function GetLabel() As String
        Return _label
    End Function

    Public Overrides Function GetRibbonTab() As RibbonPartitionTab
        Return _ribbon
    End Function

    ''' <summary>
    ''' Only asks the running search to stop; RunSearch notices at its next check.
    ''' </summary>
    Public Overrides Sub Reset()
        CancelRequested = True
    End Sub

    ''' <summary>
    ''' A start, and a key, are allowed only when no search thread is running; RunSearch clears
    ''' _worker in its Finally.
    ''' </summary>
    Public Overrides Function TryStart() As Boolean
        Return _worker Is Nothing
    End Function

    Public Overrides Function TryGetKey(ByRef key As String) As Boolean
        Return _worker Is Nothing
    End Function

    Public Overrides Function GetShape() As ArrowBoard
        Return Board
    End Function

    Protected Overrides Function GetDimension() As Long
        ' The combo Tag counts 512-byte sectors, so a Tag of 128 gives 65536 bytes.
        Return Long.Parse(DirectCast(_ribbon.GetDivisorCombo().SelectedItem, ComboBoxItem).Tag.ToString()) * 512L
    End Function

    Protected Overrides Function GetBlockSize() As Long
        ' The value box holds a sector count; Long.Parse throws on text that is not a whole
        ' number.
        Return Long.Parse(_ribbon.GetValueText().Text.Trim()) * 512L
    End Function

    Friend Overrides Function GetCommand() As Command
        Return _command
    End Function

    ''' <summary>
    ''' Recreates one chart and one read-only name box per board column, so it must run again
    ''' whenever the column count changes, as ToggleCell does.
    ''' </summary>
    Private Sub BuildRowCharts()
        Dim rowIndex As Integer
        Dim nameBox As TextBox
        Dim rowChart As HistogramControl

        With Board
            _rowCharts = New HistogramControl(CInt(.GetColumns() - 1)) {}
            RowsPanel.RowDefinitions.Clear()
            RowsPanel.Children.Clear()

            For rowIndex = 0 To CInt(.GetColumns() - 1)
                RowsPanel.RowDefinitions.Add(New RowDefinition())
                rowChart = New HistogramControl() With {
                    .VerticalAlignment = System.Windows.VerticalAlignment.Stretch,
                    .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch,
                    .Padding = New Thickness(2)
                }

                RowsPanel.Children.Add(rowChart)

                Grid.SetColumn(rowChart, 1)
                Grid.SetRow(rowChart, rowIndex)

                _rowCharts(rowIndex) = rowChart

                Dim caption As String = String.Empty
                ' A -1 entry in ItemIndices is the combined channel added by ToggleCell; it has no
                ' device, so it gets a fixed caption.
                If ItemIndices(rowIndex) >= 0 Then
                    caption = GetItem(rowIndex).DisplayName
                Else
                    caption = StringResolver.Lookup(-2108114162)
                End If

                nameBox = New TextBox() With {
                    .Text = caption,
                    .VerticalAlignment = System.Windows.VerticalAlignment.Center,
                    .Padding = New Thickness(3, 3, 10, 3),
                    .IsReadOnly = True,
                    .BorderThickness = New Thickness(0)
                }

                nameBox.SetResourceReference(Control.BackgroundProperty, StringResolver.Lookup(-2108114157))
                nameBox.SetResourceReference(Control.ForegroundProperty, StringResolver.Lookup(-2108052438))

                RowsPanel.Children.Add(nameBox)
                Grid.SetColumn(nameBox, 0)
                Grid.SetRow(nameBox, rowIndex)
            Next rowIndex
        End With
    End Sub

    ''' <summary>
    ''' When extra changes between 0 and 1, the single -1 entry in ItemIndices is added or removed,
    ''' and the board grows or shrinks by one row and one column. When extra stays the same, the
    ''' size stays the same. Charts and profiles are then rebuilt, since the columns may have
    ''' changed.
    ''' </summary>
    Friend Sub ToggleCell(spare As Integer, extra As Integer)
        With Board
            .SetSpare(spare)

            If .GetExtra() = 0L AndAlso extra = 1 Then
                ItemIndices.Add(-1)
                .Rows += 1L
                .SetColumns(.GetColumns() + 1L)
            ElseIf .GetExtra() = 1L AndAlso extra = 0 Then
                ItemIndices.Remove(-1)
                .Rows -= 1L
                .SetColumns(.GetColumns() - 1L)
            End If

            .SetExtra(extra)

            BuildRowCharts()
            ComputeProfiles(False)
        End With
    End Sub

    ''' <summary>
    ''' While busy, every control except the stop button is disabled, so settings cannot change
    ''' under the worker; going busy also switches to the progress view.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        If busy Then
            ShowStartMessage()
        End If
        _ribbon.GetFirstButton().IsEnabled = Not busy
        _ribbon.GetStopButton().IsEnabled = busy
        _ribbon.GetSecondaryCombo().IsEnabled = Not busy
        _ribbon.GetPrimaryCombo().IsEnabled = Not busy
        _ribbon.GetSecondaryGroup().IsEnabled = Not busy
        _ribbon.GetDisplayGroup().IsEnabled = Not busy
        _ribbon.GetValueGroup().IsEnabled = Not busy
        _ribbon.GetOptionsGroup().IsEnabled = Not busy
        _ribbon.GetToolsGroup().IsEnabled = Not busy
        _ribbon.GetActionsGroup().IsEnabled = Not busy
    End Sub

    Friend Sub RefreshProfiles()
        ComputeProfiles(False)
    End Sub

    ''' <summary>
    ''' Adds into one thread's Partial the absolute difference between each pair of neighbouring
    ''' sector scores in channel _profileRow. Each difference is keyed by the later sector's
    ''' absolute number modulo SliceLength. A pair is skipped when either score is 0.
    ''' </summary>
    Private Sub AccumulateDifferences(index As Integer, part As [Partial])
        Dim remapped As Series = SeriesList(index).Remap(ItemIndices)
        Dim samples As Single() = remapped.Channels(_profileRow)
        Dim previous As Single = samples(0)
        ' Absolute sector of sample 1: for a block at 4 MiB, SampleLength \ 512 = 8192, so sample
        ' 1 is sector 8193 and lands in slot 8193 And 4095 = 1.
        Dim position As Long = remapped.SampleLength \ 512L + 1L
        Dim current As Single
        Dim slot As Integer
        Dim mask As Long = SliceLength - 1L
        Dim weights As Single() = part.Weights
        Dim counts As Long() = part.Counts

        For sampleIndex As Integer = 1 To samples.Length - 1
            current = samples(sampleIndex)
            If current <> 0F AndAlso previous <> 0F Then
                Dim difference As Single = Math.Abs(current - previous)
                slot = CInt(position And mask)
                weights(slot) += difference
                counts(slot) += 1L
            End If
            previous = current
            position += 1L
        Next sampleIndex
    End Sub

    ''' <summary>
    ''' For each board column, sums AccumulateDifferences over all series in parallel, averages each
    ''' slot and shifts the result so its minimum is 0. The mean of these column profiles, shifted
    ''' the same way, becomes _profile. With no series, every slot stays 0. With autoSelect set,
    ''' SelectBestPeriod may change the divisor combo before PushSettings reads it.
    ''' </summary>
    Friend Sub ComputeProfiles(autoSelect As Boolean)
        With Board
            Dim minimum As Single
            Dim profile As Single()
            Dim line As String
            Dim gate As SizeFormatter.LockHandle

            _profile = New Single(CInt(SliceLength - 1)) {}
            _rowProfiles = New Single(CInt(.GetColumns() - 1))() {}
            gate = New SizeFormatter.LockHandle()

            ' The counter is fixed while Parallel.For runs, because Parallel.For returns only
            ' after every iteration and merge have finished.
            For _profileRow = 0 To CInt(.GetColumns() - 1)
                profile = New Single(CInt(SliceLength - 1)) {}
                Dim sums As Single() = New Single(CInt(SliceLength - 1)) {}
                Dim hitCounts As Long() = New Long(CInt(SliceLength - 1)) {}

                ' Each worker thread fills its own Partial, so the loop body takes no lock; only
                ' the merge into sums and hitCounts holds gate.
                Parallel.For(Of [Partial])(0, SeriesList.Count,
                    Function() New [Partial](SliceLength),
                    Function(seriesIndex As Integer, state As ParallelLoopState, part As [Partial])
                        AccumulateDifferences(seriesIndex, part)
                        Return part
                    End Function,
                    Sub(part As [Partial])
                        SyncLock gate
                            For slot As Integer = 0 To CInt(SliceLength - 1)
                                hitCounts(slot) += part.Counts(slot)
                                sums(slot) += part.Weights(slot)
                            Next slot
                        End SyncLock
                    End Sub)

                For slot As Integer = 0 To CInt(SliceLength - 1)
                    ' A slot that no pair ever hit is set to 0 instead of being divided by zero.
                    If hitCounts(slot) = 0L Then
                        profile(slot) = 0F
                    Else
                        profile(slot) = sums(slot) / hitCounts(slot)
                    End If
                Next slot

                ' Subtracting the minimum makes each profile bottom out at 0, so charts and the
                ' peak test compare shapes rather than offsets; for example, slots (5, 7, 6)
                ' become (0, 2, 1).
                minimum = profile(0)
                For slot As Integer = 1 To CInt(SliceLength - 1)
                    minimum = Math.Min(profile(slot), minimum)
                Next slot

                For slot As Integer = 0 To CInt(SliceLength - 1)
                    profile(slot) -= minimum
                Next slot

                _rowProfiles(_profileRow) = profile
            Next

            For rowIndex As Integer = 0 To CInt(.GetColumns() - 1)
                Dim rowProfile As Single() = _rowProfiles(rowIndex)
                For slot As Integer = 0 To CInt(SliceLength - 1)
                    ' Each column weighs 1 / column count, so _profile is their plain mean.
                    _profile(slot) += rowProfile(slot) / .GetColumns()
                Next slot
            Next rowIndex

            minimum = _profile(0)
            For slot As Integer = 1 To CInt(SliceLength - 1)
                minimum = Math.Min(_profile(slot), minimum)
            Next slot

            For slot As Integer = 0 To CInt(SliceLength - 1)
                _profile(slot) -= minimum
            Next slot

            For slot As Integer = 0 To CInt(SliceLength - 1)
                line = String.Format(StringResolver.Lookup(-2108113934), slot)
                For rowIndex As Integer = 0 To CInt(.GetColumns() - 1)
                    line &= String.Format(StringResolver.Lookup(-2108113971), _rowProfiles(rowIndex)(slot))
                Next rowIndex
                line &= String.Format(StringResolver.Lookup(-2108113965), _profile(slot))
                TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next slot

            For diskIndex As Integer = 0 To Items.Count - 1
                TraceLog.WriteToFile(StringResolver.Lookup(-2108114004), diskIndex, Totals(diskIndex), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next diskIndex

            TraceLog.WriteToFile(StringResolver.Lookup(-2108114043), ZeroCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            If autoSelect Then
                SelectBestPeriod()
            End If

            Chart.SetSamples(_profile)
            For rowIndex As Integer = 0 To CInt(.GetColumns() - 1)
                _rowCharts(rowIndex).SetSamples(_rowProfiles(rowIndex))
            Next rowIndex

            ' PushSettings reads the divisor combo again, so a period chosen just above takes
            ' effect here.
            PushSettings()
        End With
    End Sub

    ''' <summary>
    ''' EstimatePeriod overwrites the value box with the best offset for the current divisor before
    ''' _stripeIndex is read back from it, so any typed offset is replaced each time this runs.
    ''' </summary>
    Friend Sub PushSettings()
        _stripeCount = Long.Parse(DirectCast(_ribbon.GetDivisorCombo().SelectedItem, ComboBoxItem).Tag.ToString())
        EstimatePeriod()
        _stripeIndex = CLng(_ribbon.GetValueText().Text)

        Chart.SetStripeCount(_stripeCount)
        Chart.SetStripeIndex(_stripeIndex)

        For rowIndex As Integer = 0 To CInt(Board.GetColumns() - 1)
            _rowCharts(rowIndex).SetStripeCount(_stripeCount)
            _rowCharts(rowIndex).SetStripeIndex(_stripeIndex)
        Next rowIndex

        RedrawCharts()
    End Sub

    ''' <summary>
    ''' Only the view whose toggle is checked is redrawn, with the first toggle taking precedence.
    ''' The third toggle rebuilds the layout, which runs ScoreLinks over every series again.
    ''' </summary>
    Private Sub RedrawCharts()
        If _ribbon.GetFirstToggle().IsChecked Then
            Chart.Redraw()
            Return
        End If

        If _ribbon.GetSecondToggle().IsChecked Then
            For rowIndex As Integer = 0 To CInt(Board.GetColumns() - 1)
                _rowCharts(rowIndex).Redraw()
            Next rowIndex
            Return
        End If

        If _ribbon.GetThirdToggle().IsChecked Then
            ShowLayoutView()
        End If
    End Sub

    ''' <summary>
    ''' Tries each period from CandidatePeriods with each start from 0 to period - 1, walking the
    ''' blocks at start, start + period, and so on. A block's first slot is a peak when none of the
    ''' next period - 1 slots, wrapping past the end, exceeds 0.8 times it. The first period and
    ''' start where every block is a peak selects the combo item with that Tag and returns. If no
    ''' item matches, the search goes on. Period 1 has nothing to compare, so it always passes.
    ''' </summary>
    Friend Sub SelectBestPeriod()
        Dim length As Integer = _profile.Length

        For candidate As Integer = 0 To CandidatePeriods.Length - 1
            Dim period As Integer = CandidatePeriods(candidate)
            If period <= length Then
                For start As Integer = 0 To period - 1
                    Dim blockCount As Integer = 0
                    Dim peakCount As Integer = 0
                    Dim position As Integer = start

                    Do While position < length
                        blockCount += 1
                        Dim exceeded As Boolean = False
                        ' Example: a first slot of 10 gives a threshold of 8, so one later slot of
                        ' 8.5 in the same block means the block has no peak.
                        Dim threshold As Single = CSng(_profile(position) * 0.8)
                        For offset As Integer = 1 To period - 1
                            If _profile((position + offset) Mod length) > threshold Then
                                exceeded = True
                                Exit For
                            End If
                        Next offset
                        If Not exceeded Then
                            peakCount += 1
                        End If
                        position += period
                    Loop

                    If peakCount = blockCount Then
                        TraceLog.LogMessage(StringResolver.Lookup(-2108114020), period, start, blockCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        For itemIndex As Integer = 0 To _ribbon.GetDivisorCombo().Items.Count - 1
                            If Long.Parse(DirectCast(_ribbon.GetDivisorCombo().Items(itemIndex), ComboBoxItem).Tag.ToString()) = period Then
                                _ribbon.GetDivisorCombo().SelectedIndex = itemIndex
                                Return
                            End If
                        Next itemIndex
                    End If
                Next start
            End If
        Next candidate
    End Sub

    ''' <summary>
    ''' Folds _profile onto _stripeCount bins by slot modulo the stripe count and writes the bin
    ''' with the largest sum into the value box; with 128 bins, slot 300 adds to bin 44. On ties the
    ''' lower bin wins, and if no sum is above 0 the result is 0.
    ''' </summary>
    Friend Sub EstimatePeriod()
        _stripeCount = Long.Parse(DirectCast(_ribbon.GetDivisorCombo().SelectedItem, ComboBoxItem).Tag.ToString())

        Dim sums As Single() = New Single(CInt(_stripeCount - 1)) {}
        Dim best As Single

        For slot As Integer = 0 To CInt(SliceLength - 1)
            sums(CInt(slot Mod _stripeCount)) += _profile(slot)
        Next slot

        best = 0F
        Dim bestIndex As Integer
        For index As Integer = 0 To CInt(_stripeCount - 1)
            If sums(index) > best Then
                bestIndex = index
                best = sums(index)
            End If
        Next index

        _ribbon.GetValueText().Text = CStr(bestIndex)
    End Sub

    Friend Overrides Sub FlushState()
    End Sub

    Friend Shared Sub Placeholder()
    End Sub

    ''' <summary>
    ''' Merges every series' ScoreSeries results into _linkScores and per-cell successor tallies.
    ''' When the board has spare cells, it marks the highest-scoring cells. It then stores each
    ''' cell's FirstKey in _bestLinks and logs counts and means.
    ''' </summary>
    Private Sub ScoreLinks()
        Dim arrows As ArrowBoard = Board
        Dim count As Integer
        Dim order As Integer()
        Dim scores As Double()
        Dim position As Integer
        Dim line As String
        Dim spare As Long
        Dim clock As New UptimeClock()
        Dim tallies As New List(Of FrequencyTable(Of Long))

        _linkScores = New Double(CInt(arrows.GetColumns() - 1), CInt(arrows.Rows - 1)) {}
        Dim counts As Long(,) = New Long(CInt(arrows.GetColumns() - 1), CInt(arrows.Rows - 1)) {}
        _bestLinks.Clear()

        For cell As Integer = 0 To CInt(arrows.CellCount - 1)
            tallies.Add(New FrequencyTable(Of Long)())
        Next cell

        Dim views As New List(Of SeriesView)
        views.AddRange(SeriesList)
        Dim syncRoot As New SizeFormatter.LockHandle()

        ' Each thread works on its own Aggregate; merging into the shared arrays and tallies
        ' happens under syncRoot.
        Parallel.ForEach(Of SeriesView, Aggregate)(views,
            Function() New Aggregate(CInt(arrows.GetColumns()), CInt(arrows.Rows)),
            Function(view As SeriesView, state As ParallelLoopState, index As Long, part As Aggregate)
                ScoreSeries(part, view)
                Return part
            End Function,
            Sub(part As Aggregate)
                SyncLock syncRoot
                    For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                        For row As Integer = 0 To CInt(arrows.Rows - 1)
                            _linkScores(column, row) += part.Sums(column, row)
                            counts(column, row) += part.Hits(column, row)
                        Next row
                    Next column
                    For cell As Integer = 0 To CInt(arrows.CellCount - 1)
                        tallies(cell).AddAll(part.Tallies(cell))
                    Next cell
                End SyncLock
            End Sub)

        For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
            For row As Integer = 0 To CInt(arrows.Rows - 1)
                If counts(column, row) = 0L Then
                    _linkScores(column, row) = 0.0
                Else
                    _linkScores(column, row) = _linkScores(column, row) / counts(column, row)
                End If
            Next row
        Next column

        ' Every cell is cleared to Unknown first, so marks from an earlier run do not survive.
        For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
            For row As Integer = 0 To CInt(arrows.Rows - 1)
                arrows.SetCell(row, column, ArrowBoard.CellState.Unknown)
            Next row
        Next column

        ' Cells are numbered row * columns + column, as in ScoreSeries and BuildLayout. Array.Sort
        ' reorders order in step with scores, and reversing both puts the highest mean first.
        If arrows.GetSpare() > 0L Then
            count = CInt(arrows.GetColumns())
            order = New Integer(count * count - 1) {}
            scores = New Double(count * count - 1) {}
            position = 0

            For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                For row As Integer = 0 To CInt(arrows.Rows - 1)
                    order(position) = row * count + column
                    scores(position) = _linkScores(column, row)
                    position += 1
                Next row
            Next column

            Array.Sort(scores, order)
            Array.Reverse(scores)
            Array.Reverse(order)

            For index As Integer = 0 To count - 1
                TraceLog.WriteToFile(StringResolver.Lookup(-2108114359), order(index), scores(index), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next index

            spare = arrows.GetSpare()
            ' Example with 3 columns: one spare marks the 3 best cells; two spares cross the 3
            ' best and mark the next 3. Any other spare count throws EngineException.
            Select Case spare
                Case 1L
                    For index As Integer = 0 To count - 1
                        arrows.SetCellByIndex(order(index), ArrowBoard.CellState.Marked)
                    Next index
                Case 2L
                    For index As Integer = 0 To count - 1
                        arrows.SetCellByIndex(order(index), ArrowBoard.CellState.Crossed)
                    Next index
                    For index As Integer = count To 2 * count - 1
                        arrows.SetCellByIndex(order(index), ArrowBoard.CellState.Marked)
                    Next index
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End If

        For cell As Integer = 0 To CInt(arrows.CellCount - 1)
            _bestLinks.Add(CInt(tallies(cell).FirstKey()))
        Next cell

        TraceLog.WriteToFile(StringResolver.Lookup(-2108114381), clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108114407), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Two tables follow, one line per stripe row: first the hit counts, then the mean scores.
        For row As Integer = 0 To CInt(arrows.Rows - 1)
            line = String.Format(StringResolver.Lookup(-2108114186), row)
            For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                line &= String.Format(StringResolver.Lookup(-2108114234), counts(column, row))
            Next column
            TraceLog.WriteToFile(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next row

        For row As Integer = 0 To CInt(arrows.Rows - 1)
            line = String.Format(StringResolver.Lookup(-2108114186), row)
            For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                line &= String.Format(StringResolver.Lookup(-2108114230), _linkScores(column, row))
            Next column
            TraceLog.WriteToFile(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next row
    End Sub

    ''' <summary>
    ''' Adds one series' evidence to part, using only stripes that start at or after the first
    ''' sector congruent to _stripeIndex modulo _stripeCount.
    ''' </summary>
    Private Sub ScoreSeries(part As Aggregate, view As SeriesView)
        With Board
            Dim remapped As Series = view.Remap(ItemIndices)
            Dim first As Long = remapped.SampleLength \ 512L
            Dim modulus As Long = _stripeCount
            Dim wrappedFirst As Long = first
            Dim wrappedOffset As Long = _stripeIndex

            ' Negative values are raised by whole multiples of the modulus, because Mod keeps the
            ' sign of its left operand in VB and residues must compare in 0..modulus-1.
            If wrappedOffset < 0L Then
                wrappedOffset += ((0L - wrappedOffset) \ modulus + 1L) * modulus
            End If
            If wrappedFirst < 0L Then
                wrappedFirst += ((0L - wrappedFirst) \ modulus + 1L) * modulus
            End If

            ' Example: first 8192, _stripeCount 128, _stripeIndex 5 gives 8192 Mod 128 = 0, shift
            ' = 8315 Mod 128 = 123, aligned = 8192 + 128 - 123 = 8197, and 8197 Mod 128 = 5.
            Dim aligned As Long
            If wrappedFirst Mod modulus = wrappedOffset Mod modulus Then
                aligned = first
            Else
                Dim shift As Long = (first + modulus - _stripeIndex) Mod modulus
                Dim candidate As Long = first + modulus - shift
                Trace.Assert(candidate Mod modulus = _stripeIndex Mod modulus)
                Trace.Assert(candidate >= first)
                aligned = candidate
            End If

            ' First pass: every sample of each whole stripe inside the 8192-sector block adds to
            ' the Sums and Hits of its column and stripe row. The row is ((position -
            ' _stripeIndex) \ _stripeCount) Mod Rows, so with 4 rows the stripe at 8197 is row 64
            ' Mod 4 = 0.
            Dim position As Long = aligned
            Do While position + _stripeCount <= first + 8192L
                Dim stripe As Long = (position - _stripeIndex) \ _stripeCount Mod .Rows
                For column As Integer = 0 To CInt(.GetColumns() - 1)
                    For offset As Integer = 0 To CInt(_stripeCount - 1)
                        part.Sums(column, CInt(stripe)) += remapped.Channels(column)(CInt(position + offset - first))
                        part.Hits(column, CInt(stripe)) += 1L
                    Next offset
                Next column
                position += _stripeCount
            Loop

            ' Second pass: the last sample of each column's stripe is compared with the first
            ' sample of every other column in the same stripe and of every column in the next
            ' stripe. The nearest value, with later candidates winning ties, becomes the target
            ' counted in that cell's tally. nextIndex may reach 8192, which the extra 16 KiB of
            ' samples covers.
            Dim lastPosition As Long = aligned + _stripeCount - 1L
            Dim nextPosition As Long = aligned + _stripeCount
            Dim currentStripe As Long = (aligned - _stripeIndex) \ _stripeCount Mod .Rows
            Dim nextStripe As Long = (currentStripe + 1L) Mod Board.Rows
            Dim startIndex As Long = aligned - first
            Dim endIndex As Long = lastPosition - first
            Dim nextIndex As Long = nextPosition - first

            Do While nextIndex <= 8192L
                For column As Long = 0L To Board.GetColumns() - 1L
                    Dim cell As Long = currentStripe * .GetColumns() + column
                    Dim value As Single = remapped.Channels(CInt(column))(CInt(endIndex))
                    ' A column whose stripe ends in a zero score adds nothing to its tally.
                    If value <> 0F Then
                        Dim closest As Single = Single.PositiveInfinity
                        Dim target As Long = -1L
                        For other As Long = 0L To .GetColumns() - 1L
                            If other <> column Then
                                Dim difference As Single = Math.Abs(value - remapped.Channels(CInt(other))(CInt(startIndex)))
                                If Not (difference > closest) Then
                                    closest = difference
                                    target = currentStripe * .GetColumns() + other
                                End If
                            End If
                        Next other
                        For other As Long = 0L To .GetColumns() - 1L
                            Dim difference As Single = Math.Abs(value - remapped.Channels(CInt(other))(CInt(nextIndex)))
                            If Not (difference > closest) Then
                                closest = difference
                                target = nextStripe * .GetColumns() + other
                            End If
                        Next other
                        If target >= 0L Then
                            part.Tallies(CInt(cell)).Add(target, 1L)
                        End If
                    End If
                Next column
                currentStripe = (currentStripe + 1L) Mod .Rows
                nextStripe = (nextStripe + 1L) Mod .Rows
                startIndex += _stripeCount
                endIndex += _stripeCount
                nextIndex += _stripeCount
            Loop
        End With
    End Sub

    ''' <summary>
    ''' Turns the marks and best links into board row values: -2 for marked cells, -3 for crossed
    ''' ones when there are two spares, and otherwise the cell's best link target. It then follows
    ''' those links from one head and enables the actions only if the walk closes after exactly
    ''' Leftover steps.
    ''' </summary>
    Private Sub BuildLayout()
        _ribbon.GetApplyButton().IsEnabled = False
        _ribbon.GetApplyTip().DisableReason = StringResolver.Lookup(-2108114215)

        ScoreLinks()

        With Board
            For column As Integer = 0 To CInt(.GetColumns() - 1)
                For row As Integer = 0 To CInt(.Rows - 1)
                    Dim cell As Long = row * .GetColumns() + column
                    Board.SetRowValue(cell, -1L)
                    If .GetSpare() = 1L AndAlso .GetCell(row, column) = ArrowBoard.CellState.Marked Then
                        .SetRowValue(cell, -2L)
                    ElseIf Board.GetSpare() = 2L AndAlso .GetCell(row, column) = ArrowBoard.CellState.Marked Then
                        .SetRowValue(cell, -2L)
                    ElseIf .GetSpare() = 2L AndAlso .GetCell(row, column) = ArrowBoard.CellState.Crossed Then
                        .SetRowValue(cell, -3L)
                    Else
                        .SetRowValue(cell, _bestLinks(CInt(cell)))
                        .SetCell(row, column, ArrowBoard.CellState.Unknown)
                    End If
                Next row
            Next column

            ' The head is the single row-0 target reached from the last row. If two columns of the
            ' last row point into row 0, head becomes -1 and the walk below does nothing.
            Dim head As Integer = -1
            For column As Integer = 0 To CInt(.GetColumns() - 1)
                Dim lastCell As Integer = CInt((.Rows - 1L) * .GetColumns() + column)
                Dim target As Integer = CInt(.GetRowValue(lastCell))
                If target >= 0 AndAlso CInt(target \ .GetColumns()) = 0 Then
                    If head >= 0 Then
                        head = -1
                        Exit For
                    End If
                    head = target
                End If
            Next column

            Dim firstHead As Integer = head
            Dim stepIndex As Integer
            ' Each step labels the cell and moves on to its row value. The walk stops early at a
            ' negative index or row value, or at a cell that is no longer Unknown.
            For stepIndex = 1 To CInt(.Leftover)
                If head < 0 OrElse .GetCellByIndex(head) <> ArrowBoard.CellState.Unknown OrElse .GetRowValue(head) < 0L Then
                    Exit For
                End If
                .SetCellByIndex(head, CType(stepIndex, ArrowBoard.CellState))
                Dim headRow As Integer = CInt(head \ .GetColumns())
                Dim headColumn As Integer = CInt(head Mod .GetColumns())
                .SetCell(headRow, headColumn, CType(stepIndex - 1, ArrowBoard.CellState))
                head = CInt(.GetRowValue(head))
            Next

            _ribbon.GetActionsGroup().IsEnabled = False
            _ribbon.GetActionTip().DisableReason = StringResolver.Lookup(-2108114303)

            ' A For loop that runs to its end leaves stepIndex at Leftover + 1 (4 for Leftover 3);
            ' together with head returning to firstHead, this means the links formed one closed
            ' cycle. Apply is offered only with fewer than two spares and while the layout view is
            ' shown.
            If firstHead = head AndAlso firstHead >= 0 AndAlso stepIndex = .Leftover + 1L Then
                If .GetSpare() < 2L Then
                    _ribbon.GetApplyButton().IsEnabled = _ribbon.GetThirdToggle().IsChecked.Equals(True)
                End If
                _ribbon.GetActionsGroup().IsEnabled = True
            End If
        End With

        Board.Redraw()
    End Sub

    ''' <summary>
    ''' Turns the board into a column order, reorders ItemIndices by it and recomputes the profiles.
    ''' A ValidationException from any check is shown to the user and leaves ItemIndices unchanged.
    ''' </summary>
    Friend Sub ApplyPermutation()
        Dim arrows As ArrowBoard = Board
        Try
            Dim order As Integer() = New Integer(CInt(arrows.GetColumns() - 1)) {}

            Select Case arrows.GetSpare()
                ' With no spare, sorting row 0's cell states gives the order, and every other row
                ' must sort its columns the same way; row 0 states (2, 0, 1) give order (1, 2, 0).
                Case 0L
                    Dim keys As Integer() = New Integer(CInt(arrows.GetColumns() - 1)) {}
                    For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                        order(column) = column
                    Next column
                    For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                        keys(column) = CInt(arrows.GetCell(0L, column))
                    Next column
                    Array.Sort(keys, order)

                    For row As Integer = 1 To CInt(arrows.Rows - 1)
                        Dim rowOrder As Integer() = New Integer(CInt(arrows.GetColumns() - 1)) {}
                        For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                            rowOrder(column) = column
                        Next column
                        For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                            keys(column) = CInt(arrows.GetCell(row, column))
                        Next column
                        Array.Sort(keys, rowOrder)
                        For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                            If rowOrder(column) <> order(column) Then
                                Throw New ValidationException(String.Format(StringResolver.Lookup(-2108113555), row))
                            End If
                        Next column
                    Next row

                Case 1L
                    ' With one spare, the board must be square, and the default indexer must give
                    ' each column a distinct, non-negative value.
                    If arrows.GetColumns() <> arrows.Rows Then
                        Throw New ValidationException(StringResolver.Lookup(-2108113619))
                    End If

                    For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                        If arrows(column) < 0L Then
                            Throw New ValidationException(StringResolver.Lookup(-2108113461))
                        End If
                    Next column

                    Dim used As Boolean() = New Boolean(CInt(arrows.Rows - 1)) {}
                    For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                        If used(CInt(arrows(column))) Then
                            Throw New ValidationException(StringResolver.Lookup(-2108113511))
                        End If
                        used(CInt(arrows(column))) = True
                    Next column

                    ' The column with value v goes to position columns - 1 - v; values (0, 2, 1)
                    ' over 3 columns give order (1, 2, 0).
                    For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                        order(CInt(arrows.GetColumns() - arrows(column) - 1L)) = column
                    Next column

                    Dim cells As Long(,) = New Long(CInt(arrows.Rows - 1), CInt(arrows.GetColumns() - 1)) {}
                    For row As Integer = 0 To CInt(arrows.Rows - 1)
                        For column As Integer = 0 To CInt(arrows.GetColumns() - 1)
                            cells(row, column) = CInt(arrows.GetCell(row, order(column)))
                        Next column
                    Next row

                    ' Over the reordered rows, counts adjacent pairs of non-negative states that
                    ' rise against those that do not, with equal pairs counted as falling; if
                    ' falling wins, the order is reversed.
                    Dim ascending As Integer = 0
                    Dim descending As Integer = 0
                    For row As Integer = 0 To CInt(arrows.Rows - 1)
                        For column As Integer = 0 To CInt(arrows.GetColumns() - 2)
                            Dim current As Long = cells(row, column)
                            Dim following As Long = cells(row, column + 1)
                            If Not (current < 0L Or following < 0L) Then
                                If current < following Then
                                    ascending += 1
                                Else
                                    descending += 1
                                End If
                            End If
                        Next column
                    Next row

                    TraceLog.WriteToFile(StringResolver.Lookup(-2108113884), ascending, descending, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    If descending > ascending Then
                        Array.Reverse(order)
                    End If

                Case Else
                    Throw New ValidationException(StringResolver.Lookup(-2108113892))
            End Select

            ' reordered(i) takes ItemIndices(order(i)), so a -1 entry moves with its column.
            Dim reordered As Integer() = New Integer(ItemIndices.Count - 1) {}
            For index As Integer = 0 To ItemIndices.Count - 1
                reordered(index) = ItemIndices(order(index))
            Next index
            ItemIndices.Clear()
            ItemIndices.AddRange(reordered)

            RefreshProfiles()
        Catch ex As ValidationException
            Dialogs.CreateMessage(ex.Message, StringResolver.Lookup(-2108086407), MessageBoxImage.Hand)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Builds the layout from the scores and lists the disks in their current column order.
    ''' </summary>
    Private Sub ShowLayoutView()
        Dim names As New List(Of String)
        BuildLayout()
        For column As Integer = 0 To ItemIndices.Count - 1
            ' Column i shows GetItem(i)'s name, or the fixed caption when ItemIndices(i) is -1.
            names.Add(If(ItemIndices(column) >= 0, GetItem(column).DisplayName, StringResolver.Lookup(-2108114162)))
        Next column
        ResultList.ItemsSource = names
    End Sub

    ''' <summary>
    ''' Shows progress in tenths of a percent: Completed / MaxThreads × 1000, clamped to 0..1000,
    ''' with 1000 when done or when MaxThreads is 0. For example, 37 of 512 gives 72 and a status of
    ''' 7. Nothing is shown while Helpers.TraceEnabled is set.
    ''' </summary>
    Private Sub OnProgressTick(sender As Object, e As EventArgs)
        Dim view As ProgressView = Progress
        Dim done As Long = Completed
        Dim total As Long = MaxThreads
        Dim updater As New ProgressView.ProgressUpdater()
        updater._owner = view

        If Not Helpers.TraceEnabled Then
            updater._percent = 0
            If done >= total Or total = 0L Then
                updater._percent = 1000
            Else
                Dim rounded As Integer = CInt(done / total * 1000.0)
                If rounded > 1000 Then
                    updater._percent = 1000
                ElseIf rounded < 0 Then
                    updater._percent = 0
                Else
                    updater._percent = rounded
                End If
            End If
            updater._status = String.Format(StringResolver.Lookup(-2108146690), updater._percent \ 10)
            ' Runs updater.Apply on the application's dispatcher and waits for it to finish.
            Application.Current.Dispatcher.Invoke(New Action(AddressOf updater.Apply))
        End If
    End Sub

    ''' <summary>
    ''' Reads the memory and mode choices, sets the block target, shows zero progress and starts
    ''' RunSearch on a new thread. The ribbon stays locked until RunSearch unlocks it.
    ''' </summary>
    Friend Sub StartSearch()
        CancelRequested = False
        _memoryGigabytes = CLng(DirectCast(_ribbon.GetPrimaryCombo().SelectedItem, ComboBoxItem).Tag)
        ' The combo index is cast directly, so the combo's items must stay in SearchMode order.
        _searchMode = CType(_ribbon.GetSecondaryCombo().SelectedIndex, SearchMode)
        ' The smaller of 256 blocks per GiB chosen and half the 4 MiB blocks in _usableSize; 2 GiB
        ' over 100 GiB usable gives min(512, 12799) = 512.
        MaxThreads = CInt(Math.Min(_memoryGigabytes * 1073741824L \ 4194304L, _usableSize \ 4194304L \ 2L))
        Completed = 0

        Dim view As ProgressView = Progress
        Dim done As Long = 0L
        Dim total As Long = 1L
        Dim updater As New ProgressView.ProgressUpdater()
        updater._owner = view

        ' Same formula as OnProgressTick with 0 done of 1, so the bar always starts at 0.
        If Not Helpers.TraceEnabled Then
            updater._percent = 0
            If done >= total Or total = 0L Then
                updater._percent = 1000
            Else
                Dim rounded As Integer = CInt(done / total * 1000.0)
                If rounded > 1000 Then
                    updater._percent = 1000
                ElseIf rounded < 0 Then
                    updater._percent = 0
                Else
                    updater._percent = rounded
                End If
            End If
            updater._status = String.Format(StringResolver.Lookup(-2108146690), updater._percent \ 10)
            Application.Current.Dispatcher.Invoke(New Action(AddressOf updater.Apply))
        End If

        _progressTimer.Start()
        SetBusy(True)

        _worker = New Thread(AddressOf RunSearch)
        _worker.Start()
    End Sub

    ''' <summary>
    ''' Each pass waits for the previous reads, swaps offsets and buffers, and chooses and starts
    ''' reading the next block. It then scores the block read in the previous pass, unless every
    ''' device returned only zeros. Only non-empty blocks count toward MaxThreads, so the loop also
    ''' ends after the last block or on cancel.
    ''' </summary>
    Friend Sub RunSearch()
        Dim blockIndex As Long
        Dim lastBlock As Long
        Dim tracker As New ProgressLog.ProgressTracker(StringResolver.Lookup(-2108113792), Items)

        Try
            Dim visited As IntervalSet
            Dim allZero As Boolean
            Dim visitedCount As Long = 0L
            Dim clock As New UptimeClock()

            SeriesList.Clear()
            ' Blocks are numbered 0..lastBlock; the 8 MiB held back in the constructor keeps the
            ' last block's 4 MiB + 16 KiB read inside every device.
            lastBlock = _usableSize \ 4194304L
            Completed = 0
            visited = New IntervalSet()
            _readOffset = -1L
            _workOffset = -1L

            If _readDone IsNot Nothing Then
                For Each doneEvent As AutoResetEvent In _readDone
                    doneEvent.Dispose()
                Next
            End If
            ' Created signalled, so the first pass's WaitOne calls return at once.
            _readDone = New AutoResetEvent(Items.Count - 1) {}
            For diskIndex As Integer = 0 To Items.Count - 1
                _readDone(diskIndex) = New AutoResetEvent(True)
            Next diskIndex

            ' Starts at -1 so Sequential mode's first pass reads block 0.
            blockIndex = -1L

            Do While Completed < MaxThreads AndAlso Not CancelRequested
                Dim view As SeriesView

                Dim total As Long = MaxThreads
                If total = 0L Then
                    total = 1L
                End If
                Dim fraction As Double = Completed / total
                If fraction <= 0.0 Then
                    fraction = 0.0
                ElseIf fraction >= 1.0 Then
                    fraction = 1.0
                End If
                tracker.UpdateProgress(fraction, String.Empty)

                For diskIndex As Integer = 0 To Items.Count - 1
                    _readDone(diskIndex).WaitOne()
                Next diskIndex

                ' After the swap, the work side holds the block whose reads were just waited on.
                ' On the first pass both offsets are -1, so nothing is scored.
                Dim offsetSwap As Long = _readOffset
                _readOffset = _workOffset
                _workOffset = offsetSwap

                Dim bufferSwap As Byte()() = _readBuffers
                _readBuffers = _workBuffers
                _workBuffers = bufferSwap

                If _searchMode = SearchMode.Random Then
                    If visitedCount >= lastBlock Then
                        ' Every block is visited: no read is issued, and the loop ends once the
                        ' block read in the previous pass is scored.
                        blockIndex = lastBlock + 1L
                    Else
                        Do
                            ' Draws again until Helpers.NextRandomLong returns an index not yet in
                            ' visited, or a cancel is requested.
                            blockIndex = Helpers.NextRandomLong(lastBlock)
                            If Not visited.Contains(blockIndex) Then
                                Exit Do
                            End If
                        Loop While Not CancelRequested
                    End If
                ElseIf _searchMode = SearchMode.Sequential Then
                    blockIndex += 1L
                Else
                    Throw New Helpers.EngineException()
                End If

                If blockIndex <= lastBlock Then
                    visited.Add(blockIndex)
                    visitedCount += 1L
                    _readOffset = blockIndex * 4194304L

                    ' Each device reads 4 MiB + 16 KiB at the same offset in parallel; a failed
                    ' read is logged and its event is still set, so the next pass does not wait
                    ' forever.
                    Parallel.For(0, Items.Count,
                        Sub(diskIndex As Integer)
                            If Not Items(diskIndex).TryReadCached(_readOffset, _readBuffers(diskIndex), _readBuffers(diskIndex).Length, 0, 0) Then
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108113377), diskIndex, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End If
                            _readDone(diskIndex).Set()
                        End Sub)
                End If

                If _workOffset >= 0L Then
                    allZero = True
                    For diskIndex As Integer = 0 To Items.Count - 1
                        Dim data As Byte() = _workBuffers(diskIndex)
                        Dim length As Long = data.Length
                        Dim isZero As Boolean

                        ' A buffer is all zero when its first byte is 0 and NativeCrypto.Compare
                        ' of the buffer against itself one byte later returns 0 over length - 1
                        ' bytes, since then each byte equals the next. The array is pinned so the
                        ' native call sees fixed addresses.
                        If length = 0L Then
                            isZero = True
                        ElseIf data(0) <> 0 Then
                            isZero = False
                        ElseIf length = 1L Then
                            isZero = True
                        Else
                            Dim handle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
                            Dim firstByte As IntPtr = handle.AddrOfPinnedObject()
                            Dim secondByte As IntPtr = New IntPtr(firstByte.ToInt64() + 1L)
                            Dim result As Integer = NativeCrypto.Compare(firstByte, secondByte, New IntPtr(length - 1L))
                            handle.Free()
                            isZero = (result = 0)
                        End If

                        If Not isZero Then
                            allZero = False
                            Exit For
                        End If
                    Next diskIndex

                    If Not (allZero Or CancelRequested) Then
                        view = New SeriesView(_workOffset, Items.Count)

                        ' Combined channel: for each of 257 chunks of 16 KiB, disk 0's bytes are
                        ' copied into a pooled scratch buffer, and each later disk's chunk is
                        ' passed with it to NativeCrypto.RX. NativeCrypto.RE then yields a flag
                        ' and a score for each of the chunk's 32 sectors, stored at chunk * 32 +
                        ' sector. This runs as a task alongside the per-disk scoring below.
                        Dim xorTask As Task = Task.Run(
                            Sub()
                                Parallel.For(Of ScratchBuffer)(0, 257,
                                    Function() ScratchBuffer.Pool.Rent(),
                                    Function(chunk As Integer, state As ParallelLoopState, buffer As ScratchBuffer)
                                        Dim offset As Integer = CInt(chunk * 16384L)
                                        Array.Copy(_workBuffers(0), CLng(offset), buffer.Data, 0L, 16384L)
                                        For diskIndex As Integer = 1 To Items.Count - 1
                                            NativeCrypto.RX(buffer.Data, _workBuffers(diskIndex), 0, offset, 16384)
                                        Next diskIndex
                                        NativeCrypto.RE(buffer.Data, 0, 32, buffer.Flags, buffer.Scores)
                                        For sector As Integer = 0 To 31
                                            If buffer.Flags(sector) = 0 Then
                                                Interlocked.Increment(ZeroCount)
                                            End If
                                            view.ZeroChannel(chunk * 32 + sector) = CSng(buffer.Scores(sector))
                                        Next sector
                                        Return buffer
                                    End Function,
                                    Sub(buffer As ScratchBuffer) ScratchBuffer.Pool.[Return](buffer))
                            End Sub)

                        ' Per-disk channels: the same NativeCrypto.RE call runs directly on each
                        ' device's buffer; sectors flagged 0 are counted per thread and added to
                        ' Totals when that thread finishes.
                        Parallel.For(0, Items.Count,
                            Sub(diskIndex As Integer)
                                Dim input As Byte() = _workBuffers(diskIndex)
                                Dim output As Single() = view.Channels(diskIndex)
                                Parallel.For(Of ScratchBuffer)(0, 257,
                                    Function() ScratchBuffer.Pool.Rent(),
                                    Function(chunk As Integer, state As ParallelLoopState, buffer As ScratchBuffer)
                                        Dim offset As Integer = CInt(chunk * 16384L)
                                        NativeCrypto.RE(input, offset, 32, buffer.Flags, buffer.Scores)
                                        For sector As Integer = 0 To 31
                                            If buffer.Flags(sector) = 0 Then
                                                buffer.Count += 1L
                                            End If
                                            output(chunk * 32 + sector) = CSng(buffer.Scores(sector))
                                        Next sector
                                        Return buffer
                                    End Function,
                                    Sub(buffer As ScratchBuffer)
                                        Interlocked.Add(Totals(diskIndex), buffer.Count)
                                        ScratchBuffer.Pool.[Return](buffer)
                                    End Sub)
                            End Sub)

                        ' The view joins SeriesList and counts as completed only after both kinds
                        ' of channel are filled.
                        xorTask.Wait()
                        SeriesList.Add(view)
                        Completed += 1
                    End If
                End If
                ' Reached after the pass that scores the final block when no further read was
                ' issued.
                If blockIndex > lastBlock Then
                    Exit Do
                End If
            Loop

            If blockIndex <= lastBlock Then
                For diskIndex As Integer = 0 To Items.Count - 1
                    _readDone(diskIndex).WaitOne()
                Next diskIndex
            End If

            tracker.Notify()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108113764), Items.Count, _memoryGigabytes, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Back on the UI thread: unlock the ribbon, read the stripe settings, recompute the
            ' profiles with automatic period choice and show the mean-profile view.
            Application.Current.Dispatcher.Invoke(New Action(
                Sub()
                    SetBusy(False)
                    _stripeCount = Long.Parse(DirectCast(_ribbon.GetDivisorCombo().SelectedItem, ComboBoxItem).Tag.ToString())
                    _stripeIndex = CLng(_ribbon.GetValueText().Text)
                    ComputeProfiles(True)
                    ShowCompleteMessage()
                End Sub))
        Finally
            ' The timer is stopped through its own dispatcher, since this code runs on the worker
            ' thread; clearing _worker lets TryStart succeed again even if the search threw.
            _progressTimer.Dispatcher.BeginInvoke(New Action(AddressOf _progressTimer.Stop))
            _worker = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Tip texts depend on the panel shown. In the progress view all four tips get one reason.
    ''' Outside the layout view Apply is disabled with its own reasons. In the layout view, halve
    ''' and double share a single reason.
    ''' </summary>
    Private Sub UpdateTips()
        If TopPanel.Visibility = Visibility.Visible Then
            _ribbon.GetHalveTip().DisableReason = StringResolver.Lookup(-2108113075)
            _ribbon.GetDoubleTip().DisableReason = StringResolver.Lookup(-2108113075)
            _ribbon.GetApplyTip().DisableReason = StringResolver.Lookup(-2108113075)
            _ribbon.GetActionTip().DisableReason = StringResolver.Lookup(-2108113075)
            Return
        End If

        _ribbon.GetHalveTip().DisableReason = StringResolver.Lookup(-2108113108)
        _ribbon.GetDoubleTip().DisableReason = StringResolver.Lookup(-2108113137)

        If DetailPanel.Visibility <> Visibility.Visible Then
            _ribbon.GetApplyButton().IsEnabled = False
            _ribbon.GetApplyTip().DisableReason = StringResolver.Lookup(-2108112918)
            _ribbon.GetActionTip().DisableReason = StringResolver.Lookup(-2108112985)
            Return
        End If

        _ribbon.GetHalveTip().DisableReason = StringResolver.Lookup(-2108112998)
        _ribbon.GetDoubleTip().DisableReason = StringResolver.Lookup(-2108112998)
    End Sub

    Friend Sub ShowStartMessage()
        ShowView(0)
    End Sub

    Friend Sub ShowCompleteMessage()
        ShowView(1)
    End Sub

    Friend Sub ShowErrorMessage()
        ShowView(2)
    End Sub

    Friend Sub ShowCancelMessage()
        ShowView(3)
    End Sub

    Friend Sub ShowHelpMessage()
        Dim args As Object() = New Object(0) {}
        args(0) = Me
        ' Passes this window as the only argument to the script host's csh call, along with a
        ' fixed resource key.
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "5F@k+T:VUD", args)
    End Sub

    ''' <summary>
    ''' View 0 shows the search's progress, 1 the mean profile, 2 the profile of each disk and 3 the
    ''' layout board; the toggle of the view shown is checked. Outside the layout view the actions
    ''' stay off, and in it the slice length cannot change.
    ''' </summary>
    Private Sub ShowView(view As Integer)
        TopPanel.Visibility = If(view = 0, Visibility.Visible, Visibility.Collapsed)
        MiddlePanel.Visibility = If(view = 1 OrElse view = 2, Visibility.Visible, Visibility.Collapsed)
        Chart.Visibility = If(view = 1, Visibility.Visible, Visibility.Collapsed)
        BottomPanel.Visibility = If(view = 2, Visibility.Visible, Visibility.Collapsed)
        DetailPanel.Visibility = If(view = 3, Visibility.Visible, Visibility.Collapsed)
        _ribbon.GetFirstToggle().IsChecked = view = 1
        _ribbon.GetSecondToggle().IsChecked = view = 2
        _ribbon.GetThirdToggle().IsChecked = view = 3
        _ribbon.GetSecondaryGroup().IsEnabled = view <> 3
        _ribbon.GetActionsGroup().IsEnabled = False
        ' The toggles are set first, so RedrawCharts draws the view just shown; for view 3 that
        ' rebuilds the layout.
        RedrawCharts()
        UpdateTips()
    End Sub

    Private Sub ResultList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Board.SelectedRow = ResultList.SelectedIndex
    End Sub

    Friend Class Series
        ''' <summary>
        ''' Holds the block's byte offset on the devices, not a length; users divide it by 512 to
        ''' get the absolute sector of sample 0.
        ''' </summary>
        Friend SampleLength As Long
        ''' <summary>
        ''' Channels(i) holds one score per sector for device i; ZeroChannel holds the combined
        ''' channel.
        ''' </summary>
        Friend Channels As Single()()
        Friend ZeroChannel As Single()
    End Class

    Partial Friend NotInheritable Class SeriesView
        Inherits Series

        ''' <summary>
        ''' One sample per sector of the 4 MiB block read at offset and of the 16 KiB after it.
        ''' </summary>
        Friend Sub New(offset As Long, channelCount As Integer)
            SampleLength = offset
            Channels = New Single(channelCount - 1)() {}
            For index As Integer = 0 To channelCount - 1
                Channels(index) = New Single(8223) {}
            Next index
            ZeroChannel = New Single(8223) {}
        End Sub

        ''' <summary>
        ''' Channel i of the result is the array of device order(i), or the combined channel for -1.
        ''' The arrays are shared, not copied, and any other negative entry throws EngineException.
        ''' The result's ZeroChannel is left as Nothing.
        ''' </summary>
        Friend Function Remap(order As List(Of Integer)) As Series
            Dim result As New Series()
            result.SampleLength = SampleLength
            result.Channels = New Single(order.Count - 1)() {}
            For index As Integer = 0 To order.Count - 1
                If order(index) >= 0 Then
                    result.Channels(index) = Channels(order(index))
                ElseIf order(index) = -1 Then
                    result.Channels(index) = ZeroChannel
                Else
                    Throw New Helpers.EngineException()
                End If
            Next index
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Per-thread scratch for one 16 KiB chunk: Data holds the combined bytes, Flags and Scores
    ''' cover its 32 sectors, and Count tallies flagged sectors. Instances come from the shared
    ''' Pool.
    ''' </summary>
    Private NotInheritable Class ScratchBuffer
        Implements IResettable, CacheItem

        Friend Data As Byte()
        Friend Flags As Integer()
        Friend Scores As Double()
        Friend Count As Long
        Friend Shared Pool As ObjectPool(Of ScratchBuffer) = New ObjectPool(Of ScratchBuffer)(StringResolver.Lookup(-2108114136))

        Public Sub New()
            Data = New Byte(16383) {}
            Flags = New Integer(31) {}
            Scores = New Double(31) {}
        End Sub

        Private Sub Prepare() Implements IResettable.RefreshFromPool
        End Sub

        ''' <summary>
        ''' Count is zeroed here, so a reused buffer starts its tally at 0 whenever the pool calls
        ''' Reset.
        ''' </summary>
        Private Sub Reset() Implements IResettable.Reset
            Count = 0L
        End Sub

        Private Function GetCacheSize() As Long Implements CacheItem.GetByteSize
            Return 16792L
        End Function
    End Class

    ''' <summary>
    ''' One thread's slot sums and pair counts for AccumulateDifferences, sized to SliceLength.
    ''' </summary>
    Private NotInheritable Class [Partial]
        Friend Weights As Single() = New Single() {}
        Friend Counts As Long() = New Long() {}

        Public Sub New(length As Long)
            Weights = New Single(CInt(length - 1)) {}
            Counts = New Long(CInt(length - 1)) {}
        End Sub
    End Class

    ''' <summary>
    ''' One thread's share of ScoreLinks: score sums and sample counts per (column, stripe row), and
    ''' one successor tally per cell, with cells numbered row * columns + column.
    ''' </summary>
    Private NotInheritable Class Aggregate
        Friend Sums As Single(,) = New Single(-1, -1) {}
        Friend Hits As Long(,) = New Long(-1, -1) {}
        Friend Tallies As FrequencyTable(Of Long)() = New FrequencyTable(Of Long)() {}

        Public Sub New(columns As Integer, rows As Integer)
            Dim cellCount As Integer = columns * rows
            Sums = New Single(columns - 1, rows - 1) {}
            Hits = New Long(columns - 1, rows - 1) {}
            Tallies = New FrequencyTable(Of Long)(cellCount - 1) {}
            For cell As Integer = 0 To cellCount - 1
                Tallies(cell) = New FrequencyTable(Of Long)()
            Next cell
        End Sub
    End Class
End Class
End Namespace
