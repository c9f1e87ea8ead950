' Scans several sources in 4 MiB windows and turns every 512-byte block into a sample using
' BufferOps.Entropy, then looks for periodic structure in those samples. RunWorker runs on a
' background thread with double-buffered reads. For each window that is not blank it builds a
' Segment holding one sample array per source plus a channel computed from the XOR of all sources,
' and at the end it invokes BeginRun on the UI thread. ComputeSpectra folds the differences
' between neighbouring samples into SampleCount bins per channel. SelectBestSize and
' FindPeakPeriod then pick a period and offset, and DrawHistogram renders the bins with that
' pattern highlighted. SeekSegment and EvaluateCombination count votes, per group-and-channel
' cell, on which cell's boundary sample best continues the last sample of each period.
Imports System.Drawing
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Namespace App
    Partial Public NotInheritable Class SpectrumWindow
        Inherits ViewBase

        Friend Controls As New WindowControls(Me)
        ''' <summary>
        ''' One panel per layout channel, rebuilt by BuildRows, indexed in the same order as
        ''' ChannelMap.
        ''' </summary>
        Private ChannelViews(-1) As HistogramView           'graph panel per channel
        ''' <summary>
        ''' Bin count for every spectrum; AccumulateSegment masks sector positions with SampleCount
        ''' - 1, so this must stay a power of two (4096 maps positions modulo 4096).
        ''' </summary>
        Friend SampleCount As Long = 4096                    'samples per graph
        ''' <summary>
        ''' Period and offset in sample units, where one sample is one 512-byte block; ReadPeriod
        ''' and ReadOffset scale the same inputs by 512 to get bytes.
        ''' </summary>
        Private CurrentPeriod As Long                        'selected pattern size
        Private CurrentOffset As Long
        ''' <summary>
        ''' Mean of the channel spectra, shifted so its minimum is zero; SelectBestSize,
        ''' FindPeakPeriod and the main panel all read it.
        ''' </summary>
        Private AverageSpectrum(-1) As Single
        Private ChannelSpectra(-1)() As Single

        ''' <summary>
        ''' One accumulator per worker, so parallel AccumulateSegment calls write disjoint arrays;
        ''' ComputeSpectra recreates them for each channel pass.
        ''' </summary>
        Private Accumulators(-1) As BinAccumulator

        ''' <summary>
        ''' Used as the loop variable of ComputeSpectra and read by AccumulateSegment, so only one
        ''' spectrum pass may run at a time.
        ''' </summary>
        Private CurrentChannel As Integer

        ''' <summary>
        ''' Ordered from largest to smallest, so SelectBestSize prefers the largest period that
        ''' fits; size 1 always passes its test when reached.
        ''' </summary>
        Private CandidateSizes() As Integer = {2048, 1024, 512, 256, 128, 64, 32, 16,
                                               8, 4, 2, 1}

        ''' <summary>
        ''' Filled by BuildWorkItems and consumed by SearchCombinations, one EvaluateCombination
        ''' call per item.
        ''' </summary>
        Private WorkItems As New List(Of Object)
        Private SpareIndexes As New List(Of Integer)

        Private WeightMatrix(-1, -1) As Double
        ''' <summary>
        ''' Indexed by the worker number passed to SeekSegment, so each worker votes into its own
        ''' grid.
        ''' </summary>
        Private BinGrids As BinGrid() = New BinGrid(SignalMath.WorkerCount - 1) {}

        ''' <summary>
        ''' Windows that survived the blank check, appended only by RunWorker and read by the
        ''' spectrum and search passes.
        ''' </summary>
        Friend Segments As New List(Of Segment)

        ''' <summary>
        ''' Double buffer: reads fill ReadBuffers while ReadyBuffers holds the previous window;
        ''' RunWorker swaps the two references after every read has signalled.
        ''' </summary>
        Private ReadBuffers()() As Byte
        Private ReadyBuffers()() As Byte

        ''' <summary>
        ''' Smallest source size minus an 8 MiB margin, set in the constructor; RunWorker derives
        ''' the number of windows from it.
        ''' </summary>
        Friend MinLength As Long
        Friend TotalSegments As Integer
        ''' <summary>
        ''' Counts only windows that were kept, so blank windows do not advance the progress or the
        ''' stop condition.
        ''' </summary>
        Friend DoneSegments As Integer

        ''' <summary>
        ''' Set by RequestCancel and polled by both loops in RunWorker.
        ''' </summary>
        Friend CancelRequested As Boolean

        Friend TotalBytes As Long
        ''' <summary>
        ''' RunWorker supports Random and Sequential and throws for any other value.
        ''' </summary>
        Friend Mode As SearchMode

        Friend ProgressTimer As New System.Windows.Threading.DispatcherTimer
        ''' <summary>
        ''' Non-Nothing while a scan runs; RunWorker clears it in its Finally block, which is what
        ''' IsIdle reports.
        ''' </summary>
        Friend Worker As Thread = Nothing

        'SCAN
        Private PendingOffset As Long
        ''' <summary>
        ''' Byte offsets paired with the two buffers, with -1 meaning no data yet; they are swapped
        ''' together with the buffers so each offset stays matched to its bytes.
        ''' </summary>
        Private ReadyOffset As Long
        ''' <summary>
        ''' One event per source, set when that source's read ends; created signalled so the first
        ''' wait in RunWorker passes at once.
        ''' </summary>
        Private ReadDone() As AutoResetEvent

        ''' <summary>
        ''' One 512-byte XOR scratch block per worker for MergeBlock.
        ''' </summary>
        Private ScratchBuffers(-1)() As Byte

        ''' <summary>
        ''' Set before each per-source pass in RunWorker and read by that pass's lambda, so they
        ''' must not change until the pass returns.
        ''' </summary>
        Private CurrentBuffer() As Byte
        Private CurrentTarget() As Single
        Private CurrentIndex As Integer

        ''' <summary>
        ''' Segment whose XOR channel MergeBlock fills in while the per-source passes run.
        ''' </summary>
        Private CurrentSegment As Segment

        ''' <summary>
        ''' Per-source sample and blank-block counters plus the count of blocks whose XOR is blank;
        ''' parallel workers update them with Interlocked.
        ''' </summary>
        Private SampleCounts() As Long
        Friend ErrorCounts() As Long
        Friend TotalErrors As Long

        ''' <summary>
        ''' Periods for BuildWorkItems; each period p yields p groups times 2 variants, so 2 * (1 +
        ''' 2 + ... + 2048) = 8190 items.
        ''' </summary>
        Private Shared BlockSizes() As Long = {1L, 2L, 4L, 8L, 16L, 32L, 64L, 128L, 256L, 512L, 1024L, 2048L}

        Public Sub New(ByVal sources As List(Of Object))
            InitializeComponent()

            Controls.TitleElement().Tag = StringTable.Lookup(-162090340)

            Dim ix As Integer
            ' Channel i starts out showing source i; ToggleRow later appends -1 for the XOR
            ' channel.
            For ix = 0 To sources.Count - 1
                ChannelMap.Add(ix)
            Next

            MinLength = Long.MaxValue
            For ix = 0 To sources.Count - 1
                Disks.Add(sources(ix))
                ' Leaving 8 MiB keeps the last window inside every source: with window index at
                ' most (size - 8 MiB) \ 4 MiB, the read ends at most 4 MiB - 512 bytes short of
                ' the end.
                MinLength = Math.Min(MinLength, Disks(ix).SizeInBytes() - 8388608L)
            Next

            ReDim ErrorCounts(sources.Count - 1)
            ReDim SampleCounts(sources.Count - 1)

            ReDim ReadBuffers(sources.Count - 1)
            ReDim ReadyBuffers(sources.Count - 1)

            For ix = 0 To sources.Count - 1
                ' 4194816 bytes is 8193 blocks of 512 while windows start every 4194304 bytes, so
                ' each read overlaps the next window by one block and fills Segment's 8193
                ' samples.
                Dim readBytes() As Byte = New Byte(4194815) {}
                Dim readyBytes() As Byte = New Byte(4194815) {}

                ReadBuffers(ix) = readBytes
                ReadyBuffers(ix) = readyBytes
            Next

            ' Progress is refreshed once a second while the timer runs.
            ProgressTimer.Interval = New TimeSpan(0, 0, 1)
            AddHandler ProgressTimer.Tick, AddressOf ProgressTimer_Tick

            ' Group width and channel count both start at the number of sources, with no parity
            ' channel; BuildRows reads them.
            Layout.SetGroupWidth(sources.Count)
            Layout.SetChannelCount(sources.Count)

            BuildRows() 'set up the graph panels
            Controls.RefreshState(Nothing, Nothing) 'set the rest of the UI
        End Sub

        Public Overrides ReadOnly Property GetControlHost As IControlHost
            Get
                Return Controls
            End Get
        End Property

        Public Overrides Sub RequestCancel()
            CancelRequested = True
        End Sub

        Public Overrides Function IsIdle() As Boolean
            Return Worker Is Nothing
        End Function

        Public Overrides ReadOnly Property CurrentLayout As ChannelLayout
            Get
                Return Layout
            End Get
        End Property

        Protected Overrides ReadOnly Property ReadPeriod As Long
            Get
                ' The combo item's Tag holds the period in blocks; tag 8 gives 4096 bytes.
                ' Long.Parse throws if the tag is not numeric.
                Return Long.Parse(DirectCast(Controls.PeriodCombo().SelectedItem, ComboBoxItem).Tag.ToString()) * 512
            End Get
        End Property

        Protected Overrides ReadOnly Property ReadOffset As Long
            Get
                ' Same block-to-byte scaling for the offset text, which is trimmed first;
                ' non-numeric text throws.
                Return Long.Parse(Controls.OffsetBox().Text.Trim()) * 512
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the grid from scratch with a read-only label in column 0 and a histogram in
        ''' column 1 per channel; the new views hold no samples until ComputeSpectra fills them.
        ''' </summary>
        Private Sub BuildRows()
            Dim ts As ChannelLayout = Layout

            ReDim ChannelViews(CInt(ts.ChannelCount() - 1))
            RowGrid.RowDefinitions.Clear()
            RowGrid.Children.Clear()

            'panels
            Dim ix As Integer
            For ix = 0 To CInt(ts.ChannelCount() - 1)
                RowGrid.RowDefinitions.Add(New RowDefinition())

                Dim view As New HistogramView() With {.VerticalAlignment = VerticalAlignment.Stretch, .HorizontalAlignment = HorizontalAlignment.Stretch, .Padding = New Thickness(2)}
                RowGrid.Children.Add(view)
                Grid.SetColumn(view, 1)
                Grid.SetRow(view, ix)

                ChannelViews(ix) = view

                'label
                Dim labelS As String = String.Empty
                ' Non-negative map entries name a source; negative ones are the XOR channel and
                ' take a label from the string table.
                If ChannelMap(ix) >= 0 Then
                    labelS = ChannelDisk(ix).DisplayName
                Else
                    labelS = StringTable.Lookup(-162090320)
                End If
                Dim textBlock = New TextBox With {.Text = labelS, .VerticalAlignment = VerticalAlignment.Center, .Padding = New Thickness(3, 3, 10, 3), .IsReadOnly = True, .BorderThickness = New Thickness(0)}
                RowGrid.Children.Add(textBlock)
                Grid.SetColumn(textBlock, 0)
                Grid.SetRow(textBlock, ix)
            Next

        End Sub

        ''' <summary>
        ''' Toggles channel ix in the layout and adds or removes the XOR channel: flag 1 with no
        ''' parity appends -1 and grows width and count (3 sources become map 0,1,2,-1 with width
        ''' 4); flag 0 with one parity undoes it.
        ''' </summary>
        Friend Sub ToggleRow(ByVal ix As Integer, ByVal flag As Integer)
            Dim ts As ChannelLayout = Layout

            ts.ToggleChannel(ix)

            If ts.ParityCount() = 0 AndAlso flag = 1 Then
                ChannelMap.Add(-1)
                ts.SetGroupWidth(ts.GroupWidth() + 1)
                ts.SetChannelCount(ts.ChannelCount() + 1)
            ElseIf ts.ParityCount() = 1 AndAlso flag = 0 Then
                ChannelMap.Remove(-1)
                ts.SetGroupWidth(ts.GroupWidth() - 1)
                ts.SetChannelCount(ts.ChannelCount() - 1)
            End If
            ts.SetParityCount(flag)

            ' Rows must be rebuilt before ComputeSpectra, which indexes ChannelViews by the new
            ' channel count.
            BuildRows()
            ComputeSpectra(False)
        End Sub

        Friend Sub SetControlsEnabled(ByVal disable As Boolean)
            ' True locks the run controls and enables Stop, and only then raises NotifyStarted;
            ' False restores them.
            If disable Then
                NotifyStarted()
            End If

            Controls.StartButton().IsEnabled = Not disable
            Controls.StopButton().IsEnabled = disable
            Controls.ChannelsButton().IsEnabled = Not disable
            Controls.ParityButton().IsEnabled = Not disable
            Controls.ModeButton().IsEnabled = Not disable
            Controls.LengthButton().IsEnabled = Not disable
            Controls.PeriodButton().IsEnabled = Not disable
            Controls.OffsetButton().IsEnabled = Not disable
            Controls.RecomputeButton().IsEnabled = Not disable
            Controls.ExportButton().IsEnabled = Not disable
            Controls.CloseButton().IsEnabled = Not disable
        End Sub

        ''' <summary>
        ''' Called on the UI thread when RunWorker ends; it unlocks the controls, reads the current
        ''' selection and runs the spectrum with size selection before reporting completion.
        ''' </summary>
        Friend Sub BeginRun()
            SetControlsEnabled(False)

            CurrentPeriod = Long.Parse(DirectCast(Controls.PeriodCombo().SelectedItem, ComboBoxItem).Tag.ToString())
            ' CLng converts the offset text and throws on text it cannot convert.
            CurrentOffset = CLng(Controls.OffsetBox().Text)
            ComputeSpectra(True)

            NotifyCompleted()
        End Sub

        Friend Sub RefreshView()
            ComputeSpectra(False)
        End Sub

        ''' <summary>
        ''' Adds the absolute difference between neighbouring samples of the current channel into
        ''' the bin for each sample's sector position modulo SampleCount, using the calling worker's
        ''' accumulator.
        ''' </summary>
        Private Sub AccumulateSegment(ByVal segmentIndex As Integer, ByVal worker As Integer)
            ' Subset maps layout channels to source or XOR arrays, so CurrentChannel follows
            ' ChannelMap order.
            Dim segment As SegmentBase = Segments(segmentIndex).Subset(ChannelMap)

            Dim samples As Single() = segment.Channels(CurrentChannel)
            Dim previous As Single = samples(0)
            ' Sample y lies at sector Start \ 512 + y, and the loop starts at y = 1. Example:
            ' Start 4194304 gives sector 8192; y = 1 is sector 8193, and 8193 And 4095 puts it in
            ' bin 1.
            Dim position As Long = segment.Start \ 512 + 1
            Dim mask As Long = SampleCount - 1
            Dim sums As Single() = Accumulators(worker).Sums
            Dim counts As Long() = Accumulators(worker).Counts

            Dim y As Integer
            For y = 1 To samples.Length - 1
                Dim current As Single = samples(y)

                ' Zero samples count as missing, so a pair is skipped if either side is zero, but
                ' previous still advances to the current sample.
                If current <> 0 AndAlso previous <> 0 Then
                    Dim difference As Single = Math.Abs(current - previous)
                    Dim bin As Integer = CInt(position And mask)
                    sums(bin) += difference
                    counts(bin) += 1
                End If
                previous = current

                position += 1
            Next
        End Sub

        ''' <summary>
        ''' Builds one difference spectrum per channel, then their shifted average, logs every bin
        ''' and the counters, optionally chooses a period, and pushes the results to the panels.
        ''' </summary>
        Friend Sub ComputeSpectra(ByVal graph As Boolean)
            Dim ts As ChannelLayout = Layout

            ReDim AverageSpectrum(CInt(SampleCount - 1))
            ReDim ChannelSpectra(CInt(ts.ChannelCount() - 1))
            ReDim Accumulators(SignalMath.WorkerCount - 1)

            Dim fm As Integer
            For fm = 0 To SignalMath.WorkerCount - 1
                Accumulators(fm) = New BinAccumulator(SampleCount)
            Next

            Dim i, fm1, index, y, ix As Integer
            Dim y1 As Single

            For CurrentChannel = 0 To CInt(ts.ChannelCount() - 1)

                ' A fresh array per channel, because ChannelSpectra keeps a reference to each one.
                Dim itorData(CInt(SampleCount - 1)) As Single
                ' Accumulators are reset per channel so one channel's sums never carry into the
                ' next.
                For fm = 0 To SignalMath.WorkerCount - 1
                    Accumulators(fm) = New BinAccumulator(SampleCount)
                Next
                ' Runs AccumulateSegment once per segment index, spread over the workers.
                ParallelRunner.RunRange(StringTable.Lookup(-162090301), 0, Segments.Count, AddressOf AccumulateSegment)

                'average of the differences
                For index = 0 To CInt(SampleCount - 1)
                    ' Each worker's mean for the bin is summed and the total divided by
                    ' WorkerCount, including workers with no count; means 2, 2 and two empty
                    ' workers give (2 + 2) / 4 = 1.
                    For y = 0 To SignalMath.WorkerCount - 1
                        Dim x1 As Long = Accumulators(y).Counts(index)
                        If x1 > 0 Then
                            itorData(index) += Accumulators(y).Sums(index) / x1
                        End If
                    Next
                    itorData(index) /= SignalMath.WorkerCount
                Next

                ' Finds the smallest bin and subtracts it, so every channel spectrum has minimum 0
                ' and DrawHistogram scales from a zero baseline.
                y1 = itorData(0)
                For index = 1 To CInt(SampleCount - 1)
                    y1 = Math.Min(itorData(index), y1)
                Next

                For index = 0 To CInt(SampleCount - 1)
                    itorData(index) -= y1
                Next

                ChannelSpectra(CurrentChannel) = itorData
            Next

            ' Logs one line per bin with every channel's value; ChannelSpectra(0) needs at least
            ' one channel.
            For fm = 0 To ChannelSpectra(0).Length - 1
                'graph out
                Dim data As String = fm.ToString(StringTable.Lookup(-162059056))
                For fm1 = 0 To CInt(ts.ChannelCount() - 1)
                    data &= String.Format(StringTable.Lookup(-162090296), ChannelSpectra(fm1)(fm))
                Next
                Logger.Log(StringTable.Lookup(-162090278), data)
            Next

            ' Each channel contributes spectrum / ChannelCount, giving the per-bin mean across
            ' channels.
            For fm1 = 0 To CInt(ts.ChannelCount() - 1)
                Dim spectrum As Single() = ChannelSpectra(fm1)
                For i = 0 To CInt(SampleCount - 1)
                    AverageSpectrum(i) += spectrum(i) / ts.ChannelCount()
                Next
            Next

            ' The average is shifted to a zero minimum in the same way as each channel.
            y1 = AverageSpectrum(0)
            For fm = 1 To CInt(SampleCount - 1)
                y1 = Math.Min(AverageSpectrum(fm), y1)
            Next

            For i = 0 To CInt(SampleCount - 1)
                AverageSpectrum(i) -= y1
            Next

            For i = 0 To CInt(SampleCount - 1)
                Dim data As String = String.Format(StringTable.Lookup(-162090257), i)
                For fm1 = 0 To CInt(ts.ChannelCount() - 1)
                    data &= String.Format(StringTable.Lookup(-162090296), ChannelSpectra(fm1)(i))
                Next
                data &= String.Format(StringTable.Lookup(-162090244), AverageSpectrum(i))
                Logger.Log(StringTable.Lookup(-162028099), data)
            Next

            For ix = 0 To Disks.Count - 1
                Logger.Log(StringTable.Lookup(-162090477), ix, ErrorCounts(ix))
            Next

            Logger.Log(StringTable.Lookup(-162090454), TotalErrors)

            For ix = 0 To Disks.Count - 1
                Logger.Log(StringTable.Lookup(-162090429), ix, SampleCounts(ix))
            Next

            ' Only BeginRun passes True; RefreshView and ToggleRow keep the current period
            ' selection.
            If graph Then
                SelectBestSize()
            End If

            'finally
            MainPanel.SetSamples(AverageSpectrum)

            For fm1 = 0 To CInt(ts.ChannelCount() - 1)
                ' Each channel panel receives its own spectrum array, followed by the highlight
                ' settings in UpdateTargets.
                ChannelViews(fm1).SetSamples(ChannelSpectra(fm1))
            Next
            'send the updated states to the panels
            UpdateTargets()

        End Sub

        ''' <summary>
        ''' Reads the period, lets FindPeakPeriod write the best offset into the box, and only then
        ''' reads the offset, so the highlight uses the computed peak rather than the typed value.
        ''' </summary>
        Friend Sub UpdateTargets()
            CurrentPeriod = Long.Parse(DirectCast(Controls.PeriodCombo().SelectedItem, ComboBoxItem).Tag.ToString())
            FindPeakPeriod()
            CurrentOffset = CLng(Controls.OffsetBox().Text)

            MainPanel.SetHighlightInterval(CurrentPeriod)
            MainPanel.SetHighlightOffset(CurrentOffset)

            For i As Integer = 0 To CInt(Layout.ChannelCount() - 1)
                ChannelViews(i).SetHighlightInterval(CurrentPeriod)
                ChannelViews(i).SetHighlightOffset(CurrentOffset)
            Next

            RenderCharts()
        End Sub

        ''' <summary>
        ''' For each candidate size fu, tries every start offset and walks the average in steps of
        ''' fu. If every visited bin has all of its next fu - 1 bins, wrapping around, at or below
        ''' 80% of its own value, the matching period is selected in the combo.
        ''' </summary>
        Friend Sub SelectBestSize()
            Dim ft As Integer = AverageSpectrum.Length

            'get all possible sizes
            For ea As Integer = 0 To CandidateSizes.Length - 1
                Dim fu As Integer = CandidateSizes(ea)

                If fu > ft Then
                    Continue For
                End If

                For tab As Integer = 0 To fu - 1 '                 each possible start offset
                    Dim sts As Integer = 0
                    Dim falseAdditions As Integer = 0
                    Dim i As Integer = tab
                    While i < ft

                        sts += 1
                        ' A neighbour above 80% of the stepped bin breaks the pattern; with a bin
                        ' of 10, any following bin above 8 fails this step.
                        Dim dippingValue As Single = CSng(AverageSpectrum(i) * 0.8) '         how much deviation to consider as drop

                        'check
                        Dim check As Boolean = False
                        ' Indices wrap modulo the spectrum length, so steps near the end also
                        ' compare against the first bins.
                        For point As Integer = 1 To fu - 1
                            If AverageSpectrum((i + point) Mod ft) > dippingValue Then
                                check = True
                                Exit For
                            End If
                        Next

                        If Not check Then
                            falseAdditions += 1
                        End If

                        i += fu
                    End While

                    ' The offset passes only when every stepped position dominated its window. For
                    ' fu = 1 the inner loop is empty, so every position passes.
                    If falseAdditions = sts Then
                        Logger.Log(StringTable.Lookup(-162090395), fu, tab, sts)
                        ' Looks for a combo item whose Tag equals fu; if none matches, the search
                        ' moves on to the next offset and size.
                        For ty As Integer = 0 To Controls.PeriodCombo().Items.Count - 1
                            If Long.Parse(DirectCast(Controls.PeriodCombo().Items(ty), ComboBoxItem).Tag.ToString()) = fu Then
                                Controls.PeriodCombo().SelectedIndex = ty
                                Return
                            End If
                        Next
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Folds the average spectrum modulo the period and writes into the offset box the residue
        ''' with the largest total. For period 8 and 4096 bins, each residue sums 512 bins.
        ''' </summary>
        Friend Sub FindPeakPeriod()
            CurrentPeriod = Long.Parse(DirectCast(Controls.PeriodCombo().SelectedItem, ComboBoxItem).Tag.ToString())

            Dim gd As Single() = New Single(CInt(CurrentPeriod - 1)) {}

            For ix As Integer = 0 To CInt(SampleCount - 1)
                gd(CInt(ix Mod CurrentPeriod)) += AverageSpectrum(ix)
            Next

            Dim gv As Single = 0.0F
            Dim at As Integer

            For i As Integer = 0 To CInt(CurrentPeriod - 1)
                ' Starting from 0 with a strict comparison keeps the lowest index on ties, and
                ' leaves offset 0 when no sum is positive.
                If gd(i) > gv Then
                    at = i
                    gv = gd(i)
                End If
            Next

            Controls.OffsetBox().Text = CStr(at)
        End Sub

#Region "Block Chain Breaking"
        ''' <summary>
        ''' Creates one item per period from BlockSizes, per group below that period and per variant
        ''' 0 or 1; Level is always 0 here, giving 8190 items.
        ''' </summary>
        Private Sub BuildWorkItems()
            WorkItems.Clear()

            For Each bsize As Long In BlockSizes
                For group As Long = 0 To bsize - 1
                    For stride As Integer = 0 To 0
                        For gstride As Integer = 0 To 1
                            WorkItems.Add(New WorkItem() With {.Period = bsize, .Group = group, .Level = stride, .[Variant] = gstride})
                        Next
                    Next
                Next
            Next

            Logger.Log(StringTable.Lookup(-162090088), WorkItems.Count)
        End Sub

        ''' <summary>
        ''' Uses n = sources + Variant channels and n groups. It votes, for each group-and-channel
        ''' cell, on which cell's first sample is nearest to that cell's last sample in each period
        ''' block. It then follows the winning links from the last group and logs the visiting order
        ''' when the chain is consistent.
        ''' </summary>
        Private Sub EvaluateCombination(ByVal obj As Object, ByVal item As WorkItem, ByVal x As Integer)
            Dim bestTarget As Long

            ' Only items with Variant at most 0 and Level at most 1 do any work; other items
            ' return without logging.
            If item.[Variant] <= 0 AndAlso item.Level <= 1 Then
                Dim n As Long = item.[Variant] + Disks.Count
                ' Cells are numbered group * n + channel, giving n * n trackers and flags.
                Dim cells As Long = n * n

                Dim trackers(CInt(cells - 1)) As TopTracker(Of Long)
                Dim k As Integer
                For k = 0 To CInt(cells - 1)
                    trackers(k) = New TopTracker(Of Long)()
                Next

                Dim sums(CInt(n - 1), CInt(n - 1)) As Double
                Dim best(CInt(n - 1), CInt(n - 1)) As Boolean
                Dim excluded(CInt(cells - 1)) As Boolean

                ' With Level above 0, every (group, channel) sum is collected over the segments
                ' and the channel with the largest sum in each group is excluded from voting and
                ' from the chain.
                If item.Level > 0 Then
                    For s As Integer = 0 To Segments.Count - 1
                        Dim seg As Segment = Segments(s)
                        Dim pos As Long = seg.Start \ 512
                        ' Adding whole periods keeps pos Mod Period unchanged while making the
                        ' position non-negative.
                        While pos < 0
                            pos += item.Period
                        End While

                        For idx As Long = 0 To 8191
                            Dim grp As Long = pos \ item.Period Mod n
                            For ch As Integer = 0 To CInt(n - 1)
                                Dim value As Single = seg.Channels(ch)(CInt(idx))
                                sums(CInt(grp), ch) += value
                            Next
                            pos += 1
                        Next
                    Next

                    For r As Integer = 0 To CInt(n - 1)
                        ' Starts from column 0 with a strict comparison, so the lowest column wins
                        ' ties.
                        Dim top As Double = sums(r, 0)
                        Dim topIndex As Integer = 0
                        For c As Integer = 1 To CInt(n - 1)
                            If sums(r, c) > top Then
                                top = sums(r, c)
                                topIndex = c
                            End If
                        Next
                        best(r, topIndex) = True
                    Next

                    Dim flat As Integer = 0
                    For r As Integer = 0 To CInt(n - 1)
                        For c As Integer = 0 To CInt(n - 1)
                            excluded(flat) = best(r, c)
                            flat += 1
                        Next
                    Next
                End If

                For s As Integer = 0 To Segments.Count - 1
                    Dim seg As Segment = Segments(s)
                    Dim pos As Long = seg.Start \ 512
                    While pos < 0
                        pos += item.Period
                    End While

                    For idx As Long = 0 To 8191
                        ' Finally guarantees pos advances in step with idx even when Continue For
                        ' skips the rest of the iteration.
                        Try
                            Dim grp As Long = pos \ item.Period Mod n
                            ' Only the last sample of each period block is used; for Period 4
                            ' these are positions 3, 7, 11 and so on.
                            If pos Mod item.Period + 1 <> item.Period Then
                                Continue For
                            End If

                            ' prev is the first sample of the same block and nxt the first of the
                            ' next one; prev below 0 means the block began before this window, and
                            ' nxt stays within the 8193 samples.
                            Dim prev As Long = idx - item.Period + 1
                            Dim nxt As Long = idx + 1
                            If prev < 0 Then
                                Continue For
                            End If
                            Trace.Assert(nxt <= 8192)

                            For ch As Integer = 0 To CInt(n - 1)
                                Dim cell As Long = grp * n + ch
                                If Not excluded(CInt(cell)) Then
                                    Dim value As Single = seg.Channels(ch)(CInt(idx))
                                    Dim bestDistance As Double = Double.MaxValue

                                    'same group
                                    For other As Integer = 0 To CInt(n - 1)
                                        If other <> ch Then
                                            Dim candidate As Long = grp * n + other
                                            If Not excluded(CInt(candidate)) Then
                                                Dim distance As Single = Math.Abs(seg.Channels(other)(CInt(prev)) - value)
                                                If distance < bestDistance Then
                                                    bestDistance = distance
                                                    bestTarget = candidate
                                                End If
                                            End If
                                        End If
                                    Next

                                    'next group
                                    For other As Integer = 0 To CInt(n - 1)
                                        Dim candidate As Long = ((grp + 1) Mod n) * n + other
                                        If Not excluded(CInt(candidate)) Then
                                            Dim distance As Single = Math.Abs(seg.Channels(other)(CInt(nxt)) - value)
                                            If distance < bestDistance Then
                                                bestDistance = distance
                                                bestTarget = candidate
                                            End If
                                        End If
                                    Next

                                    ' Each eligible cell casts one vote per block for its nearest
                                    ' candidate.
                                    AddVote(trackers(CInt(cell)), bestTarget, 1)
                                End If
                            Next
                        Finally
                            pos += 1
                        End Try
                    Next
                Next

                ' Looks at the last group's cells; exactly one of them must point back into group
                ' 0 (target below n) to start the chain. None or more than one is logged and ends
                ' the evaluation.
                Dim lastRowStart As Long = cells - n
                Dim start As Long = -1
                For cell As Long = lastRowStart To cells - 1
                    If Not excluded(CInt(cell)) Then
                        Dim target As Long = trackers(CInt(cell)).Best()
                        If target < n Then
                            If start >= 0 Then
                                Logger.Log(StringTable.Lookup(-162090036), item)
                                Return
                            End If
                            start = target
                        End If
                    End If
                Next

                If start < 0 Then
                    Logger.Log(StringTable.Lookup(-162089993), item)
                    Return
                End If

                ' Walks n * (n - Level) links from the start cell, numbering each visited cell;
                ' reaching a cell twice means a cycle and ends with a log entry.
                Dim steps As Long = n * (n - item.Level)
                Dim order(CInt(cells - 1)) As Long
                For k = 0 To CInt(cells - 1)
                    order(k) = -1
                Next

                Dim current As Long = start
                For stepIndex As Long = 0 To steps - 1
                    If order(CInt(current)) >= 0 Then
                        Logger.Log(StringTable.Lookup(-162090213), item)
                        Return
                    End If
                    order(CInt(current)) = stepIndex
                    current = trackers(CInt(current)).Best()
                Next

                ' Rejects chains where a cell is directly followed by the same channel in the next
                ' group, that is k followed by k + n.
                For k = 0 To CInt(cells - n - 1)
                    If order(k) >= 0 AndAlso order(k) + 1 = order(CInt(k + n)) Then
                        Logger.Log(StringTable.Lookup(-162090185), item)
                        Return
                    End If
                Next

                ' Builds the order matrix row by row, using string-table separators, and logs it
                ' with the item.
                Dim position As Integer = 0
                Dim text As String = String.Empty
                For r As Integer = 0 To CInt(n - 1)
                    For c As Integer = 0 To CInt(n - 1)
                        text = text & StringTable.Lookup(-162023864) & order(position).ToString()
                        position += 1
                    Next
                    If r <> n - 1 Then
                        text &= StringTable.Lookup(-162090153)
                    End If
                Next

                Logger.Log(StringTable.Lookup(-162090147), item, text)
            End If
        End Sub

        ''' <summary>
        ''' Adds votes to key and keeps a running first and second place. Votes A, A, B, B, B give
        ''' first A2, then second B1 and B2; at B3, A2 drops to second and B3 becomes first.
        ''' </summary>
        Private Shared Sub AddVote(ByVal tracker As TopTracker(Of Long), ByVal key As Long, ByVal amount As Long)
            tracker.Total += amount

            Dim current As Long = 0
            If Not tracker.Counts.TryGetValue(key, current) Then
                current = 0
            End If

            Dim updated As Long = current + amount
            tracker.Counts(key) = updated

            If updated > tracker.FirstCount Then
                ' When the leader itself gains, there is no demotion; otherwise the old leader
                ' moves to second.
                If Not key.Equals(tracker.FirstKey) Then
                    tracker.SecondCount = tracker.FirstCount
                    tracker.SecondKey = tracker.FirstKey
                End If
                tracker.FirstCount = updated
                tracker.FirstKey = key
            ElseIf updated > tracker.SecondCount Then
                tracker.SecondCount = updated
                tracker.SecondKey = key
            End If
        End Sub

        ''' <summary>
        ''' Builds the work list and blocks until EvaluateCombination has run for every item; the
        ''' runner passes its worker index as the third argument.
        ''' </summary>
        Friend Sub SearchCombinations()
            BuildWorkItems()
            ParallelRunner.Wait(ParallelRunner.StartEach(StringTable.Lookup(-162090872), WorkItems, Nothing, Sub(j As Object, ax As Object, tpi As Integer)
                                                                                                                 EvaluateCombination(j, DirectCast(ax, WorkItem), tpi)
                                                                                                             End Sub))
        End Sub
#End Region

#Region "Seeking"
        ''' <summary>
        ''' Uses the current period and offset. It sums every channel over each whole period inside
        ''' the window into the worker's BinGrid, per layout group. It then votes, for each
        ''' channel's last sample in a period, on the nearest first sample among the other channels
        ''' of that period and all channels of the next period.
        ''' </summary>
        Private Sub SeekSegment(ByVal obj As Object, ByVal ast As Segment, ByVal x As Integer)
            Dim ts As ChannelLayout = Layout

            Dim davt As SegmentBase = ast.Subset(ChannelMap)
            Dim bins As BinGrid = BinGrids(x)

            Dim pss As Long = davt.Start \ 512
            Dim first As Long = SignalMath.AlignUp(pss, CurrentOffset, CurrentPeriod)

            Dim pos As Long = first
            ' Only periods that end by sample pss + 8192 are summed, so the array index pos + i -
            ' pss stays inside the 8193 samples.
            While pos + CurrentPeriod <= pss + 8192
                ' The sum of the period index modulo the width and the width itself, taken modulo
                ' the width again, gives a group in 0 to width - 1 even for negative indices:
                ' index -1 with width 3 becomes (-1 + 3) Mod 3 = 2.
                Dim group As Long = ((pos - CurrentOffset) \ CurrentPeriod Mod ts.GroupWidth() + ts.GroupWidth()) Mod ts.GroupWidth()

                For ch As Integer = 0 To CInt(ts.ChannelCount() - 1)
                    For i As Integer = 0 To CInt(CurrentPeriod - 1)
                        bins.Values(ch, CInt(group)) += davt.Channels(ch)(CInt(pos + i - pss))
                        bins.HitCounts(ch, CInt(group)) += 1
                    Next
                Next

                pos += CurrentPeriod
            End While

            'walk the segment from the first aligned position
            Dim fl As Long = first
            ' fl, cc and fi are the first and last samples of a period and the first sample of the
            ' next one; all three move forward by one period per step.
            Dim cc As Long = first + CurrentPeriod - 1
            Dim fi As Long = first + CurrentPeriod
            Dim currentGroup As Long = ((fl - CurrentOffset) \ CurrentPeriod Mod ts.GroupWidth() + ts.GroupWidth()) Mod ts.GroupWidth()
            Dim nextGroup As Long = (currentGroup + 1) Mod Layout.GroupWidth()
            Dim slidingFl As Long = fl - pss
            Dim slidingCc As Long = cc - pss
            Dim slidingFi As Long = fi - pss
            ' Stops once the next period's first sample would pass index 8192.
            While slidingFi <= 8192
                For channel As Long = 0 To Layout.ChannelCount() - 1

                    Dim groupValue As Long = currentGroup * ts.ChannelCount() + channel
                    Dim flValue As Single = davt.Channels(CInt(channel))(CInt(slidingCc))

                    ' A zero last sample is treated as missing and casts no vote.
                    If flValue <> 0 Then
                        Dim sblockValue As Single = Single.PositiveInfinity
                        Dim corGroupCC As Long = -1

                        'same group
                        For xx As Long = 0 To ts.ChannelCount() - 1
                            If xx <> channel Then
                                Dim fr As Single = davt.Channels(CInt(xx))(CInt(slidingFl))
                                Dim fo As Single = Math.Abs(flValue - fr)

                                ' The comparison includes equality, so later candidates win ties
                                ' and the next group beats the same group when distances are
                                ' equal.
                                If fo <= sblockValue Then
                                    sblockValue = fo
                                    corGroupCC = currentGroup * ts.ChannelCount() + xx
                                End If
                            End If
                        Next

                        'next group
                        For xx As Long = 0 To ts.ChannelCount() - 1
                            Dim ffr As Single = davt.Channels(CInt(xx))(CInt(slidingFi))
                            Dim downInc As Single = Math.Abs(flValue - ffr)

                            If downInc <= sblockValue Then
                                sblockValue = downInc
                                corGroupCC = nextGroup * ts.ChannelCount() + xx
                            End If
                        Next

                        If corGroupCC >= 0 Then
                            AddVote(bins.Trackers(CInt(groupValue)), corGroupCC, 1)
                        End If
                    End If
                Next

                currentGroup = (currentGroup + 1) Mod ts.GroupWidth()
                nextGroup = (nextGroup + 1) Mod ts.GroupWidth()
                slidingFl += CurrentPeriod
                slidingCc += CurrentPeriod
                slidingFi += CurrentPeriod
            End While
        End Sub
#End Region

#Region "Graph"
        ''' <summary>
        ''' Checks the toggles in order: average panel, then channel panels, then search, and only
        ''' the first checked one acts. A nullable IsChecked of Nothing counts as unchecked.
        ''' </summary>
        Private Sub RenderCharts()
            If Controls.AverageToggle().IsChecked Then
                DrawHistogram(MainPanel)
                Return
            End If

            If Controls.ChannelToggle().IsChecked Then
                For ch As Integer = 0 To CInt(Layout.ChannelCount() - 1)
                    DrawHistogram(ChannelViews(ch))
                Next

                ' The channel mode also logs every bin of every channel panel, one line per bin.
                For ix As Integer = 0 To ChannelViews(0).GetSamples().Length - 1
                    Dim data As String = String.Format(StringTable.Lookup(-162090406), ix)
                    For ch As Integer = 0 To CInt(Layout.ChannelCount() - 1)
                        data &= String.Format(StringTable.Lookup(-162090296), ChannelViews(ch).GetSamples()(ix))
                    Next
                    Logger.Log(StringTable.Lookup(-162028099), data)
                Next
                Return
            End If

            If Controls.SearchToggle().IsChecked Then
                NotifySearch()
            End If
        End Sub

        ''' <summary>
        ''' Scales the samples so the largest fills the bar height, maps them onto the pixel width
        ''' by widening or max-reducing, and paints the bars into a new GDI+ bitmap shown through
        ''' the view's image.
        ''' </summary>
        Private Sub DrawHistogram(ByVal view As HistogramView)
            If view.Samples.Length <> 0 AndAlso view.ActualHeight <> 0 AndAlso view.ActualWidth <> 0 Then

                ' A 3-pixel margin on each side; the drawing adds 3 to every coordinate.
                view.BarHeight = CInt(view.ActualHeight - 6)
                view.BarCount = CInt(view.ActualWidth - 6)
                If view.BarCount <= 0 Then Return

                'scale the samples to the bar height
                Dim height As Single = view.BarHeight
                If view.Samples.Length <> view.ScaledSamples.Length Then
                    view.ScaledSamples = New Single(view.Samples.Length - 1) {}
                End If
                Dim peak As Single = 0.0F
                Dim k As Integer
                For k = 0 To view.Samples.Length - 1
                    peak = Math.Max(view.Samples(k), peak)
                Next
                ' With a zero peak every sample is zero or negative, so the values are copied
                ' unscaled to avoid dividing by zero.
                If peak = 0.0F Then
                    Array.Copy(view.Samples, view.ScaledSamples, view.ScaledSamples.Length)
                Else
                    Dim factor As Single = height / peak
                    For k = 0 To view.Samples.Length - 1
                        view.ScaledSamples(k) = view.Samples(k) * factor
                    Next
                End If

                ' The previous bitmap is disposed before replacement so its GDI+ resources are
                ' freed on every redraw.
                If view.PlotBitmap IsNot Nothing Then
                    view.PlotBitmap.Dispose()
                End If
                view.PlotBitmap = New Bitmap(CInt(view.ActualWidth), CInt(view.ActualHeight), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                'expand or reduce
                If view.ScaledSamples.Length <= view.BarCount Then
                    view.BarStep = view.BarCount \ view.ScaledSamples.Length
                    view.BarCount = view.ScaledSamples.Length * view.BarStep

                    If view.BarValues.Length <> view.BarCount Then
                        view.BarValues = New Double(view.BarCount - 1) {}
                        view.BarHighlights = New Boolean(view.BarCount - 1) {}
                    Else
                        Array.Clear(view.BarValues, 0, view.BarValues.Length)
                        Array.Clear(view.BarHighlights, 0, view.BarHighlights.Length)
                    End If

                    Dim i As Integer
                    For i = 0 To view.ScaledSamples.Length - 1
                        Dim j As Integer = i * view.BarStep

                        ' A sample is highlighted when its index modulo the period equals the
                        ' offset, both in sample units.
                        Dim highlighted As Boolean = (i Mod view.GetHighlightInterval()) = view.GetHighlightOffset()
                        Dim uy As Integer = j
                        Dim uz As Integer = j + view.BarStep - 1
                        Dim y As Integer
                        For y = uy To uz
                            view.BarValues(y) = view.ScaledSamples(i)
                            view.BarHighlights(y) = highlighted
                        Next
                    Next
                Else
                    'reduce
                    view.BarStep = view.ScaledSamples.Length \ view.BarCount 'samples per pixel
                    If view.ScaledSamples.Length Mod view.BarCount <> 0 Then
                        view.BarStep += 1
                    End If
                    view.BarCount = (view.ScaledSamples.Length + view.BarStep - 1) \ view.BarStep
                    ' A negative step marks reduction; the loops below use -BarStep as the sample
                    ' count per bar.
                    view.BarStep = -view.BarStep 'negative marks reduction

                    If view.BarValues.Length <> view.BarCount Then
                        view.BarValues = New Double(view.BarCount - 1) {}
                        view.BarHighlights = New Boolean(view.BarCount - 1) {}
                    Else
                        Array.Clear(view.BarValues, 0, view.BarValues.Length)
                        Array.Clear(view.BarHighlights, 0, view.BarHighlights.Length)
                    End If

                    Dim ux As Integer
                    For ux = 0 To view.BarCount - 1
                        ' cp is the first sample of bar ux; each bar takes the largest scaled
                        ' sample in its range and is highlighted if any of those samples is.
                        Dim cp As Integer = -ux * view.BarStep
                        If cp >= view.ScaledSamples.Length Then
                            Exit For
                        End If

                        Dim ii As Double = 0.0
                        Dim i As Integer
                        For i = cp To cp - view.BarStep - 1
                            If i >= view.ScaledSamples.Length Then
                                Exit For
                            End If

                            'max of the samples in this pixel
                            ii = Math.Max(ii, view.ScaledSamples(i))

                            If (i Mod view.GetHighlightInterval()) = view.GetHighlightOffset() Then
                                view.BarHighlights(ux) = True
                            End If
                        Next

                        view.BarValues(ux) = ii
                    Next
                End If

                Dim g As Graphics = Graphics.FromImage(view.PlotBitmap)

                'backcolor
                g.FillRectangle(Brushes.White, 0, 0, CInt(view.ActualWidth), CInt(view.ActualHeight))

                'frame
                g.DrawRectangle(view.FramePen, 1, 1, view.BarCount + 3 + 1, CInt(view.ActualHeight) - 2)

                Dim pen As Pen
                For bar As Integer = 0 To view.BarCount - 1
                    pen = view.NormalPen
                    If view.BarHighlights(bar) Then
                        pen = view.HighlightPen
                    End If
                    ' Each bar is a vertical line from the baseline at BarHeight + 3 up by its
                    ' scaled value.
                    g.DrawLine(pen, bar + 3, view.BarHeight + 3, bar + 3, view.BarHeight - CInt(view.BarValues(bar)) + 3)
                Next
                g.Dispose()

                ' GetHbitmap creates a GDI handle that the caller must delete, so it is released
                ' right after WPF copies it into a BitmapSource.
                Dim hnd As IntPtr = view.PlotBitmap.GetHbitmap()
                view.GetPlotImage().Source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hnd, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
                HistogramView.DeleteObject(hnd)
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Converts done and total segments into a permille value, clamped to 0 to 1000, with text
        ''' in whole percent, and applies it on the dispatcher. 37 of 120 gives CInt(308.3) = 308
        ''' and 30%.
        ''' </summary>
        Private Sub ProgressTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            Dim dialog As Global.App.ProgressDialog = ProgressDialog
            Dim done As Long = DoneSegments
            Dim total As Long = TotalSegments
            Dim fi As String = Nothing

            Dim flSpeedValue, flSpeedMin, INTERVAL As Integer

            Dim state = New Global.App.ProgressDialog.ProgressState
            state.Dialog = dialog
            ' Nothing is updated while SignalMath reports closing.
            If Not SignalMath.IsClosing Then

                state.Value = 0

                ' Zero total, or done at or past total, shows 1000 so the bar reads full.
                If done >= total Or total = 0 Then
                    state.Value = 1000
                Else
                    flSpeedValue = CInt(done / total * 1000)

                    flSpeedMin = 0
                    INTERVAL = 1000
                    state.Value = If(flSpeedValue > INTERVAL, INTERVAL, If(flSpeedValue < flSpeedMin, flSpeedMin, flSpeedValue))
                End If

                state.Text = String.Format(StringTable.Lookup(-162063954), state.Value \ 10)

                If Not String.IsNullOrWhiteSpace(fi) Then
                    state.Text = state.Text & StringTable.Lookup(-162021334) & fi
                End If

                Application.Current.Dispatcher.Invoke(New Action(AddressOf state.Apply))
            End If
        End Sub

#Region "Scanning"
        ''' <summary>
        ''' Double-buffered scan: each loop waits for the previous reads, swaps buffers, picks and
        ''' starts reading the next window, then processes the window just read. Processing
        ''' therefore runs one window behind reading, and one more pass after the last read finishes
        ''' the final window.
        ''' </summary>
        Friend Sub RunWorker()
            Dim tracker As New Progress.ProgressTracker(StringTable.Lookup(-162089351), Disks)

            Try
                Dim sectorRanges As OffsetSet
                Dim allBlank As Boolean
                Dim startTime As DateTime = DateTime.Now

                Segments.Clear()
                ' Number of 4 MiB windows; a smallest source of 1 GiB gives (1073741824 - 8388608)
                ' \ 4194304 = 254.
                Dim largeSectorCount As Long = MinLength \ 4194304
                DoneSegments = 0

                sectorRanges = New OffsetSet()
                PendingOffset = -1
                ReadyOffset = -1

                ' Events from a previous run are disposed before new ones are created for the
                ' current source count.
                If ReadDone IsNot Nothing Then
                    For Each doneEvent As AutoResetEvent In ReadDone
                        doneEvent.Dispose()
                    Next
                End If
                ReDim ReadDone(Disks.Count - 1)
                For i As Integer = 0 To Disks.Count - 1
                    ReadDone(i) = New AutoResetEvent(True)
                Next

                ReDim ScratchBuffers(SignalMath.WorkerCount - 1)
                For r As Integer = 0 To SignalMath.WorkerCount - 1
                    Dim w() As Byte = New Byte(511) {}
                    ScratchBuffers(r) = w
                Next

                Dim fromSector As Long = -1
                While DoneSegments < TotalSegments AndAlso Not CancelRequested
                    tracker.Update(DoneSegments, TotalSegments, String.Empty)

                    For i As Integer = 0 To Disks.Count - 1
                        ' All reads started in the previous pass must finish before the swap, or a
                        ' buffer could be processed while still being written.
                        ReadDone(i).WaitOne()
                    Next

                    SignalMath.Swap(PendingOffset, ReadyOffset)
                    SignalMath.Swap(ReadBuffers, ReadyBuffers)

                    Select Case Mode
                        Case SearchMode.Random
                            'pick a block that was not read yet
                            Do
                                ' Random mode draws window indices until one is not yet in
                                ' sectorRanges, or until cancellation.
                                fromSector = SignalMath.RandomBelow(largeSectorCount)

                                Dim found As Boolean
                                If sectorRanges.Bounds.Count = 0 Then
                                    found = False
                                Else
                                    ' An exact hit on a stored bound, or a complement insertion
                                    ' point that is odd, counts as already read.
                                    Dim pos As Integer = sectorRanges.Bounds.BinarySearch(fromSector)
                                    If pos >= 0 Then
                                        found = True
                                    Else
                                        pos = Not pos
                                        found = pos Mod 2 = 1
                                    End If
                                End If

                                If Not found Then
                                    Exit Do
                                End If
                            Loop While Not CancelRequested
                        Case SearchMode.Sequential
                            fromSector += 1
                            ' The increment comes before the read, so reading from -1 covers
                            ' blocks 0 through largeSectorCount inclusive.
                        Case Else
                            Throw New SignalMath.SignalException()
                    End Select

                    'add to the log of read blocks
                    Dim cr As Integer = sectorRanges.Bounds.Count
                    If cr > 0 Then
                        Dim last As Integer = CInt(sectorRanges.Bounds(cr - 1))
                        If last = fromSector Then
                            'already there
                        ElseIf last + 1 = fromSector Then
                            sectorRanges.CachedIndex = -1
                            sectorRanges.Bounds(cr - 1) = fromSector
                        Else
                            sectorRanges.AddRange(fromSector, 1)
                        End If
                    Else
                        sectorRanges.AddRange(fromSector, 1)
                    End If

                    PendingOffset = fromSector * 4194304

                    ' No read is started past the last window; the loop then only processes what
                    ' is still in the ready buffers.
                    If fromSector <= largeSectorCount Then
                    For i As Integer = 0 To Disks.Count - 1
                        Dim sample As Integer = i
                        ' Each source is read through its own runner task. The event is set even
                        ' when TryRead fails, so the next wait cannot block; the failure is only
                        ' logged.
                        ParallelRunner.Start(StringTable.Lookup(-162089075), New ParallelRunner.IndexCallback(Sub(index As Integer)
                                                                                                                  If Not Disks(index).TryRead(PendingOffset, ReadBuffers(index), ReadBuffers(index).Length, 0, 0) Then
                                                                                                                      Logger.Log(StringTable.Lookup(-162089966), index)
                                                                                                                  End If

                                                                                                                  ReadDone(index).[Set]()
                                                                                                              End Sub), sample)
                    Next
                    End If

                    ' ReadyOffset stays -1 on the first pass, so processing starts with the second
                    ' pass.
                    If ReadyOffset >= 0 Then
                        allBlank = True
                        For i As Integer = 0 To Disks.Count - 1
                            ' If every source's buffer is blank, the window is dropped and not
                            ' counted.
                            If Not SignalMath.IsBlank(ReadyBuffers(i)) Then
                                allBlank = False
                                Exit For
                            End If
                        Next

                        If Not (allBlank Or CancelRequested) Then
                            Dim segment As New Segment(ReadyOffset, Disks.Count)
                            CurrentSegment = segment

                            ' MergeBlock starts over all 8193 blocks in the background while the
                            ' per-source passes below run; the wait before adding the segment
                            ' makes sure the XOR channel is complete.
                            Dim runner As ParallelRunner = ParallelRunner.StartRange(StringTable.Lookup(-162089052), 0, 8193, AddressOf MergeBlock)

                            For k As Integer = 0 To Disks.Count - 1
                                CurrentBuffer = ReadyBuffers(k)
                                CurrentTarget = segment.Channels(k)
                                CurrentIndex = k

                                ' Computes the per-block value for one source and counts processed
                                ' and blank blocks, using Interlocked because workers share the
                                ' counters.
                                ParallelRunner.RunRange(StringTable.Lookup(-162089018), 0, 8193,
                                    Sub(blockIndex As Integer, worker As Integer)
                                        Interlocked.Increment(SampleCounts(CurrentIndex))
                                        CurrentTarget(blockIndex) = CSng(BufferOps.Entropy(CurrentBuffer, blockIndex * 512, 512))
                                        If SignalMath.IsBlank(CurrentBuffer, CLng(blockIndex * 512), 512L) Then
                                            Interlocked.Increment(ErrorCounts(CurrentIndex))
                                        End If
                                    End Sub)
                            Next

                            ParallelRunner.Wait(runner)

                            Segments.Add(segment)
                            DoneSegments += 1
                        End If
                    End If

                    ' Ends after the pass that processed the final window, whose read was started
                    ' one pass earlier.
                    If fromSector > largeSectorCount Then
                        Exit While
                    End If
                End While

                'wait for the last reads
                If fromSector <= largeSectorCount Then
                    For k As Integer = 0 To Disks.Count - 1
                        ReadDone(k).WaitOne()
                    Next
                End If

                tracker.Finish()

                Logger.Log(StringTable.Lookup(-162088992), Disks.Count, TotalBytes, DateTime.Now.Subtract(startTime).TotalSeconds)

                ' Hands the collected segments to BeginRun on the UI thread; Invoke blocks until
                ' it returns, so Worker is cleared only afterwards.
                Application.Current.Dispatcher.Invoke(New Action(AddressOf BeginRun))
            Finally
                Worker = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' XORs the same 512-byte block from every ready buffer into the worker's scratch block,
        ''' counts a blank result, and stores the block's BufferOps.Entropy value in the current
        ''' segment's XOR channel.
        ''' </summary>
        Private Sub MergeBlock(ByVal blockIndex As Integer, ByVal worker As Integer)
            Dim i As Integer = blockIndex * 512
            Dim bGroupBuff As Byte() = ScratchBuffers(worker)
            ' The scratch block is reused across calls, so it must be zeroed before XOR-ing.
            BufferOps.Clear(bGroupBuff, 0, 512)

            For chk As Integer = 0 To Disks.Count - 1
                BufferOps.XorInto(bGroupBuff, ReadyBuffers(chk), 0, i, 512)
            Next

            If SignalMath.IsBlank(bGroupBuff, 0L, 512L) Then
                Interlocked.Increment(TotalErrors)
            End If

            CurrentSegment.SilentChannel(blockIndex) = CSng(BufferOps.Entropy(bGroupBuff, 0, 512))
        End Sub
#End Region

        ''' <summary>
        ''' With the status grid visible, four buttons get the same reason. Otherwise save and copy
        ''' get another, and when options are hidden the options button is disabled with separate
        ''' reasons for detect and apply.
        ''' </summary>
        Private Sub UpdateDisableReasons()
            If StatusGrid.Visibility = Visibility.Visible Then
                Controls.SaveButton().DisableReason = StringTable.Lookup(-162089193)
                Controls.CopyButton().DisableReason = StringTable.Lookup(-162089193)
                Controls.DetectButton().DisableReason = StringTable.Lookup(-162089193)
                Controls.ApplyButton().DisableReason = StringTable.Lookup(-162089193)
                Return
            End If

            Controls.SaveButton().DisableReason = StringTable.Lookup(-162089168)
            Controls.CopyButton().DisableReason = StringTable.Lookup(-162089168)

            If OptionsGrid.Visibility <> Visibility.Visible Then
                Controls.OptionsButton().IsEnabled = False
                Controls.DetectButton().DisableReason = StringTable.Lookup(-162089131)
                Controls.ApplyButton().DisableReason = StringTable.Lookup(-162089848)
            End If
        End Sub

        Private Sub ResultList_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            Layout.SelectRow(ResultList.SelectedIndex)
        End Sub

        ''' <summary>
        ''' Passes this window as the only argument to the command router's default target under a
        ''' fixed command key; the Notify methods below differ only in that key.
        ''' </summary>
        Private Sub NotifySearch()
            Dim data(0) As Object
            data(0) = Me
            CommandRouter.Current().Invoke(CommandRouter.DefaultTarget(), "/2&V/W[TD_", data)
        End Sub

        Friend Sub NotifyStarted()
            Dim data(0) As Object
            data(0) = Me
            CommandRouter.Current().Invoke(CommandRouter.DefaultTarget(), "/1rP.aseeM", data)
        End Sub

        Friend Sub NotifyCompleted()
            Dim data(0) As Object
            data(0) = Me
            CommandRouter.Current().Invoke(CommandRouter.DefaultTarget(), "/1iJ-$7RH`", data)
        End Sub

        Friend Sub NotifyCanceled()
            Dim data(0) As Object
            data(0) = Me
            CommandRouter.Current().Invoke(CommandRouter.DefaultTarget(), "/1`D,n0oi<", data)
        End Sub

        Friend Sub NotifyProgress()
            Dim data(0) As Object
            data(0) = Me
            CommandRouter.Current().Invoke(CommandRouter.DefaultTarget(), "/2&V/9dqQI", data)
        End Sub

        Friend Sub NotifyError()
            Dim data(0) As Object
            data(0) = Me
            CommandRouter.Current().Invoke(CommandRouter.DefaultTarget(), "/1rP.7O]er", data)
        End Sub

        ''' <summary>
        ''' Per-worker sums and counts with one slot per spectrum bin.
        ''' </summary>
        Private NotInheritable Class BinAccumulator
            Friend Sums(-1) As Single
            Friend Counts(-1) As Long

            Public Sub New(ByVal size As Long)
                ReDim Sums(CInt(size - 1))
                ReDim Counts(CInt(size - 1))
            End Sub
        End Class

        Private NotInheritable Class WorkItem
            Friend Period As Long
            Friend Group As Long
            Friend Level As Long
            Friend [Variant] As Long

            ''' <summary>
            ''' Used when EvaluateCombination logs an item, formatting its four fields through the
            ''' string table.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return String.Format(StringTable.Lookup(-162087571), Period, Group, Level, [Variant])
            End Function
        End Class

        ''' <summary>
        ''' One window: Start is its byte offset and each channel holds 8193 samples, one per
        ''' 512-byte block of the overlapping read, plus the XOR channel.
        ''' </summary>
        Friend NotInheritable Class Segment
            Inherits SegmentBase

            Public Sub New(ByVal offset As Long, ByVal count As Integer)
                Start = offset
                ReDim Channels(count - 1)
                For i As Integer = 0 To count - 1
                    Dim samples(8192) As Single
                    Channels(i) = samples
                Next
                SilentChannel = New Single(8192) {}
            End Sub

            ''' <summary>
            ''' Builds a view in layout order without copying: entries of 0 or more reuse that
            ''' source's array, -1 reuses the XOR channel, and any other value throws.
            ''' </summary>
            Friend Function Subset(ByVal map As List(Of Integer)) As SegmentBase
                Dim result As New SegmentBase()
                result.Start = Start
                result.Channels = New Single(map.Count - 1)() {}
                For i As Integer = 0 To map.Count - 1
                    If map(i) >= 0 Then
                        result.Channels(i) = Channels(map(i))
                    ElseIf map(i) = -1 Then
                        result.Channels(i) = SilentChannel
                    Else
                        Throw New SignalMath.SignalException()
                    End If
                Next
                Return result
            End Function
        End Class

        ''' <summary>
        ''' Per-worker voting grid: summed values and hit counts per (row, column), plus one tracker
        ''' per cell in a flat array of rows * columns.
        ''' </summary>
        Private NotInheritable Class BinGrid
            Friend Values(-1, -1) As Single
            Friend HitCounts(-1, -1) As Long
            Friend Trackers(-1) As TopTracker(Of Long)

            Public Sub New(ByVal rows As Integer, ByVal columns As Integer)
                Dim total As Integer = rows * columns
                ReDim Values(rows - 1, columns - 1)
                ReDim HitCounts(rows - 1, columns - 1)
                ReDim Trackers(total - 1)
                For i As Integer = 0 To total - 1
                    Trackers(i) = New TopTracker(Of Long)()
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Shared shape returned by Subset, so analysis code reads channels by layout index
        ''' regardless of the mapping.
        ''' </summary>
        Friend Class SegmentBase
            Friend Start As Long
            Friend Channels()() As Single
            Friend SilentChannel() As Single
        End Class

    End Class
End Namespace
