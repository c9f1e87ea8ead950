Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace Views
Partial Public NotInheritable Class SurfaceScanWindow
    Inherits RemoteControlBase

    Private _blockRect As Int32Rect = New Int32Rect With {.Height = 4, .Width = 4}
    Private _fastRanges As New IntervalSet
    Private _slowRanges As New IntervalSet
    Private _sectorRanges As New IntervalSet
    Private _badRanges As New IntervalSet
    Private _blocks As SectorBlock() = New SectorBlock() {}
    Private _blockCount As Integer = 0
    Private _mapHeight As Integer = 0
    Private _mapWidth As Integer = 0
    Private _blockRows As Integer = 0
    Private _blockColumns As Integer = 0
    Private _bytesPerBlock As Long = 0
    Private _mapBitmap As WriteableBitmap = Nothing
    Private _activityKind As ResultKind = ResultKind.Empty
    Private _activityLevel As Integer = 1
    Private ReadOnly _activityLock As New Object
    Private _activityOperation As DispatcherOperation
    Private _activityWatch As New Stopwatch
    Private _activityBitmap As WriteableBitmap
    Private _activityHeight As Integer
    Private _activityWidth As Integer
    Private _activityRect As New Int32Rect(0, 0, 1, 1)
    Private _random As New Random
    Private _command As RemoteControlBase.Command = RemoteControlBase.Command.SurfaceScan
    Private _label As String = StringResolver.Lookup(-2108144494)
    Private _options As New OptionsTab(Me)
    Private _pass As PassKind = PassKind.FastPass
    Friend _throttleEnabled As Boolean = True
    Friend _cancelRequested As Boolean = False
    Friend _finished As Boolean = False
    Private _source As StorageDevice2
    Private _target As StorageDevice2
    ''' <summary>
    ''' Read size in bytes per pass, indexed by PassKind: 256 KiB, 32 KiB, then 512. The constructor
    ''' replaces the retry size with the larger of the device's logical and physical block size.
    ''' </summary>
    Friend _passSizes As Long() = New Long() {262144, 32768, 512, 512}
    ''' <summary>
    ''' Read timeout in milliseconds per pass, indexed by PassKind.
    ''' </summary>
    Friend _passTimeouts As Integer() = New Integer() {500, 1000, 100, 1000}
    Private _passTotals As Long() = New Long(4) {}
    Private _passDone As Long() = New Long(4) {}
    Friend _retryLimit As RetryLimit = RetryLimit.None
    Friend _hasStarted As Boolean = False
    ''' <summary>
    ''' Five sets. Index 4 collects ranges that fail during the retry pass.
    ''' </summary>
    Private _pending As IntervalSet() = New IntervalSet(4) {}
    Private _uiTimer As New DispatcherTimer(New TimeSpan(0, 0, 1), DispatcherPriority.Normal, New EventHandler(AddressOf UiTimer_Tick), Application.Current.Dispatcher)
    ''' <summary>
    ''' The read and write buffers are swapped after each read, so the next read overlaps the
    ''' previous write.
    ''' </summary>
    Private _readBuffer As Byte() = New Byte(2097151) {}
    Private _writeBuffer As Byte() = New Byte(2097151) {}
    Private _readOffset As Long
    Private _writeOffset As Long
    Private _writeLength As Long
    ''' <summary>
    ''' Written into each 512-byte sector of a failed range. SetThrottleEnabled fills it.
    ''' </summary>
    Private _fillPattern As Byte() = New Byte(511) {}
    Private _worker As New Thread(New ThreadStart(AddressOf RunScanLoop))
    Private _writeTask As Task = Nothing
    Private Shared _skipWrites As Boolean
    Private _currentSector As Long = -1
    Private _timer As New PausableTimer
    Private _unchangedRetries As Integer = 0
    Private _retryCount As Integer = 0
    Private _recoveredLastRetry As Long = 0

    Public Sub New(ByVal source As Object, ByVal target As Object)
        InitializeComponent()
        ThemeSwitcher.AddThemeChanged(New ThemeSwitcher.ThemeChangedHandler(AddressOf OnThemeChanged))

        _source = CType(source, StorageDevice2)
        _target = CType(target, StorageDevice2)
        For index = 0 To _pending.Length - 1
            _pending(index) = New IntervalSet
        Next
        _pending(0).AddRange(0, _source.GetSize())
        _passTotals(0) = _source.GetSize()
        _passSizes(3) = Math.Max(_source.GetLogicalBlockSize(), _source.GetPhysicalBlockSize())

        SourceNameLabel.Text = "Device: " & _source.DisplayName
        TargetNameLabel.Text = "File: " & _target.DisplayName

        UiTimer_Tick(Nothing, Nothing)
        _uiTimer.Start()
        DisplayHelpers.SelectItemByTag(_options.Combo_VT, _passSizes(0))
        DisplayHelpers.SelectItemByTag(_options.Combo_VT_BALANCE, _passSizes(1))
        DisplayHelpers.SelectItemByTag(_options.Combo_VT_SPEED, _passTimeouts(0))
        DisplayHelpers.SelectItemByTag(_options.Combo_PC, _passTimeouts(1))
        DisplayHelpers.SelectItemByTag(_options.Combo_PC_BALANCE, _passTimeouts(2))
        CType(_options.btnTogglePower, ToggleButton).IsChecked = _throttleEnabled
        BottomCanvas.Width = 64
        BottomImage.Width = 62
        RefreshMap()
        RefreshActivity()
        ' The worker starts last, after all the state it reads is set.
        _worker.Start()
    End Sub
    ''' <summary>
    ''' When Configuration2.IsSet returns True for this key, every write task returns at once and the
    ''' target receives nothing.
    ''' </summary>
    Shared Sub New()
        _skipWrites = False
        If Configuration2.IsSet("XENO_DISABLE_OPTIMISTIC_NTFS") Then
            _skipWrites = True
        End If
    End Sub
    Private Sub RefreshMap()
        MapCanvas_SizeChanged(Nothing, Nothing)
    End Sub
    Private Sub DrawBlocks(ByVal first As Integer, ByVal last As Integer)
        If _mapBitmap Is Nothing Then Return
        _mapBitmap.Lock()
        For index = first To last - 1
            _blocks(index).DrawBlock(_mapBitmap, _blockRect)
        Next
        _mapBitmap.Unlock()
    End Sub
    ''' <summary>
    ''' Records a readable range in the byte-level set and in each block it touches, clearing slow
    ''' and sector marks there.
    ''' </summary>
    Private Sub MarkFast(ByVal offset As Long, ByVal length As Long, ByRef firstBlock As Integer, ByRef lastBlock As Integer)
        Dim count As Long
        _fastRanges.AddRange(offset, length)
        _slowRanges.RemoveRange(offset, length)
        _sectorRanges.RemoveRange(offset, length)
        If _blockCount = 0 Then Return

        ' blockStart must be the start of the block holding offset, so within stays below
        ' _bytesPerBlock. With 1000 bytes per block and blockStart 1000, offset 1500 length 1200
        ' gives block 1 500 bytes at 500 and block 2 700 bytes at 0.
        Dim blockStart As Long = SizeFormatter.AlignDown(offset, _bytesPerBlock)
        firstBlock = CInt(blockStart \ _bytesPerBlock)
        lastBlock = CInt(SizeFormatter.AlignUp(offset + length, _bytesPerBlock) \ _bytesPerBlock)
        For index = firstBlock To lastBlock - 1
            Dim block = _blocks(index)
            Dim within As Long = offset - blockStart
            count = Math.Min(length, _bytesPerBlock - within)
            block._fastMap.AddRange(within, count)
            block._slowMap.RemoveRange(within, count)
            block._sectorMap.RemoveRange(within, count)
            blockStart += _bytesPerBlock
            offset += count
            length -= count
        Next
    End Sub
    ''' <summary>
    ''' Adds slow marks without clearing fast ones. DrawBlock ranks slow above fast.
    ''' </summary>
    Private Sub MarkSlow(ByVal offset As Long, ByVal length As Long, ByRef firstBlock As Integer, ByRef lastBlock As Integer)
        Dim blockStart, count As Long

        _slowRanges.AddRange(offset, length)
        If _blockCount = 0 Then Return
        blockStart = SizeFormatter.AlignDown(offset, _bytesPerBlock)
        firstBlock = CInt(blockStart \ _bytesPerBlock)
        lastBlock = CInt(SizeFormatter.AlignUp(offset + length, _bytesPerBlock) \ _bytesPerBlock)
        For index = firstBlock To lastBlock - 1
            Dim block = _blocks(index)
            Dim within As Long = offset - blockStart
            count = Math.Min(length, _bytesPerBlock - within)
            block._slowMap.AddRange(within, count)
            blockStart += _bytesPerBlock
            offset += count
            length -= count
        Next
    End Sub
    ''' <summary>
    ''' Clears the byte-level slow set only. The block keeps its slow marks, which DrawBlock ranks
    ''' below sector.
    ''' </summary>
    Private Sub MarkSector(ByVal offset As Long, ByVal length As Long, ByRef firstBlock As Integer, ByRef lastBlock As Integer)
        Dim blockStart, count As Long

        _sectorRanges.AddRange(offset, length)
        _slowRanges.RemoveRange(offset, length)
        If _blockCount = 0 Then Return
        blockStart = SizeFormatter.AlignDown(offset, _bytesPerBlock)
        firstBlock = CInt(blockStart \ _bytesPerBlock)
        lastBlock = CInt(SizeFormatter.AlignUp(offset + length, _bytesPerBlock) \ _bytesPerBlock)
        For index = firstBlock To lastBlock - 1
            Dim block = _blocks(index)
            Dim within As Long = offset - blockStart
            count = Math.Min(length, _bytesPerBlock - within)
            block._sectorMap.AddRange(within, count)
            blockStart += _bytesPerBlock
            offset += count
            length -= count
        Next
    End Sub
    ''' <summary>
    ''' Clears slow and sector marks but leaves fast marks.
    ''' </summary>
    Private Sub MarkBad(ByVal offset As Long, ByVal length As Long, ByRef firstBlock As Integer, ByRef lastBlock As Integer)
        Dim count, blockStart As Long
        _badRanges.AddRange(offset, length)
        _slowRanges.RemoveRange(offset, length)
        _sectorRanges.RemoveRange(offset, length)
        If _blockCount = 0 Then Return

        blockStart = SizeFormatter.AlignDown(offset, _bytesPerBlock)
        firstBlock = CInt(blockStart \ _bytesPerBlock)
        lastBlock = CInt(SizeFormatter.AlignUp(offset + length, _bytesPerBlock) \ _bytesPerBlock)
        For index = firstBlock To lastBlock - 1
            Dim block = _blocks(index)
            Dim within As Long = offset - blockStart
            count = Math.Min(length, _bytesPerBlock - within)
            block._sectorMap.RemoveRange(within, count)
            block._slowMap.RemoveRange(within, count)
            block._badMap.AddRange(within, count)
            blockStart += _bytesPerBlock
            offset += count
            length -= count
        Next
    End Sub
    ''' <summary>
    ''' The worker blocks until the map has been updated and drawn on the UI thread.
    ''' </summary>
    Private Sub PostFast(ByVal offset As Long, ByVal length As Long)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim first, last As Integer
                                                  MarkFast(offset, length, first, last)
                                                  DrawBlocks(first, last)
                                              End Sub)
    End Sub
    Private Sub PostSlow(ByVal offset As Long, ByVal length As Long)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim first, last As Integer
                                                  MarkSlow(offset, length, first, last)
                                                  DrawBlocks(first, last)
                                              End Sub)
    End Sub
    Private Sub PostSector(ByVal offset As Long, ByVal length As Long)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim first, last As Integer
                                                  MarkSector(offset, length, first, last)
                                                  DrawBlocks(first, last)
                                              End Sub)
    End Sub
    Private Sub PostBad(ByVal offset As Long, ByVal length As Long)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim first, last As Integer
                                                  MarkBad(offset, length, first, last)
                                                  DrawBlocks(first, last)
                                              End Sub)
    End Sub

    Private Sub MapCanvas_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        If _source Is Nothing OrElse _source.GetSize() = 0 OrElse MapCanvas.ActualHeight < 1 OrElse MapCanvas.ActualWidth < 1 Then
            Return
        End If
        ' Each block is a 4-pixel cell, and the bitmap is cells * 4 + 2 pixels on each side. 50
        ' columns give 202 pixels.
        _mapHeight = CInt(SizeFormatter.AlignDown(CLng(MapCanvas.ActualHeight - 1), 4))
        _mapWidth = CInt(SizeFormatter.AlignDown(CLng(MapCanvas.ActualWidth - 1), 4))
        _blockRows = _mapHeight \ 4
        _blockColumns = _mapWidth \ 4
        _mapHeight = _blockRows * 4 + 2
        _mapWidth = _blockColumns * 4 + 2
        _blockCount = _blockRows * _blockColumns
        ' A resize rebuilds every block, so ranges are also kept in the byte-level sets to be
        ' replayed.
        ReDim _blocks(_blockCount - 1)
        If _blockCount = 0 Then
            _mapBitmap = Nothing
            MapImage.Source = Nothing
            Return
        End If

        ' Mark methods index _blocks with offset \ _bytesPerBlock, so every offset below GetSize
        ' must give an index below _blockCount.
        _bytesPerBlock = SizeFormatter.AlignUp(_source.GetSize(), _blockCount) \ _blockCount
        Dim dpiX As Double
        Dim dpiY As Double
        SizeFormatter.GetDpi(dpiX, dpiY)
        ' Bgr32 uses 4 bytes per pixel, which SectorBlock's byte offsets assume.
        _mapBitmap = New WriteableBitmap(_mapWidth, _mapHeight, dpiX, dpiY, PixelFormats.Bgr32, Nothing)
        MapImage.Source = _mapBitmap
        MapImage.Height = _mapHeight
        MapImage.Width = _mapWidth

        Dim j = 0
        For row = 0 To _blockRows - 1
            For column = 0 To _blockColumns - 1
                Dim block = New SectorBlock(column, row)
                _blocks(j) = block
                j += 1
            Next
        Next

        ' Replays the byte-level sets into the new blocks. No Mark call removes ranges from the
        ' set being enumerated. The 0, 0 arguments only receive the block range, which is not
        ' needed here.
        For Each range In _fastRanges
            MarkFast(range.Start(), range.Length, 0, 0)
        Next

        For Each range In _slowRanges
            MarkSlow(range.Start(), range.Length, 0, 0)
        Next

        For Each range In _sectorRanges
            MarkSector(range.Start(), range.Length, 0, 0)
        Next

        For Each range In _badRanges
            MarkBad(range.Start(), range.Length, 0, 0)
        Next
        DrawBlocks(0, _blockCount)
    End Sub

    Private Sub RefreshActivity()
        BottomCanvas_SizeChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Maps read time to a bar length of 1 to 29. Elapsed 250 of a 500 ms timeout gives 15. Elapsed
    ''' at or above the timeout gives 29.
    ''' </summary>
    Private Sub ReportActivity(ByVal kind As ResultKind, ByVal elapsed As Integer, ByVal timeout As Integer)
        If elapsed >= timeout Then elapsed = timeout - 1
        Dim level = elapsed * 30 \ timeout
        If level = 0 Then level = 1
        ' Keeps the longest time and the highest ResultKind value seen since the last draw.
        SyncLock _activityLock
            _activityLevel = Math.Max(_activityLevel, level)
            _activityKind = CType(Math.Max(CInt(_activityKind), CInt(kind)), ResultKind)
        End SyncLock
        ' At most one draw is queued, and none sooner than 100 ms after the last draw or resize.
        If _activityOperation Is Nothing OrElse _activityOperation.Status = DispatcherOperationStatus.Completed Then
            If _activityWatch.ElapsedMilliseconds > 100 Then
                _activityOperation = Application.Current.Dispatcher.BeginInvoke(New Action(Sub() DrawActivity()))
                _activityWatch.Restart()
            End If
        End If
    End Sub

    Private Sub BottomCanvas_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        If _source Is Nothing OrElse _source.GetSize() = 0 Then Return
        _activityHeight = CInt(BottomCanvas.ActualHeight - 1)
        _activityWidth = CInt(BottomCanvas.ActualWidth)
        If _activityWidth = 0 Or _activityHeight = 0 Then
            _activityBitmap = Nothing
            BottomImage.Source = Nothing
            Return
        End If

        _activityRect = New Int32Rect(0, 0, _activityWidth, _activityHeight)

        Dim dpiX, dpiY As Double
        Using screen = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            dpiX = screen.DpiX
            dpiY = screen.DpiY
        End Using
        _activityBitmap = New WriteableBitmap(_activityWidth, _activityHeight, dpiX, dpiY, PixelFormats.Bgr32, Nothing)
        BottomImage.Source = _activityBitmap
        BottomImage.Height = _activityHeight
        BottomImage.Width = _activityWidth

        _activityBitmap.Lock()
        Dim buffer = _activityBitmap.BackBuffer
        ' Fills every 32-bit word of the back buffer, stride padding included, with the background
        ' color.
        For index = 0 To _activityBitmap.BackBufferStride * _activityHeight \ 4 - 1
            Marshal.WriteInt32(buffer, index * 4, ThemeColors.ForegroundColor)
        Next
        _activityBitmap.AddDirtyRect(_activityRect)
        _activityBitmap.Unlock()
        _activityWatch.Restart()
    End Sub

    Private Sub DrawActivity()
        Dim bitmap = _activityBitmap
        If bitmap Is Nothing Then Return
        ' Read and reset together, so a report made during the draw counts in the next one. The
        ' next ReportActivity raises the level back to at least 1.
        Dim kind As ResultKind
        Dim level As Integer
        SyncLock _activityLock
            kind = _activityKind
            level = _activityLevel
            _activityKind = ResultKind.Empty
            _activityLevel = 0
        End SyncLock
        bitmap.Lock()
        ' Move the image down by 2 rows
        Dim top = bitmap.BackBuffer
        Dim below = IntPtr.Add(top, bitmap.BackBufferStride * 2)
        Dim size = (_activityHeight - 2) * bitmap.BackBufferStride

        ' Scrolls the strip down two rows, dropping the bottom two.
        NativeCrypto.MemMove(below, top, CType(size, IntPtr))

        Dim color As Integer
        Select Case kind
            Case ResultKind.Failed
                color = ThemeColors.HeaderColor
            Case ResultKind.Data
                color = ThemeColors.BorderColor
            Case ResultKind.Empty
                color = ThemeColors.PanelColor
            Case Else
                Throw New Helpers.EngineException
        End Select
        Marshal.WriteInt32(IntPtr.Add(top, 0), &HFFFFFF)
        Marshal.WriteInt32(IntPtr.Add(top, 4), &HFFFFFF)

        ' Short bars jitter: 2 draws in 32 add one and 1 in 32 adds two.
        If level < 10 Then
            Select Case _random.Next(32)
                Case 1, 2
                    level += 1
                Case 3
                    level += 2
            End Select
        End If
        For column = 0 To 29
            For row = 0 To 1
                For pixel = 0 To 1
                    If column < level Then
                        ' Column c covers pixels c*2+2 and c*2+3, so the 30 columns end at pixel
                        ' 61. That fits the 62-pixel BottomImage.Width set in the constructor.
                        Marshal.WriteInt32(IntPtr.Add(top, row * bitmap.BackBufferStride + (column * 2 + pixel + 2) * 4), color)
                    Else
                        Marshal.WriteInt32(IntPtr.Add(top, row * bitmap.BackBufferStride + (column * 2 + pixel + 2) * 4), ThemeColors.ForegroundColor)
                    End If
                Next
            Next
        Next

        bitmap.AddDirtyRect(_activityRect)
        bitmap.Unlock()
    End Sub
    Friend Overrides Function GetCommand() As RemoteControlBase.Command
        Return _command
    End Function
    Friend Overrides Function GetLabel() As String
        Return _label
    End Function
    Public Overrides Function GetRibbonTab() As RibbonPartitionTab
        Return _options
    End Function

    ''' <summary>
    ''' Clearing the throttle lets the worker leave its sleep loops and see _cancelRequested.
    ''' </summary>
    Public Overrides Sub Reset()
        If _throttleEnabled Then
            _throttleEnabled = False
        End If
        _cancelRequested = True
        ThemeSwitcher.RemoveThemeChanged(New ThemeSwitcher.ThemeChangedHandler(AddressOf OnThemeChanged))
        _options.unReload()
    End Sub

    Public Overrides Function TryStart() As Boolean
        ' _worker is set to Nothing only when RunScanLoop ends.
        Return _worker Is Nothing
    End Function

    Public Overrides Sub CollectItems(ByVal items As HashSet(Of StorageDevice2))
        _source.CollectOwners(items)
    End Sub

    Public Overrides Function TryGetKey(ByRef value As String) As Boolean
        Return False
    End Function
    Private Sub OnThemeChanged()
        ' Rebuilds and redraws the whole map in the new theme colors.
        MapCanvas_SizeChanged(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Runs once a second on the UI thread, and once from the constructor before the worker starts.
    ''' </summary>
    Private Sub UiTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Before the first read _currentSector is -1, which X12 formats as sixteen F digits.
        Dim status = String.Format("Starting block: {0:X12} ", _currentSector)
        If _pass = PassKind.Retries AndAlso _retryCount > 0 Then
            If _recoveredLastRetry > 0 Then
                ' if we have data
                status &= String.Format(" Retrying bad sector ({0} tries) with data last seen: {1}", _retryCount, SizeFormatter.FormatSize(_recoveredLastRetry))
            Else
                status &= String.Format(" Retrying bad sector ({0} tries)", _retryCount, _unchangedRetries)
            End If
        End If
        If _finished Then
            status = Nothing
        End If
        ShowPassProgress(FastPassProgress, _passDone(0), _passTotals(0), If(_pass = PassKind.FastPass, status, Nothing))

        ' Passes not yet reached show 0 of 1, which ShowPassProgress displays as 0%.
        If _pass > PassKind.FastPass Then
            ShowPassProgress(SlowPassProgress, _passDone(1), _passTotals(1), If(_pass = PassKind.SlowPass, status, Nothing))
            If _pass > PassKind.SlowPass Then
                ShowPassProgress(SectorPassProgress, _passDone(2), _passTotals(2), If(_pass = PassKind.SectorPass, status, Nothing))
                If _pass > PassKind.SectorPass Then
                    ShowPassProgress(RetryPassProgress, _passDone(3), _passTotals(3), If(_pass = PassKind.Retries, status, Nothing))
                Else
                    ShowPassProgress(RetryPassProgress, 0, 1, Nothing)
                End If

            Else
                ShowPassProgress(SectorPassProgress, 0, 1, Nothing)
            End If
        Else
            ShowPassProgress(SlowPassProgress, 0, 1, Nothing)
        End If
        FastPassTotalLabel.Text = SizeFormatter.FormatSize(_passTotals(0))
        SlowPassTotalLabel.Text = SizeFormatter.FormatSize(_passTotals(1))
        SectorPassTotalLabel.Text = SizeFormatter.FormatSize(_passTotals(2))
        RetryPassTotalLabel.Text = SizeFormatter.FormatSize(_passTotals(3))

        If _finished Then
            _timer.ElapsedMinutes()
            Dim elapsed = _timer.ElapsedText()
            Dim message As String
            If _passTotals(3) > 0 Then
                message = String.Format("Bad data remaining: {0}, copied: {1}, {2} file ranges", elapsed, SizeFormatter.FormatSize(_passTotals(3)), _pending(3).GetRangeCount())
            Else
                message = String.Format("Bad data remaining: {0}", elapsed)
            End If
            ' The text comparison makes the completion steps run once, after which the timer is
            ' disabled.
            If MessageLabel.Text <> message Then
                MessageLabel.Text = message
                If Not _cancelRequested AndAlso Not Helpers.TraceEnabled Then
                    ScanSession.NotifyFinished()
                    Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                         CType(_options.btnTogglePower, UIElement).IsEnabled = False
                                                                         CType(_options.btnPower, UIElement).IsEnabled = False
                                                                         _uiTimer.IsEnabled = False
                                                                     End Sub))
                    Return
                End If
            End If
        Else
            ' The estimate is linear and covers only the fast pass past 2% with the worker
            ' running. 10 minutes at 25% done gives 40 - 10 = 30 minutes left.
            Dim ratio As Double = _passDone(0) / _passTotals(0)
            If _pass = PassKind.FastPass AndAlso ratio > 0.02 AndAlso Not _throttleEnabled Then
                Dim minutes = _timer.ElapsedMinutes()
                Dim remaining = (minutes / ratio) - minutes
                MessageLabel.Text = String.Format("Estimated time remaining: ~{0}", PausableTimer.FormatMinutes(remaining))
                Return
            End If
            MessageLabel.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Progress is kept in tenths of a percent, 0 to 1000, and a total of 0 counts as complete. 1
    ''' of 3 gives 333, shown as 33%.
    ''' </summary>
    Private Sub ShowPassProgress(ByVal view As ProgressView, ByVal done As Long, ByVal total As Long, ByVal extra As String)
        Dim updater = New ProgressView.ProgressUpdater()
        updater._owner = view
        ' Nothing is shown while Helpers.TraceEnabled is set.
        If Not Helpers.TraceEnabled Then
            updater._percent = 0
            If done >= total Or total = 0 Then
                updater._percent = 1000
            Else
                Dim scaled As Double = done / total * 1000
                Dim value As Integer = CInt(scaled)
                If value > 1000 Then
                    updater._percent = 1000
                ElseIf value < 0 Then
                    updater._percent = 0
                Else
                    updater._percent = value
                End If
            End If
            updater._status = String.Format(StringResolver.Lookup(-2108146690), updater._percent \ 10)
            If Not String.IsNullOrWhiteSpace(extra) Then
                updater._status = updater._status & StringResolver.Lookup(-2108060379) & extra
            End If
            Application.Current.Dispatcher.Invoke(New Action(AddressOf updater.Apply))
        End If
    End Sub

    ''' <summary>
    ''' Turning the throttle off first builds the 512-byte fill pattern for unreadable ranges. An
    ''' invalid pattern returns False and leaves the state unchanged.
    ''' </summary>
    Friend Function SetThrottleEnabled(ByVal enabled As Boolean) As Boolean
        If enabled = False Then
            Trace.Assert(_fillPattern.Length = 512)
            If CType(_options.rbPowerBantuanDisabledAll, ToggleButton).IsChecked Then
                Array.Clear(_fillPattern, 0, 512)
            ElseIf CType(_options.rbPowerStep, ToggleButton).IsChecked Then
                Dim pattern = CType(_options.txtFreq_T2, TextBox).Text
                If pattern.Length = 0 Then
                    Dialogs.CreateMessage("The requested pattern isn't valid", StringResolver.Lookup(-2108086407), MessageBoxImage.Error)
                    Return False
                End If
                ' ASCII encoding turns characters outside ASCII into '?'. The text repeats across
                ' 512 bytes, so "AB" gives ABAB. The empty check keeps Mod from dividing by zero.
                Dim bytes = System.Text.Encoding.ASCII.GetBytes(pattern)
                Dim j = 0
                For i = 0 To 511
                    _fillPattern(i) = bytes(j)
                    j = (j + 1) Mod bytes.Length
                Next
            ElseIf CType(_options.rbPowerOn, ToggleButton).IsChecked Then
                Dim pattern = CType(_options.txtFreq_T3, TextBox).Text.Trim
                ' Exactly two hex digits, parsed through the &H prefix. "E5" gives 229.
                If pattern.Length <> 2 Then
                    Dialogs.CreateMessage("The requested pattern isn't valid", StringResolver.Lookup(-2108086407), MessageBoxImage.Error)
                    Return False
                End If
                Dim byteVal As Byte
                Try
                    byteVal = CByte("&H" & pattern)
                Catch
                    Dialogs.CreateMessage("The requested pattern isn't valid", StringResolver.Lookup(-2108086407), MessageBoxImage.Error)
                    Return False
                End Try
                For i = 0 To 511
                    _fillPattern(i) = byteVal
                Next
            Else
                Throw New Helpers.EngineException
            End If
        End If

        _throttleEnabled = enabled
        ' While _throttleEnabled is True the worker sleeps in 100 ms steps and _timer is stopped,
        ' so the estimate counts only running time.
        If _throttleEnabled Then
            _timer.Stop()
            _options.sPowerStep.Text = CObj("Optimistic Mode Enabled")
            CType(_options.gbFrekuensi, UIElement).IsEnabled = True
        Else
            _timer.Start()
            _options.sPowerStep.Text = CObj("Optimistic Mode Disabled")
            CType(_options.gbFrekuensi, UIElement).IsEnabled = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Batches map updates. Queued ranges are posted at most once per second unless force is set,
    ''' then both sets are cleared.
    ''' </summary>
    Private Sub FlushRanges(ByVal dataRanges As IntervalSet, ByVal blankRanges As IntervalSet, ByRef lastFlush As Date, ByVal force As Boolean)
        If dataRanges.GetRangeCount() <> 0 OrElse blankRanges.GetRangeCount() <> 0 Then
            If force OrElse (Now.Subtract(lastFlush).TotalSeconds > 1) Then
                For Each range In dataRanges
                    PostFast(range.Start(), range.Length)
                Next
                For Each range In blankRanges
                    PostBad(range.Start(), range.Length)
                Next
                dataRanges.Clear()
                blankRanges.Clear()
                lastFlush = Now
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when every byte equals the first and the first is 0 or 255. A zero length counts
    ''' as uniform.
    ''' </summary>
    Private Shared Function IsUniform(ByVal buffer As Byte(), ByVal length As Integer) As Boolean
        If length = 0 Then Return True
        If buffer(0) <> 0 AndAlso buffer(0) <> 255 Then Return False
        If length = 1 Then Return True
        Dim handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        Dim first As IntPtr = handle.AddrOfPinnedObject()
        Dim second As New IntPtr(first.ToInt64() + 1)
        ' Comparing the buffer with itself shifted by one byte checks each byte against its
        ' neighbour. A zero result is taken as all bytes equal.
        Dim result = NativeCrypto.Compare(first, second, New IntPtr(length - 1))
        handle.Free()
        Return result = 0
    End Function

    Private Shared Sub Swap(Of T)(ByRef first As T, ByRef second As T)
        Dim temp = first
        first = second
        second = temp
    End Sub

    Private Sub RunPass()
        Dim watch = New Stopwatch
        Dim offset, remaining As Long
        Dim dataRanges, blankRanges As New IntervalSet
        Dim success As Boolean
        Dim failures As Integer
        Dim count As Long
        Dim kind As ResultKind

        Dim lastFlush = Now
        ' The bytes pending for this pass become its total. Failed reads add to the next pass's
        ' total.
        _passTotals(_pass) = _pending(_pass).GetElementCount()
        TraceLog.LogMessage(StringResolver.Lookup(-2108114652), _pass, _source.DisplayName, SizeFormatter.FormatSize(_passTotals(_pass)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Every read, good or failed, removes its range from the pending set, so the loop ends
        ' once the pass has covered it.
        Do While Not _pending(_pass).IsEmpty() AndAlso (Not Helpers.TraceEnabled AndAlso Not _cancelRequested)
            While _throttleEnabled AndAlso (Not Helpers.TraceEnabled AndAlso Not _cancelRequested)
                Thread.Sleep(100)
            End While
            If Not (Helpers.TraceEnabled Or _cancelRequested) Then
                Dim probe(511) As Byte
                _source.TryReadCached(0, probe, 512, 0, 10000)
            End If
            ' The outer condition guarantees a range exists, so failing here means the set is
            ' inconsistent.
            If Not _pending(_pass).TryGetFirstRange(offset, remaining) Then
                Throw New InvalidOperationException
            End If
            failures = 0
            Do While remaining > 0 AndAlso (Not Helpers.TraceEnabled AndAlso Not _cancelRequested)
                While _throttleEnabled AndAlso (Not Helpers.TraceEnabled AndAlso Not _cancelRequested)
                    Thread.Sleep(100)
                End While
                If Not (Helpers.TraceEnabled Or _cancelRequested) Then
                    Dim probe(511) As Byte
                    _source.TryReadCached(0, probe, 512, 0, 10000)
                End If

                ' Reads go into the 2 MiB _readBuffer, so no entry of _passSizes may exceed
                ' 2097152 bytes.
                count = Math.Min(remaining, _passSizes(_pass))
                _readOffset = offset
                ' Sector number in 512-byte units, shown in hex. Offset 1048576 gives 2048, shown
                ' as 000000000800.
                _currentSector = _readOffset >> 9
                watch.Restart()
                success = _source.TryReadCached(_readOffset, _readBuffer, count, 0, _passTimeouts(_pass))
                watch.Stop()
                If success Then
                    failures = 0
                    ' Uniform reads are drawn through PostBad and data reads through PostFast.
                    If IsUniform(_readBuffer, CInt(count)) Then
                        blankRanges.AddRange(_readOffset, count)
                        kind = ResultKind.Empty
                    Else
                        dataRanges.AddRange(_readOffset, count)
                        kind = ResultKind.Data
                    End If
                Else
                    ' Consecutive fast-pass failures grow the skip: the third failure in a row
                    ' skips 3 * 262144 = 786432 bytes, up to 1024 units. A success resets it, and
                    ' the other passes always skip one unit.
                    failures = Math.Min(failures + 1, 1024)
                    If _pass <> PassKind.FastPass Then
                        failures = 1
                    End If
                    count = failures * _passSizes(_pass)
                    count = Math.Min(count, remaining)
                    kind = ResultKind.Failed
                    ' The failed range moves to the next pass. Failures in the retry pass land in
                    ' _pending(4), which RunScanLoop turns into the next retry round.
                    _pending(_pass + 1).AddRange(_readOffset, count)
                    _passTotals(_pass + 1) += count
                    If _pass < PassKind.SectorPass Then
                        PostSlow(_readOffset, count)
                    Else
                        PostSector(_readOffset, count)
                    End If
                End If
                ' A failed read forces the flush, so queued data and blank ranges reach the map
                ' along with the failure mark.
                FlushRanges(dataRanges, blankRanges, lastFlush, Not success)

                ReportActivity(kind, CInt(watch.ElapsedMilliseconds), _passTimeouts(_pass))

                offset += count
                remaining -= count
                _passDone(_pass) += count

                _pending(_pass).RemoveRange(_readOffset, count)

                ' The previous write must finish before the swap, because its task still reads
                ' _writeBuffer, _writeOffset and _writeLength.
                _writeTask?.Wait()
                ' The swap overwrites _readOffset and count, so offset, remaining, _passDone and
                ' the pending set must be updated from them before this point.
                Swap(_writeOffset, _readOffset)
                Swap(_writeLength, count)
                Swap(_writeBuffer, _readBuffer)
                If success Then
                    ' The lambda reads the write fields when it runs. They stay fixed until the
                    ' next _writeTask.Wait() returns.
                    _writeTask = Task.Run(Sub()
                                              If _skipWrites Then Return
                                              _target.TryReadRaw(_writeOffset, _writeBuffer, _writeLength, 0, 0)
                                          End Sub)
                Else
                    ' A failed range gets no data from the source. The whole buffer is filled with
                    ' the 512-byte _fillPattern and sent in chunks of at most the buffer length.
                    _writeTask = Task.Run(Sub()
                                              If _skipWrites Then Return
                                              Dim buffer = _writeBuffer
                                              Dim size As Integer = _writeBuffer.Length
                                              Trace.Assert((size And 511) = 0)
                                              Dim sectors = size \ 512
                                              Parallel.For(0, sectors, Sub(i)
                                                                           Array.Copy(_fillPattern, 0, buffer, i * 512, 512)
                                                                       End Sub)
                                              ' _writeLength can exceed the 2 MiB buffer after
                                              ' fast-pass skips. A skip of 1024 units, 268435456
                                              ' bytes, is sent as 128 chunks of 2097152.
                                              While _writeLength > 0
                                                  Dim chunk = Math.Min(_writeLength, CLng(_writeBuffer.Length))
                                                  _target.TryReadRaw(_writeOffset, _writeBuffer, chunk, 0, 0)
                                                  _writeOffset += chunk
                                                  _writeLength -= chunk
                                              End While
                                          End Sub)
                End If
            Loop
            FlushRanges(dataRanges, blankRanges, lastFlush, True)
        Loop
        ' The last write must complete before the pass ends, so no write is still running when the
        ' next pass starts or _target.Initialize is called.
        _writeTask?.Wait()
        _writeTask = Nothing
    End Sub

    Friend Sub RunScanLoop()
        Try
            _pass = PassKind.FastPass
            Do
                RunPass()
                If Helpers.TraceEnabled OrElse _cancelRequested Then Exit Do
                _pass = CType(_pass + 1, PassKind)
            Loop While _pass <= PassKind.SectorPass
            _pass = PassKind.Retries
            ' Retry rounds run only when a retry limit is set and no stop was requested. Each
            ' round reads _pending(3) and collects ranges that fail again in _pending(4).
            While _retryLimit <> RetryLimit.None AndAlso _pending(3).GetElementCount() > 0 AndAlso Not (Helpers.TraceEnabled OrElse _cancelRequested)
                TraceLog.LogMessage(StringResolver.Lookup(-2108114667), SizeFormatter.FormatSize(_pending(3).GetElementCount()), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                _passDone(3) = 0

                RunPass()
                ' A stop keeps the unread ranges in _pending(3); those that failed again join them.
                If Helpers.TraceEnabled OrElse _cancelRequested Then
                    _pending(3).UnionWith(_pending(4))
                    _passTotals(3) = _pending(3).GetElementCount()
                    Exit While
                End If

                _retryCount += 1
                ' Bytes recovered this round: with 40960 bytes pending and 36864 failing again,
                ' this is 4096.
                _recoveredLastRetry = _passTotals(3) - _pending(4).GetElementCount()
                If _pass = PassKind.Retries AndAlso _recoveredLastRetry = 0 Then
                    _unchangedRetries += 1
                Else
                    _unchangedRetries = 0
                End If

                TraceLog.LogMessage(StringResolver.Lookup(-2108114448), SizeFormatter.FormatSize(_recoveredLastRetry), _unchangedRetries, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                _pending(3) = _pending(4)
                _passTotals(3) = _pending(4).GetElementCount()
                _pending(4) = New IntervalSet

                ' Stops after _retryLimit consecutive rounds that recovered nothing. Unlimited
                ' never stops here.
                If _retryLimit <> RetryLimit.Unlimited AndAlso _unchangedRetries >= CInt(_retryLimit) Then
                    TraceLog.LogMessage(StringResolver.Lookup(-2108114499), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Exit While
                End If
            End While
            _pass = PassKind.Bad
            _finished = True
            _target.Initialize()
            TraceLog.LogMessage(StringResolver.Lookup(-2108114541), _source.DisplayName, _timer.ElapsedMinutes(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Me.Dispatcher.Invoke(New Action(Sub()
                                                CType(_options.gbVirtualCCF, UIElement).IsEnabled = False
                                                _options.sPump.DisableReason = StringResolver.Lookup(-2108114718)
                                                _options.sPowerStep.DisableReason = StringResolver.Lookup(-2108114721)
                                                CType(_options.gbVolume, UIElement).IsEnabled = False
                                                CType(_options.gbFrekuensi, UIElement).IsEnabled = False
                                            End Sub))

        Catch ex As Exception
            ' Exceptions from the passes are logged and not rethrown.
            TraceLog.LogMessage(StringResolver.Lookup(-2108114873), ex.ToString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Finally
            ' Runs even after an exception, so TryStart returns True once the loop has ended for
            ' any reason.
            _worker = Nothing
        End Try
    End Sub
    Friend Overrides Sub FlushState()
    End Sub

    ''' <summary>
    ''' One map cell. Its ranges are offsets relative to the block's start, and it paints a 3x3
    ''' square inside its 4-pixel cell.
    ''' </summary>
    Private NotInheritable Class SectorBlock
        Private _left As Integer
        Private _top As Integer
        Private _leftBytes As Integer
        Friend _fastMap As New IntervalSet
        Friend _slowMap As New IntervalSet
        Friend _sectorMap As New IntervalSet
        Friend _badMap As New IntervalSet

        ''' <summary>
        ''' Column 2 gives _left 9 and _leftBytes 36 in a Bgr32 row.
        ''' </summary>
        Public Sub New(ByVal column As Integer, ByVal row As Integer)
            _left = column * 4 + 1
            _leftBytes = _left * 4
            _top = row * 4 + 1
        End Sub

        ''' <summary>
        ''' Color priority is sector, slow, fast, bad, then untouched. rect is a copy, so setting X
        ''' and Y leaves _blockRect unchanged. Its 4x4 size covers the 3x3 square.
        ''' </summary>
        Friend Sub DrawBlock(ByVal bitmap As WriteableBitmap, ByVal rect As Int32Rect)
            Dim color As Long
            If _sectorMap.GetRangeCount() > 0 Then
                color = ThemeColors.HeaderColor
            ElseIf _slowMap.GetRangeCount() > 0 Then
                color = ThemeColors.SelectionColor
            ElseIf _fastMap.GetRangeCount() > 0 Then
                color = ThemeColors.BorderColor
            ElseIf _badMap.GetRangeCount() > 0 Then
                color = ThemeColors.PanelColor
            Else
                color = ThemeColors.ForegroundColor
            End If
            Dim row0, row1 As IntPtr
            Dim offset0 As Integer = (_top + 0) * bitmap.BackBufferStride
            Dim offset1 As Integer = (_top + 1) * bitmap.BackBufferStride
            Dim offset2 As Integer = (_top + 2) * bitmap.BackBufferStride
            row0 = IntPtr.Add(bitmap.BackBuffer, offset0 + _leftBytes)
            row1 = IntPtr.Add(bitmap.BackBuffer, offset1 + _leftBytes)
            Dim row2 As IntPtr = IntPtr.Add(bitmap.BackBuffer, offset2 + _leftBytes)
            Marshal.WriteInt32(row0 + 0, CInt(color))
            Marshal.WriteInt32(row0 + 4, CInt(color))
            Marshal.WriteInt32(row0 + 8, CInt(color))
            Marshal.WriteInt32(row1 + 0, CInt(color))
            Marshal.WriteInt32(row1 + 4, CInt(color))
            Marshal.WriteInt32(row1 + 8, CInt(color))
            Marshal.WriteInt32(row2 + 0, CInt(color))
            Marshal.WriteInt32(row2 + 4, CInt(color))
            Marshal.WriteInt32(row2 + 8, CInt(color))
            rect.X = _left
            rect.Y = _top
            bitmap.AddDirtyRect(rect)
        End Sub
    End Class

    ''' <summary>
    ''' Values index the per-pass arrays and are compared with &lt; and &gt;, so the order must
    ''' stay.
    ''' </summary>
    Friend Enum PassKind As Integer
        FastPass = 0
        SlowPass = 1
        SectorPass = 2
        Retries = 3
        Bad = 4
    End Enum

    ''' <summary>
    ''' What a read gave, ranked: the activity strip shows the highest since its last draw.
    ''' </summary>
    Friend Enum ResultKind As Integer
        Empty = 0
        Data = 1
        Failed = 2
    End Enum

    ''' <summary>
    ''' Retry rounds in the order of the ribbon's list: none, stop after one round that recovers
    ''' nothing, or retry until everything reads.
    ''' </summary>
    Friend Enum RetryLimit As Integer
        None = 0
        Once = 1
        Unlimited = 2
    End Enum

End Class
End Namespace
