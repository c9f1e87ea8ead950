' Samples several copy sources in 4 MiB blocks on a background thread and turns each sector into a
' number per source, plus one extra row built from all sources together, kept as RecordedFrame
' objects in _frames. Reads and processing overlap through two buffer sets and one AutoResetEvent
' per source. Recompute folds the frames into periodic profiles per board column, which
' SelectBestPeriod and ComputePeakOffset turn into a block size and an offset in the bindings'
' controls. CollectLinks, AnalyzeLinks and ApplyLinks then use that block size and offset to score
' board cells and follow links between them. ValidatePermutation rewrites the column order held in
' cua, which every pass reads through RecordedFrame.Reorder, and then recomputes.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Namespace Analysis
    Partial Public NotInheritable Class MainWindow

        ''' <summary>
        ''' Named controls are reached through accessor methods on this object rather than through
        ''' fields, and GetBindingHost hands out this same instance.
        ''' </summary>
        Private _bindings As New WindowBindings(Me)
        ''' <summary>
        ''' Holds one ChannelRow per board column, rebuilt by BuildRows; index c shows the profile
        ''' of column c in the current cua order.
        ''' </summary>
        Private _rowViews As ChannelRow() = New ChannelRow() {}
        ''' <summary>
        ''' AccumulateGaps masks sector numbers with _windowSize - 1, so this must stay a power of
        ''' two; with 4096, sector 8193 lands in bucket 8193 And 4095 = 1. It is also the length of
        ''' every profile.
        ''' </summary>
        Friend _windowSize As Long = 4096L
        ''' <summary>
        ''' Counted in 512-byte sectors, taken unscaled from the selected item's Tag;
        ''' ReadBlockSizeFromSelection scales the same Tag to bytes instead.
        ''' </summary>
        Private _blockSize As Long
        ''' <summary>
        ''' Sector offset read back from the offset text box, which ApplyParameters fills through
        ''' ComputePeakOffset before reading it.
        ''' </summary>
        Private _offset As Long
        Private _averageProfile As Single() = New Single() {}
        ''' <summary>
        ''' Indexed [column][sample]; every inner array has _windowSize entries and its minimum
        ''' shifted to zero.
        ''' </summary>
        Private _columnProfiles As Single()() = New Single()() {}
        ''' <summary>
        ''' One per worker, so parallel AccumulateGaps calls never write the same arrays; Recompute
        ''' merges them after the pass.
        ''' </summary>
        Private _accumulators As Accumulator() = New Accumulator() {}
        ''' <summary>
        ''' Serves as Recompute's loop variable and is read by AccumulateGaps on worker threads, so
        ''' it must not change while a pass runs.
        ''' </summary>
        Private _currentColumn As Integer
        ''' <summary>
        ''' Ordered from largest to smallest, so SelectBestPeriod settles on the largest period
        ''' whose windows all pass.
        ''' </summary>
        Private _periodCandidates As Integer() = {2048, 1024, 512, 256, 128, 64, 32, 16, 8, 4, 2, 1}
        ''' <summary>
        ''' Filled by BuildCombinations with Combination objects typed as Object so the list can go
        ''' straight to Tasks2.frk.
        ''' </summary>
        Private _combinations As New List(Of Object)()
        ''' <summary>
        ''' One link target per board cell, in the index order r * columns + c, read by ApplyLinks
        ''' as cell values.
        ''' </summary>
        Private _bestLinks As New List(Of Integer)()
        ''' <summary>
        ''' Mean sample value per [column, row], accumulated across workers and then divided by the
        ''' sample count.
        ''' </summary>
        Private _cellScores As Double(,) = New Double(-1, -1) {}
        ''' <summary>
        ''' One CellStats per worker, so each CollectLinks call writes only to the set that belongs
        ''' to its worker number.
        ''' </summary>
        Private _cellStats As CellStats() = New CellStats(Engine.gxe - 1) {}
        ''' <summary>
        ''' One RecordedFrame per processed block that was not all zero. The scan thread clears and
        ''' fills it. Recompute and the link passes read it afterwards.
        ''' </summary>
        Friend _frames As New List(Of RecordedFrame)()
        ''' <summary>
        ''' Target of the reads in progress, one buffer per source, each 8193 sectors long.
        ''' </summary>
        Private _readBuffers As Byte()()
        ''' <summary>
        ''' Holds the data of the previous read, which is processed while the next read fills
        ''' _readBuffers.
        ''' </summary>
        Private _previousBuffers As Byte()()
        ''' <summary>
        ''' Smallest usable size over all sources, already reduced by 8 MiB; it bounds both the
        ''' frame count and the block range.
        ''' </summary>
        Private _minDiskSize As Long
        ''' <summary>
        ''' Cap on frames per scan, set by StartScan and compared against _frameIndex by the scan
        ''' loop and the timer.
        ''' </summary>
        Friend _maxFrames As Integer
        Friend _frameIndex As Integer
        ''' <summary>
        ''' Set from the UI thread and polled by the scan thread between blocks and in the random
        ''' block search.
        ''' </summary>
        Friend _cancelRequested As Boolean
        Private _scanSizeGb As Long
        Private _searchMode As SearchMode
        Private _timer As New System.Windows.Threading.DispatcherTimer()
        Private _worker As Thread = Nothing
        Private _readOffset As Long
        Private _previousOffset As Long
        ''' <summary>
        ''' One event per source, set when that source's read returns, whether or not the read
        ''' succeeded.
        ''' </summary>
        Private _readDone As AutoResetEvent()
        ''' <summary>
        ''' A 512-byte scratch buffer per worker for the combined-sector pass, so parallel sectors
        ''' never share one.
        ''' </summary>
        Private _xorBuffers As Byte()() = New Byte()() {}
        ''' <summary>
        ''' _currentBuffer, _currentEntropy and _currentDisk are set before each Parallel.For over
        ''' ProcessSector, which reads them, so they must stay fixed until that loop returns.
        ''' </summary>
        Private _currentBuffer As Byte()
        Private _currentEntropy As Single()
        Private _currentDisk As Integer
        Private _currentFrame As RecordedFrame
        ''' <summary>
        ''' Per-source count of sectors passed to ProcessSector; _successCounts counts those that
        ''' were all zero.
        ''' </summary>
        Private _sampleCounts As Long()
        Friend _successCounts As Long()
        ''' <summary>
        ''' Counts sectors whose combined 512-byte result was all zero.
        ''' </summary>
        Friend _failedCount As Long
        ''' <summary>
        ''' Ascending powers of two summing to 4095, one Combination per start offset of each period
        ''' and per variant.
        ''' </summary>
        Private Shared _periods As Long() = {1L, 2L, 4L, 8L, 16L, 32L, 64L, 128L, 256L, 512L, 1024L, 2048L}

        ''' <summary>
        ''' Sets up the source list, the identity column order, the double-buffer arrays and the
        ''' board with one row per source, then builds the row views.
        ''' </summary>
        Public Sub New(diskList As List(Of Object))
            InitializeComponent()
            CType(_bindings.__n61fc57ff0304454c68726f1f(), FrameworkElement).Tag = Analysis.Resources.jpu(-1552286124)

            ' cua starts as the identity order 0..n-1; ValidatePermutation and ToggleCell later
            ' reorder it or add -1 entries.
            For n As Integer = 0 To diskList.Count - 1
                cua.Add(n)
            Next

            _minDiskSize = Long.MaxValue
            For n As Integer = 0 To diskList.Count - 1
                ctz.Add(CType(diskList(n), CopySource))
                ' Example: sources reporting 100 MiB and 60 MiB give 92 MiB and 52 MiB, so
                ' _minDiskSize becomes 52 MiB, and every read at or below blockCount stays inside
                ' it.
                _minDiskSize = Math.Min(_minDiskSize, ctz(n).__ncc9455265794ed9593718df4() - 8 * 1024 * 1024)
            Next

            ' ReDim on both arrays zeroes the per-source counters for a fresh window.
            ReDim _successCounts(diskList.Count - 1), _sampleCounts(diskList.Count - 1)

            ' Allocate buffers
            _readBuffers = New Byte(diskList.Count - 1)() {}
            _previousBuffers = New Byte(diskList.Count - 1)() {}
            For disk As Integer = 0 To diskList.Count - 1
                ' 8193 * 512 = 4,194,816 bytes, a 4 MiB block plus one sector, so the last sector
                ' of a block can be compared with the first sector of the next block.
                Dim buf0 As Byte() = New Byte(8193 * 512 - 1) {}
                Dim buf1 As Byte() = New Byte(8193 * 512 - 1) {}
                _readBuffers(disk) = buf0
                _previousBuffers(disk) = buf1
            Next

            ' A one-second tick drives OnTimerTick, which reads the scan thread's progress.
            _timer.Interval = New TimeSpan(0, 0, 1)
            AddHandler _timer.Tick, AddressOf OnTimerTick
            Board.Rows = diskList.Count
            Board.mow(diskList.Count)

            ' Populate the disk list
            BuildRows()

            _bindings.niu(Nothing, Nothing)
        End Sub

        Public Overrides Function GetBindingHost() As DiskPageHost
            Return _bindings
        End Function

        Public Overrides Sub MarkCancelRequested()
            _cancelRequested = True
        End Sub

        ''' <summary>
        ''' _worker is cleared in the scan thread's Finally, so this turns True once that thread
        ''' ends, whether it finished, was cancelled or threw.
        ''' </summary>
        Public Overrides Function IsIdle() As Boolean
            Return _worker Is Nothing
        End Function

        Public Overrides Function GetBoardView() As PuzzleBoard
            Return Board
        End Function

        ''' <summary>
        ''' Tag holds a sector count; Tag 128 gives 128 * 512 = 65536 bytes. Long.Parse throws on a
        ''' Tag that is not numeric.
        ''' </summary>
        Protected Overrides Function ReadBlockSizeFromSelection() As Long
            Return Long.Parse(CType(_bindings.__ndc7edece8d0c5114203b87b6().SelectedItem, ComboBoxItem).Tag.ToString()) * 512L
        End Function

        ''' <summary>
        ''' The offset box holds sectors; "16" gives 8192 bytes.
        ''' </summary>
        Protected Overrides Function ReadOffsetFromText() As Long
            Return Long.Parse(_bindings.__n0c6a403144c3a3f9a1b44dd1().Text.Trim()) * 512L
        End Function

        ''' <summary>
        ''' Rebuilds the two-column grid of row labels and profile views from scratch, one grid row
        ''' per board column.
        ''' </summary>
        Private Sub BuildRows()
            Dim matrix As PuzzleBoard = Board

            ' Resizing here drops the old ChannelRow objects, so the caller must repaint them, as
            ' Recompute does.
            ReDim _rowViews(matrix.GetColumns() - 1)

            RowsGrid.RowDefinitions.Clear()
            RowsGrid.Children.Clear()

            For n As Integer = 0 To CInt(matrix.GetColumns() - 1)

                RowsGrid.RowDefinitions.Add(New RowDefinition())

                Dim diskVis As New ChannelRow() With {
                    .VerticalAlignment = VerticalAlignment.Stretch,
                    .HorizontalAlignment = HorizontalAlignment.Stretch,
                    .Padding = New Thickness(2)
                }

                RowsGrid.Children.Add(diskVis)
                Grid.SetColumn(diskVis, 1)
                Grid.SetRow(diskVis, n)

                _rowViews(n) = diskVis

                Dim itemName As String = String.Empty
                ' Entries of -1 added by ToggleCell have no source, so they get a fixed resource
                ' label instead of a display name.
                If cua(n) >= 0 Then
                    itemName = cub(n).DisplayName
                Else
                    itemName = Analysis.Resources.jpu(-1552286144)
                End If

                Dim itemLabel As New TextBox() With {
                    .Text = itemName,
                    .VerticalAlignment = VerticalAlignment.Center,
                    .Padding = New Thickness(3, 3, 10, 3),
                    .IsReadOnly = True,
                    .BorderThickness = New Thickness(0)
                }

                RowsGrid.Children.Add(itemLabel)
                Grid.SetColumn(itemLabel, 0)
                Grid.SetRow(itemLabel, n)
            Next

            matrix = Nothing
        End Sub

        ''' <summary>
        ''' Updates the board's offset and, when the padding flips between 0 and 1, adds or removes
        ''' the -1 column. The extra column is shown from each frame's combined row.
        ''' </summary>
        Friend Sub ToggleCell(columnNumber As Integer, newDisk As Integer)
            Dim matrix As PuzzleBoard = Board
            matrix.SetOffset(columnNumber)

            ' Going from padding 0 to 1 appends a -1 entry to cua, which RecordedFrame.Reorder
            ' maps to _silentRow.
            If matrix.GetPadding() = 0 AndAlso newDisk = 1 Then
                cua.Add(-1)
                matrix.Rows += 1
                matrix.mow(matrix.GetColumns() + 1)
            ElseIf matrix.GetPadding() = 1 AndAlso newDisk = 0 Then
                ' List.Remove takes out only the first -1 entry.
                cua.Remove(-1)
                matrix.Rows -= 1
                matrix.mow(matrix.GetColumns() - 1)
            End If

            matrix.SetPadding(newDisk)

            BuildRows()

            ' Passing False keeps the current block-size selection instead of running
            ' SelectBestPeriod.
            Recompute(False)

            matrix = Nothing
        End Sub

        ''' <summary>
        ''' Notifies through NotifyStateA when a scan starts. One control is enabled only while
        ''' running, and the others only while idle.
        ''' </summary>
        Private Sub SetRunning(running As Boolean)
            If running Then
                NotifyStateA()
            End If

            _bindings.__n647c480ffafb72059ed36560().IsEnabled = Not running
            _bindings.__n6f688d6c6632189fc57ebc0f().IsEnabled = running
            _bindings.__nf0f9acf81dadd8a642943bc0().IsEnabled = Not running
            _bindings.__nb00e6e57a21252edc18b985c().IsEnabled = Not running
            _bindings.__n1d0c6993369a38b9d4421fe0().IsEnabled = Not running
            _bindings.__n02079deba919705bd7fe3a73().IsEnabled = Not running
            _bindings.__n8bd1f1e73f744a36a74a93f0().IsEnabled = Not running
            _bindings.__n173af1c91150a6788390abca().IsEnabled = Not running
            _bindings.__n355555025730ff23412c11f6().IsEnabled = Not running
            _bindings.__ncb00d41ecc6e7f47098dc533().IsEnabled = Not running
            _bindings.__n02652b0ac76303273d8699aa().IsEnabled = Not running
        End Sub

        Friend Sub Refresh()
            Recompute(False)
        End Sub

        ''' <summary>
        ''' For one frame and the current column, adds the absolute difference between neighbouring
        ''' sector values into the worker's bucket for the later sector's number modulo _windowSize.
        ''' </summary>
        Private Sub AccumulateGaps(frameIndex As Integer, worker As Integer)
            Dim columnNode As SampleFrame = _frames(frameIndex).Reorder(cua)
            Dim n As Integer
            Dim disk As Single() = columnNode._rows(_currentColumn)
            Dim firstPos As Single = disk(0)
            ' Element n of the row belongs to sector startOffset \ 512 + n, so the first gap,
            ' between elements 0 and 1, is booked under element 1's sector. For a frame at 4 MiB
            ' that is sector 8193.
            Dim segCount As Long = columnNode._startOffset \ 512L + 1L
            Dim nextPos As Single
            Dim posMask As Integer
            Dim mask As Long = _windowSize - 1L
            Dim sums As Single() = _accumulators(worker)._sums
            Dim hits As Long() = _accumulators(worker)._hits

            For n = 1 To disk.Length - 1
                nextPos = disk(n)
                ' A zero on either side is treated as missing, so the pair adds nothing to any
                ' bucket.
                If nextPos <> 0F AndAlso firstPos <> 0F Then
                    Dim gap As Single = Math.Abs(nextPos - firstPos)
                    posMask = CInt(segCount And mask)
                    sums(posMask) += gap
                    hits(posMask) += 1L
                End If

                firstPos = nextPos
                segCount += 1L
            Next
        End Sub

        ''' <summary>
        ''' Builds one profile per board column by averaging neighbour differences per sector phase
        ''' across all frames, then averages those into _averageProfile, logs everything and
        ''' repaints the views.
        ''' </summary>
        Friend Sub Recompute(autoSelect As Boolean)
            Dim sample As Integer
            Dim profile As Single()
            Dim matrix As PuzzleBoard = Board
            ReDim _averageProfile(_windowSize - 1)
            ReDim _columnProfiles(matrix.GetColumns() - 1)
            ReDim _accumulators(Engine.gxe - 1)
            Dim minValue As Single
            Dim line As String
            Dim hitCount As Long

            For _currentColumn = 0 To CInt(matrix.GetColumns() - 1)
                profile = New Single(CInt(_windowSize - 1)) {}
                ' Fresh accumulators per column, because AccumulateGaps adds into them and never
                ' clears them.
                For w As Integer = 0 To Engine.gxe - 1
                    _accumulators(w) = New Accumulator(_windowSize)
                Next
                ' Tasks2.frr receives the frame count and AccumulateGaps; each call gets a frame
                ' index and a worker number that picks its own Accumulator.
                Tasks2.frr(Analysis.Resources.jpu(-1552286091), 0, _frames.Count, New Tasks2.se(AddressOf AccumulateGaps), Tasks2.sc.None)
                For sample = 0 To CInt(_windowSize - 1)
                    For w As Integer = 0 To Engine.gxe - 1
                        ' Example with two workers: worker 0 has sum 6 over 3 hits and worker 1
                        ' has none. The result is 2, then divided by 2 workers gives 1. Workers
                        ' without hits still count in the divisor.
                        hitCount = _accumulators(w)._hits(sample)
                        If hitCount > 0L Then
                            profile(sample) = profile(sample) + _accumulators(w)._sums(sample) / hitCount
                        End If
                    Next
                    profile(sample) = profile(sample) / Engine.gxe
                Next

                ' Shifting by the minimum makes the smallest bucket exactly 0, so profiles compare
                ' by shape, not by level.
                minValue = profile(0)
                For i As Integer = 1 To CInt(_windowSize - 1)
                    minValue = Math.Min(profile(i), minValue)
                Next
                For i As Integer = 0 To CInt(_windowSize - 1)
                    profile(i) -= minValue
                Next

                _columnProfiles(_currentColumn) = profile
            Next

            ' Each column's share is divided by the column count, giving the plain mean across
            ' columns.
            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                Dim columnProfile As Single() = _columnProfiles(c)
                For i As Integer = 0 To CInt(_windowSize - 1)
                    _averageProfile(i) += columnProfile(i) / matrix.GetColumns()
                Next
            Next

            minValue = _averageProfile(0)
            For i As Integer = 1 To CInt(_windowSize - 1)
                minValue = Math.Min(_averageProfile(i), minValue)
            Next
            For i As Integer = 0 To CInt(_windowSize - 1)
                _averageProfile(i) -= minValue
            Next

            ' One log line per sample: the sample index, each column's value, then the average.
            For i As Integer = 0 To CInt(_windowSize - 1)
                line = String.Format(Analysis.Resources.jpu(-1552286104), i)
                For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                    line += String.Format(Analysis.Resources.jpu(-1552286181), _columnProfiles(c)(i))
                Next
                line += String.Format(Analysis.Resources.jpu(-1552286199), _averageProfile(i))
                Log.ftk(Analysis.Resources.jpu(-1552381518), line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            For d As Integer = 0 To ctz.Count - 1
                Log.ftk(Analysis.Resources.jpu(-1552286150), d, _successCounts(d), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
            Log.ftk(Analysis.Resources.jpu(-1552286173), _failedCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For d As Integer = 0 To ctz.Count - 1
                Log.ftk(Analysis.Resources.jpu(-1552285750), d, _sampleCounts(d), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            ' Only the end of a scan asks for automatic selection. ToggleCell and Refresh keep the
            ' user's choice.
            If autoSelect Then
                SelectBestPeriod()
            End If

            ChannelView.lyz(_averageProfile)
            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                _rowViews(c).lyz(_columnProfiles(c))
            Next

            ' ApplyParameters comes last because it reads the block size that SelectBestPeriod may
            ' have just changed.
            ApplyParameters()
            matrix = Nothing
        End Sub

        ''' <summary>
        ''' Pushes the selected block size and the computed offset into all views, then reapplies
        ''' the highlight.
        ''' </summary>
        Friend Sub ApplyParameters()
            _blockSize = Long.Parse(CType(_bindings.__ndc7edece8d0c5114203b87b6().SelectedItem, ComboBoxItem).Tag.ToString())
            ' ComputePeakOffset rewrites the offset box, so the value parsed on the next line is
            ' always the computed peak.
            ComputePeakOffset()
            _offset = CLng(_bindings.__n0c6a403144c3a3f9a1b44dd1().Text)
            ChannelView.lzb(_blockSize)
            ChannelView.lzd(_offset)
            For c As Integer = 0 To CInt(Board.GetColumns() - 1)
                _rowViews(c).lzb(_blockSize)
                _rowViews(c).lzd(_offset)
            Next
            UpdateHighlight()
        End Sub

        ''' <summary>
        ''' The first checked box wins: the average view, then all row views, then the command
        ''' notification.
        ''' </summary>
        Private Sub UpdateHighlight()
            If _bindings.__nb54cedeb37a214fa9b421242().IsChecked Then
                ChannelView.lzg()
                Return
            End If
            If _bindings.__ned3094c2de844ba76e4851b6().IsChecked Then
                For c As Integer = 0 To CInt(Board.GetColumns() - 1)
                    _rowViews(c).lzg()
                Next
                Return
            End If
            If _bindings.__nbd52cdc9d80514874d8d78c2().IsChecked Then
                NotifyHighlight()
            End If
        End Sub

        ''' <summary>
        ''' Looks for the largest candidate period and phase at which every window's first value
        ''' stands clear of the rest of that window. If one is found, selects the combo item whose
        ''' Tag equals that period.
        ''' </summary>
        Friend Sub SelectBestPeriod()
            Dim period As Integer
            Dim phase As Integer
            Dim position As Integer
            Dim itemIndex As Integer
            Dim candidate As Integer
            Dim windowCount As Integer
            Dim k As Integer
            Dim length As Integer = _averageProfile.Length
            Dim quietCount As Integer
            Dim exceeded As Boolean

            For candidate = 0 To _periodCandidates.Length - 1
                period = _periodCandidates(candidate)
                ' Periods longer than the profile are skipped; with 4096 samples all twelve
                ' candidates qualify.
                If period <= length Then
                    For phase = 0 To period - 1
                        windowCount = 0
                        quietCount = 0
                        position = phase
                        While position < length
                            windowCount += 1
                            exceeded = False
                            ' A window passes only if no other value in it exceeds 80% of its
                            ' first value. First value 10 with others up to 8 passes, but a 9
                            ' fails it. An all-zero profile passes every window.
                            Dim threshold As Single = CSng(_averageProfile(position) * 0.8)
                            For k = 1 To period - 1
                                ' Mod length wraps the last window around to the start of the
                                ' profile.
                                If _averageProfile((position + k) Mod length) > threshold Then
                                    exceeded = True
                                    Exit For
                                End If
                            Next
                            If Not exceeded Then
                                quietCount += 1
                            End If
                            position += period
                        End While

                        ' Every window at this phase passed. Period 1 has no other values to
                        ' compare, so it always reaches this point.
                        If quietCount = windowCount Then
                            Log.ftf(Analysis.Resources.jpu(-1552285709), period, phase, windowCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            For itemIndex = 0 To _bindings.__ndc7edece8d0c5114203b87b6().Items.Count - 1
                                If Long.Parse(CType(_bindings.__ndc7edece8d0c5114203b87b6().Items(itemIndex), ComboBoxItem).Tag.ToString()) = period Then
                                    _bindings.__ndc7edece8d0c5114203b87b6().SelectedIndex = itemIndex
                                    ' Stops at the first matching item. With no item tagged with
                                    ' this period, the search goes on with the next phase and
                                    ' period.
                                    Return
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Folds _averageProfile modulo the block size and writes the fold position with the
        ''' largest sum to the offset box.
        ''' </summary>
        Friend Sub ComputePeakOffset()
            _blockSize = Long.Parse(CType(_bindings.__ndc7edece8d0c5114203b87b6().SelectedItem, ComboBoxItem).Tag.ToString())
            Dim sums As Single() = New Single(CInt(_blockSize - 1)) {}
            For i As Integer = 0 To CInt(_windowSize - 1)
                ' Example with a window of 8 and block size 4: profile 1,5,0,2,3,1,0,2 folds to
                ' 4,6,0,4, so the offset becomes 1.
                sums(CInt(i Mod _blockSize)) += _averageProfile(i)
            Next

            Dim best As Single = 0F
            Dim bestIndex As Integer = 0
            For i As Integer = 0 To CInt(_blockSize - 1)
                ' Strictly greater from a start of 0, so ties keep the earliest index and an
                ' all-zero fold gives 0.
                If sums(i) > best Then
                    bestIndex = i
                    best = sums(i)
                End If
            Next
            _bindings.__n0c6a403144c3a3f9a1b44dd1().Text = CStr(bestIndex)
        End Sub

        ''' <summary>
        ''' Enumerates one Combination per period, start offset and variant, with step fixed at 0:
        ''' (1+2+...+2048) * 2 = 8190 entries.
        ''' </summary>
        Private Sub BuildCombinations()
            _combinations.Clear()
            For Each period As Long In _periods
                For start As Long = 0L To period - 1L
                    For stepIndex As Integer = 0 To 0
                        For variantIndex As Integer = 0 To 1
                            _combinations.Add(New Combination() With {._period = period, ._start = start, ._step = stepIndex, ._variant = variantIndex})
                        Next
                    Next
                Next
            Next
            Log.ftk(Analysis.Resources.jpu(-1552285768), _combinations.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' For one combination, links every cell of a sources-by-sources grid to its closest
        ''' neighbour value, then checks that the links form one chain through all cells. Logs the
        ''' chain order, or the reason the combination is rejected.
        ''' </summary>
        Private Sub TestCombination(state As Object, combination As Combination, worker As Integer)
            Dim bestLink As Long
            ' With step always 0 from BuildCombinations, only variant 0 entries get past this
            ' test.
            If combination._variant <= 0L AndAlso combination._step <= 1L Then
                ' Variant 0 gives a square grid with one row and one column per source.
                Dim size As Long = combination._variant + ctz.Count
                Dim cellCount As Long = size * size
                Dim links As DisjointSet(Of Long)() = New DisjointSet(Of Long)(CInt(cellCount - 1)) {}
                Dim weights As Double(,)
                Dim fixedCells As Boolean(,)
                Dim skip As Boolean()
                Dim sector As Long
                Dim position As Long
                Dim order As Long()

                For i As Integer = 0 To CInt(cellCount - 1)
                    links(i) = New DisjointSet(Of Long)()
                Next

                weights = New Double(CInt(size - 1), CInt(size - 1)) {}
                fixedCells = New Boolean(CInt(size - 1), CInt(size - 1)) {}
                skip = New Boolean(CInt(cellCount - 1)) {}

                ' With a step above 0, each grid row's strongest column is marked and left out of
                ' linking. Entries built by BuildCombinations never take this branch.
                If combination._step > 0L Then
                    For f As Integer = 0 To _frames.Count - 1
                        Dim frame As RecordedFrame = _frames(f)
                        sector = frame._startOffset \ 512L
                        ' A negative start is raised by whole periods so the division and Mod
                        ' below work on a non-negative sector.
                        While sector < 0L
                            sector += combination._period
                        End While
                        For j As Long = 0L To 8191L
                            Dim rowIndex As Long = sector \ combination._period Mod size
                            For d As Integer = 0 To CInt(size - 1)
                                Dim value As Single = frame._rows(d)(CInt(j))
                                weights(CInt(rowIndex), d) += value
                            Next
                            sector += 1L
                        Next
                    Next

                    For r As Integer = 0 To CInt(size - 1)
                        Dim best As Double = weights(r, 0)
                        Dim bestColumn As Integer = 0
                        For c As Integer = 1 To CInt(size - 1)
                            If weights(r, c) > best Then
                                best = weights(r, c)
                                bestColumn = c
                            End If
                        Next
                        fixedCells(r, bestColumn) = True
                    Next

                    Dim k As Integer = 0
                    For r As Integer = 0 To CInt(size - 1)
                        For c As Integer = 0 To CInt(size - 1)
                            skip(k) = fixedCells(r, c)
                            k += 1
                        Next
                    Next
                End If

                ' Main pass: for every frame, visits the last sector of each period-long stripe
                ' and links each grid cell in that stripe's row.
                For f As Integer = 0 To _frames.Count - 1
                    Dim frame As RecordedFrame = _frames(f)
                    position = frame._startOffset \ 512L
                    While position < 0L
                        position += combination._period
                    End While
                    For j As Long = 0L To 8191L
                        Try
                            Dim rowIndex As Long = position \ combination._period Mod size
                            ' Only the last sector of a stripe, where position Mod period equals
                            ' period - 1, is linked; all other sectors are skipped.
                            If Not ((position Mod combination._period + 1L) = combination._period) Then
                                Continue For
                            End If
                            ' prevIndex is the first sector of the same stripe. A stripe that
                            ' began before this frame has a negative prevIndex and is skipped.
                            Dim prevIndex As Long = j - combination._period + 1L
                            Dim nextIndex As Long = j + 1L
                            If prevIndex < 0L Then
                                Continue For
                            End If
                            ' j runs only up to 8191, so nextIndex reaches at most 8192, the extra
                            ' 8193rd entry that every frame row carries.
                            Trace.Assert(nextIndex <= 8192L)
                            For c As Integer = 0 To CInt(size - 1)
                                Dim cell As Long = rowIndex * size + c
                                If Not skip(CInt(cell)) Then
                                    Dim value As Single = frame._rows(c)(CInt(j))
                                    Dim nearest As Double = Double.MaxValue
                                    ' Candidates in the same row are the other columns' values at
                                    ' the start of the stripe. The cell's own column is left out.
                                    For o As Integer = 0 To CInt(size - 1)
                                        If o <> c Then
                                            Dim candidate As Long = rowIndex * size + o
                                            If Not skip(CInt(candidate)) Then
                                                Dim distance As Single = Math.Abs(frame._rows(o)(CInt(prevIndex)) - value)
                                                If distance < nearest Then
                                                    nearest = distance
                                                    bestLink = candidate
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Candidates in the next row are all columns at the following
                                    ' sector, which begins the next stripe. These can replace a
                                    ' same-row match only by being strictly closer.
                                    For o As Integer = 0 To CInt(size - 1)
                                        Dim candidate As Long = ((rowIndex + 1L) Mod size) * size + o
                                        If Not skip(CInt(candidate)) Then
                                            Dim distance As Single = Math.Abs(frame._rows(o)(CInt(nextIndex)) - value)
                                            If distance < nearest Then
                                                nearest = distance
                                                bestLink = candidate
                                            End If
                                        End If
                                    Next
                                    links(CInt(cell)).ewk(bestLink)
                                End If
                            Next
                        Finally
                            ' Finally runs even when Continue For leaves the Try, so position
                            ' advances once for every j.
                            position += 1L
                        End Try
                    Next
                Next

                ' Exactly one last-row cell may lead back into row 0 (root < size), and that
                ' target becomes the chain start. None or two end the test with a logged reason.
                Dim lastRowStart As Long = cellCount - size
                Dim start As Long = -1L
                For i As Long = lastRowStart To cellCount - 1L
                    If Not skip(CInt(i)) Then
                        Dim root As Long = links(CInt(i)).ewl()
                        If root < size Then
                            If start >= 0L Then
                                Log.ftk(Analysis.Resources.jpu(-1552285884), combination, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Return
                            End If
                            start = root
                        End If
                    End If
                Next
                If start < 0L Then
                    Log.ftk(Analysis.Resources.jpu(-1552285855), combination, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If

                ' With step 0 the chain must cover all size * size cells. Meeting a cell twice
                ' before then means a shorter loop.
                Dim chainLength As Long = size * (size - combination._step)
                order = New Long(CInt(cellCount - 1)) {}
                For i As Integer = 0 To CInt(cellCount - 1)
                    order(i) = -1L
                Next
                Dim current As Long = start
                For i As Long = 0L To chainLength - 1L
                    If order(CInt(current)) >= 0L Then
                        Log.ftk(Analysis.Resources.jpu(-1552285891), combination, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                    order(CInt(current)) = i
                    current = links(CInt(current)).ewl()
                Next

                ' Rejects the chain if any cell is followed immediately by the cell directly below
                ' it.
                For i As Integer = 0 To CInt(cellCount - size - 1)
                    If order(i) >= 0L AndAlso order(i) + 1L = order(CInt(i + size)) Then
                        Log.ftk(Analysis.Resources.jpu(-1552285919), combination, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                Next

                ' Writes the chain position of each cell row by row, with separators from the
                ' resources between cells and rows.
                Dim cellIndex As Integer = 0
                Dim text As String = String.Empty
                For r As Integer = 0 To CInt(size - 1)
                    For c As Integer = 0 To CInt(size - 1)
                        text = text & Analysis.Resources.jpu(-1552378142) & order(cellIndex).ToString()
                        cellIndex += 1
                    Next
                    If r <> size - 1L Then
                        text += Analysis.Resources.jpu(-1552286527)
                    End If
                Next
                Log.ftk(Analysis.Resources.jpu(-1552286469), combination, text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Builds the combination list and passes it with TestCombination to Tasks2.frk, whose
        ''' result goes to Tasks2.frv.
        ''' </summary>
        Friend Sub ProcessAllCombinations()
            BuildCombinations()
            Tasks2.frv(Tasks2.frk(Analysis.Resources.jpu(-1552286584), _combinations, Nothing, New Tasks2.si(AddressOf TestCombination), Tasks2.sc.None))
        End Sub

        ''' <summary>
        ''' Runs CollectLinks over every frame, merges the per-worker tables and link sets, and
        ''' derives cell states and _bestLinks. Logs the counts and mean scores per cell.
        ''' </summary>
        Private Sub AnalyzeLinks()
            Dim matrix As PuzzleBoard = Board
            Dim size As Integer
            Dim cells As Integer()
            Dim scores As Double()
            Dim stats As CellStats
            Dim line As String
            Dim items As List(Of Object)
            Dim timer As New Tally()
            Dim roots As New List(Of DisjointSet(Of Long))()
            ReDim _cellScores(matrix.GetColumns() - 1, matrix.Rows - 1)
            Dim counts As Long(,) = New Long(CInt(matrix.GetColumns() - 1), CInt(matrix.Rows - 1)) {}
            _bestLinks.Clear()

            For i As Integer = 0 To CInt(matrix.CellCount - 1)
                roots.Add(New DisjointSet(Of Long)())
            Next

            items = New List(Of Object)()
            ' Frames are copied into an Object list because that is the item type Tasks2.frk takes
            ' here.
            items.AddRange(_frames)

            For w As Integer = 0 To Engine.gxe - 1
                ' Fresh per-worker stats sized to the current board, because CollectLinks only
                ' adds to them.
                _cellStats(w) = New CellStats(CInt(matrix.GetColumns()), CInt(matrix.Rows))
            Next

            Tasks2.frv(Tasks2.frk(Analysis.Resources.jpu(-1552286538), items, Nothing, New Tasks2.si(AddressOf CollectLinks), Tasks2.sc.None))

            For w As Integer = 0 To Engine.gxe - 1
                stats = _cellStats(w)
                For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                    For r As Integer = 0 To CInt(matrix.Rows - 1)
                        _cellScores(c, r) += stats._scoreTable(c, r)
                        counts(c, r) += stats._countTable(c, r)
                    Next
                Next
                For i As Integer = 0 To CInt(matrix.CellCount - 1)
                    ' Merges each worker's set for cell i into roots(i), passing on that set's ewl
                    ' and ewm values.
                    roots(i).ewk(stats._disjointSets(i).ewl(), stats._disjointSets(i).ewm())
                Next
            Next

            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                For r As Integer = 0 To CInt(matrix.Rows - 1)
                    ' Turns sums into means. A cell that got no samples becomes 0/0, which is NaN
                    ' in Double arithmetic.
                    _cellScores(c, r) = _cellScores(c, r) / counts(c, r)
                Next
            Next

            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                For r As Integer = 0 To CInt(matrix.Rows - 1)
                    matrix.SetCell(r, c, PuzzleBoard.CellState.Unknown)
                Next
            Next

            ' An offset of 0 leaves every cell Unknown; only 1 and 2 assign states from the
            ' scores.
            If matrix.GetOffset() > 0L Then
                size = CInt(matrix.GetColumns())
                cells = New Integer(size * size - 1) {}
                scores = New Double(size * size - 1) {}
                Dim k As Integer = 0
                For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                    For r As Integer = 0 To CInt(matrix.Rows - 1)
                        ' Cell index r * size + c matches the layout SetCellByIndex, GetCellValue
                        ' and _bestLinks use.
                        cells(k) = r * size + c
                        scores(k) = _cellScores(c, r)
                        k += 1
                    Next
                Next

                ' Sorting scores ascending with cells as keyed items, then reversing both, lists
                ' cells from highest mean score down. Array.Sort gives no fixed order among equal
                ' scores.
                Array.Sort(scores, cells)
                Array.Reverse(scores)
                Array.Reverse(cells)

                For i As Integer = 0 To size - 1
                    Log.ftk(Analysis.Resources.jpu(-1552286557), cells(i), scores(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next

                ' Offset 1 fixes the top size cells. Offset 2 marks the top size cells and fixes
                ' the next size cells. Any other offset throws.
                Select Case matrix.GetOffset()
                    Case 1L
                        For i As Integer = 0 To size - 1
                            matrix.SetCellByIndex(cells(i), PuzzleBoard.CellState.Fixed)
                        Next
                    Case 2L
                        For i As Integer = 0 To size - 1
                            matrix.SetCellByIndex(cells(i), PuzzleBoard.CellState.Marked)
                        Next
                        For i As Integer = size To 2 * size - 1
                            matrix.SetCellByIndex(cells(i), PuzzleBoard.CellState.Fixed)
                        Next
                    Case Else
                        Throw New Engine.EngineException()
                End Select
            End If

            ' Each cell's link target is what its merged set reports through ewl.
            For i As Integer = 0 To CInt(matrix.CellCount - 1)
                _bestLinks.Add(CInt(roots(i).ewl()))
            Next

            Log.ftk(Analysis.Resources.jpu(-1552286603), timer.nni, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Log.ftk(Analysis.Resources.jpu(-1552286701), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Two tables follow: sample counts per cell, then mean scores, one log line per board
            ' row.
            For r As Integer = 0 To CInt(matrix.Rows - 1)
                line = String.Format(Analysis.Resources.jpu(-1552286664), r)
                For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                    line += String.Format(Analysis.Resources.jpu(-1552286680), counts(c, r))
                Next
                Log.ftk(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            For r As Integer = 0 To CInt(matrix.Rows - 1)
                line = String.Format(Analysis.Resources.jpu(-1552286664), r)
                For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                    line += String.Format(Analysis.Resources.jpu(-1552286244), _cellScores(c, r))
                Next
                Log.ftk(line, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            matrix = Nothing
        End Sub

        ''' <summary>
        ''' For one frame, adds every value of each whole block to its cell's score and count. Then
        ''' links each block's last value per column to the closest value at the start of the same
        ''' block or of the next block.
        ''' </summary>
        Private Sub CollectLinks(state As Object, frame As RecordedFrame, worker As Integer)
            Dim matrix As PuzzleBoard = Board
            Dim ordered As SampleFrame = frame.Reorder(cua)
            Dim stats As CellStats = _cellStats(worker)
            Dim firstSector As Long = ordered._startOffset \ 512L
            Dim stripeOffset As Long = _offset
            Dim blockSize As Long = _blockSize
            Dim normalizedStart As Long = 0L
            Dim normalizedOffset As Long = 0L
            Dim alignedStart As Long = 0L
            Dim shift As Long = 0L

            normalizedStart = firstSector
            normalizedOffset = stripeOffset
            ' VB Mod keeps the dividend's sign (-3 Mod 8 = -3), so both values are raised by whole
            ' blocks before their remainders are compared.
            If normalizedOffset < 0L Then
                normalizedOffset += ((0L - normalizedOffset) \ blockSize + 1L) * blockSize
            End If
            If normalizedStart < 0L Then
                normalizedStart += ((0L - normalizedStart) \ blockSize + 1L) * blockSize
            End If
            ' Example: first sector 8192, block 64, offset 5. The remainders 0 and 5 differ, so
            ' shift = (8192 + 64 - 5) Mod 64 = 59 and the start becomes 8197, and 8197 Mod 64 = 5.
            If normalizedStart Mod blockSize = normalizedOffset Mod blockSize Then
                alignedStart = firstSector
            Else
                shift = (firstSector + blockSize - stripeOffset) Mod blockSize
                Dim candidate As Long = firstSector + blockSize - shift
                Trace.Assert(candidate Mod blockSize = stripeOffset Mod blockSize)
                Trace.Assert(candidate >= firstSector)
                alignedStart = candidate
            End If

            Dim blockStart As Long = alignedStart
            Dim position As Long = blockStart
            ' Takes only blocks that end inside the frame's first 8192 sectors.
            While position + _blockSize <= firstSector + 8192L
                ' Integer division truncates toward zero and Mod can be negative, so rows is added
                ' and Mod applied again: with 3 rows, -1 Mod 3 = -1 becomes (-1 + 3) Mod 3 = 2.
                Dim rowIndex As Long = ((position - _offset) \ _blockSize Mod matrix.Rows + matrix.Rows) Mod matrix.Rows
                For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                    For i As Integer = 0 To CInt(_blockSize - 1)
                        stats._scoreTable(c, CInt(rowIndex)) += ordered._rows(c)(CInt(position + i - firstSector))
                        stats._countTable(c, CInt(rowIndex)) += 1L
                    Next
                Next
                position += _blockSize
            End While

            Dim blockEnd As Long = blockStart + _blockSize - 1L
            Dim nextBlock As Long = blockStart + _blockSize
            Dim currentRow As Long = ((blockStart - _offset) \ _blockSize Mod matrix.Rows + matrix.Rows) Mod matrix.Rows
            Dim nextRow As Long = (currentRow + 1L) Mod Board.Rows
            Dim prevPos As Long = blockStart - firstSector
            Dim lastPos As Long = blockEnd - firstSector
            Dim nextPos As Long = nextBlock - firstSector
            Dim nearest As Single
            Dim link As Long

            ' nextPos may reach 8192, the extra sector each frame row holds past its 4 MiB block.
            While nextPos <= 8192L
                For c As Long = 0L To Board.GetColumns() - 1L
                    Dim cell As Long = currentRow * matrix.GetColumns() + c
                    Dim value As Single = ordered._rows(CInt(c))(CInt(lastPos))
                    ' A zero value counts as no data, and the cell gets no link from this block.
                    If value <> 0F Then
                        nearest = Single.PositiveInfinity
                        link = -1L
                        For o As Long = 0L To matrix.GetColumns() - 1L
                            If o <> c Then
                                Dim other As Single = ordered._rows(CInt(o))(CInt(prevPos))
                                Dim distance As Single = Math.Abs(value - other)
                                ' Using <= means the later candidate wins a tie. Next-row
                                ' candidates are checked last, so they win ties with same-row
                                ' ones.
                                If distance <= nearest Then
                                    nearest = distance
                                    link = currentRow * matrix.GetColumns() + o
                                End If
                            End If
                        Next
                        For o As Long = 0L To matrix.GetColumns() - 1L
                            Dim other As Single = ordered._rows(CInt(o))(CInt(nextPos))
                            Dim distance As Single = Math.Abs(value - other)
                            If distance <= nearest Then
                                nearest = distance
                                link = nextRow * matrix.GetColumns() + o
                            End If
                        Next
                        If link >= 0L Then
                            ' Adds the chosen target to the cell's set in this worker's stats with
                            ' a weight of 1.
                            stats._disjointSets(CInt(cell)).ewk(link, 1L)
                        End If
                    End If
                Next

                ' Each block moves one board row down, wrapping after the last row, together with
                ' all three sample positions.
                currentRow = (currentRow + 1L) Mod matrix.Rows
                nextRow = (nextRow + 1L) Mod matrix.Rows
                prevPos += _blockSize
                lastPos += _blockSize
                nextPos += _blockSize
            End While

            matrix = Nothing
        End Sub

        ''' <summary>
        ''' Runs AnalyzeLinks, writes each cell's value and then follows links from the one last-row
        ''' cell that leads into row 0. Enables controls only if the walk closes a loop of exactly
        ''' ExtraCells steps.
        ''' </summary>
        Private Sub ApplyLinks()
            _bindings.__n9e7109a15819d195aca7874c().IsEnabled = False
            _bindings.__n8e2c73cca94ff0c7e2005c19().DisableReason = Analysis.Resources.jpu(-1552286253)
            AnalyzeLinks()
            Dim matrix As PuzzleBoard = Board
            Dim current As Integer
            Dim cell As Long
            Dim first As Integer
            Dim position As Integer

            ' Every cell first gets -1. Fixed cells get -2 and, at offset 2, Marked cells get -3.
            ' All other cells get their link target and are reset to Unknown.
            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                For r As Integer = 0 To CInt(matrix.Rows - 1)
                    cell = r * matrix.GetColumns() + c
                    Board.SetCellValue(cell, -1L)
                    If matrix.GetOffset() = 1L AndAlso matrix.GetCell(r, c) = PuzzleBoard.CellState.Fixed Then
                        matrix.SetCellValue(cell, -2L)
                    ElseIf Board.GetOffset() = 2L AndAlso matrix.GetCell(r, c) = PuzzleBoard.CellState.Fixed Then
                        matrix.SetCellValue(cell, -2L)
                    ElseIf matrix.GetOffset() = 2L AndAlso matrix.GetCell(r, c) = PuzzleBoard.CellState.Marked Then
                        matrix.SetCellValue(cell, -3L)
                    Else
                        matrix.SetCellValue(cell, _bestLinks(CInt(cell)))
                        matrix.SetCell(r, c, PuzzleBoard.CellState.Unknown)
                    End If
                Next
            Next

            ' Exactly one last-row cell may link into row 0. A second one sets current to -1, so
            ' the walk below stops at once.
            current = -1
            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                Dim lastRowCell As Integer = CInt((matrix.Rows - 1L) * matrix.GetColumns() + c)
                Dim target As Integer = CInt(matrix.GetCellValue(lastRowCell))
                If target >= 0 AndAlso CInt(target \ matrix.GetColumns()) = 0 Then
                    If current >= 0 Then
                        current = -1
                        Exit For
                    End If
                    current = target
                End If
            Next

            first = current
            ' The walk stops early at a negative index, at a cell already numbered or fixed, or at
            ' a negative value.
            For position = 1 To CInt(matrix.ExtraCells)
                If current < 0 OrElse matrix.GetCellByIndex(current) <> PuzzleBoard.CellState.Unknown OrElse matrix.GetCellValue(current) < 0L Then
                    Exit For
                End If
                ' Numbers the cell by its step in the walk through SetCellByIndex, and gives it
                ' step - 1 through SetCell.
                matrix.SetCellByIndex(current, CType(position, PuzzleBoard.CellState))
                Dim row As Integer = CInt(current \ matrix.GetColumns())
                Dim column As Integer = CInt(current Mod matrix.GetColumns())
                matrix.SetCell(row, column, CType(position - 1, PuzzleBoard.CellState))
                current = CInt(matrix.GetCellValue(current))
            Next

            _bindings.__n02652b0ac76303273d8699aa().IsEnabled = False
            _bindings.__nffada28819f1964e2408a07e().DisableReason = Analysis.Resources.jpu(-1552286229)
            ' A For variable ends at its limit + 1 only when the loop was not exited, so together
            ' with first = current this means ExtraCells steps that returned to the start.
            If first = current AndAlso first >= 0 AndAlso position = matrix.ExtraCells + 1L Then
                If matrix.GetOffset() < 2L Then
                    _bindings.__n9e7109a15819d195aca7874c().IsEnabled = _bindings.__nbd52cdc9d80514874d8d78c2().IsChecked.Equals(True)
                End If
                _bindings.__n02652b0ac76303273d8699aa().IsEnabled = True
            End If

            matrix = Nothing
            ' Rendering happens once, after all cell states and values are set.
            Board.Render()
        End Sub

        ''' <summary>
        ''' Works out a new column order from the board, rewrites cua with it and recomputes. Any
        ''' SolverException is shown in a message box and leaves cua unchanged.
        ''' </summary>
        Friend Sub ValidatePermutation()
            Dim matrix As PuzzleBoard = Board
            Try
                Dim order As Integer() = New Integer(CInt(matrix.GetColumns() - 1)) {}
                Select Case matrix.GetOffset()
                    ' Offset 0: row 0's cell states give a column order, and every other row must
                    ' sort to the same order or the error names that row.
                    Case 0L
                        Dim keys As Integer() = New Integer(CInt(matrix.GetColumns() - 1)) {}
                        For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                            order(c) = c
                        Next
                        For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                            keys(c) = CInt(matrix.GetCell(0L, c))
                        Next
                        Array.Sort(keys, order)
                        For r As Integer = 1 To CInt(matrix.Rows - 1)
                            Dim rowOrder As Integer() = New Integer(CInt(matrix.GetColumns() - 1)) {}
                            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                                rowOrder(c) = c
                            Next
                            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                                keys(c) = CInt(matrix.GetCell(r, c))
                            Next
                            Array.Sort(keys, rowOrder)
                            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                                If rowOrder(c) <> order(c) Then
                                    Throw New SolverException(String.Format(Analysis.Resources.jpu(-1552286329), r))
                                End If
                            Next
                        Next

                    ' Offset 1: needs a square board and one distinct non-negative value per
                    ' column. Example with 3 columns: values 0,2,1 set order(2)=0, order(0)=1,
                    ' order(1)=2, giving 1,2,0.
                    Case 1L
                        If matrix.GetColumns() <> matrix.Rows Then
                            Throw New SolverException(Analysis.Resources.jpu(-1552286393))
                        End If
                        For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                            If matrix(c) < 0L Then
                                Throw New SolverException(Analysis.Resources.jpu(-1552289059))
                            End If
                        Next
                        Dim seen As Boolean() = New Boolean(CInt(matrix.Rows - 1)) {}
                        For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                            If seen(CInt(matrix(c))) Then
                                Throw New SolverException(Analysis.Resources.jpu(-1552289133))
                            End If
                            seen(CInt(matrix(c))) = True
                        Next
                        For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                            order(CInt(matrix.GetColumns() - matrix(c) - 1L)) = c
                        Next
                        Dim cells As Long(,) = New Long(CInt(matrix.Rows - 1), CInt(matrix.GetColumns() - 1)) {}
                        For r As Integer = 0 To CInt(matrix.Rows - 1)
                            For c As Integer = 0 To CInt(matrix.GetColumns() - 1)
                                cells(r, c) = CInt(matrix.GetCell(r, order(c)))
                            Next
                        Next
                        Dim ascending As Integer = 0
                        Dim descending As Integer = 0
                        For r As Integer = 0 To CInt(matrix.Rows - 1)
                            For c As Integer = 0 To CInt(matrix.GetColumns() - 2)
                                Dim leftValue As Long = cells(r, c)
                                Dim rightValue As Long = cells(r, c + 1)
                                ' Pairs with a negative cell are ignored, and equal values count
                                ' as descending.
                                If Not (leftValue < 0L Or rightValue < 0L) Then
                                    If leftValue < rightValue Then
                                        ascending += 1
                                    Else
                                        descending += 1
                                    End If
                                End If
                            Next
                        Next
                        Log.ftk(Analysis.Resources.jpu(-1552289202), ascending, descending, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' If most reordered neighbours fall rather than rise, the whole order is
                        ' reversed.
                        If descending > ascending Then
                            Array.Reverse(order)
                        End If

                    Case Else
                        Throw New SolverException(Analysis.Resources.jpu(-1552289258))
                End Select

                ' Position i in the new order takes the entry that sat at order(i), so -1 entries
                ' move along with their columns.
                Dim columns As Integer() = New Integer(cua.Count - 1) {}
                For i As Integer = 0 To cua.Count - 1
                    columns(i) = cua(order(i))
                Next
                cua.Clear()
                cua.AddRange(columns)
                Refresh()
            Catch ex As SolverException
                MessageBox.Show(ex.Message, Analysis.Resources.jpu(-1552382130), MessageBoxButton.OK, MessageBoxImage.Hand)
                Return
            End Try
            matrix = Nothing
        End Sub

        ''' <summary>
        ''' Sends the command from Commands.hmq() through Commands.hms().bcg with this window as the
        ''' only argument.
        ''' </summary>
        Private Sub NotifyHighlight()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Commands.hms().bcg(Commands.hmq(), "", args)
        End Sub

        ''' <summary>
        ''' Each second, reports progress in thousandths of _frameIndex / _maxFrames. Example: 50 of
        ''' 200 frames gives 250, shown as 25.
        ''' </summary>
        Private Sub OnTimerTick(sender As Object, e As EventArgs)
            Dim reporter As ProgressReporter = ProgressPanel
            Dim done As Long = _frameIndex
            Dim total As Long = _maxFrames
            Dim state As New ProgressReporter.ProgressState()
            state.lxx = reporter
            ' When Engine.gxd is True, no progress is posted.
            If Not Engine.gxd Then
                state.lxv = 0
                If done >= total Or total = 0L Then
                    state.lxv = 1000
                Else
                    Dim ratio As Double = done / total * 1000.0
                    Dim value As Integer = CInt(ratio)
                    If value > 1000 Then
                        value = 1000
                    ElseIf value < 0 Then
                        value = 0
                    End If
                    state.lxv = value
                End If
                state.lxw = String.Format(Analysis.Resources.jpu(-1552389738), state.lxv \ 10)
                ' The update runs on the UI dispatcher through the state's lxy method.
                Application.Current.Dispatcher.Invoke(New Action(AddressOf state.lxy))
            End If
        End Sub

        ''' <summary>
        ''' Reads scan size and mode, resets the progress display and starts the timer and the scan
        ''' thread. The thread reads block after block, processes the previous block while the next
        ''' one loads, and finally recomputes on the UI thread.
        ''' </summary>
        Friend Sub StartScan()
            _cancelRequested = False
            _scanSizeGb = CLng(CType(_bindings.__nb00e6e57a21252edc18b985c().SelectedItem, ComboBoxItem).Tag)
            _searchMode = CType(_bindings.__nf0f9acf81dadd8a642943bc0().SelectedIndex, SearchMode)
            ' Example: 8 GB gives 8 * 1073741824 \ 4194304 = 2048 blocks. A 10 GiB smallest source
            ' allows 2560 \ 2 = 1280, so the cap is 1280 frames.
            _maxFrames = CInt(Math.Min(_scanSizeGb * 1073741824L \ 4194304L, _minDiskSize \ 4194304L \ 2L))
            _frameIndex = 0

            Dim reporter As ProgressReporter = ProgressPanel
            Dim done As Long = 0L
            Dim total As Long = 1L
            Dim state As New ProgressReporter.ProgressState()
            state.lxx = reporter
            ' The same steps as OnTimerTick with 0 of 1 done, so the display starts at 0.
            If Not Engine.gxd Then
                state.lxv = 0
                If done >= total Or total = 0L Then
                    state.lxv = 1000
                Else
                    Dim ratio As Double = done / total * 1000.0
                    Dim value As Integer = CInt(ratio)
                    If value > 1000 Then
                        value = 1000
                    ElseIf value < 0 Then
                        value = 0
                    End If
                    state.lxv = value
                End If
                state.lxw = String.Format(Analysis.Resources.jpu(-1552389738), state.lxv \ 10)
                Application.Current.Dispatcher.Invoke(New Action(AddressOf state.lxy))
            End If

            _timer.Start()
            SetRunning(True)

            _worker = New Thread(New ThreadStart(
                Sub()
                    Dim blockNumber As Long
                    Dim blockCount As Long
                    Dim frame As RecordedFrame
                    Dim progress As New aka.Progress(Analysis.Resources.jpu(-1552288790), ctz)
                    Try
                        Dim visited As Sequence
                        Dim allZero As Boolean
                        Dim stopwatch As New Tally()
                        _frames.Clear()
                        ' Number of whole 4 MiB blocks within _minDiskSize. Block numbers up to
                        ' and including this value are read.
                        blockCount = _minDiskSize \ 4194304L
                        _frameIndex = 0
                        visited = New Sequence()
                        ' -1 means no data yet. After the first read the previous offset is still
                        ' -1, so nothing is processed until the second pass.
                        _readOffset = -1L
                        _previousOffset = -1L
                        If _readDone IsNot Nothing Then
                            For Each doneEvent As AutoResetEvent In _readDone
                                doneEvent.Dispose()
                            Next
                        End If
                        _readDone = New AutoResetEvent(ctz.Count - 1) {}
                        For d As Integer = 0 To ctz.Count - 1
                            ' Created signalled, so the first wait in the loop passes before any
                            ' read has been issued.
                            _readDone(d) = New AutoResetEvent(True)
                        Next
                        _xorBuffers = New Byte(Engine.gxe - 1)() {}
                        For w As Integer = 0 To Engine.gxe - 1
                            Dim buffer As Byte() = New Byte(511) {}
                            _xorBuffers(w) = buffer
                        Next
                        ' Starting at -1 makes the first sequential block 0.
                        blockNumber = -1L

                        While _frameIndex < _maxFrames AndAlso Not _cancelRequested
                            Dim framesTotal As Long = _maxFrames
                            ' Guards the division when _maxFrames is 0.
                            If framesTotal = 0L Then
                                framesTotal = 1L
                            End If
                            Dim fraction As Double = _frameIndex / framesTotal
                            Dim clamped As Double = 0.0
                            If fraction <= 0.0 Then
                                clamped = 0.0
                            ElseIf fraction >= 1.0 Then
                                clamped = 1.0
                            Else
                                clamped = fraction
                            End If
                            progress.kcn(clamped, String.Empty)

                            ' Every source's previous read must finish before the buffer and
                            ' offset pairs are handed to Engine.gyu.
                            For d As Integer = 0 To ctz.Count - 1
                                _readDone(d).WaitOne()
                            Next
                            ' After these calls the code below processes _previousBuffers at
                            ' _previousOffset and issues new reads into _readBuffers, so they must
                            ' not run before all events are signalled.
                            Engine.gyu(Of Long)(_readOffset, _previousOffset)
                            Engine.gyu(Of Byte()())(_readBuffers, _previousBuffers)

                            If _searchMode = SearchMode.Random Then
                                Do
                                    blockNumber = Engine.gxv(blockCount)
                                    Dim alreadySeen As Boolean = False
                                    Dim searchIndex As Integer = 0
                                    If visited.ith.Count = 0 Then
                                        alreadySeen = False
                                    Else
                                        ' visited.ith is searched as a sorted list. A missing
                                        ' value's complement is its insertion point, and an odd
                                        ' insertion point is taken as inside a recorded run.
                                        searchIndex = visited.ith.BinarySearch(blockNumber)
                                        If searchIndex >= 0 Then
                                            alreadySeen = True
                                        Else
                                            searchIndex = Not searchIndex
                                            alreadySeen = searchIndex Mod 2 = 1
                                        End If
                                    End If
                                    If Not alreadySeen Then
                                        Exit Do
                                    End If
                                Loop While Not _cancelRequested
                            ElseIf _searchMode = SearchMode.Sequential Then
                                ' Blocks go in order 0, 1, 2 and so on, with no check for repeats.
                                blockNumber += 1L
                            Else
                                Throw New Engine.EngineException()
                            End If

                            ' A block equal to the last entry, or one past it, extends the last
                            ' run. Any other block starts a new run through itl.
                            Dim runCount As Integer = visited.ith.Count
                            Dim lastBlock As Integer = 0
                            Dim merged As Boolean = False
                            If runCount > 0 Then
                                lastBlock = CInt(visited.ith(runCount - 1))
                                If lastBlock = blockNumber Then
                                    merged = True
                                ElseIf lastBlock + 1 = blockNumber Then
                                    visited.iti = -1L
                                    visited.ith(runCount - 1) = blockNumber
                                    merged = True
                                End If
                            End If
                            If Not merged Then
                                visited.itl(blockNumber, 1L)
                            End If

                            _readOffset = blockNumber * 4194304L
                            ' Reads only within range. With blockCount 12, block 12 starts at 48
                            ' MiB and the 8193-sector read ends inside the 8 MiB kept back from
                            ' the smallest source.
                            If blockNumber <= blockCount Then
                            For d As Integer = 0 To ctz.Count - 1
                                Tasks2.fsd(Analysis.Resources.jpu(-1552288874), New Tasks2.sh(
                                    Sub(disk As Integer)
                                        ' A failed read is only logged. The event is still set, so
                                        ' the next wait cannot hang.
                                        If Not ctz(disk).jjt(_readOffset, _readBuffers(disk), _readBuffers(disk).Length, 0, 0) Then
                                            Log.ftk(Analysis.Resources.jpu(-1552289677), disk, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        End If
                                        _readDone(disk).Set()
                                    End Sub), d)
                            Next
                            End If

                            ' Processes the block read on the previous pass, if there was one.
                            If _previousOffset >= 0L Then
                                allZero = True
                                For d As Integer = 0 To ctz.Count - 1
                                    Dim data As Byte() = _previousBuffers(d)
                                    Dim dataStart As Long = 0L
                                    Dim dataLength As Long = data.Length
                                    Dim diskIsZero As Boolean = False
                                    Trace.Assert(dataStart + dataLength <= data.Length)
                                    If dataLength = 0L Then
                                        diskIsZero = True
                                    ElseIf data(CInt(dataStart)) <> 0 Then
                                        diskIsZero = False
                                    ElseIf dataLength = 1L Then
                                        diskIsZero = True
                                    Else
                                        ' Pinning keeps the array in place while NativeMemory.exm
                                        ' works on raw addresses.
                                        Dim diskHandle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
                                        Dim diskBase As IntPtr = diskHandle.AddrOfPinnedObject()
                                        Dim diskFirst As New IntPtr(diskBase.ToInt64() + dataStart)
                                        Dim diskSecond As New IntPtr(diskFirst.ToInt64() + 1L)
                                        Dim diskCount As New IntPtr(dataLength - 1L)
                                        ' Compares the buffer with itself shifted by one byte. A
                                        ' zero result together with a zero first byte is taken to
                                        ' mean the whole buffer is zero.
                                        Dim diskResult As Integer = NativeMemory.exm(diskFirst, diskSecond, diskCount)
                                        diskHandle.Free()
                                        diskIsZero = diskResult = 0
                                    End If
                                    If Not diskIsZero Then
                                        allZero = False
                                        Exit For
                                    End If
                                Next

                                ' Blocks that are zero on every source, and blocks reached after
                                ' cancelling, give no frame.
                                If Not (allZero Or _cancelRequested) Then
                                    frame = New RecordedFrame(_previousOffset, ctz.Count)
                                    _currentFrame = frame
                                    ' Builds the frame's combined row, one entry per sector for
                                    ' all 8193 sectors, on Tasks2 workers.
                                    Dim xorTask As Tasks2 = Tasks2.frq(Analysis.Resources.jpu(-1552288833), 0, 8193, New Tasks2.se(
                                        Sub(sector As Integer, xorWorker As Integer)
                                            Dim byteOffset As Integer = sector * 512
                                            Dim parity As Byte() = _xorBuffers(xorWorker)
                                            ' Each sector resets this worker's 512-byte buffer
                                            ' with ezd and then adds every source's sector at
                                            ' byteOffset with ezg.
                                            NativeMemory.ezd(parity, 0, 512)
                                            For d2 As Integer = 0 To ctz.Count - 1
                                                NativeMemory.ezg(parity, _previousBuffers(d2), 0, byteOffset, 512)
                                            Next
                                            Dim parityStart As Long = 0L
                                            Dim parityLength As Long = 512L
                                            Dim parityIsZero As Boolean = False
                                            Trace.Assert(parityStart + parityLength <= parity.Length)
                                            If parityLength = 0L Then
                                                parityIsZero = True
                                            ElseIf parity(CInt(parityStart)) <> 0 Then
                                                parityIsZero = False
                                            ElseIf parityLength = 1L Then
                                                parityIsZero = True
                                            Else
                                                Dim parityHandle As GCHandle = GCHandle.Alloc(parity, GCHandleType.Pinned)
                                                Dim parityBase As IntPtr = parityHandle.AddrOfPinnedObject()
                                                Dim parityFirst As New IntPtr(parityBase.ToInt64() + parityStart)
                                                Dim paritySecond As New IntPtr(parityFirst.ToInt64() + 1L)
                                                Dim parityCount As New IntPtr(parityLength - 1L)
                                                Dim parityResult As Integer = NativeMemory.exm(parityFirst, paritySecond, parityCount)
                                                parityHandle.Free()
                                                parityIsZero = parityResult = 0
                                            End If
                                            If parityIsZero Then
                                                _failedCount += 1L
                                            End If
                                            ' The combined row stores ezh's value for the combined
                                            ' sector, and Reorder maps -1 columns to this row.
                                            _currentFrame._silentRow(sector) = CSng(NativeMemory.ezh(parity, 0, 512))
                                        End Sub), Tasks2.sc.None)

                                    ' Sources are processed one after another, because
                                    ' ProcessSector reads the shared _current fields.
                                    For d As Integer = 0 To ctz.Count - 1
                                        _currentBuffer = _previousBuffers(d)
                                        _currentEntropy = frame._rows(d)
                                        _currentDisk = d
                                        Parallel.For(0, 8193, New Action(Of Integer)(AddressOf ProcessSector))
                                    Next
                                    ' The combined-row task is passed to Tasks2.frv before the
                                    ' frame is added, so Recompute never sees a half-built row.
                                    Tasks2.frv(xorTask)
                                    _frames.Add(frame)
                                    _frameIndex += 1
                                End If
                            End If

                            ' Stops after processing the block past blockCount. That block was
                            ' never read, so its data is the last real block's.
                            If blockNumber > blockCount Then
                                Exit While
                            End If
                        End While

                        ' Waits for reads still in progress so no read writes into the buffers
                        ' after the thread ends.
                        If blockNumber <= blockCount Then
                            For d As Integer = 0 To ctz.Count - 1
                                _readDone(d).WaitOne()
                            Next
                        End If

                        progress.kco()
                        Log.ftk(Analysis.Resources.jpu(-1552288931), ctz.Count, _scanSizeGb, stopwatch.nni, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' Control state, parameter fields and the recompute belong to the UI
                        ' thread, so they run through the dispatcher after the scan.
                        Application.Current.Dispatcher.Invoke(New Action(
                            Sub()
                                SetRunning(False)
                                _blockSize = Long.Parse(CType(_bindings.__ndc7edece8d0c5114203b87b6().SelectedItem, ComboBoxItem).Tag.ToString())
                                _offset = CLng(_bindings.__n0c6a403144c3a3f9a1b44dd1().Text)
                                Recompute(True)
                                NotifyStateB()
                            End Sub))
                    Finally
                        ' Clearing _worker here makes IsIdle True on every exit path, including
                        ' exceptions.
                        _worker = Nothing
                    End Try
                End Sub))
            _worker.Start()
        End Sub

        ''' <summary>
        ''' Stores ezh's value for one sector of the current source in the frame row and counts the
        ''' sector. Interlocked keeps the counts exact across parallel calls, and all-zero sectors
        ''' go into _successCounts.
        ''' </summary>
        Private Sub ProcessSector(sector As Integer)
            Interlocked.Increment(_sampleCounts(_currentDisk))
            _currentEntropy(sector) = CSng(NativeMemory.ezh(_currentBuffer, sector * 512, 512))
            Dim data As Byte() = _currentBuffer
            Dim start As Long = sector * 512
            Dim length As Long = 512L
            Dim isZero As Boolean = False
            Trace.Assert(start + length <= data.Length)
            If length = 0L Then
                isZero = True
            ElseIf data(CInt(start)) <> 0 Then
                isZero = False
            ElseIf length = 1L Then
                isZero = True
            Else
                Dim handle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
                Dim basePtr As IntPtr = handle.AddrOfPinnedObject()
                Dim first As New IntPtr(basePtr.ToInt64() + start)
                Dim second As New IntPtr(first.ToInt64() + 1L)
                Dim count As New IntPtr(length - 1L)
                Dim result As Integer = NativeMemory.exm(first, second, count)
                handle.Free()
                isZero = result = 0
            End If
            If isZero Then
                Interlocked.Increment(_successCounts(_currentDisk))
            End If
        End Sub

        ''' <summary>
        ''' When StatusGrid is visible, all four actions get one shared disable reason. Otherwise
        ''' two get another reason, and if StatusPanel is hidden a third action is turned off.
        ''' </summary>
        Private Sub UpdateDisableReasons()
            If StatusGrid.Visibility = System.Windows.Visibility.Visible Then
                _bindings.__n62c0020005aaa85072b2ed46().DisableReason = Analysis.Resources.jpu(-1552288914)
                _bindings.__n2b0ef38e5b34a36f6156c4fd().DisableReason = Analysis.Resources.jpu(-1552288914)
                _bindings.__n8e2c73cca94ff0c7e2005c19().DisableReason = Analysis.Resources.jpu(-1552288914)
                _bindings.__nffada28819f1964e2408a07e().DisableReason = Analysis.Resources.jpu(-1552288914)
                Return
            End If
            _bindings.__n62c0020005aaa85072b2ed46().DisableReason = Analysis.Resources.jpu(-1552289011)
            _bindings.__n2b0ef38e5b34a36f6156c4fd().DisableReason = Analysis.Resources.jpu(-1552289011)
            If StatusPanel.Visibility <> System.Windows.Visibility.Visible Then
                _bindings.__n9e7109a15819d195aca7874c().IsEnabled = False
                _bindings.__n8e2c73cca94ff0c7e2005c19().DisableReason = Analysis.Resources.jpu(-1552288984)
                _bindings.__nffada28819f1964e2408a07e().DisableReason = Analysis.Resources.jpu(-1552289547)
            End If
        End Sub

        ''' <summary>
        ''' NotifyStateA to NotifyStateE each send the same command call as NotifyHighlight, with
        ''' this window as the argument.
        ''' </summary>
        Friend Sub NotifyStateA()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Commands.hms().bcg(Commands.hmq(), "", args)
        End Sub

        Friend Sub NotifyStateB()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Commands.hms().bcg(Commands.hmq(), "", args)
        End Sub

        Friend Sub NotifyStateC()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Commands.hms().bcg(Commands.hmq(), "", args)
        End Sub

        Friend Sub NotifyStateD()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Commands.hms().bcg(Commands.hmq(), "", args)
        End Sub

        Friend Sub NotifyStateE()
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Commands.hms().bcg(Commands.hmq(), "", args)
        End Sub

        ''' <summary>
        ''' One test case for TestCombination: period and start come from _periods, step is always 0
        ''' and variant is 0 or 1.
        ''' </summary>
        Private NotInheritable Class Combination
            Friend _period As Long
            Friend _start As Long
            Friend _step As Long
            Friend _variant As Long

            Public Overrides Function ToString() As String
                Return String.Format(Analysis.Resources.jpu(-1552286069), New Object() {_period, _start, _step, _variant})
            End Function
        End Class

        ''' <summary>
        ''' Per-worker bucket sums and hit counts, both _windowSize long, so a mean is a sum divided
        ''' by its hits.
        ''' </summary>
        Private NotInheritable Class Accumulator
            Friend _sums As Single() = New Single() {}
            Friend _hits As Long() = New Long() {}

            Public Sub New(size As Long)
                ReDim _sums(size - 1)
                ReDim _hits(size - 1)
            End Sub
        End Class

        ''' <summary>
        ''' A frame as seen through the column order: one row per column plus the combined row.
        ''' </summary>
        Friend Class SampleFrame
            Friend _startOffset As Long
            Friend _rows As Single()()
            Friend _silentRow As Single()
        End Class

        Friend NotInheritable Class RecordedFrame
            Inherits SampleFrame

            ''' <summary>
            ''' Each row holds 8193 values, one for every sector read, including the extra sector
            ''' past the 4 MiB block.
            ''' </summary>
            Public Sub New(startOffset As Long, diskCount As Integer)
                _startOffset = startOffset
                _rows = New Single(diskCount - 1)() {}
                For d As Integer = 0 To diskCount - 1
                    Dim row As Single() = New Single(8192) {}
                    _rows(d) = row
                Next
                _silentRow = New Single(8192) {}
            End Sub

            ''' <summary>
            ''' The result shares this frame's row arrays rather than copying them. A -1 column gets
            ''' _silentRow, and any other negative entry throws.
            ''' </summary>
            Friend Function Reorder(columns As List(Of Integer)) As SampleFrame
                Dim result As New SampleFrame()
                result._startOffset = _startOffset
                result._rows = New Single(columns.Count - 1)() {}
                For c As Integer = 0 To columns.Count - 1
                    If columns(c) >= 0 Then
                        result._rows(c) = _rows(columns(c))
                    ElseIf columns(c) = -1 Then
                        result._rows(c) = _silentRow
                    Else
                        Throw New Engine.EngineException()
                    End If
                Next
                Return result
            End Function
        End Class

        ''' <summary>
        ''' Per-worker score sums, sample counts and link sets, all indexed per board cell, so
        ''' workers never share writes.
        ''' </summary>
        Private NotInheritable Class CellStats
            Friend _scoreTable As Single(,) = New Single(-1, -1) {}
            Friend _countTable As Long(,) = New Long(-1, -1) {}
            Friend _disjointSets As DisjointSet(Of Long)() = New DisjointSet(Of Long)() {}

            Public Sub New(columns As Integer, rows As Integer)
                Dim count As Integer = columns * rows
                ReDim _scoreTable(columns - 1, rows - 1)
                ReDim _countTable(columns - 1, rows - 1)
                ReDim _disjointSets(count - 1)
                For i As Integer = 0 To count - 1
                    _disjointSets(i) = New DisjointSet(Of Long)()
                Next
            End Sub
        End Class

    End Class
End Namespace
