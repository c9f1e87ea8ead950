' Samples blocks from several disk images on a background thread and infers a striped layout from
' per-sector statistics. StartScan reads each chosen block from every source into double buffers
' and turns it into a Sample. A Sample holds one value per sector for each source, plus one per
' sector of the XOR of all sources; it is appended to Samples. When sampling ends,
' ComputeCoefficients folds those values into BinCount bins, DetectStripeSize and
' DetectStripeOffset pick stripe settings from the averaged bins, and the views are redrawn.
' ComputeCorrelation and Optimize then use stripeSize and stripeOffset to mark parity cells and
' chain the data cells of the LayoutTable, and ReorderChannels rewrites Order from that table;
' Order maps each displayed channel to a source index, or -1 for the parity channel.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace Scanner
    Partial Public NotInheritable Class ScanWindow
        Inherits WindowBase

        Private ribbon As ControlSet = New ControlSet(Me)
        Private titleText As String = "Layout"
        Private kind As ScanMode = ScanMode.RaidLayout
        Private channelViews As ChannelView() = New ChannelView() {}
        ''' <summary>
        ''' AccumulateSample turns a sector number into a bin with And (BinCount - 1), so this must
        ''' stay a power of two; with 4096, sector 5000 lands in bin 5000 And 4095 = 904.
        ''' </summary>
        Friend BinCount As Long = 4096L
        ''' <summary>
        ''' Stripe size and start offset, both in sectors (one sector per bin), copied from the
        ''' ribbon boxes by ApplyStripeSettings and at the end of a scan; CorrelateSample reads them
        ''' from worker threads.
        ''' </summary>
        Private stripeSize As Long
        Private stripeOffset As Long
        ''' <summary>
        ''' One value per bin: the mean of the per-channel arrays in coefficients, shifted so its
        ''' smallest entry is 0.
        ''' </summary>
        Private averageCoefficients As Single() = New Single() {}
        ''' <summary>
        ''' Indexed first by channel position in Order, then by bin; each row is shifted so its own
        ''' minimum is 0.
        ''' </summary>
        Private coefficients As Single()() = New Single()() {}
        ''' <summary>
        ''' One accumulator per worker, rebuilt for every channel in ComputeCoefficients.
        ''' </summary>
        Private accumulators As BinAccumulator() = New BinAccumulator() {}
        ''' <summary>
        ''' Channel being accumulated; ComputeCoefficients uses this field as its loop variable so
        ''' AccumulateSample, running on workers, knows which channel to read.
        ''' </summary>
        Private currentChannel As Integer
        ''' <summary>
        ''' For each table cell (row * DiskCount + column), the cell that stripe most often
        ''' continues into, taken from the merged votes.
        ''' </summary>
        Private successors As List(Of Integer) = New List(Of Integer)()
        ''' <summary>
        ''' Mean sector value per (disk, row), built by ComputeCorrelation.
        ''' </summary>
        Private correlation As Double(,) = New Double(-1, -1) {}
        ''' <summary>
        ''' One bucket per worker index, so CorrelateSample never shares a bucket between workers;
        ''' ComputeCorrelation adds them together afterwards.
        ''' </summary>
        Private workerMatrices As CorrelationBucket() = New CorrelationBucket(Globals.WorkerCount - 1) {}
        Friend Samples As List(Of Sample) = New List(Of Sample)()
        ''' <summary>
        ''' Front buffers that receive the block being read; each loop iteration swaps them with
        ''' backBuffers, so analysis works on the block read one iteration earlier.
        ''' </summary>
        Private readBuffers As Byte()()
        Private backBuffers As Byte()()
        ''' <summary>
        ''' Smallest source size minus 8388608 bytes; blockCount is derived from it during a scan.
        ''' </summary>
        Private usableLength As Long
        ''' <summary>
        ''' Written by the scan thread and read by the one-second progress tick.
        ''' </summary>
        Friend TargetSamples As Integer
        Friend SampleCount As Integer
        Friend CancelRequested As Boolean
        Private budgetGb As Long
        Private sampling As SamplingMode
        Private worker As Thread = Nothing
        ''' <summary>
        ''' Byte offsets of the blocks held in readBuffers and backBuffers; -1 means the buffer
        ''' holds no block yet.
        ''' </summary>
        Private currentOffset As Long
        Private previousOffset As Long
        ''' <summary>
        ''' One event per source, set when that source's read has finished, so the next iteration
        ''' can swap buffers.
        ''' </summary>
        Private readDone As AutoResetEvent()
        Private spareBuffers As Byte()() = New Byte()() {}
        ''' <summary>
        ''' Per source, the number of sectors whose SectorStats flag was 0; added to across scans
        ''' and written to the log by ComputeCoefficients.
        ''' </summary>
        Friend ZeroSectors As Long()
        Friend ParityZeroSectors As Long
        Private progressTimer As DispatcherTimer = New DispatcherTimer()

        ''' <summary>
        ''' Stripe sizes in sectors, tried from largest to smallest, so DetectStripeSize keeps the
        ''' largest size that passes.
        ''' </summary>
        Private Shared ReadOnly StripeCandidates As Integer() = {2048, 1024, 512, 256, 128, 64, 32, 16, 8, 4, 2, 1}

        ''' <summary>
        ''' Every item must be a DiskImage. Order starts as the identity, so channel i shows source
        ''' i until ToggleParity or ReorderChannels change it.
        ''' </summary>
        Public Sub New(items As List(Of Object))

            InitializeComponent()
            For i = 0 To items.Count - 1
                Order.Add(i)
            Next

            ' Limit the usable length to the smallest source.
            usableLength = Long.MaxValue
            For i = 0 To items.Count - 1
                Sources.Add(CType(items(i), DiskImage))
                ' Each read spans 4210688 bytes starting at a multiple of 4194304 no greater than
                ' blockCount * 4194304. With this 8388608-byte margin, even the read of block
                ' blockCount ends before the end of the smallest source.
                usableLength = Math.Min(usableLength, Sources(i).Size() - 8388608L)
            Next

            ' Allocate buffers.
            ZeroSectors = New Long(items.Count - 1) {}
            readBuffers = New Byte(items.Count - 1)() {}
            backBuffers = New Byte(items.Count - 1)() {}
            For i = 0 To items.Count - 1
                ' 4210688 bytes = 257 chunks of 16384 bytes = 8224 sectors, the span both analysis
                ' passes walk. Blocks start 4194304 bytes apart, so neighbouring samples share
                ' 16384 bytes.
                Dim front = New Byte(4210687) {}
                Dim back = New Byte(4210687) {}
                readBuffers(i) = front
                backBuffers(i) = back
            Next

            ' The scan thread only updates SampleCount; this tick draws the progress on the UI
            ' thread once a second.
            progressTimer.Interval = New TimeSpan(0, 0, 1)
            AddHandler progressTimer.Tick, AddressOf ProgressTimer_Tick

            ' One table row per source at first; ToggleParity adds or removes the parity row.
            Table.RowCount = items.Count
            Table.Resize(items.Count)

            BuildChannelRows()
            ribbon.UpdateCommands(Nothing, Nothing)
        End Sub

        Friend Overrides ReadOnly Property DocumentTitle As String
            Get
                Return titleText
            End Get
        End Property

        Public Overrides ReadOnly Property RibbonControls As ControlBindings
            Get
                Return ribbon
            End Get
        End Property

        Public Overrides Sub Cancel()
            CancelRequested = True
        End Sub

        Public Overrides Function IsIdle() As Boolean
            Return worker Is Nothing
        End Function

        Public Overrides Function CanClose(ByRef reason As String) As Boolean
            Return worker Is Nothing
        End Function

        Public Overrides ReadOnly Property Model As LayoutTable
            Get
                Return Table
            End Get
        End Property

        ''' <summary>
        ''' Combo box tags are sector counts, so a tag of 128 yields 65536 bytes; Long.Parse throws
        ''' if a tag is not a whole number.
        ''' </summary>
        Protected Overrides ReadOnly Property StripeBytes As Long
            Get
                Return Long.Parse(CType(ribbon.StripeSizeBox.SelectedItem, ComboBoxItem).Tag.ToString()) * 512L
            End Get
        End Property

        ''' <summary>
        ''' The offset box also holds sectors; text that is not a whole number makes Long.Parse
        ''' throw.
        ''' </summary>
        Protected Overrides ReadOnly Property OffsetBytes As Long
            Get
                Return Long.Parse(ribbon.StripeOffsetBox.Text.Trim()) * 512L
            End Get
        End Property

        Friend Overrides ReadOnly Property ScanKind As ScanMode
            Get
                Return kind
            End Get
        End Property

        ''' <summary>
        ''' Recreates the grid with one row per table disk: a read-only label in column 0 and a
        ''' ChannelView in column 1. channelViews is indexed like Order, so ComputeCoefficients can
        ''' hand channel i's bins to view i.
        ''' </summary>
        Private Sub BuildChannelRows()
            Dim x As LayoutTable = Table
            channelViews = New ChannelView(CInt(x.DiskCount - 1)) {}
            ChannelGrid.RowDefinitions.Clear()
            ChannelGrid.Children.Clear()
            For i = 0 To CInt(x.DiskCount - 1)
                ChannelGrid.RowDefinitions.Add(New RowDefinition())
                Dim view = New ChannelView() With {
                    .VerticalAlignment = VerticalAlignment.Stretch,
                    .HorizontalAlignment = HorizontalAlignment.Stretch,
                    .Padding = New Thickness(2)
                }
                ChannelGrid.Children.Add(view)
                Grid.SetColumn(view, 1)
                Grid.SetRow(view, i)
                channelViews(i) = view

                Dim text = String.Empty
                ' A negative Order entry is the parity channel, which has no source, so it gets a
                ' placeholder label.
                If Order(i) >= 0 Then
                    text = GetSource(i).DisplayName
                Else
                    text = "(missing)"
                End If
                Dim label = New TextBox() With {
                    .Text = text,
                    .VerticalAlignment = VerticalAlignment.Center,
                    .Padding = New Thickness(3, 3, 10, 3),
                    .IsReadOnly = True,
                    .BorderThickness = New Thickness(0)
                }
                ChannelGrid.Children.Add(label)
                Grid.SetColumn(label, 0)
                Grid.SetRow(label, i)
            Next
            x = Nothing
        End Sub

        ''' <summary>
        ''' With addParity 1 and no parity yet, a -1 entry is appended to Order and the table grows
        ''' by one disk and one row; with addParity 0 and one parity, the first -1 is removed and
        ''' the table shrinks. Any other combination only passes the count to SetParityCount. The
        ''' rows are rebuilt and the coefficients recomputed, so channelViews and coefficients match
        ''' the new channel count.
        ''' </summary>
        Friend Sub ToggleParity(index As Integer, addParity As Integer)

            ' Add or remove the block in question from data model.
            Dim x As LayoutTable = Table
            x.SelectDisk(index)
            If x.ParityCount = 0 AndAlso addParity = 1 Then
                Order.Add(-1)
                x.RowCount += 1
                x.Resize(x.DiskCount + 1)
            ElseIf x.ParityCount = 1 AndAlso addParity = 0 Then
                Order.Remove(-1)
                x.RowCount -= 1
                x.Resize(x.DiskCount - 1)
            End If
            x.SetParityCount(addParity)

            ' Update UI.
            BuildChannelRows()

            ' Recalculate coefficients.
            ComputeCoefficients(False)
            x = Nothing
        End Sub

        ''' <summary>
        ''' Disables the controls that would change sources, order, budget or sampling while the
        ''' scan thread runs. The search hint is shown only when becoming busy.
        ''' </summary>
        Private Sub SetBusy(busy As Boolean)
            If busy Then
                ShowSearchHint()
            End If
            ribbon.StartButton.IsEnabled = Not busy
            ribbon.StopButton.IsEnabled = busy
            ribbon.SamplingBox.IsEnabled = Not busy
            ribbon.BudgetBox.IsEnabled = Not busy
            ribbon.AddDiskButton.IsEnabled = Not busy
            ribbon.RemoveDiskButton.IsEnabled = Not busy
            ribbon.MoveUpButton.IsEnabled = Not busy
            ribbon.MoveDownButton.IsEnabled = Not busy
            ribbon.ReorderButton.IsEnabled = Not busy
            ribbon.ExportButton.IsEnabled = Not busy
        End Sub

        ''' <summary>
        ''' Recomputes the bins without re-detecting the stripe size, so the selected size stays;
        ''' ApplyStripeSettings still re-detects the offset.
        ''' </summary>
        Friend Sub Recalculate()
            ComputeCoefficients(False)
        End Sub

        ''' <summary>
        ''' For one sample and the channel in currentChannel, adds the absolute difference between
        ''' each pair of neighbouring sector values into the bin of the later sector. The
        ''' accumulator is chosen by bucketIndex, so concurrent calls with different bucket indexes
        ''' never write the same arrays.
        ''' </summary>
        Private Sub AccumulateSample(sampleIndex As Integer, bucketIndex As Integer)
            Dim target As BinAccumulator = accumulators(bucketIndex)
            Dim view As SampleData = Samples(sampleIndex).Arrange(Order)
            Dim q As Integer
            Dim values As Single() = view.Channels(currentChannel)
            Dim previous As Single = values(0)
            ' view.Offset \ 512 is the sector of values(0), so this is the sector of values(1).
            ' Example: offset 4194304 gives sector 8192, and values(1) falls in bin 8193 And 4095
            ' = 1.
            Dim bin As Long = view.Offset \ 512L + 1L
            Dim current As Single
            Dim slot As Integer
            Dim mask As Long = BinCount - 1L
            Dim sums As Single() = target.Sums
            Dim counts As Long() = target.Counts
            For q = 1 To values.Length - 1
                current = values(q)
                ' A pair with a zero value on either side is skipped entirely, so it changes
                ' neither sums nor counts.
                If current <> 0F AndAlso previous <> 0F Then
                    Dim difference As Single = Math.Abs(current - previous)
                    slot = CInt(bin And mask)
                    sums(slot) += difference
                    counts(slot) += 1L
                End If
                previous = current
                bin += 1L
            Next
        End Sub

        ''' <summary>
        ''' For each channel, runs AccumulateSample over every sample and merges the worker
        ''' accumulators into a per-bin mean difference. It then averages the channels, logs the
        ''' tables and pushes the arrays to the views. Stripe size detection runs only when
        ''' updateSelection is True; offset detection always runs through ApplyStripeSettings.
        ''' </summary>
        Friend Sub ComputeCoefficients(updateSelection As Boolean)

            ' Retrieve coefficients.
            Dim x As LayoutTable = Table
            averageCoefficients = New Single(CInt(BinCount - 1L)) {}
            coefficients = New Single(CInt(x.DiskCount - 1L))() {}
            accumulators = New BinAccumulator(Globals.WorkerCount - 1) {}
            For currentChannel = 0 To CInt(x.DiskCount - 1L)
                Dim w = New Single(CInt(BinCount - 1L)) {}
                For i = 0 To Globals.WorkerCount - 1
                    accumulators(i) = New BinAccumulator(BinCount)
                Next
                ' The merge below reads the accumulators right after this call, so it needs every
                ' sample accumulated by then.
                Work.RunRange("Retrieving coefficients", 0, Samples.Count, AddressOf AccumulateSample, Work.RunFlags.None)
                For gamma = 0 To CInt(BinCount - 1L)
                    For bucket = 0 To Globals.WorkerCount - 1
                        Dim count As Long = accumulators(bucket).Counts(gamma)
                        If count > 0L Then
                            ' Each bucket contributes its own mean for the bin; buckets with no
                            ' pairs in that bin add nothing.
                            w(gamma) += accumulators(bucket).Sums(gamma) / count
                        End If
                    Next
                    ' The sum of bucket means is divided by the worker count, not by the number of
                    ' contributing buckets: with 2 workers whose means are 3 and 5, the bin gets
                    ' 4; if only one bucket had a mean of 6, the bin gets 3.
                    w(gamma) /= Globals.WorkerCount
                Next

                ' Obtain minimum and subtract.
                Dim minimal As Single = w(0)
                For gamma = 1 To CInt(BinCount - 1L)
                    minimal = Math.Min(w(gamma), minimal)
                Next
                For gamma = 0 To CInt(BinCount - 1L)
                    w(gamma) -= minimal
                Next

                ' Record coefficient array.
                coefficients(currentChannel) = w
            Next

            ' Average coefficients.
            For i = 0 To CInt(x.DiskCount - 1L)
                Dim w As Single() = coefficients(i)
                For gamma = 0 To CInt(BinCount - 1L)
                    ' Each channel contributes its bin value divided by the channel count, giving
                    ' the mean across channels.
                    averageCoefficients(gamma) += w(gamma) / x.DiskCount
                Next
            Next

            ' Subtract minimum of averages.
            Dim minimum As Single = averageCoefficients(0)
            For gamma = 1 To CInt(BinCount - 1L)
                minimum = Math.Min(averageCoefficients(gamma), minimum)
            Next
            For gamma = 0 To CInt(BinCount - 1L)
                averageCoefficients(gamma) -= minimum
            Next

            ' Write coefficient arrays to log file.
            For gamma = 0 To CInt(BinCount - 1L)
                Dim logLine = String.Format("GAMMA_TABLE_{0}:", gamma)
                For i = 0 To CInt(x.DiskCount - 1L)
                    logLine += String.Format(" {0}", coefficients(i)(gamma))
                Next
                logLine += String.Format("  (AVG: {0})", averageCoefficients(gamma))
                DebugLog.Write("GAMMA_TABLE", logLine, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            ' Write log info.
            For i = 0 To Sources.Count - 1
                ' Logs each source's running count of zero-flag sectors; ZeroSectors has one entry
                ' per source.
                DebugLog.Write("LIST_ITEM_GCODE_START", i, ZeroSectors(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
            DebugLog.Write("GCODE_MAX_IN_BLOCKS", ParityZeroSectors, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Update diagnostics.
            If updateSelection Then
                ' Only the post-scan call picks a stripe size; ToggleParity and Recalculate keep
                ' the current selection.
                DetectStripeSize()
            End If

            ' Update UI.
            AverageView.SetValues(averageCoefficients)
            For i = 0 To CInt(x.DiskCount - 1L)
                channelViews(i).SetValues(coefficients(i))
            Next

            ' Runs last so the offset is re-detected from the new averageCoefficients and the
            ' views receive the current stripe markers.
            ApplyStripeSettings()
            x = Nothing
        End Sub

        ''' <summary>
        ''' Reads the stripe size from the ribbon, lets DetectStripeOffset overwrite the offset box,
        ''' then reads that box back. Any offset typed in by hand is therefore replaced by the
        ''' detected one before the views and CorrelateSample use it.
        ''' </summary>
        Friend Sub ApplyStripeSettings()
            stripeSize = Long.Parse(CType(ribbon.StripeSizeBox.SelectedItem, ComboBoxItem).Tag.ToString())
            DetectStripeOffset()
            stripeOffset = CLng(ribbon.StripeOffsetBox.Text)
            AverageView.SetStripeSize(stripeSize)
            AverageView.SetStripeOffset(stripeOffset)
            For i = 0 To CInt(Table.DiskCount - 1L)
                channelViews(i).SetStripeSize(stripeSize)
                channelViews(i).SetStripeOffset(stripeOffset)
            Next
            ShowHighlights()
        End Sub

        Private Sub ShowHighlights()
            ' Only one highlight mode applies, checked in this order: average view, channel views,
            ' then the order hint.
            If ribbon.ShowAverageToggle.IsChecked Then
                AverageView.Highlight()
            ElseIf ribbon.ShowChannelsToggle.IsChecked Then
                For i = 0 To CInt(Table.DiskCount - 1L)
                    channelViews(i).Highlight()
                Next
            ElseIf ribbon.AutoOrderToggle.IsChecked Then
                ShowOrderHint()
            End If
        End Sub

        ''' <summary>
        ''' Looks for the largest candidate stripe size, and a phase gamma within it, where every
        ''' bin at gamma, gamma + size, gamma + 2 * size and so on stands above the following size -
        ''' 1 bins. Each following bin must be at most 0.8 times the starting bin. The first passing
        ''' size that matches a combo box tag is selected, and the method returns.
        ''' </summary>
        Friend Sub DetectStripeSize()

            ' Define stripe size candidates.
            Dim omega As Integer = averageCoefficients.Length
            For Each nabla In StripeCandidates
                If nabla <= omega Then
                    For gamma = 0 To nabla - 1

                        ' Number of stripes in the sub-lattice.
                        Dim c As Integer = 0

                        ' Process sub-lattice.
                        Dim score As Integer = 0
                        ' Visits every stripe start of this phase; c counts them so the test below
                        ' can require that all passed.
                        For i = gamma To omega - 1 Step nabla

                            ' Count stripe.
                            c += 1

                            ' Check if stripe belongs to sub-lattice.
                            Dim fails As Boolean = False
                            ' Example with size 4: if bin i is 10, bins i + 1 to i + 3 must each
                            ' be at most 8. A starting bin of 0 passes only if the following bins
                            ' are also 0.
                            Dim threshold As Single = CSng(averageCoefficients(i) * 0.8)
                            For j = 1 To nabla - 1

                                ' Compare to following bins.
                                If averageCoefficients((i + j) Mod omega) > threshold Then
                                    fails = True
                                    Exit For
                                End If

                            Next j

                            ' If not fail, add to score.
                            If Not fails Then
                                score += 1
                            End If

                        Next i

                        ' If all cleared, this is an improved candidate.
                        If score = c Then

                            ' Log the finding.
                            DebugLog.Note("NABLA_DISCARDABLE_CANDIDATE", nabla, gamma, c, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                            ' Select in UI.
                            For i = 0 To ribbon.StripeSizeBox.Items.Count - 1
                                Dim item = CType(ribbon.StripeSizeBox.Items(i), ComboBoxItem)
                                If Long.Parse(item.Tag.ToString()) = nabla Then
                                    ribbon.StripeSizeBox.SelectedIndex = i
                                    Return
                                End If
                            Next i
                        End If

                    Next gamma
                End If
            Next nabla

        End Sub

        ''' <summary>
        ''' Folds the averaged bins modulo the stripe size and writes to the offset box the column
        ''' with the largest sum. Example: stripe size 4 with column sums 1, 5, 5, 2 gives 1,
        ''' because ties keep the lower column.
        ''' </summary>
        Friend Sub DetectStripeOffset()
            stripeSize = Long.Parse(CType(ribbon.StripeSizeBox.SelectedItem, ComboBoxItem).Tag.ToString())

            ' Sum the columns.
            Dim sums As Single() = New Single(CInt(stripeSize - 1L)) {}
            For gamma = 0 To CInt(BinCount - 1L)
                sums(CInt(gamma Mod stripeSize)) += averageCoefficients(gamma)
            Next

            ' Find max.
            Dim max As Single = 0F
            Dim best As Integer
            For chi = 0 To CInt(stripeSize - 1L)
                If sums(chi) > max Then
                    best = chi
                    max = sums(chi)
                End If
            Next

            ' Set output level.
            ribbon.StripeOffsetBox.Text = CStr(best)
        End Sub

        Friend Overrides Sub RefreshState()
        End Sub

        Friend Shared Sub Prepare()
        End Sub

        ''' <summary>
        ''' Averages the sector values of every stripe into correlation(disk, row) across all
        ''' samples and combines the per-worker successor votes. For levels 1 and 2 it marks the
        ''' highest-scoring cells as P or Q. Needs stripeSize and stripeOffset set first, because
        ''' CorrelateSample walks stripes with them.
        ''' </summary>
        Private Sub ComputeCorrelation()

            ' Get current profile info.
            Dim x As LayoutTable = Table

            ' Calculate correlation matrix for each block.
            Dim timer As New Stats()
            Dim tallies As New List(Of Tally(Of Long))()
            correlation = New Double(CInt(x.DiskCount - 1L), CInt(x.RowCount - 1L)) {}
            Dim counts As Long(,) = New Long(CInt(x.DiskCount - 1L), CInt(x.RowCount - 1L)) {}
            successors.Clear()
            ' One tally per table cell, indexed row * DiskCount + column like the votes in each
            ' bucket.
            For i = 0 To CInt(x.CellCount - 1L)
                tallies.Add(New Tally(Of Long)())
            Next

            Dim items As New List(Of Object)()
            items.AddRange(Samples)
            For k = 0 To Globals.WorkerCount - 1
                workerMatrices(k) = New CorrelationBucket(CInt(x.DiskCount), CInt(x.RowCount))
            Next
            ' The buckets are merged right after this wait, so it must cover every sample.
            Work.Wait(Work.StartEach("Calculating correlation matrices", items, Nothing, AddressOf CorrelateSample, Work.RunFlags.None))

            ' Calculate sum.
            For k = 0 To Globals.WorkerCount - 1
                Dim bucket As CorrelationBucket = workerMatrices(k)
                For i = 0 To CInt(x.DiskCount - 1L)
                    For j = 0 To CInt(x.RowCount - 1L)
                        correlation(i, j) += bucket.Sums(i, j)
                        counts(i, j) += bucket.Counts(i, j)
                    Next
                Next
                For cell = 0 To CInt(x.CellCount - 1L)
                    ' Only each worker's leading successor and its count are carried into the
                    ' cell's tally, not the worker's full vote list.
                    tallies(cell).Add(bucket.Votes(cell).Top(), bucket.Votes(cell).TopCount())
                Next
            Next

            ' Average.
            For i = 0 To CInt(x.DiskCount - 1L)
                For j = 0 To CInt(x.RowCount - 1L)
                    ' Double division: a (disk, row) that no stripe reached is 0 / 0, which gives
                    ' NaN.
                    correlation(i, j) = correlation(i, j) / counts(i, j)
                Next
            Next

            ' Reset status.
            For i = 0 To CInt(x.DiskCount - 1L)
                For j = 0 To CInt(x.RowCount - 1L)
                    ' Clears every cell state before parity is placed, so earlier P or Q marks do
                    ' not survive.
                    x.SetState(j, i, LayoutTable.CellState.Unknown)
                Next
            Next

            ' Place parity blocks by strongest correlation.
            If x.Level > 0L Then

                ' Rank cells by correlation.
                Dim rows As Integer = CInt(x.DiskCount)
                ' Each entry pairs a cell id (row * rows + disk) with its correlation, so sorting
                ' the values carries the ids along.
                Dim cells As Integer() = New Integer(rows * rows - 1) {}
                Dim values As Double() = New Double(rows * rows - 1) {}
                Dim idx As Integer = 0
                For i = 0 To CInt(x.DiskCount - 1L)
                    For j = 0 To CInt(x.RowCount - 1L)
                        cells(idx) = j * rows + i
                        values(idx) = correlation(i, j)
                        idx += 1
                    Next
                Next
                ' Ascending sort followed by reversing both arrays leaves the highest correlations
                ' first; NaN sorts lowest, so it ends up last.
                Array.Sort(values, cells)
                Array.Reverse(values)
                Array.Reverse(cells)

                ' Log values.
                For i = 0 To rows - 1
                    DebugLog.Write("REPLACE_BLOCKS", cells(i), values(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next

                ' Based on the scheme, place the blocks in the correct location.
                Select Case x.Level
                    Case 1L

                        ' Add in the first ones.
                        For i = 0 To rows - 1
                            ' Level 1 marks the first DiskCount cells of the ranking as P.
                            x.SetState(cells(i), LayoutTable.CellState.P)
                        Next

                    Case 2L

                        ' Add the first ones as Q.
                        For i = 0 To rows - 1
                            ' Level 2 marks the first DiskCount ranked cells as Q and the next
                            ' DiskCount as P, so Q takes the stronger correlations.
                            x.SetState(cells(i), LayoutTable.CellState.Q)
                        Next

                        ' Add the next ones as P.
                        For i = rows To 2 * rows - 1
                            x.SetState(cells(i), LayoutTable.CellState.P)
                        Next

                    Case Else
                        ' Only levels 1 and 2 place parity; any other positive level throws here.
                        Throw New InvalidModeException()
                End Select
            End If

            ' Reconstruct successors.
            For i = 0 To CInt(x.CellCount - 1L)
                ' The merged tally's top target becomes the cell's successor; Optimize reads
                ' successors by the same cell index.
                successors.Add(CInt(tallies(i).Top()))
            Next

            ' Write out to log for inspection.
            DebugLog.Write("CORRELATION_MATRIX_LL", timer.Elapsed, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            DebugLog.Write("CORRELATION_MATRIX_RR", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For j = 0 To CInt(x.RowCount - 1L)
                Dim line = String.Format("ROW_{0}:", j)
                For i = 0 To CInt(x.DiskCount - 1L)
                    line += String.Format(" {0}", counts(i, j))
                Next
                DebugLog.Write(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
            For j = 0 To CInt(x.RowCount - 1L)
                Dim line = String.Format("ROW_{0}:", j)
                For i = 0 To CInt(x.DiskCount - 1L)
                    line += String.Format(" {0}", correlation(i, j))
                Next
                DebugLog.Write(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            x = Nothing
        End Sub

        ''' <summary>
        ''' Adds one sample's sector values into the calling worker's bucket, per disk and per table
        ''' row, for each whole stripe in the first 8192 sectors. It also votes, for each stripe's
        ''' last sector, which stripe start holds the closest value.
        ''' </summary>
        Private Sub CorrelateSample(state As Object, pending As Sample, workerIndex As Integer)

            ' Layer start.
            Dim x As LayoutTable = Table

            ' Translate to corr matrix.
            Dim view As SampleData = pending.Arrange(Order)
            Dim bucket As CorrelationBucket = workerMatrices(workerIndex)

            ' First sector of the sample.
            Dim firstSector As Long = view.Offset \ 512L

            ' Align the first stripe to the stripe offset.
            Dim start As Long = firstSector
            ' Finds the first sector at or after start that is congruent to stripeOffset modulo
            ' stripeSize. Example: start 1000, size 128, offset 5: 1000 mod 128 = 104 does not
            ' match; shift = 1123 mod 128 = 99; candidate = 1000 + 128 - 99 = 1029, and 1029 mod
            ' 128 = 5. The shifted positive copies are used only for the equality test.
            Dim phase As Long = stripeOffset
            Dim modulus As Long = stripeSize
            Dim startPositive As Long = start
            Dim phasePositive As Long = phase
            Dim aligned As Long
            If phasePositive < 0L Then
                phasePositive += ((0L - phasePositive) \ modulus + 1L) * modulus
            End If
            If startPositive < 0L Then
                startPositive += ((0L - startPositive) \ modulus + 1L) * modulus
            End If
            If startPositive Mod modulus = phasePositive Mod modulus Then
                aligned = start
            Else
                Dim shift As Long = (start + modulus - phase) Mod modulus
                Dim candidate As Long = start + modulus - shift
                Trace.Assert(candidate Mod modulus = phase Mod modulus)
                Trace.Assert(candidate >= start)
                aligned = candidate
            End If

            ' Walk through stripes in window.
            Dim position As Long = aligned
            ' Only stripes that end within 8192 sectors of the sample start are summed.
            Do While position + stripeSize <= firstSector + 8192L
                ' \ binds tighter than Mod, so this is the stripe number since the offset, wrapped
                ' onto the table's rows.
                Dim row As Long = (position - stripeOffset) \ stripeSize Mod x.RowCount
                For i = 0 To CInt(x.DiskCount - 1L)
                    For j = 0 To CInt(stripeSize - 1L)
                        ' Positions are relative to the sample's first sector, matching the
                        ' per-sector layout of the channel arrays.
                        bucket.Sums(i, CInt(row)) += view.Channels(i)(CInt(position + j - firstSector))
                        bucket.Counts(i, CInt(row)) += 1L
                    Next
                Next
                position += stripeSize
            Loop

            ' Vote for the neighbour of each stripe's last bin.
            Dim stripeStart As Long = aligned
            ' Each step compares the last sector of the current stripe (rightPos) with the first
            ' sector of the other disks' current stripe (leftPos) and of every disk's next stripe
            ' (nextPos), then moves all three forward by one stripe.
            Dim stripeEnd As Long = aligned + stripeSize - 1L
            Dim nextStart As Long = aligned + stripeSize
            Dim currentRow As Long = (stripeStart - stripeOffset) \ stripeSize Mod x.RowCount
            Dim nextRow As Long = (currentRow + 1L) Mod Table.RowCount
            Dim leftPos As Long = stripeStart - firstSector
            Dim rightPos As Long = stripeEnd - firstSector
            Dim nextPos As Long = nextStart - firstSector
            ' nextPos may reach 8192, which is still inside the 8224 per-sector values of a
            ' sample.
            Do While nextPos <= 8192L
                For column As Long = 0L To Table.DiskCount - 1L
                    Dim cell As Long = currentRow * x.DiskCount + column
                    Dim value As Single = view.Channels(CInt(column))(CInt(rightPos))
                    ' A last sector whose value is 0 casts no vote.
                    If value <> 0F Then
                        Dim best As Single = Single.PositiveInfinity
                        Dim target As Long = -1L

                        ' Check against the start of the other disks in this row.
                        For other As Long = 0L To x.DiskCount - 1L
                            If other <> column Then
                                Dim neighbour As Single = view.Channels(CInt(other))(CInt(leftPos))
                                Dim distance As Single = Math.Abs(value - neighbour)
                                ' Using <= means a later candidate wins ties, so on equal
                                ' distances the next-row candidates, checked second, take
                                ' precedence.
                                If distance <= best Then
                                    best = distance
                                    target = currentRow * x.DiskCount + other
                                End If
                            End If
                        Next

                        ' Check against the start of the next row.
                        For other As Long = 0L To x.DiskCount - 1L
                            Dim neighbour As Single = view.Channels(CInt(other))(CInt(nextPos))
                            Dim distance As Single = Math.Abs(value - neighbour)
                            If distance <= best Then
                                best = distance
                                target = nextRow * x.DiskCount + other
                            End If
                        Next

                        ' If found, store into tracking.
                        If target >= 0L Then
                            ' The vote goes to the bucket of this worker only, keyed by the voting
                            ' cell.
                            bucket.Votes(CInt(cell)).Add(target, 1L)
                        End If
                    End If
                Next
                currentRow = (currentRow + 1L) Mod x.RowCount
                nextRow = (nextRow + 1L) Mod x.RowCount
                leftPos += stripeSize
                rightPos += stripeSize
                nextPos += stripeSize
            Loop

            x = Nothing
        End Sub

        ''' <summary>
        ''' Recomputes the correlation, sets each cell's link (-2 for P, -3 for Q, otherwise its
        ''' voted successor), and walks the successor chain from row 0. Export is enabled only when
        ''' the walk closes back on its start after exactly ChainLength steps.
        ''' </summary>
        Private Sub Optimize()
            ribbon.ApplyButton.IsEnabled = False
            ribbon.ApplyCommand.DisableReason = "Currently optimizing."

            ' Recalculate correlation matrix.
            ComputeCorrelation()

            ' Set preliminary links.
            Dim x As LayoutTable = Table
            Dim index As Long
            For i = 0 To CInt(x.DiskCount - 1L)
                For j = 0 To CInt(x.RowCount - 1L)
                    index = j * x.DiskCount + i
                    Table.SetLink(index, -1L)
                    ' Links for P and Q cells are set to fixed negative markers so the chain walk
                    ' below stops on them.
                    If x.Level = 1L AndAlso x.GetState(j, i) = LayoutTable.CellState.P Then

                        ' Parity cells are fixed.
                        x.SetLink(index, -2L)
                    ElseIf Table.Level = 2L AndAlso x.GetState(j, i) = LayoutTable.CellState.P Then
                        x.SetLink(index, -2L)
                    ElseIf x.Level = 2L AndAlso x.GetState(j, i) = LayoutTable.CellState.Q Then
                        x.SetLink(index, -3L)
                    Else
                        x.SetLink(index, successors(CInt(index)))
                        x.SetState(j, i, LayoutTable.CellState.Unknown)
                    End If
                Next j
            Next i

            ' Find the single chain start in the first row.
            Dim start As Integer = -1
            ' The chain must enter row 0 from exactly one cell of the last row; if none does, or
            ' more than one does, start stays or becomes -1 and no chain is walked.
            For i = 0 To CInt(x.DiskCount - 1L)
                Dim lastCell As Integer = CInt((x.RowCount - 1L) * x.DiskCount + i)
                Dim target As Integer = CInt(x.GetLink(lastCell))
                If target >= 0 AndAlso CInt(target \ x.DiskCount) = 0 Then
                    If start >= 0 Then
                        start = -1
                        Exit For
                    End If
                    start = target
                End If
            Next

            Dim begin As Integer = start
            Dim c As Integer

            ' Follow the chain.
            For c = 1 To CInt(x.ChainLength)
                ' The walk stops early on a missing start, a cell already given a chain position,
                ' or a cell whose link is negative.
                If start < 0 OrElse x.GetState(start) <> LayoutTable.CellState.Unknown OrElse x.GetLink(start) < 0L Then
                    Exit For
                End If
                x.SetState(start, CType(c, LayoutTable.CellState))
                Dim row As Integer = CInt(start \ x.DiskCount)
                Dim column As Integer = CInt(start Mod x.DiskCount)
                x.SetState(row, column, CType(c - 1, LayoutTable.CellState))
                start = CInt(x.GetLink(start))
            Next c

            ribbon.ExportButton.IsEnabled = False
            ribbon.ExportCommand.DisableReason = "Finished optimization."

            ' A completed For leaves c at ChainLength + 1, so this holds only when all steps ran
            ' and the last link led back to the first cell.
            If begin = start AndAlso begin >= 0 AndAlso c = x.ChainLength + 1L Then
                If x.Level < 2L Then
                    ribbon.ApplyButton.IsEnabled = ribbon.AutoOrderToggle.IsChecked.Equals(True)
                End If
                ribbon.ExportButton.IsEnabled = True
            End If
            x = Nothing

            Table.Refresh()
        End Sub

        ''' <summary>
        ''' Builds a permutation index from the table and applies it to Order, then recalculates.
        ''' Every check throws ScanException before Order is touched, so a rejected layout leaves
        ''' the order unchanged and only shows a message.
        ''' </summary>
        Friend Sub ReorderChannels()
            Dim x As LayoutTable = Table
            Try

                ' Check if indexes are consecutive.
                Dim index(CInt(x.DiskCount - 1L)) As Integer

                Select Case x.Level
                    Case 0L

                        ' Diagonal algorithm.
                        Dim flavors(CInt(x.DiskCount - 1L)) As Integer
                        ' Level 0: sorting the column numbers by their row-0 states gives the
                        ' order; every other row must sort its columns into the same order.
                        For i = 0 To CInt(x.DiskCount - 1L)
                            index(i) = i
                        Next
                        For i = 0 To CInt(x.DiskCount - 1L)
                            flavors(i) = CInt(x.GetState(0, i))
                        Next
                        Array.Sort(flavors, index)
                        For row = 1 To CInt(x.RowCount - 1L)
                            Dim values(CInt(x.DiskCount - 1L)) As Integer
                            For i = 0 To CInt(x.DiskCount - 1L)
                                values(i) = i
                            Next
                            For i = 0 To CInt(x.DiskCount - 1L)
                                flavors(i) = CInt(x.GetState(row, i))
                            Next
                            Array.Sort(flavors, values)
                            For i = 0 To CInt(x.DiskCount - 1L)
                                If values(i) <> index(i) Then
                                    Throw New ScanException(
                                        String.Format("Column {0}: Image data does not match given index list in current level.", row))
                                End If
                            Next i
                        Next row

                    Case 1L

                        ' Check that the number of rows is equal to the number of columns.
                        If x.DiskCount <> x.RowCount Then
                            Throw New ScanException("There must be an equal number of rows as columns for level 1.")
                        End If
                        For i = 0 To CInt(x.DiskCount - 1L)
                            If x(i) < 0L Then
                                Throw New ScanException("Missing block (cannot reorder).")
                            End If
                        Next

                        ' Sanity check.
                        Dim seen(CInt(x.RowCount - 1L)) As Boolean
                        For i = 0 To CInt(x.DiskCount - 1L)
                            If seen(CInt(x(i))) Then
                                Throw New ScanException("Each row number must appear exactly once.")
                            Else
                                seen(CInt(x(i))) = True
                            End If
                        Next

                        ' Invert into index.
                        For i = 0 To CInt(x.DiskCount - 1L)
                            ' The disk in row r goes to position DiskCount - 1 - r. Example with
                            ' rows 2, 0, 1 for disks 0, 1, 2: index becomes 0, 2, 1.
                            index(CInt(x.DiskCount - x(i) - 1L)) = i
                        Next

                        ' Count ascending and descending pairs.
                        Dim ascending As Integer = 0
                        Dim descending As Integer = 0

                        ' Store the matrix column arrays.
                        Dim columns(CInt(x.RowCount - 1L), CInt(x.DiskCount - 1L)) As Long
                        For r = 0 To CInt(x.RowCount - 1L)
                            For c = 0 To CInt(x.DiskCount - 1L)
                                columns(r, c) = CInt(x.GetState(r, index(c)))
                            Next
                        Next

                        ' Count inversions in each row.
                        For r = 0 To CInt(x.RowCount - 1L)
                            For c = 0 To CInt(x.DiskCount - 2L)

                                Dim last As Long = columns(r, c)
                                Dim [next] As Long = columns(r, c + 1)

                                ' Ignore negative states.
                                If Not (last < 0L Or [next] < 0L) Then
                                    If last < [next] Then
                                        ascending += 1
                                    Else
                                        descending += 1
                                    End If
                                End If
                            Next c
                        Next r

                        ' Log results.
                        DebugLog.Write("COUNT_INV", ascending, descending, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        ' If more descending, swap top and bottom.
                        If descending > ascending Then
                            Array.Reverse(index)
                        End If

                    Case Else
                        Throw New ScanException("Unknown level.")
                End Select

                ' Reorder.
                Dim newList(Order.Count - 1) As Integer
                ' Position i of the new order takes the source or parity entry that was at
                ' position index(i).
                For i = 0 To Order.Count - 1
                    newList(i) = Order(index(i))
                Next i
                Order.Clear()
                Order.AddRange(newList)

                ' Update.
                Recalculate()
            Catch ex As ScanException
                MessageDialog.Show(ex.Message, "Cannot Reorder", MessageBoxImage.Error)
                Return
            End Try

            x = Nothing
        End Sub

        Private Sub ShowOrderHint()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Assistant.Instance().Invoke(Assistant.Channel(), "bUP""i/h\ad", args)
        End Sub

        ''' <summary>
        ''' Runs on the UI thread via the dispatcher timer and only reads the counters the scan
        ''' thread writes.
        ''' </summary>
        Private Sub ProgressTimer_Tick(sender As Object, e As EventArgs)
            ScanProgress.ShowProgress(SampleCount, TargetSamples)
        End Sub

        ''' <summary>
        ''' Starts the sampling thread after reading the budget and sampling mode from the ribbon.
        ''' The thread fills Samples and, on the UI thread, re-enables the controls and recomputes
        ''' the coefficients with stripe size detection. Cancel only sets CancelRequested, which the
        ''' loop checks each iteration.
        ''' </summary>
        Friend Sub StartScan()

            ' Default state.
            CancelRequested = False

            ' Map back.
            budgetGb = CLng(CType(ribbon.BudgetBox.SelectedItem, ComboBoxItem).Tag)
            sampling = CType(ribbon.SamplingBox.SelectedIndex, SamplingMode)

            ' Calculate max potential blocks.
            TargetSamples = CInt(Math.Min(budgetGb * 1073741824L \ 4194304L, usableLength \ 4194304L \ 2L))
            SampleCount = 0

            ScanProgress.ShowProgress(0, 1)
            progressTimer.Start()
            SetBusy(True)

            ' Start threading operation.
            worker = New Thread(
                Sub()
                    ' Holds the last block number chosen; -1 before the first pick. After the loop
                    ' it tells whether a read is still outstanding.
                    Dim index As Long
                    Dim blockCount As Long
                    Dim progress As New ProgressReporter("Sampling disks", Sources)
                    Try
                        Dim probed As ProbeStream
                        Dim allZero As Boolean
                        Dim probedCount As Long = 0L
                        Dim timer As New Stats()
                        Samples.Clear()
                        blockCount = usableLength \ 4194304L
                        SampleCount = 0
                        probed = New ProbeStream()
                        currentOffset = -1L
                        previousOffset = -1L

                        ' Create availability events.
                        If readDone IsNot Nothing Then
                            For Each doneEvent As AutoResetEvent In readDone
                                doneEvent.Dispose()
                            Next
                        End If
                        ' Events start signalled, so the first wait passes before any read has
                        ' been issued.
                        readDone = New AutoResetEvent(Sources.Count - 1) {}
                        For i = 0 To Sources.Count - 1
                            readDone(i) = New AutoResetEvent(True)
                        Next

                        ' Main loop.
                        index = -1L
                        ' Each iteration reads one block into the front buffers and analyzes the
                        ' block read in the previous iteration, so the first iteration only reads.
                        Do While SampleCount < TargetSamples AndAlso Not CancelRequested
                            Dim pending As Sample

                            ' Report progress.
                            Dim total As Long = TargetSamples
                            ' Avoids dividing by zero when the target is 0 and clamps the fraction
                            ' to the range 0 to 1.
                            If total = 0L Then
                                total = 1L
                            End If
                            Dim fraction As Double = SampleCount / total
                            If fraction <= 0.0 Then
                                fraction = 0.0
                            ElseIf fraction >= 1.0 Then
                                fraction = 1.0
                            End If
                            progress.Report(fraction, String.Empty)

                            ' Wait for availability of all readers.
                            For i = 0 To Sources.Count - 1
                                ' Each AutoResetEvent is reset by this wait and set again only by
                                ' that source's next read.
                                readDone(i).WaitOne()
                            Next

                            ' Swap out buffers.
                            Dim swapOffset As Long = currentOffset
                            ' Swapping offsets and buffers together keeps previousOffset
                            ' describing the data in backBuffers.
                            currentOffset = previousOffset
                            previousOffset = swapOffset
                            Dim swapBuffers As Byte()() = readBuffers
                            readBuffers = backBuffers
                            backBuffers = swapBuffers

                            ' Pick the next block.
                            If sampling = SamplingMode.Random Then
                                ' Once probedCount reaches blockCount, index is set past the last
                                ' block, so no read is issued and the loop exits after analyzing
                                ' the pending block.
                                If probedCount >= blockCount Then
                                    ' Every block has been probed, so no read is issued and the
                                    ' loop ends after the previous block is analyzed.
                                    index = blockCount + 1L
                                Else
                                    Do
                                        index = Globals.RandomBlock(blockCount)
                                        If Not probed.WasProbed(index) Then
                                            Exit Do
                                        End If
                                    Loop Until CancelRequested
                                End If
                            ElseIf sampling = SamplingMode.Sequential Then
                                index += 1L
                                ' index starts at -1 and is advanced before use, so sequential sampling
                                ' reads blocks 0 to blockCount.
                            Else
                                Throw New InvalidModeException()
                            End If
                            ' A block number past blockCount issues no read; the loop then ends
                            ' after this iteration's analysis.
                            If index <= blockCount Then
                                probed.MarkProbed(index)
                                probedCount += 1L
                                currentOffset = index * 4194304L

                                ' Read blocks.
                                Parallel.For(0, Sources.Count,
                                    Sub(source)
                                        ' A failed read is only logged; the event is still set, so
                                        ' the next wait does not block.
                                        If Not Sources(source).ReadAt(currentOffset, readBuffers(source), readBuffers(source).Length, 0, 0) Then
                                            DebugLog.Write("FILE_CANT_READ", source, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        End If
                                        readDone(source).Set()
                                    End Sub)
                            End If

                            ' Analyze the previously read block.
                            If previousOffset >= 0L Then

                                ' Check if the block holds any data.
                                allZero = True
                                For i = 0 To Sources.Count - 1
                                    Dim data As Byte() = backBuffers(i)
                                    Dim offset As Long = 0L
                                    Dim count As Long = data.Length
                                    Dim isZero As Boolean = False
                                    Trace.Assert(offset + count <= data.Length)
                                    If count = 0L Then
                                        isZero = True
                                    ElseIf data(CInt(offset)) <> 0 Then
                                        isZero = False
                                    ElseIf count = 1L Then
                                        isZero = True
                                    Else
                                        ' Pinning keeps the array from moving while its raw
                                        ' address is passed to native code. Comparing the buffer
                                        ' with itself one byte further on yields 0 when every byte
                                        ' equals the one before it, so with a zero first byte all
                                        ' bytes are zero.
                                        Dim handle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
                                        Dim address As IntPtr = handle.AddrOfPinnedObject()
                                        Dim first As New IntPtr(address.ToInt64() + offset)
                                        Dim second As New IntPtr(first.ToInt64() + 1L)
                                        Dim length As New IntPtr(count - 1L)
                                        Dim result As Integer = NativeMethods.MemCompare(first, second, length)
                                        handle.Free()
                                        isZero = result = 0
                                    End If
                                    If Not isZero Then
                                        allZero = False
                                        Exit For
                                    End If
                                Next

                                ' Zero blocks and blocks met after a cancel request add no sample,
                                ' but the loop keeps running until its conditions end it.
                                If Not (allZero Or CancelRequested) Then

                                    ' Data present, build the sample.
                                    pending = New Sample(previousOffset, Sources.Count)

                                    ' Parity statistics.
                                    Dim parityTask As Task = Task.Run(
                                        Sub()
                                            Parallel.For(Of SectorBuffer)(0, 257,
                                                Function() SectorBuffer.Pool.Take(),
                                                Function(block, loopState, buffer)
                                                    ' Chunk block covers sectors block * 32 to block *
                                                    ' 32 + 31; every other source is XORed into a copy
                                                    ' of source 0's chunk.
                                                    Dim start As Integer = CInt(block * 16384L)
                                                    Array.Copy(backBuffers(0), CLng(start), buffer.Data, 0L, 16384L)
                                                    For other = 1 To Sources.Count - 1
                                                        NativeMethods.XorInto(buffer.Data, backBuffers(other), 0, start, 16384)
                                                    Next
                                                    NativeMethods.SectorStats(buffer.Data, 0, 32, buffer.Flags, buffer.Values)
                                                    For sector = 0 To 31
                                                        If buffer.Flags(sector) = 0 Then
                                                            ' Parallel loop bodies share this counter, hence the
                                                            ' interlocked increment.
                                                            Interlocked.Increment(ParityZeroSectors)
                                                        End If
                                                        pending.Parity(block * 32 + sector) = CSng(buffer.Values(sector))
                                                    Next
                                                    Return buffer
                                                End Function,
                                                Sub(buffer) SectorBuffer.Pool.Give(buffer))
                                        End Sub)

                                    ' Per-disk statistics.
                                    Parallel.For(0, Sources.Count,
                                        Sub(channel)
                                            Dim data As Byte() = backBuffers(channel)
                                            Dim values As Single() = pending.Channels(channel)
                                            Parallel.For(Of SectorBuffer)(0, 257,
                                                Function() SectorBuffer.Pool.Take(),
                                                Function(block, loopState, buffer)
                                                    Dim start As Integer = CInt(block * 16384L)
                                                    NativeMethods.SectorStats(data, start, 32, buffer.Flags, buffer.Values)
                                                    For sector = 0 To 31
                                                        If buffer.Flags(sector) = 0 Then
                                                            buffer.ZeroCount += 1L
                                                        End If
                                                        values(block * 32 + sector) = CSng(buffer.Values(sector))
                                                    Next
                                                    Return buffer
                                                End Function,
                                                Sub(buffer)
                                                    ' Each thread's zero-flag count is added to the
                                                    ' source's total once, when its part of the loop
                                                    ' finishes.
                                                    Interlocked.Add(ZeroSectors(channel), buffer.ZeroCount)
                                                    SectorBuffer.Pool.Give(buffer)
                                                End Sub)
                                        End Sub)
                                    ' The sample is added only after its parity values are
                                    ' complete.
                                    parityTask.Wait()

                                    ' Add sample.
                                    Samples.Add(pending)
                                    SampleCount += 1
                                End If
                            End If
                            ' Leaves the loop once a pick went past the last block; that iteration
                            ' has already analyzed the final block read.
                            If index > blockCount Then
                                Exit Do
                            End If
                        Loop

                        ' A read was issued in the last iteration; waiting here lets it finish
                        ' before the buffers are used again.
                        If index <= blockCount Then
                            For i = 0 To Sources.Count - 1
                                readDone(i).WaitOne()
                            Next i
                        End If

                        ' Complete progress.
                        progress.Complete()
                        DebugLog.Write("STITCH_CANDIDATES", Sources.Count, budgetGb, timer.Elapsed, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        ' Re-enable UI elements.
                        System.Windows.Application.Current.Dispatcher.Invoke(
                            Sub()
                                SetBusy(False)
                                stripeSize = Long.Parse(CType(ribbon.StripeSizeBox.SelectedItem, ComboBoxItem).Tag.ToString())
                                ' TryParse sets stripeOffset to 0 when the text is not a whole
                                ' number.
                                Long.TryParse(ribbon.StripeOffsetBox.Text, stripeOffset)
                                ComputeCoefficients(True)
                                ShowOptimizedHint()
                            End Sub)
                    Finally
                        ' Runs on every exit, including exceptions: the timer is stopped on its
                        ' own dispatcher and worker is cleared, which IsIdle and CanClose test.
                        progressTimer.Dispatcher.BeginInvoke(New Action(AddressOf progressTimer.Stop))
                        worker = Nothing
                    End Try
                End Sub)

            worker.Start()
        End Sub

        ''' <summary>
        ''' Sets the disable reasons for the correlation commands from whether CorrelatingPanel is
        ''' showing. When correlating has stopped and ResultPanel is not visible, Apply is also
        ''' disabled.
        ''' </summary>
        Private Sub UpdateCorrelationState()
            If CorrelatingPanel.Visibility = Visibility.Visible Then
                ribbon.CorrelateCommand.DisableReason = "Currently correlating."
                ribbon.OptimizeCommand.DisableReason = "Currently correlating."
                ribbon.ApplyCommand.DisableReason = "Currently correlating."
                ribbon.ExportCommand.DisableReason = "Currently correlating."
            Else
                ribbon.CorrelateCommand.DisableReason = "Finished correlating."
                ribbon.OptimizeCommand.DisableReason = "Finished correlating."
                If ResultPanel.Visibility <> Visibility.Visible Then
                    ribbon.ApplyButton.IsEnabled = False
                    ribbon.ApplyCommand.DisableReason = "Correlating halted."
                    ribbon.ExportCommand.DisableReason = "Correlating halted."
                End If
            End If
        End Sub

        Friend Sub ShowSearchHint()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Assistant.Instance().Invoke(Assistant.Channel(), "Ijuiq/h\bb", args)
        End Sub

        Friend Sub ShowOptimizedHint()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Assistant.Instance().Invoke(Assistant.Channel(), "&M#7Y/h\b'", args)
        End Sub

        Friend Sub ShowOptimizingHint()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Assistant.Instance().Invoke(Assistant.Channel(), "8Ll2</h\bA", args)
        End Sub

        Friend Sub ShowPositioningHint()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Assistant.Instance().Invoke(Assistant.Channel(), "h('m&/h\cf", args)
        End Sub

        Friend Sub ShowReorderHint()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Assistant.Instance().Invoke(Assistant.Channel(), "gaad%/h\c5", args)
        End Sub

        Private Sub LayoutList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Table.SelectedRow = LayoutList.SelectedIndex
        End Sub

        ''' <summary>
        ''' Per-worker running sums and pair counts, one slot per bin.
        ''' </summary>
        Private NotInheritable Class BinAccumulator
            Friend Sums As Single() = New Single() {}
            Friend Counts As Long() = New Long() {}

            Public Sub New(length As Long)
                Sums = New Single(CInt(length - 1L)) {}
                Counts = New Long(CInt(length - 1L)) {}
            End Sub
        End Class

        ''' <summary>
        ''' Offset is the sample's byte offset; Channels holds one value per sector for each
        ''' channel, and Parity one per sector of the XOR of all sources.
        ''' </summary>
        Friend Class SampleData
            Friend Offset As Long
            Friend Channels As Single()()
            Friend Parity As Single()
        End Class

        ''' <summary>
        ''' Pooled per-thread scratch space for one 16384-byte chunk of 32 sectors; Flags and Values
        ''' receive one entry per sector from SectorStats.
        ''' </summary>
        Private NotInheritable Class SectorBuffer
            Implements BufferBase

            Friend Data As Byte() = New Byte(16383) {}
            Friend Flags As Integer() = New Integer(31) {}
            Friend Values As Double() = New Double(31) {}
            Friend ZeroCount As Long
            Friend Shared Pool As ObjectPool(Of SectorBuffer) = New ObjectPool(Of SectorBuffer)("sector buffers")

            Public Sub Prepare() Implements BufferBase.Prepare
            End Sub

            ''' <summary>
            ''' Resets the zero-flag counter that the per-disk pass accumulates in this buffer.
            ''' </summary>
            Public Sub Clear() Implements BufferBase.Clear
                ZeroCount = 0L
            End Sub

            Public Function SizeInBytes() As Long Implements BufferBase.SizeInBytes
                Return 16792L
            End Function
        End Class

        ''' <summary>
        ''' One worker's partial results: value sums and sector counts per (disk, row), and a tally
        ''' of successor votes per cell indexed row * disks + disk.
        ''' </summary>
        Private NotInheritable Class CorrelationBucket
            Friend Sums As Single(,) = New Single(-1, -1) {}
            Friend Counts As Long(,) = New Long(-1, -1) {}
            Friend Votes As Tally(Of Long)() = New Tally(Of Long)() {}

            Public Sub New(disks As Integer, rows As Integer)
                Dim cells As Integer = disks * rows
                Sums = New Single(disks - 1, rows - 1) {}
                Counts = New Long(disks - 1, rows - 1) {}
                Votes = New Tally(Of Long)(cells - 1) {}
                For i = 0 To cells - 1
                    Votes(i) = New Tally(Of Long)()
                Next
            End Sub
        End Class

        Partial Friend NotInheritable Class Sample
            Inherits SampleData

            ''' <summary>
            ''' Builds a view whose channel i is the source channel named by channelOrder(i), or the
            ''' Parity array for -1; any other negative entry throws. The view holds references to
            ''' this sample's arrays, not copies.
            ''' </summary>
            Friend Function Arrange(channelOrder As List(Of Integer)) As SampleData
                Dim result As New SampleData()
                result.Offset = Offset
                result.Channels = New Single(channelOrder.Count - 1)() {}
                For i = 0 To channelOrder.Count - 1
                    If channelOrder(i) >= 0 Then
                        result.Channels(i) = Channels(channelOrder(i))
                    ElseIf channelOrder(i) = -1 Then
                        result.Channels(i) = Parity
                    Else
                        Throw New InvalidModeException()
                    End If
                Next
                Return result
            End Function
        End Class
    End Class
End Namespace
