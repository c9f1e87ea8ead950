' Copies a source disk onto a target disk in several passes with shrinking chunk sizes, while
' drawing a block map and a scrolling read-time bar. A background thread runs RunScanLoop, which
' calls RunPass for the fast, slow and sector passes and then for retry rounds. Each chunk that
' fails to read is queued in _pending for the next pass, and its buffer is overwritten with the
' fill sector. Reads overlap writes: the read and write buffers swap after every chunk, and
' WriteChunk runs elsewhere, gated by _writeDone. Map state changes only through synchronous
' dispatcher calls, and a one-second timer refreshes the gauges.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace App.Layout
    Partial Public NotInheritable Class SurfaceScanPage
        Inherits PageBase

        ''' <summary>
        ''' Dirty rectangle reused for every cell. It is 4x4 pixels, one cell pitch, and DrawCell
        ''' receives it by value, so the X and Y it sets never change this field.
        ''' </summary>
        Private _cellRect As New Int32Rect With {.Height = 4, .Width = 4}
        ''' <summary>
        ''' Whole-disk byte ranges of each kind. Cell state is derived from them, so
        ''' UpdateGridLayout can replay them onto a new grid after a resize.
        ''' </summary>
        Private _readRanges As New ReadCursor
        Private _writeRanges As New ReadCursor
        Private _verifyRanges As New ReadCursor
        ''' <summary>
        ''' Despite the name, this holds ranges whose content read back uniform, because
        ''' FlushPaintQueues sends its empty ranges to QueueFailedPaint.
        ''' </summary>
        Private _failedRanges As New ReadCursor
        ''' <summary>
        ''' Starts empty. UpdateGridLayout sizes it to _cellCount.
        ''' </summary>
        Private _cells() As ScanCell = New ScanCell(-1) {}
        Private _cellCount As Integer = 0
        Private _gridHeight As Integer = 0
        Private _gridWidth As Integer = 0
        Private _rows As Integer = 0
        Private _columns As Integer = 0
        ''' <summary>
        ''' Number of source bytes that each cell stands for, rounded up so that _cellCount cells
        ''' cover the whole source.
        ''' </summary>
        Private _bytesPerCell As Long = 0
        Private _gridBitmap As WriteableBitmap = Nothing
        Private _barLevel As ScanLevel = ScanLevel.Blank
        ''' <summary>
        ''' Tallest bar in pixels, 1 to 30, reported since the last RenderBar. RenderBar resets it
        ''' to 0.
        ''' </summary>
        Private _barPeak As Integer = 1
        ''' <summary>
        ''' Last queued RenderBar call. ReportReadTime queues no new one until this has completed.
        ''' </summary>
        Private _barUpdate As DispatcherOperation
        Private _barTimer As New Stopwatch
        Private _barBitmap As WriteableBitmap
        Private _barHeight As Integer
        Private _barWidth As Integer
        Private _barRect As New Int32Rect(0, 0, 1, 1)
        Private _controlPanel As New ScanOptionsPanel(Me)
        Private _currentPass As ScanPass = ScanPass.FastPass
        Friend _isScanEnabled As Boolean = True
        Friend _stopRequested As Boolean = False
        Friend _scanFinished As Boolean = False
        Private _source As Disk
        Private _target As Disk
        ''' <summary>
        ''' Chunk size in bytes for each pass, indexed by ScanPass. The constructor replaces the
        ''' retry entry with the source sector size.
        ''' </summary>
        Friend _passChunkSizes() As Long = {262144, 32768, 512, 512}
        ''' <summary>
        ''' Read timeout in milliseconds for each pass, indexed the same way. ReportReadTime also
        ''' uses it to scale bar heights.
        ''' </summary>
        Friend _passTimeoutsMs() As Integer = {500, 1000, 100, 1000}
        ''' <summary>
        ''' Five slots, indexed by ScanPass. Slot 4 counts the bytes that fail again during a retry
        ''' round.
        ''' </summary>
        Private _passTotals() As Long = New Long(4) {}
        Private _passDone() As Long = New Long(4) {}
        Friend _retryPolicy As RetryLimit = RetryLimit.None
        Friend _hasSkippedRegions As Boolean = False
        ''' <summary>
        ''' Ranges still to be read by each pass. RunPass sends a failed chunk of pass n to slot
        ''' n+1, so slot 4 gathers the failures of a retry round.
        ''' </summary>
        Private _pending() As ReadCursor = New ReadCursor(4) {}
        ''' <summary>
        ''' Ticks on the application dispatcher, so UpdateStatus always runs on the UI thread.
        ''' </summary>
        Private _statusTimer As New DispatcherTimer(New TimeSpan(0, 0, 1), DispatcherPriority.Normal,
                                                    AddressOf UpdateStatus, Application.Current.Dispatcher)
        ''' <summary>
        ''' The two 2,097,152-byte buffers trade places after every chunk, so any chunk size must
        ''' fit in that many bytes.
        ''' </summary>
        Private _readBuffer() As Byte = New Byte(2097151) {}
        Private _writeBuffer() As Byte = New Byte(2097151) {}
        Private _readOffset As Long
        Private _readLength As Long
        Private _writeOffset As Long
        Private _writeLength As Long
        ''' <summary>
        ''' One 512-byte sector of fill data. ApplyFillPattern builds it and FillWithPattern copies
        ''' it over chunks that failed to read.
        ''' </summary>
        Private _fillSector() As Byte = New Byte(511) {}
        Private _scanThread As New Thread(AddressOf RunScanLoop)
        Private _lastLogTime As New Date(0)
        ''' <summary>
        ''' Starts signalled, so the first wait in a pass does not block. WriteChunk sets it again
        ''' after each write.
        ''' </summary>
        Private _writeDone As New AutoResetEvent(True)
        ''' <summary>
        ''' Set once by the shared constructor. While it is True, WriteChunk skips the target write
        ''' but still signals _writeDone.
        ''' </summary>
        Private Shared _skipWrites As Boolean = False
        ''' <summary>
        ''' Sector number, byte offset divided by 512, of the chunk being read. It stays -1 until
        ''' the first read.
        ''' </summary>
        Private _currentSector As Long = -1
        ''' <summary>
        ''' A value of zero ticks means the scan has not started. ApplyFillPattern sets it on its
        ''' first call.
        ''' </summary>
        Private _startTime As New Date(0)
        ''' <summary>
        ''' Consecutive retry rounds that recovered nothing. RunScanLoop compares this with
        ''' _retryPolicy.
        ''' </summary>
        Private _idleRetryRounds As Integer = 0
        Private _retryRound As Integer = 0
        Private _recoveredInRound As Long = 0

        ''' <summary>
        ''' Must run on the UI thread: it reads layout sizes and sets controls before starting the
        ''' worker thread. The worker holds in WaitWhilePaused until ApplyFillPattern clears
        ''' _isScanEnabled.
        ''' </summary>
        Public Sub New(ByVal source As Object, ByVal target As Object)
            InitializeComponent()

            _source = CType(source, Disk)
            _target = CType(target, Disk)

            ' Every slot needs a cursor, because RunPass adds to _pending(pass + 1) and the retry
            ' round adds to slot 4.
            For index As Integer = 0 To _pending.Length - 1
                _pending(index) = New ReadCursor
            Next
            ' The fast pass begins with the whole source queued as a single range.
            _pending(0).Include(0, _source.Size)
            _passTotals(0) = _source.Size
            ' Retries read at least one sector per chunk, using the larger of the two sector sizes
            ' the source reports.
            _passChunkSizes(3) = Math.Max(_source.BytesPerSector, _source.RetryBytesPerSector)

            SourceLabel.Text = "From: " & _source.DisplayName
            TargetLabel.Text = "To: " & _target.DisplayName

            ' Fills the gauges once now, rather than waiting a full second for the first tick.
            UpdateStatus(Nothing, Nothing)
            _statusTimer.Start()

            AppRoot.SelectComboValue(_controlPanel.GetPrimaryCombo(), _passChunkSizes(0))
            AppRoot.SelectComboValue(_controlPanel.GetThirdCombo(), _passChunkSizes(1))
            AppRoot.SelectComboValue(_controlPanel.GetSecondaryCombo(), _passTimeoutsMs(0))
            AppRoot.SelectComboValue(_controlPanel.GetFourthCombo(), _passTimeoutsMs(1))
            AppRoot.SelectComboValue(_controlPanel.GetFifthCombo(), _passTimeoutsMs(2))
            _controlPanel.GetScanToggle().IsChecked = _isScanEnabled
            _controlPanel.GetHelpButton().Tag = "Fill bad destination sectors with"
            BarCanvas.Width = 34
            BarImage.Width = 32
            ' If the canvases are not measured yet, _cellCount ends up 0. The Mark methods then
            ' update only the whole-disk cursors until the grid is rebuilt.
            InitializeGrid()
            InitializeBar()
            ' Started last, so that the cursors, bitmaps and controls the worker touches already
            ' exist.
            _scanThread.Start()
        End Sub

        Shared Sub New()
            ' The environment flag named by this text makes every WriteChunk call skip the target
            ' write.
            If EnvFlags.IsSet(Strings.GetText(1821407731)) Then
                _skipWrites = True
            End If
        End Sub

        Private Sub InitializeGrid()
            UpdateGridLayout(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Paints the half-open cell range [first, last). The bitmap is locked once for the whole
        ''' batch rather than once per cell.
        ''' </summary>
        Private Sub DrawCells(ByVal first As Integer, ByVal last As Integer)
            If _cellCount = 0 Then
                Exit Sub
            End If
            _gridBitmap.Lock()
            For index As Integer = first To last - 1
                _cells(index).DrawCell(_gridBitmap, _cellRect)
            Next
            _gridBitmap.Unlock()
        End Sub

        ''' <summary>
        ''' A successful read supersedes earlier write and verify marks over the same bytes. Each
        ''' cell cursor keeps offsets relative to the cell's own start. Example with 1000 bytes per
        ''' cell, offset 1500 and length 1000: cellStart is 1000, first is 1 and last is 3. Cell 1
        ''' takes 500 bytes at cell offset 500, and cell 2 takes the remaining 500 at cell offset 0.
        ''' </summary>
        Private Sub MarkRead(ByVal offset As Long, ByVal length As Long,
                             ByRef first As Integer, ByRef last As Integer)
            _readRanges.Include(offset, length)
            _writeRanges.Exclude(offset, length)
            _verifyRanges.Exclude(offset, length)
            ' With no grid, only the whole-disk cursors are updated, and first equals last, so
            ' DrawCells paints nothing.
            If _cellCount = 0 Then
                first = 0
                last = 0
                Exit Sub
            End If

            Dim partLength As Long
            Dim cellStart As Long = SizeFormatter.AlignDown(offset, _bytesPerCell)
            first = CInt(cellStart \ _bytesPerCell)
            last = CInt(SizeFormatter.AlignUp(offset + length, _bytesPerCell) \ _bytesPerCell)
            For index As Integer = first To last - 1
                Dim cell As ScanCell = _cells(index)
                Dim cellOffset As Long = offset - cellStart
                ' Stops the part at the end of the cell, or at the end of the range if that comes
                ' first.
                partLength = Math.Min(length, _bytesPerCell - cellOffset)

                cell._readSectors.Include(cellOffset, partLength)
                cell._writeSectors.Exclude(cellOffset, partLength)
                cell._verifySectors.Exclude(cellOffset, partLength)

                cellStart += _bytesPerCell
                offset += partLength
                length -= partLength
            Next
        End Sub

        ''' <summary>
        ''' Marks chunks that failed in the fast or slow pass and are waiting for a later pass. It
        ''' only adds, so any read or uniform marks on the same cell stay in place.
        ''' </summary>
        Private Sub MarkWrite(ByVal offset As Long, ByVal length As Long,
                              ByRef first As Integer, ByRef last As Integer)
            _writeRanges.Include(offset, length)
            If _cellCount = 0 Then
                first = 0
                last = 0
                Exit Sub
            End If

            Dim cellStart As Long = SizeFormatter.AlignDown(offset, _bytesPerCell)
            first = CInt(cellStart \ _bytesPerCell)
            last = CInt(SizeFormatter.AlignUp(offset + length, _bytesPerCell) \ _bytesPerCell)
            For index As Integer = first To last - 1
                Dim cell As ScanCell = _cells(index)
                Dim cellOffset As Long = offset - cellStart
                Dim partLength As Long = Math.Min(length, _bytesPerCell - cellOffset)

                cell._writeSectors.Include(cellOffset, partLength)

                cellStart += _bytesPerCell
                offset += partLength
                length -= partLength
            Next
        End Sub

        ''' <summary>
        ''' Marks chunks that failed in the sector pass or in a retry round. These clear the write
        ''' mark, so in DrawCell the verify colour replaces the write colour.
        ''' </summary>
        Private Sub MarkVerify(ByVal offset As Long, ByVal length As Long,
                               ByRef first As Integer, ByRef last As Integer)
            _verifyRanges.Include(offset, length)
            _writeRanges.Exclude(offset, length)
            If _cellCount = 0 Then
                first = 0
                last = 0
                Exit Sub
            End If

            Dim cellStart As Long = SizeFormatter.AlignDown(offset, _bytesPerCell)
            first = CInt(cellStart \ _bytesPerCell)
            last = CInt(SizeFormatter.AlignUp(offset + length, _bytesPerCell) \ _bytesPerCell)
            For index As Integer = first To last - 1
                Dim cell As ScanCell = _cells(index)
                Dim cellOffset As Long = offset - cellStart
                Dim partLength As Long = Math.Min(length, _bytesPerCell - cellOffset)

                cell._verifySectors.Include(cellOffset, partLength)

                cellStart += _bytesPerCell
                offset += partLength
                length -= partLength
            Next
        End Sub

        ''' <summary>
        ''' Marks uniform ranges. It clears write and verify marks but leaves read marks, and
        ''' because DrawCell checks read marks before these, a cell holding both shows as read.
        ''' </summary>
        Private Sub MarkFailed(ByVal offset As Long, ByVal length As Long,
                               ByRef first As Integer, ByRef last As Integer)
            _failedRanges.Include(offset, length)
            _writeRanges.Exclude(offset, length)
            _verifyRanges.Exclude(offset, length)
            If _cellCount = 0 Then
                first = 0
                last = 0
                Exit Sub
            End If

            Dim partLength As Long
            Dim cellStart As Long = SizeFormatter.AlignDown(offset, _bytesPerCell)
            first = CInt(cellStart \ _bytesPerCell)
            last = CInt(SizeFormatter.AlignUp(offset + length, _bytesPerCell) \ _bytesPerCell)
            For index As Integer = first To last - 1
                Dim cell As ScanCell = _cells(index)
                Dim cellOffset As Long = offset - cellStart
                partLength = Math.Min(length, _bytesPerCell - cellOffset)

                cell._verifySectors.Exclude(cellOffset, partLength)
                cell._writeSectors.Exclude(cellOffset, partLength)
                cell._failedSectors.Include(cellOffset, partLength)

                cellStart += _bytesPerCell
                offset += partLength
                length -= partLength
            Next
        End Sub

        ''' <summary>
        ''' Invoke is synchronous, so the worker thread waits while the UI thread changes the
        ''' cursors and paints. All map state is therefore changed only on the UI thread.
        ''' </summary>
        Private Sub QueueReadPaint(ByVal offset As Long, ByVal length As Long)
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                 Dim first As Integer, last As Integer
                                                                 MarkRead(offset, length, first, last)
                                                                 DrawCells(first, last)
                                                             End Sub))
        End Sub

        Private Sub QueueWritePaint(ByVal offset As Long, ByVal length As Long)
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                 Dim first As Integer, last As Integer
                                                                 MarkWrite(offset, length, first, last)
                                                                 DrawCells(first, last)
                                                             End Sub))
        End Sub

        Private Sub QueueVerifyPaint(ByVal offset As Long, ByVal length As Long)
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                 Dim first As Integer, last As Integer
                                                                 MarkVerify(offset, length, first, last)
                                                                 DrawCells(first, last)
                                                             End Sub))
        End Sub

        Private Sub QueueFailedPaint(ByVal offset As Long, ByVal length As Long)
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                 Dim first As Integer, last As Integer
                                                                 MarkFailed(offset, length, first, last)
                                                                 DrawCells(first, last)
                                                             End Sub))
        End Sub

        ''' <summary>
        ''' Rebuilds the grid to fit the canvas, using 4-pixel cells. Example: an ActualWidth of 403
        ''' gives 402, rounded down to 400, which makes 100 columns and a bitmap width of 402. The
        ''' extra 2 pixels form the border, because cells start at pixel 1.
        ''' </summary>
        Private Sub UpdateGridLayout(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
            Dim first As Integer, last As Integer
            ' A source of size zero would divide by _cellCount below against nothing, so the grid
            ' is left untouched.
            If _source IsNot Nothing AndAlso _source.Size <> 0 Then
                _gridHeight = CInt(SizeFormatter.AlignDown(CLng(GridCanvas.ActualHeight - 1.0), 4))
                _gridWidth = CInt(SizeFormatter.AlignDown(CLng(GridCanvas.ActualWidth - 1.0), 4))
                _rows = _gridHeight \ 4
                _columns = _gridWidth \ 4
                _gridHeight = _rows * 4 + 2
                _gridWidth = _columns * 4 + 2
                _cellCount = _rows * _columns
                ' The array is resized before the zero check, so an empty grid leaves _cells empty
                ' as well.
                ReDim _cells(_cellCount - 1)
                If _cellCount = 0 Then
                    _gridBitmap = Nothing
                    GridImage.Source = Nothing
                    Exit Sub
                End If

                ' Rounds up so the last cell reaches the end of the source. Example: 1,000,000
                ' bytes over 300 cells is 3,334 bytes per cell, so the cells cover 1,000,200
                ' bytes.
                _bytesPerCell = SizeFormatter.AlignUp(_source.Size, _cellCount) \ _cellCount

                Dim dpiX As Double, dpiY As Double
                ' Takes the screen DPI from GDI+ so the bitmap is not rescaled.
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                    dpiX = g.DpiX
                    dpiY = g.DpiY
                End Using

                _gridBitmap = New WriteableBitmap(_gridWidth, _gridHeight, dpiX, dpiY, PixelFormats.Bgr32, Nothing)
                GridImage.Source = _gridBitmap
                GridImage.Height = _gridHeight
                GridImage.Width = _gridWidth

                Dim index As Integer = 0
                For row As Integer = 0 To _rows - 1
                    For column As Integer = 0 To _columns - 1
                        Dim cell As New ScanCell(column, row, _columns)
                        _cells(index) = cell
                        index += 1
                    Next
                Next

                ' The replay order matters, because the later kinds remove marks that earlier
                ' kinds set on the same bytes.
                For Each range As SectorRange In _readRanges
                    MarkRead(range.Offset, range.Length, first, last)
                Next
                For Each range As SectorRange In _writeRanges
                    MarkWrite(range.Offset, range.Length, first, last)
                Next
                For Each range As SectorRange In _verifyRanges
                    MarkVerify(range.Offset, range.Length, first, last)
                Next
                For Each range As SectorRange In _failedRanges
                    MarkFailed(range.Offset, range.Length, first, last)
                Next

                DrawCells(0, _cellCount)
            End If
        End Sub

        Private Sub InitializeBar()
            UpdateBarLayout(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Runs on the worker thread. It stores the worst level and the tallest bar seen since the
        ''' last render. The height scales elapsed time to 1–30 pixels: elapsed time is capped at
        ''' timeout - 1, 250 ms against a 500 ms timeout gives 15, and 0 ms is raised to 1.
        ''' </summary>
        Private Sub ReportReadTime(ByVal level As ScanLevel, ByVal elapsedMs As Integer, ByVal timeoutMs As Integer)
            If elapsedMs >= timeoutMs Then
                elapsedMs = timeoutMs - 1
            End If
            Dim height As Integer = elapsedMs * 30 \ timeoutMs
            If height = 0 Then
                height = 1
            End If
            _barPeak = Math.Max(_barPeak, height)
            ' Keeps whichever of the stored and new levels has the larger numeric value.
            _barLevel = CType(Math.Max(CInt(_barLevel), CInt(level)), ScanLevel)

            ' Throttles drawing to one queued render at a time, at most one every 100 ms. Reports
            ' that arrive in between only raise the peak and the level.
            If _barUpdate Is Nothing OrElse _barUpdate.Status = DispatcherOperationStatus.Completed Then
                If _barTimer.ElapsedMilliseconds > 100 Then
                    _barUpdate = Application.Current.Dispatcher.BeginInvoke(New UiCallback(Sub() RenderBar()))
                    _barTimer.Restart()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the bar bitmap to fit the canvas and clears it to the background colour. A
        ''' zero-sized canvas leaves no bitmap.
        ''' </summary>
        Private Sub UpdateBarLayout(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
            If _source IsNot Nothing AndAlso _source.Size <> 0 Then
                _barHeight = CInt(BarCanvas.ActualHeight - 1.0)
                _barWidth = CInt(BarCanvas.ActualWidth)
                If (_barWidth = 0) Or (_barHeight = 0) Then
                    _barBitmap = Nothing
                    BarImage.Source = Nothing
                    Exit Sub
                End If
                _barRect = New Int32Rect(0, 0, _barWidth, _barHeight)

                Dim index As Integer
                Dim dpiX As Double, dpiY As Double
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                    dpiX = g.DpiX
                    dpiY = g.DpiY
                End Using
                _barBitmap = New WriteableBitmap(_barWidth, _barHeight, dpiX, dpiY, PixelFormats.Bgr32, Nothing)
                BarImage.Source = _barBitmap
                BarImage.Height = _barHeight
                BarImage.Width = _barWidth

                _barBitmap.Lock()
                Dim buffer As IntPtr = _barBitmap.BackBuffer
                ' Counts pixels as stride times height divided by 4, because Bgr32 uses 4 bytes
                ' per pixel, so any padding at the end of a row is painted too.
                For index = 0 To _barBitmap.BackBufferStride * _barHeight \ 4 - 1
                    Marshal.WriteInt32(buffer, index * 4, &HDDDDDD)
                Next
                _barBitmap.AddDirtyRect(_barRect)
                _barBitmap.Unlock()
                _barTimer.Restart()     'ensure first draw occurs 100ms from now.
            End If
        End Sub

        ''' <summary>
        ''' Scrolls the whole bar down one row, then draws the newest sample on the top row. That
        ''' row holds two white pixels followed by 30 pixels, of which the first _barPeak take the
        ''' level colour. This is why BarImage is 32 pixels wide.
        ''' </summary>
        Private Sub RenderBar()
            Dim bitmap As WriteableBitmap = _barBitmap
            bitmap.Lock()
            Dim buffer As IntPtr = bitmap.BackBuffer
            Dim secondLine As IntPtr = IntPtr.Add(buffer, bitmap.BackBufferStride)
            Dim index As Integer, color As Integer
            Dim count As Integer = (_barHeight - 1) * bitmap.BackBufferStride
            ' Moves rows 0 to height-2 down by one stride, which drops the bottom row.
            NativeMemory.MoveMemory(secondLine, buffer, CType(count, IntPtr))

            Select Case _barLevel
                Case ScanLevel.Bad
                    color = &HED1C24
                Case ScanLevel.Good
                    color = &H40E040
                Case ScanLevel.Blank
                    color = &H6060F0
                Case Else
                    ' Any level without a colour aborts with the application's cancel exception.
                    Throw New AppState.CancelException
            End Select

            Marshal.WriteInt32(IntPtr.Add(buffer, 0), &HFFFFFF)
            Marshal.WriteInt32(IntPtr.Add(buffer, 4), &HFFFFFF)
            For index = 0 To 29
                If index < _barPeak Then
                    Marshal.WriteInt32(IntPtr.Add(buffer, (index + 2) * 4), color)
                Else
                    Marshal.WriteInt32(IntPtr.Add(buffer, (index + 2) * 4), &HDDDDDD)
                End If
            Next
            ' Resets for the next interval. ReportReadTime raises the peak to at least 1 again
            ' before the next render.
            _barLevel = ScanLevel.Blank
            _barPeak = 0

            bitmap.AddDirtyRect(_barRect)
            bitmap.Unlock()
        End Sub

        Public Overrides Function GetControlPanel() As IControlHost
            Return _controlPanel
        End Function

        ''' <summary>
        ''' Clearing _isScanEnabled releases WaitWhilePaused, and _stopRequested then ends the pass
        ''' loops, so the worker finishes instead of staying held.
        ''' </summary>
        Public Overrides Sub RequestStop()
            If _isScanEnabled Then
                _isScanEnabled = False
            End If
            _stopRequested = True
            _controlPanel.UnsubscribeUpdates()
        End Sub

        Public Overrides Function IsFinished() As Boolean
            ' RunScanLoop sets _scanThread to Nothing as its last step, so this is True only once
            ' the worker is done.
            Return _scanThread Is Nothing
        End Function

        Public Overrides Sub CollectDisks(ByVal disks As HashSet(Of Disk))
            _source.CollectDisks(disks)
        End Sub

        ' Updates the overall status fields.
        Private Sub UpdateStatus(ByVal sender As Object, ByVal e As EventArgs)
            ' Only the gauge of the active pass shows the status text. Passes not yet reached show
            ' 0 of 1.
            Dim status As String = String.Format(Strings.GetText(1821407689), _currentSector)
            If _currentPass = ScanPass.Retries AndAlso _retryRound > 0 Then
                If _recoveredInRound > 0 Then
                    status &= String.Format(Strings.GetText(1821407526), _retryRound, SizeFormatter.FormatSize(_recoveredInRound))
                Else
                    status &= String.Format(Strings.GetText(1821407502), _retryRound, _idleRetryRounds)
                End If
            End If
            If _scanFinished Then
                status = Nothing
            End If

            PassGaugeFast.UpdateProgress(_passDone(0), _passTotals(0), CStr(IIf(_currentPass = ScanPass.FastPass, status, Nothing)))
            If _currentPass > ScanPass.FastPass Then
                PassGaugeSlow.UpdateProgress(_passDone(1), _passTotals(1), CStr(IIf(_currentPass = ScanPass.SlowPass, status, Nothing)))
                If _currentPass > ScanPass.SlowPass Then
                    PassGaugeSector.UpdateProgress(_passDone(2), _passTotals(2), CStr(IIf(_currentPass = ScanPass.SectorPass, status, Nothing)))
                    If _currentPass > ScanPass.SectorPass Then
                        PassGaugeRetry.UpdateProgress(_passDone(3), _passTotals(3), CStr(IIf(_currentPass = ScanPass.Retries, status, Nothing)))
                    Else
                        PassGaugeRetry.UpdateProgress(0, 1, Nothing)
                    End If
                Else
                    PassGaugeSector.UpdateProgress(0, 1, Nothing)
                End If
            Else
                PassGaugeSlow.UpdateProgress(0, 1, Nothing)
            End If
            PassBytesFast.Text = SizeFormatter.FormatSize(_passTotals(0))
            PassBytesSlow.Text = SizeFormatter.FormatSize(_passTotals(1))
            PassBytesSector.Text = SizeFormatter.FormatSize(_passTotals(2))
            PassBytesRetry.Text = SizeFormatter.FormatSize(_passTotals(3))

            If _scanFinished Then
                ' CInt rounds the minutes. Example: 125 minutes gives hours 2 and minutes 5, which
                ' reads "2 hours, 5 minutes total time elapsed."
                Dim minutes As Integer = CInt(Now.Subtract(_startTime).TotalMinutes)
                Dim hours As Integer = minutes \ 60
                minutes = minutes Mod 60
                Dim hoursText As String = String.Empty
                If hours = 1 Then
                    hoursText = "1 hour "
                ElseIf hours > 1 Then
                    hoursText = String.Format("{0} hours, ", hours)
                End If
                Dim summary As String
                Dim minutesText As String = String.Format("{0} minutes ", minutes)
                If minutes = 1 Then
                    minutesText = "1 minute "
                End If
                Dim elapsedText As String = String.Format("{0}{1}total time elapsed.", hoursText, minutesText)
                If _passTotals(3) > 0 Then
                    summary = String.Format(Strings.GetText(1821408943), elapsedText, SizeFormatter.FormatSize(_passTotals(3)), _pending(3).Entries)
                Else
                    summary = String.Format(Strings.GetText(1821408994), elapsedText)
                End If
                ' The summary is recomputed every tick but applied only when its text changes, so
                ' the notification and the control lockout happen once unless the text changes
                ' again.
                If SummaryText.Text <> summary Then
                    SummaryText.Text = summary
                    If Not _stopRequested AndAlso Not AppState.IsShuttingDown Then
                        Notifier.NotifyScanComplete()
                        ' This timer already runs on the UI thread, so Invoke runs the lambda at
                        ' once. Disabling the timer ends further ticks.
                        Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                             _controlPanel.GetScanToggle().IsEnabled = False
                                                                             _controlPanel.GetClearButton().IsEnabled = False
                                                                             _statusTimer.IsEnabled = False
                                                                         End Sub))
                    End If
                End If
            End If
        End Sub

#Region "Copy Thread"
        ''' <summary>
        ''' Runs through ParallelRunner, using the offset, buffer and length that RunPass swapped
        ''' into the write fields. Setting _writeDone lets RunPass hand over the next chunk.
        ''' </summary>
        Private Sub WriteChunk()
            If Not _skipWrites Then
                _target.Write(_writeOffset, _writeBuffer, _writeLength, 0, 0)
            End If
            _writeDone.Set()
        End Sub

        ''' <summary>
        ''' Passing False releases the worker, since WaitWhilePaused holds it while _isScanEnabled
        ''' is True. The fill sector is rebuilt from the selected radio button each time. Any
        ''' validation failure returns False before _isScanEnabled changes, so the worker stays
        ''' held.
        ''' </summary>
        Friend Function ApplyFillPattern(ByVal enabled As Boolean) As Boolean
            If Not enabled Then
                Trace.Assert(_fillSector.Length = 512)
                If _controlPanel.GetFirstRadio().IsChecked.GetValueOrDefault Then
                    Array.Clear(_fillSector, 0, 512)
                ElseIf _controlPanel.GetSecondRadio().IsChecked.GetValueOrDefault Then
                    Dim pattern As String = _controlPanel.GetFirstTextBox().Text
                    If pattern.Length = 0 Then
                        MessageBox.Show("Pattern to be filled is empty, please correct UserOptions",
                                        "DataRescue", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                    ' The text pattern repeats to fill 512 bytes: "AB" gives ABAB… through byte
                    ' 511. Characters outside ASCII become '?' under Encoding.ASCII.
                    Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(pattern)
                    Dim j As Integer = 0
                    For index As Integer = 0 To 511
                        _fillSector(index) = bytes(j)
                        j = (j + 1) Mod bytes.Length
                    Next
                ElseIf _controlPanel.GetThirdRadio().IsChecked.GetValueOrDefault Then
                    Dim hexText As String = _controlPanel.GetSecondTextBox().Text.Trim
                    ' Exactly two characters are required. Example: "ff" parses through
                    ' CByte("&Hff") to 255, and every byte of the sector becomes 255.
                    If hexText.Length <> 2 Then
                        MessageBox.Show("Correct format for this field is 2 hex digits, e.g. deadbeef",
                                        "DataRescue", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If

                    Dim fillByte As Byte
                    Try
                        fillByte = CByte("&H" & hexText)
                    Catch ex As Exception
                        MessageBox.Show("Correct format for this field is 2 hex digits, e.g. deadbeef",
                                        "DataRescue", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End Try

                    For index As Integer = 0 To 511
                        _fillSector(index) = fillByte
                    Next
                Else
                    Throw New AppState.CancelException
                End If
            End If
            _isScanEnabled = enabled
            If _isScanEnabled Then
                _controlPanel.GetFirstScreenTip().Text = "Fill Bad Portion"
                _controlPanel.GetDataGroup().IsEnabled = True
            Else
                _controlPanel.GetFirstScreenTip().Text = "Retry bad portions?"
                _controlPanel.GetDataGroup().IsEnabled = False
            End If

            ' Only the first call sets the start time, so pausing and resuming does not restart
            ' the elapsed-time count.
            If _startTime.Ticks = 0 Then
                _startTime = Now
            End If
            Return True
        End Function

        ''' <summary>
        ''' The length must be a whole number of 512-byte sectors. Example: a 32,768-byte chunk
        ''' becomes 64 parallel copies of _fillSector.
        ''' </summary>
        Private Sub FillWithPattern(ByVal buffer() As Byte, ByVal length As Integer)
            Trace.Assert((length And 511) = 0)
            Dim sectors As Integer = length \ 512
            Parallel.For(0, sectors, Sub(index As Integer) Array.Copy(_fillSector, 0, buffer, index * 512, 512))
        End Sub

        ''' <summary>
        ''' Polls every 100 ms. It returns once _isScanEnabled is False, on shutdown, or on a stop
        ''' request.
        ''' </summary>
        Private Sub WaitWhilePaused()
            While _isScanEnabled AndAlso Not AppState.IsShuttingDown AndAlso Not _stopRequested
                Thread.Sleep(100)
            End While
        End Sub

        ''' <summary>
        ''' Batches paint calls: uniform and data ranges are sent to the UI at most once a second
        ''' unless force is set. RunPass forces a flush before painting a failed chunk and at the
        ''' end of each range, so earlier chunks are painted before later ones.
        ''' </summary>
        Private Sub FlushPaintQueues(ByVal dataRanges As ReadCursor, ByVal emptyRanges As ReadCursor,
                                     ByRef lastFlush As Date, ByVal force As Boolean)
            If dataRanges.Entries <> 0 OrElse emptyRanges.Entries <> 0 Then
                If force OrElse Now.Subtract(lastFlush).TotalSeconds > 1 Then
                    For Each range As SectorRange In dataRanges
                        QueueReadPaint(range.Offset, range.Length)
                    Next
                    For Each range As SectorRange In emptyRanges
                        QueueFailedPaint(range.Offset, range.Length)
                    Next
                    dataRanges.Clear()
                    emptyRanges.Clear()
                    lastFlush = Now
                End If
            End If
        End Sub

        ' Returns true if chunk of memory is full of all 1's or all 0's
        Private Shared Function IsUniform(ByVal buffer() As Byte, ByVal length As Integer) As Boolean
            ' Any buffer whose first byte is 0 or 255 is compared with itself shifted by one byte.
            ' If every byte equals the next one, all equal the first. Example: for [0,0,0], bytes
            ' 0–1 are compared with bytes 1–2. A result of 0 is taken as equal.
            If length = 0 Then
                IsUniform = True
            ElseIf buffer(0) = 0 OrElse buffer(0) = 255 Then
                If length = 1 Then
                    IsUniform = True
                Else
                    ' The buffer is pinned so that its address stays valid during the native
                    ' compare, and it is freed right after.
                    Dim handle As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                    Dim p1 As New IntPtr(handle.AddrOfPinnedObject.ToInt64)
                    Dim retval As Integer
                    With p1
                        Dim p2 As New IntPtr(.ToInt64 + 1)
                        Dim p3 As New IntPtr(length - 1)
                        retval = NativeMemory.Compare(p1, p2, p3)
                        handle.Free()
                        IsUniform = retval = 0
                    End With
                End If
            Else
                IsUniform = False
            End If
        End Function

        ''' <summary>
        ''' Reads every range queued for _currentPass in chunks of that pass's size and hands each
        ''' chunk to WriteChunk, whether or not the read succeeded. A failed chunk is filled with
        ''' the pattern, so the target still receives that sector range.
        ''' </summary>
        Private Sub RunPass()
            Dim readTimer As New Stopwatch
            Dim dataRanges As New ReadCursor
            Dim emptyRanges As New ReadCursor
            Dim chunkLength As Long, remaining As Long, position As Long
            Dim lastFlush As Date = Now

            ' Totals for later passes grow as failures are added. They are recomputed here from
            ' the queue that is actually present.
            _passTotals(_currentPass) = _pending(_currentPass).Size
            Logger.Log(Strings.GetText(1821409238), _currentPass, _source.DisplayName, SizeFormatter.FormatSize(_passTotals(_currentPass)),
                       Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The previous pass ended on a WaitOne that consumed the signal, so it is set again
            ' here, or the first chunk's wait would block forever.
            _writeDone.Set()
            While Not _pending(_currentPass).IsEmpty AndAlso Not AppState.IsShuttingDown AndAlso Not _stopRequested
                WaitWhilePaused()

                ' CopyNext yields the next queued range without removing it. Each chunk is
                ' excluded only after it has been handled, so a stop leaves the unread remainder
                ' queued.
                _pending(_currentPass).CopyNext(position, remaining)
                While remaining > 0 AndAlso Not AppState.IsShuttingDown AndAlso Not _stopRequested
                    WaitWhilePaused()
                    ' Example: in the fast pass, a 1,000,000-byte range is read as three chunks of
                    ' 262,144 bytes and one of 213,568.
                    chunkLength = Math.Min(remaining, _passChunkSizes(_currentPass))
                    _readOffset = position
                    _readLength = chunkLength
                    _currentSector = _readOffset >> 9

                    readTimer.Restart()
                    If _source.Read(_readOffset, _readBuffer, _readLength, 0, _passTimeoutsMs(_currentPass)) Then
                        readTimer.Stop()
                        If IsUniform(_readBuffer, CInt(_readLength)) Then
                            emptyRanges.Include(_readOffset, _readLength)
                            ReportReadTime(ScanLevel.Blank, CInt(readTimer.ElapsedMilliseconds), _passTimeoutsMs(_currentPass))
                        Else
                            dataRanges.Include(_readOffset, _readLength)
                            ReportReadTime(ScanLevel.Good, CInt(readTimer.ElapsedMilliseconds), _passTimeoutsMs(_currentPass))
                        End If
                        FlushPaintQueues(dataRanges, emptyRanges, lastFlush, False)
                    Else
                        readTimer.Stop()
                        ReportReadTime(ScanLevel.Bad, CInt(readTimer.ElapsedMilliseconds), _passTimeoutsMs(_currentPass))
                        FlushPaintQueues(dataRanges, emptyRanges, lastFlush, True)

                        ' In a retry round the current pass is 3, so chunks that fail again
                        ' collect in _pending(4) and _passTotals(4).
                        _pending(_currentPass + 1).Include(_readOffset, _readLength)
                        _passTotals(_currentPass + 1) += _readLength
                        ' Failures from the fast and slow passes are marked as waiting for another
                        ' pass. Failures from the sector pass and retries get the verify mark.
                        If _currentPass < ScanPass.SectorPass Then
                            QueueWritePaint(_readOffset, _readLength)
                        Else
                            QueueVerifyPaint(_readOffset, _readLength)
                        End If
                        FillWithPattern(_readBuffer, CInt(_readLength))
                    End If

                    position += chunkLength
                    remaining -= chunkLength
                    _passDone(_currentPass) += chunkLength
                    _pending(_currentPass).Exclude(_readOffset, _readLength)

                    'wait until the previous chunk has been written before handing over the next one.
                    _writeDone.WaitOne()

                    ' Only after the previous write has finished is it safe to turn the just-read
                    ' buffer into the write buffer and reuse the other buffer for reading.
                    AppState.Swap(_writeLength, _readLength)
                    AppState.Swap(_writeOffset, _readOffset)
                    AppState.Swap(_readBuffer, _writeBuffer)
                    ParallelRunner.Enqueue(Strings.GetText(1821409031), AddressOf WriteChunk)
                End While
                FlushPaintQueues(dataRanges, emptyRanges, lastFlush, True)
            End While

            ' Waits for the last write, so the pass returns only after all its chunks have reached
            ' WriteChunk's end.
            _writeDone.WaitOne()
        End Sub

        ''' <summary>
        ''' Worker-thread body. It runs passes 0 to 2, then retry rounds over _pending(3) while
        ''' _retryPolicy allows, and finally flushes the target and locks the controls. A stop or
        ''' shutdown skips the remaining passes but still runs that ending.
        ''' </summary>
        Friend Sub RunScanLoop()
            _currentPass = ScanPass.FastPass
            Do
                RunPass()
                If AppState.IsShuttingDown OrElse _stopRequested Then
                    Exit Do
                End If
                _currentPass = CType(_currentPass + 1, ScanPass)
            Loop While _currentPass <= ScanPass.SectorPass

            _currentPass = ScanPass.Retries
            ' Each round rereads every range that is still bad. It ends when nothing is left, when
            ' the policy is None, or when the idle limit is reached.
            While _retryPolicy <> RetryLimit.None AndAlso _pending(3).Size > 0 AndAlso Not AppState.IsShuttingDown AndAlso Not _stopRequested
                Logger.Log(Strings.GetText(1821409041), SizeFormatter.FormatSize(_pending(3).Size),
                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                _passDone(3) = 0
                RunPass()
                ' A stop keeps the unread ranges in _pending(3); those that failed again join them.
                If AppState.IsShuttingDown OrElse _stopRequested Then
                    Dim position As Long, remaining As Long
                    While Not _pending(4).IsEmpty
                        _pending(4).CopyNext(position, remaining)
                        _pending(3).Include(position, remaining)
                        _pending(4).Exclude(position, remaining)
                    End While
                    _passTotals(3) = _pending(3).Size
                    Exit While
                End If
                _retryRound += 1
                ' Bytes recovered in this round. Example: 4,096 bytes pending and 1,024 failing
                ' again gives 3,072 recovered and resets the idle count.
                _recoveredInRound = _passTotals(3) - _pending(4).Size
                If _currentPass = ScanPass.Retries AndAlso _recoveredInRound = 0 Then
                    _idleRetryRounds += 1
                Else
                    _idleRetryRounds = 0
                End If
                Logger.Log(Strings.GetText(1821409148), SizeFormatter.FormatSize(_recoveredInRound), _idleRetryRounds,
                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' The failures of this round become the queue for the next one, and slot 4 starts
                ' empty again.
                _pending(3) = _pending(4)
                _passTotals(3) = _pending(4).Size
                _pending(4) = New ReadCursor
                ' Ends once the number of consecutive rounds with nothing recovered reaches the
                ' policy's numeric value. Unlimited never ends here.
                If _retryPolicy <> RetryLimit.Unlimited AndAlso _idleRetryRounds >= CInt(_retryPolicy) Then
                    Logger.Log(Strings.GetText(1821408441),
                               Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Exit While
                End If
            End While

            ' Bad is beyond every pass, so UpdateStatus shows all gauges. _scanFinished switches
            ' UpdateStatus to the summary.
            _currentPass = ScanPass.Bad
            _scanFinished = True
            _target.Flush()
            Logger.Log(Strings.GetText(1821408411), _source.DisplayName, Now.Subtract(_startTime).TotalMinutes,
                       Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Me.Dispatcher.Invoke(New Action(Sub()
                                                _controlPanel.GetViewGroup().IsEnabled = False
                                                _controlPanel.GetClearScreenTip().DisableReason = Strings.GetText(1821408270)
                                                _controlPanel.GetFirstScreenTip().DisableReason = Strings.GetText(1821408379)
                                                _controlPanel.GetOptionsGroup().IsEnabled = False
                                                _controlPanel.GetDataGroup().IsEnabled = False
                                            End Sub))
            ' This must stay the last step, because IsFinished reports completion from it.
            _scanThread = Nothing
        End Sub
#End Region

        ''' <summary>
        ''' One 4x4-pixel slot of the map. It keeps byte ranges relative to its own start for each
        ''' mark kind.
        ''' </summary>
        Private NotInheritable Class ScanCell
            Private _left As Integer
            Private _top As Integer
            Private _byteOffset As Integer
            Private _columns As Integer = 0
            Friend _readSectors As New ReadCursor
            Friend _writeSectors As New ReadCursor
            Friend _verifySectors As New ReadCursor
            Friend _failedSectors As New ReadCursor

            Public Sub New(ByVal column As Integer, ByVal row As Integer, ByVal columns As Integer)
                ' Cells start one pixel in from the border. Example: column 2, row 3 gives left 9,
                ' top 13, and a byte offset of 36, since Bgr32 uses 4 bytes per pixel.
                _left = column * 4 + 1
                _byteOffset = _left * 4
                _top = row * 4 + 1
                _columns = columns
            End Sub

            ''' <summary>
            ''' The caller must hold the bitmap lock. The colour follows a fixed priority: verify,
            ''' then write, then read, then uniform, then empty. Only 3x3 pixels are painted, so a
            ''' one-pixel gap separates cells, while the whole 4x4 rectangle is marked dirty.
            ''' </summary>
            Friend Sub DrawCell(ByVal bitmap As WriteableBitmap, ByVal rect As Int32Rect)
                Dim color As Long
                If _verifySectors.Entries > 0 Then
                    color = &HED1C24
                ElseIf _writeSectors.Entries > 0 Then
                    color = &HFFF200
                ElseIf _readSectors.Entries > 0 Then
                    color = &H40E040
                ElseIf _failedSectors.Entries > 0 Then
                    color = &H6060F0
                Else
                    color = &HDDDDDD
                End If

                Dim line0 As IntPtr, line1 As IntPtr
                Dim row0 As Integer = (_top + 0) * bitmap.BackBufferStride
                Dim row1 As Integer = (_top + 1) * bitmap.BackBufferStride
                Dim row2 As Integer = (_top + 2) * bitmap.BackBufferStride
                line0 = IntPtr.Add(bitmap.BackBuffer, row0 + _byteOffset)
                line1 = IntPtr.Add(bitmap.BackBuffer, row1 + _byteOffset)
                Dim line2 As IntPtr = IntPtr.Add(bitmap.BackBuffer, row2 + _byteOffset)
                Marshal.WriteInt32(line0 + 0, CInt(color))
                Marshal.WriteInt32(line0 + 4, CInt(color))
                Marshal.WriteInt32(line0 + 8, CInt(color))
                Marshal.WriteInt32(line1 + 0, CInt(color))
                Marshal.WriteInt32(line1 + 4, CInt(color))
                Marshal.WriteInt32(line1 + 8, CInt(color))
                Marshal.WriteInt32(line2 + 0, CInt(color))
                Marshal.WriteInt32(line2 + 4, CInt(color))
                Marshal.WriteInt32(line2 + 8, CInt(color))
                rect.X = _left
                rect.Y = _top
                bitmap.AddDirtyRect(rect)
            End Sub
        End Class

        ''' <summary>
        ''' The values index _pending, _passTotals, _passDone and the chunk and timeout arrays. Bad
        ''' is the state after all passes and also the slot that collects retry failures.
        ''' </summary>
        Friend Enum ScanPass As Integer
            FastPass = 0
            SlowPass = 1
            SectorPass = 2
            Retries = 3
            Bad = 4
        End Enum
    End Class
End Namespace
