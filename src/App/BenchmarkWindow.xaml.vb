' Runs a read benchmark across several devices: it reads large blocks from each device in
' parallel, turns each 512-byte sector into a value with Checksum.Compute, and looks for a
' repeating pattern along the sector axis. RunScan stores one ScanPass per block, reading the next
' block into one buffer set while it processes the other. When it finishes, it runs StartRun on
' the UI thread. Compute folds neighbour differences into per-row profiles and an averaged
' profile. SelectPeakSize and FindDominantStride choose a period and phase from that profile, and
' DrawCharts renders it with the chosen phase marked. TestCombination and MatchPass walk the same
' passes to vote on which row's sector follows which across period boundaries, and all these
' stages share state through fields.
Namespace App
Partial Public NotInheritable Class BenchmarkWindow
Inherits PageBase
#Region "本地变量定义"
    '控件变量
    Friend _layout As New WindowLayout(Me)
    ''' <summary>
    ''' One chart per board column, built by BuildRows in RowIndexes order, so index i here, in
    ''' _rowData and in RowIndexes all refer to the same row.
    ''' </summary>
    Private _rowCharts() As WaveView = {}
    ''' <summary>
    ''' Number of profile slots. AccumulateRow maps a sector to a slot with the bit mask _blockCount
    ''' - 1, which equals taking the remainder only while this stays a power of two, as the initial
    ''' 4096 is.
    ''' </summary>
    Friend _blockCount As Long = 4096
    ''' <summary>
    ''' Period in sectors, read from the Tag of the selected block size item; GetSelectedBlockSize
    ''' multiplies the same Tag by 512 to get bytes.
    ''' </summary>
    Private _period As Long
    ''' <summary>
    ''' Phase within _period. UpdateDisplay overwrites the offset box with FindDominantStride's
    ''' result before reading it back into this field.
    ''' </summary>
    Private _offset As Long
    ''' <summary>
    ''' Averaged profile: the mean of all row profiles, shifted so its smallest slot is 0.
    ''' SelectPeakSize and FindDominantStride index it, so Compute must have run before either.
    ''' </summary>
    Private _master() As Double = {}
    Private _rowData()() As Double = New Double(-1)() {}
    ''' <summary>
    ''' One accumulator per parallel worker, so AccumulateRow callbacks never add into the same
    ''' arrays; Compute reallocates them for every row.
    ''' </summary>
    Private _buckets() As SampleBucket = {}
    ''' <summary>
    ''' Row being accumulated. Compute uses it as its loop variable and AccumulateRow reads it from
    ''' parallel callbacks, so it must not change while Parallel2.Run is running.
    ''' </summary>
    Private _currentRow As Integer
    ''' <summary>
    ''' Candidate periods in descending order, so SelectPeakSize settles on the largest one that
    ''' qualifies.
    ''' </summary>
    Private _strides() As Integer = {&H800, &H400, &H200, &H100, &H80, &H40, &H20, &H10, &H8, &H4, &H2, &H1}
    Private _combinations As New List(Of Object)
    ''' <summary>
    ''' One statistics block per worker, picked by MatchPass's third argument.
    ''' </summary>
    Private _zoneStats(BenchMath.WorkerCount - 1) As ZoneStats
    ''' <summary>
    ''' One entry per non-empty block read by RunScan; Compute, TestCombination and MatchPass all
    ''' read this list.
    ''' </summary>
    Friend _scanPasses As New List(Of ScanPass)
    ''' <summary>
    ''' Two buffer sets, one buffer per device each, of 4194816 bytes (8193 sectors): a 4 MiB block
    ''' plus the first sector of the next block. RunScan reads into one set while it processes the
    ''' other, then swaps the two references.
    ''' </summary>
    Private _readBuffers()() As Byte, _readyBuffers()() As Byte
    ''' <summary>
    ''' Byte offset of the last usable block start. It is kept 8 MiB below the smallest device size
    ''' so that the 4 MiB + 512 byte read never runs past any device's end.
    ''' </summary>
    Friend _startOffset As Long
    Friend _maxPasses As Integer
    ''' <summary>
    ''' Advanced by the scan loop after each stored pass; OnTick reads it with _maxPasses to report
    ''' progress.
    ''' </summary>
    Friend _passCount As Integer
    ''' <summary>
    ''' Set by MarkCancelled. RunScan checks it at the top of each iteration, inside the random
    ''' block draw and before building a pass.
    ''' </summary>
    Friend _cancelRequested As Boolean
    Friend _totalBytes As Long

    ''' <summary>
    ''' Selects random or sequential block order in RunScan; any other value makes RunScan throw.
    ''' </summary>
    Friend _mode As ScanMode
    ''' <summary>
    ''' Ticks every second and calls OnTick.
    ''' </summary>
    Friend _tickTimer As New Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' IsWorkerStopped reports stopped while this is Nothing; RunScan clears it in its Finally
    ''' block.
    ''' </summary>
    Friend _worker As Threading.Thread = Nothing
    ''' <summary>
    ''' Byte offsets of the blocks held in the read and ready buffer sets, swapped together with
    ''' them; -1 means that set holds nothing yet.
    ''' </summary>
    Private _readOffset, _readyOffset As Long
    ''' <summary>
    ''' One event per device, set when that device's read finishes; they are created set, so the
    ''' first wait in RunScan passes at once.
    ''' </summary>
    Private _readDone() As Threading.AutoResetEvent
    ''' <summary>
    ''' One 512-byte scratch sector per worker for MixSector.
    ''' </summary>
    Private _mixBuffers()() As Byte = New Byte(-1)() {}
    ''' <summary>
    ''' The buffer, value row and device index used by MeasureSector. RunScan sets them before each
    ''' parallel run, so devices are measured one after another, never at the same time.
    ''' </summary>
    Private _currentBuffer() As Byte
    Private _currentValues() As Double
    Private _currentDevice As Integer
    ''' <summary>
    ''' Pass whose Combined array MixSector fills.
    ''' </summary>
    Private _currentPass As ScanPass
    ''' <summary>
    ''' Per-device count of measured sectors, incremented with Interlocked because MeasureSector
    ''' runs in parallel.
    ''' </summary>
    Private _sectorCounts() As Long
    ''' <summary>
    ''' Per-device count of sectors that were entirely zero.
    ''' </summary>
    Friend _errorCounts() As Long
    ''' <summary>
    ''' Count of sectors whose combined buffer across all devices came out zero in MixSector.
    ''' </summary>
    Friend _zeroSectors As Long
#End Region
#Region "访问器"
    ''' <summary>
    ''' Stride sizes in sectors, ascending powers of two from 1 to 2048, enumerated by
    ''' BuildCombinations.
    ''' </summary>
    Private Shared _strideSizes() As Long = New Long() {1, 2, 4, 8, 16, 32, 64, 128, 256, 512, 1024, 2048}
#End Region
#Region "局部嵌套类定义"
    ''' <summary>
    ''' One candidate layout tried by TestCombination: stride in sectors, phase, skew, and an extra
    ''' count added to the device count to give the zone count.
    ''' </summary>
    Private NotInheritable Class Combination
        Friend Stride As Long
        Friend Phase As Long
        Friend Skew As Long
        Friend Extra As Long
        ''' <summary>
        ''' Formats all four fields with one format string from StringTable; TestCombination logs
        ''' its results through this.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(StringTable.Get(-1211186011), Stride, Phase, Skew, Extra)
        End Function
    End Class
    ''' <summary>
    ''' Per-slot running sums and counts of neighbour differences for one worker; Compute turns them
    ''' into per-slot means.
    ''' </summary>
    Private NotInheritable Class SampleBucket
        Friend Sums() As Double = {}
        Friend Counts() As Long = {}
        Public Sub New(size As Long)
            Sums = New Double(CInt(size - 1)) {}
            Counts = New Long(CInt(size - 1)) {}
        End Sub
    End Class
    ''' <summary>
    ''' Values from one block. Rows holds one array per device and Combined one for the mix of all
    ''' devices, each with 8193 entries so that index 8192, the first sector of the following block,
    ''' can be compared.
    ''' </summary>
    Friend NotInheritable Class ScanPass
        Inherits ScanData
        Public Sub New(ByVal startOffset As Long, ByVal count As Integer)
            Offset = startOffset
            ReDim Rows(count - 1)
            For i As Integer = 0 To count - 1
                Dim values(8192) As Double
                Rows(i) = values
            Next
            ReDim Combined(8192)
        End Sub
        ''' <summary>
        ''' Projects the pass onto a row list such as RowIndexes: a non-negative index picks that
        ''' device's row, -1 picks Combined, and any other value throws. The same array objects are
        ''' placed in the result, so it reads the pass's own data. Example: indexes {0, 1, -1} give
        ''' device 0, device 1, Combined.
        ''' </summary>
        Friend Function ForRows(ByVal indexes As List(Of Integer)) As ScanData
            Dim result As New ScanData
            result.Offset = Offset
            ReDim result.Rows(indexes.Count - 1)
            For i As Integer = 0 To indexes.Count - 1
                If indexes(i) >= 0 Then
                    result.Rows(i) = Me.Rows(indexes(i))
                ElseIf indexes(i) = -1 Then
                    result.Rows(i) = Combined
                Else
                    Throw New BenchMath.InvalidStateException()
                End If
            Next
            Return result
        End Function
    End Class
    ''' <summary>
    ''' Sums and counts per row and zone, plus one TopTracker per cell (rows × columns) that
    ''' MatchPass fills with votes for target cells.
    ''' </summary>
    Private NotInheritable Class ZoneStats
        Friend Sums(,) As Double = New Double(-1, -1) {}
        Friend Counts(,) As Long = New Long(-1, -1) {}
        Friend Trackers() As TopTracker(Of Long) = {}
        Public Sub New(ByVal rows As Integer, ByVal columns As Integer)
            Dim total As Integer = rows * columns
            ReDim Sums(rows - 1, columns - 1)
            ReDim Counts(rows - 1, columns - 1)
            ReDim Trackers(total - 1)
            For i As Integer = 0 To total - 1
                Trackers(i) = New TopTracker(Of Long)
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Offset is the block's byte offset; sample i of any row belongs to sector Offset \ 512 + i.
    ''' </summary>
    Friend Class ScanData
        Friend Offset As Long
        Friend Rows()() As Double
        Friend Combined() As Double
    End Class
#End Region
    ''' <summary>
    ''' Sources must be Device objects, since each one is cast; one row and one pair of read buffers
    ''' is made per source.
    ''' </summary>
    Public Sub New(ByVal sources As List(Of Object))
        InitializeComponent()
        _layout.RibbonTab.Tag = StringTable.Get(-1211185806)
        ' Rows start as one per device in source order; OnRowChanged may append -1 for the
        ' combined row.
        For i As Integer = 0 To sources.Count - 1
            RowIndexes.Add(i)
        Next
        ' Taking the minimum over all devices keeps every read inside the smallest one. Example: a
        ' 1073741824-byte device gives 1065353216, so the last block starts there and its
        ' 4194816-byte read ends at 1069548032.
        _startOffset = Long.MaxValue
        For i As Integer = 0 To sources.Count - 1
            Devices.Add(CType(sources(i), Device))
            _startOffset = Math.Min(_startOffset, Devices(i).Size - 8388608L)
        Next
        ReDim _errorCounts(sources.Count - 1), _sectorCounts(sources.Count - 1)
        ReDim _readBuffers(sources.Count - 1), _readyBuffers(sources.Count - 1)
        For i As Integer = 0 To sources.Count - 1
            ' An upper bound of 4194815 gives 4194816 bytes: the 8192 sectors of a block plus one
            ' more.
            Dim readBuffer(4194815) As Byte
            Dim readyBuffer(4194815) As Byte
            _readBuffers(i) = readBuffer
            _readyBuffers(i) = readyBuffer
        Next
        _tickTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler _tickTimer.Tick, AddressOf OnTick
        ' The board starts square, one row and one column per device; OnRowChanged changes both
        ' together.
        SectorMapView.SetRows(sources.Count)
        SectorMapView.SetColumns(sources.Count)
        BuildRows()
        _layout.OnRefresh(Nothing, Nothing)
    End Sub
    Public Overrides ReadOnly Property RibbonPage As RibbonPageBase
        Get
            Return _layout
        End Get
    End Property
    '此方法意在专用设置停止标记
    Public Overrides Sub MarkCancelled()
        _cancelRequested = True
    End Sub
    Public Overrides Function IsWorkerStopped() As Boolean
        Return _worker Is Nothing
    End Function
    Public Overrides ReadOnly Property Board As BoardControl
        Get
            Return SectorMapView
        End Get
    End Property
    ''' <summary>
    ''' The block size Tag is in sectors; multiplying by 512 gives bytes. Long.Parse throws if the
    ''' Tag is not a number.
    ''' </summary>
    Protected Overrides ReadOnly Property GetSelectedBlockSize As Long
        Get
            Return Long.Parse(CType(_layout.BlockSizeBox.SelectedItem, Windows.Controls.ComboBoxItem).Tag.ToString) * 512
        End Get
    End Property
    ''' <summary>
    ''' The offset box holds sectors; multiplying by 512 gives bytes.
    ''' </summary>
    Protected Overrides ReadOnly Property GetSizeFromText As Long
        Get
            Return Long.Parse(_layout.OffsetBox.Text.Trim) * 512
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the grid from scratch: a read-only label in column 0 and a WaveView in column 1 for
    ''' each board column. A row whose RowIndexes entry is negative is the combined row and gets a
    ''' fixed caption instead of a device name.
    ''' </summary>
    Private Sub BuildRows()
        Dim map As BoardControl = SectorMapView
        ReDim _rowCharts(CInt(map.Columns - 1))
        RowGrid.RowDefinitions.Clear()
        RowGrid.Children.Clear()
        For i As Integer = 0 To CInt(map.Columns - 1)
            RowGrid.RowDefinitions.Add(New Windows.Controls.RowDefinition)
            Dim chart As New WaveView With {.VerticalAlignment = Windows.VerticalAlignment.Stretch, .HorizontalAlignment = Windows.HorizontalAlignment.Stretch, .Padding = New Windows.Thickness(2.0#)}
            RowGrid.Children.Add(chart)
            Windows.Controls.Grid.SetColumn(chart, 1)
            Windows.Controls.Grid.SetRow(chart, i)
            _rowCharts(i) = chart
            Dim caption As String = String.Empty
            If RowIndexes(i) >= 0 Then
                caption = GetDevice(i).DisplayName
            Else
                caption = StringTable.Get(-1211185810)
            End If
            Dim label As New Windows.Controls.TextBox With {.Text = caption, .VerticalAlignment = Windows.VerticalAlignment.Center, .Padding = New Windows.Thickness(3, 3, 10, 3), .IsReadOnly = True, .BorderThickness = New Windows.Thickness(0)}
            RowGrid.Children.Add(label)
            Windows.Controls.Grid.SetColumn(label, 0)
            Windows.Controls.Grid.SetRow(label, i)
        Next
    End Sub
    ''' <summary>
    ''' Adds the combined row (-1 in RowIndexes) when the pending column count goes from 0 to 1, and
    ''' removes it when the count goes from 1 to 0, growing or shrinking the board by one row and
    ''' column. Any other change only stores the new values. The charts are then rebuilt and the
    ''' profiles recomputed, keeping the current block size.
    ''' </summary>
    Friend Sub OnRowChanged(rows As Integer, columns As Integer)
        Dim map As BoardControl = SectorMapView
        map.SetPendingRows(rows)
        If map.PendingColumns = 0 AndAlso columns = 1 Then
            RowIndexes.Add(-1)
            map.SetRows(map.Rows + 1)
            map.SetColumns(map.Columns + 1)
        ElseIf map.PendingColumns = 1 AndAlso columns = 0 Then
            RowIndexes.Remove(-1)
            map.SetRows(map.Rows - 1)
            map.SetColumns(map.Columns - 1)
        End If
        map.SetPendingColumns(columns)
        BuildRows()
        Compute(False)
    End Sub
    ''' <summary>
    ''' When running is True, the pause notice is sent first. The Start button and option controls
    ''' are enabled only when not running, and the Stop button only when running.
    ''' </summary>
    Friend Sub SetControlsEnabled(ByVal running As Boolean)
        If running Then
            NotifyPaused()
        End If
        _layout.StartButton.IsEnabled = Not running
        _layout.StopButton.IsEnabled = running
        _layout.OptionControl1.IsEnabled = Not running
        _layout.OptionControl2.IsEnabled = Not running
        _layout.OptionControl3.IsEnabled = Not running
        _layout.OptionControl4.IsEnabled = Not running
        _layout.OptionControl5.IsEnabled = Not running
        _layout.OptionControl6.IsEnabled = Not running
        _layout.OptionControl7.IsEnabled = Not running
        _layout.OptionControl8.IsEnabled = Not running
        _layout.OptionControl9.IsEnabled = Not running
    End Sub
    ''' <summary>
    ''' Called on the UI thread when RunScan ends: it re-enables the controls, computes the profiles
    ''' with an automatic period choice, then sends the finished notice.
    ''' </summary>
    Friend Sub StartRun()
        SetControlsEnabled(False)
        _period = Long.Parse(CType(_layout.BlockSizeBox.SelectedItem, Windows.Controls.ComboBoxItem).Tag.ToString)
        _offset = CLng(_layout.OffsetBox.Text)
        Compute(True)
        NotifyFinished()
    End Sub
    ''' <summary>
    ''' Recomputes and redraws with the current block size instead of choosing a new one.
    ''' </summary>
    Friend Sub StopRun()
        Compute(False)
    End Sub
    ''' <summary>
    ''' Parallel2 callback: passIndex picks the pass and bucketIndex the worker's own bucket. For
    ''' each pair of neighbouring non-zero values in row _currentRow, it adds the absolute
    ''' difference to the slot of the later sector. Example: Offset 4194304 is sector 8192, so
    ''' values(1) is sector 8193 and lands in slot 8193 And 4095 = 1.
    ''' </summary>
    Private Sub AccumulateRow(passIndex As Integer, bucketIndex As Integer)
        Dim data As ScanData = _scanPasses(passIndex).ForRows(RowIndexes)
        Dim values() As Double = data.Rows(_currentRow)
        Dim previous As Double = values(0)
        Dim position As Long = (data.Offset \ 512) + 1
        Dim slot As Integer
        Dim mask As Long = _blockCount - 1
        Dim sums() As Double = _buckets(bucketIndex).Sums
        Dim counts() As Long = _buckets(bucketIndex).Counts
        For i As Integer = 1 To values.Length - 1
            Dim current As Double = values(i)
            ' A zero on either side skips the pair, so all-zero sectors add nothing to any slot.
            If current <> 0 AndAlso Not previous = 0 Then
                Dim delta As Double = Math.Abs(current - previous)
                slot = CInt(position And mask)
                sums(slot) += delta
                counts(slot) += 1
            End If
            previous = current
            position += 1
        Next
    End Sub
    ''' <summary>
    ''' For each row, it accumulates all passes in parallel, averages each slot and shifts the row
    ''' to a minimum of 0. The master profile is then the mean of the rows, shifted the same way.
    ''' Both are logged, the charts get their data, and UpdateDisplay picks the phase and redraws.
    ''' </summary>
    Friend Sub Compute(ByVal selectPeak As Boolean)
        Dim map As BoardControl = SectorMapView
        ReDim _master(CInt(_blockCount - 1))
        ReDim _rowData(CInt(map.Columns - 1))
        ReDim _buckets(BenchMath.WorkerCount - 1)
        For _currentRow = 0 To CInt(map.Columns - 1)
            For i As Integer = 0 To BenchMath.WorkerCount - 1
                _buckets(i) = New SampleBucket(_blockCount)
            Next
            Dim rowValues(CInt(_blockCount - 1)) As Double
            ' The buckets are read right after this call, so it relies on Run returning only after
            ' every pass has been accumulated.
            Parallel2.Run(StringTable.Get(-1211185837), 0, _scanPasses.Count, AddressOf AccumulateRow, Parallel2.RunOptions.None)
            For i As Integer = 0 To CInt(_blockCount - 1)
                For j As Integer = 0 To BenchMath.WorkerCount - 1
                    ' Each worker's mean is added and the total is divided by WorkerCount, so a
                    ' worker with no samples in a slot still counts in the divisor. Example: 4
                    ' workers with means 2 and 4 in two buckets and the others empty give (2 + 4)
                    ' / 4 = 1.5.
                    Dim count As Long = _buckets(j).Counts(i)
                    If count > 0 Then
                        rowValues(i) += _buckets(j).Sums(i) / count
                    End If
                Next
                rowValues(i) /= BenchMath.WorkerCount
            Next
            ' Subtracting the row minimum keeps only the relative shape; the smallest slot becomes
            ' 0, which DrawCharts' scaling from 0 to the peak depends on.
            Dim minimum As Double = rowValues(0)
            For j As Integer = 1 To CInt(_blockCount - 1)
                minimum = Math.Min(rowValues(j), minimum)
            Next
            For j As Integer = 0 To CInt(_blockCount - 1)
                rowValues(j) -= minimum
            Next
            _rowData(_currentRow) = rowValues
        Next
        ' The row table takes its length from _rowData(0), so at least one board column must
        ' exist.
        For i As Integer = 0 To _rowData(0).Length - 1
            Dim line As String = i.ToString(StringTable.Get(-1211214757))
            For j As Integer = 0 To CInt(map.Columns - 1)
                line &= String.Format(StringTable.Get(-1211185850), _rowData(j)(i))
            Next
            Logger.Write(StringTable.Get(-1211185848), line)
        Next
        For r As Integer = 0 To CInt(map.Columns - 1)
            Dim rowValues() As Double = _rowData(r)
            For i As Integer = 0 To CInt(_blockCount - 1)
                ' Dividing each row by the column count before adding yields the mean without a
                ' separate pass.
                _master(i) += rowValues(i) / map.Columns
            Next
        Next
        Dim lowest As Double = _master(0)
        For j As Integer = 1 To CInt(_blockCount - 1)
            lowest = Math.Min(_master(j), lowest)
        Next
        For j As Integer = 0 To CInt(_blockCount - 1)
            _master(j) -= lowest
        Next
        For i As Integer = 0 To CInt(_blockCount - 1)
            Dim line As String = String.Format(StringTable.Get(-1211185881), i)
            For j As Integer = 0 To CInt(map.Columns - 1)
                line &= String.Format(StringTable.Get(-1211185850), _rowData(j)(i))
            Next
            line &= String.Format(StringTable.Get(-1211185902), _master(i))
            Logger.Write(StringTable.Get(-1211221285), line)
        Next
        For i As Integer = 0 To Devices.Count - 1
            Logger.Write(StringTable.Get(-1211185917), i, _errorCounts(i))
        Next
        Logger.Write(StringTable.Get(-1211185672), _zeroSectors)
        For i As Integer = 0 To Devices.Count - 1
            Logger.Write(StringTable.Get(-1211185709), i, _sectorCounts(i))
        Next
        ' Only StartRun passes True; the other callers keep the user's block size choice.
        If selectPeak Then
            SelectPeakSize()
        End If
        WaveChart.SetData(_master)
        For i As Integer = 0 To CInt(map.Columns - 1)
            _rowCharts(i).SetData(_rowData(i))
        Next
        UpdateDisplay()
    End Sub
    ''' <summary>
    ''' Re-reads the period, lets FindDominantStride write the best phase into the offset box, reads
    ''' that back, and pushes both values to every chart before drawing.
    ''' </summary>
    Friend Sub UpdateDisplay()
        _period = Long.Parse(CType(_layout.BlockSizeBox.SelectedItem, Windows.Controls.ComboBoxItem).Tag.ToString)
        FindDominantStride()
        _offset = CLng(_layout.OffsetBox.Text)
        '通知波形中所有的窗口，更新波形的重绘参数并重绘
        WaveChart.SetPeriod(_period)
        WaveChart.SetOffset(_offset)
        For i As Integer = 0 To CInt(SectorMapView.Columns - 1)
            _rowCharts(i).SetPeriod(_period)
            _rowCharts(i).SetOffset(_offset)
        Next
        DrawCharts()
    End Sub
    ''' <summary>
    ''' Draws whichever view is toggled on. Each chart is scaled so its peak fills the plot height,
    ''' laid out one bar per pixel column with columns at the chosen phase marked, drawn with GDI+,
    ''' and handed to WPF through an HBITMAP.
    ''' </summary>
    Private Sub DrawCharts()
        If _layout.SummaryViewToggle.IsChecked Then
            Dim chart As WaveView = WaveChart
            ' A chart without data, or one not yet laid out, has nothing to draw.
            If chart.Data.Length = 0 Then Return
            If chart.ActualHeight = 0 Then Return
            If chart.ActualWidth = 0 Then Return
            ' Three pixels stay free on every side for the frame.
            chart.PlotHeight = CInt(chart.ActualHeight - 6)
            chart.PlotWidth = CInt(chart.ActualWidth - 6)
            With chart
                If .Data.Length <> .ScaledData.Length Then
                    ReDim .ScaledData(.Data.Length - 1)
                End If
                '将.Data进行比例缩放再写入.ScaledData
                '备忘：以下语句用来求取.Data中的峰值数据
                Dim max As Double = 0
                For i As Integer = 0 To .Data.Length - 1
                    max = Math.Max(.Data(i), max)
                Next
                '峰值为0时不进行缩放，以避免出现无穷大或非数值，造成图形无法显示。
                If max = 0 Then
                    ' Compute shifts every profile to a minimum of 0, so a zero peak means every
                    ' value is 0 and copying gives the same result as scaling.
                    Array.Copy(.Data, .ScaledData, .ScaledData.Length)
                Else
                    Dim rate As Double = .PlotHeight / max
                    For i As Integer = 0 To .Data.Length - 1
                        .ScaledData(i) = .Data(i) * rate
                    Next
                End If

                If .Canvas IsNot Nothing Then .Canvas.Dispose()
                .Canvas = New Drawing.Bitmap(CInt(.ActualWidth), CInt(.ActualHeight), Drawing.Imaging.PixelFormat.Format32bppArgb)
                ' With fewer samples than pixels, each sample is repeated over ZoomFactor columns
                ' and the width is trimmed to a whole multiple. Example: 4096 samples on 9000
                ' pixels give a factor of 2 and a width of 8192.
                If .ScaledData.Length <= .PlotWidth Then
                    .ZoomFactor = .PlotWidth \ .ScaledData.Length
                    .PlotWidth = .ScaledData.Length * .ZoomFactor
                    If .Bars.Length <> .PlotWidth Then
                        ReDim .Bars(.PlotWidth - 1)
                        ReDim .Marks(.PlotWidth - 1)
                    Else
                        Array.Clear(.Bars, 0, .Bars.Length)
                        Array.Clear(.Marks, 0, .Marks.Length)
                    End If
                    For i As Integer = 0 To .ScaledData.Length - 1
                        Dim firstColumn As Integer = i * .ZoomFactor
                        ' Marked samples are those at Offset within each Period, the phase
                        ' FindDominantStride chose.
                        Dim isMarked As Boolean = (i Mod .Period = .Offset)
                        For j As Integer = firstColumn To firstColumn + .ZoomFactor - 1
                            .Bars(j) = .ScaledData(i)
                            .Marks(j) = isMarked
                        Next
                    Next
                Else
                    ' Samples per column, rounded up so the plot fits. Example: 4096 samples on
                    ' 1000 pixels give 5 per column and 820 columns, the last one partly filled.
                    .ZoomFactor = .ScaledData.Length \ .PlotWidth
                    If .ScaledData.Length Mod .PlotWidth <> 0 Then
                        .ZoomFactor += 1
                    End If
                    .PlotWidth = (.ScaledData.Length + .ZoomFactor - 1) \ .ZoomFactor
                    ' A negative ZoomFactor records that each column stands for several samples,
                    ' instead of each sample spanning several columns.
                    .ZoomFactor = -.ZoomFactor
                    If .Bars.Length <> .PlotWidth Then
                        ReDim .Bars(.PlotWidth - 1)
                        ReDim .Marks(.PlotWidth - 1)
                    Else
                        Array.Clear(.Bars, 0, .Bars.Length)
                        Array.Clear(.Marks, 0, .Marks.Length)
                    End If
                    For j As Integer = 0 To .PlotWidth - 1
                        Dim start As Integer = j * -.ZoomFactor
                        ' Guards rounded-up widths, where a trailing column could start past the
                        ' end of the data.
                        If start >= .ScaledData.Length Then Exit For
                        Dim peak As Double = 0
                        ' Each column shows the largest of its samples and is marked if any of
                        ' them lies at the chosen phase.
                        For k As Integer = start To start - .ZoomFactor - 1
                            If k >= .ScaledData.Length Then
                                Exit For
                            Else
                                peak = Math.Max(peak, .ScaledData(k))
                                If k Mod .Period = .Offset Then
                                    .Marks(j) = True
                                End If
                            End If
                        Next
                        .Bars(j) = peak
                    Next
                End If
                Dim gr As Drawing.Graphics = Drawing.Graphics.FromImage(.Canvas)
                gr.FillRectangle(Drawing.Brushes.White, 0, 0, CInt(.ActualWidth), CInt(.ActualHeight))
                gr.DrawRectangle(.FramePen, 1, 1, .PlotWidth + 3 + 1, CInt(.ActualHeight) - 2)
                For i As Integer = 0 To .PlotWidth - 1
                    Dim linePen As Drawing.Pen = .BarPen
                    If .Marks(i) Then linePen = .MarkPen
                    ' Bars rise from the baseline at PlotHeight + 3 by their scaled value.
                    gr.DrawLine(linePen, i + 3, .PlotHeight + 3, i + 3, .PlotHeight - CInt(.Bars(i)) + 3)
                Next
                gr.Dispose()
                ' The HBITMAP is a separate GDI object, passed to WaveView.ReleaseBitmap once the
                ' BitmapSource has been created from it.
                Dim handle As IntPtr = .Canvas.GetHbitmap
                .PlotImage.Source = Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(handle, IntPtr.Zero, Windows.Int32Rect.Empty, Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions)
                WaveView.ReleaseBitmap(handle)

            End With
        ElseIf _layout.RowsViewToggle.IsChecked Then
            ' Same drawing as the summary view, done for each row chart; charts with no data or no
            ' size are skipped.
            For i As Integer = 0 To CInt(SectorMapView.Columns - 1)
                Dim chart As WaveView = _rowCharts(i)
                If chart.Data.Length = 0 Then Continue For
                If chart.ActualHeight = 0 Then Continue For
                If chart.ActualWidth = 0 Then Continue For
                chart.PlotHeight = CInt(chart.ActualHeight - 6)
                chart.PlotWidth = CInt(chart.ActualWidth - 6)
                With chart
                    If .Data.Length <> .ScaledData.Length Then
                        ReDim .ScaledData(.Data.Length - 1)
                    End If
                    '将.Data进行比例缩放再写入.ScaledData
                    '备忘：以下语句用来求取.Data中的峰值数据
                    Dim max As Double = 0
                    For j As Integer = 0 To .Data.Length - 1
                        max = Math.Max(.Data(j), max)
                    Next
                    '峰值为0时不进行缩放，以避免出现无穷大或非数值，造成图形无法显示。
                    If max = 0 Then
                        Array.Copy(.Data, .ScaledData, .ScaledData.Length)
                    Else
                        Dim rate As Double = .PlotHeight / max
                        For j As Integer = 0 To .Data.Length - 1
                            .ScaledData(j) = .Data(j) * rate
                        Next
                    End If

                    If .Canvas IsNot Nothing Then .Canvas.Dispose()
                    .Canvas = New Drawing.Bitmap(CInt(.ActualWidth), CInt(.ActualHeight), Drawing.Imaging.PixelFormat.Format32bppArgb)
                    If .ScaledData.Length <= .PlotWidth Then
                        .ZoomFactor = .PlotWidth \ .ScaledData.Length
                        .PlotWidth = .ScaledData.Length * .ZoomFactor
                        If .Bars.Length <> .PlotWidth Then
                            ReDim .Bars(.PlotWidth - 1)
                            ReDim .Marks(.PlotWidth - 1)
                        Else
                            Array.Clear(.Bars, 0, .Bars.Length)
                            Array.Clear(.Marks, 0, .Marks.Length)
                        End If
                        For j As Integer = 0 To .ScaledData.Length - 1
                            Dim firstColumn As Integer = j * .ZoomFactor
                            Dim isMarked As Boolean = (j Mod .Period = .Offset)
                            For k As Integer = firstColumn To firstColumn + .ZoomFactor - 1
                                .Bars(k) = .ScaledData(j)
                                .Marks(k) = isMarked
                            Next
                        Next
                    Else
                        .ZoomFactor = .ScaledData.Length \ .PlotWidth
                        If .ScaledData.Length Mod .PlotWidth <> 0 Then
                            .ZoomFactor += 1
                        End If
                        .PlotWidth = (.ScaledData.Length + .ZoomFactor - 1) \ .ZoomFactor
                        .ZoomFactor = -.ZoomFactor
                        If .Bars.Length <> .PlotWidth Then
                            ReDim .Bars(.PlotWidth - 1)
                            ReDim .Marks(.PlotWidth - 1)
                        Else
                            Array.Clear(.Bars, 0, .Bars.Length)
                            Array.Clear(.Marks, 0, .Marks.Length)
                        End If
                        For j As Integer = 0 To .PlotWidth - 1
                            Dim start As Integer = j * -.ZoomFactor
                            If start >= .ScaledData.Length Then Exit For
                            Dim peak As Double = 0
                            For k As Integer = start To start - .ZoomFactor - 1
                                If k >= .ScaledData.Length Then
                                    Exit For
                                Else
                                    peak = Math.Max(peak, .ScaledData(k))
                                    If k Mod .Period = .Offset Then
                                        .Marks(j) = True
                                    End If
                                End If
                            Next
                            .Bars(j) = peak
                        Next
                    End If
                    Dim gr As Drawing.Graphics = Drawing.Graphics.FromImage(.Canvas)
                    gr.FillRectangle(Drawing.Brushes.White, 0, 0, CInt(.ActualWidth), CInt(.ActualHeight))
                    gr.DrawRectangle(.FramePen, 1, 1, .PlotWidth + 3 + 1, CInt(.ActualHeight) - 2)
                    For j As Integer = 0 To .PlotWidth - 1
                        Dim linePen As Drawing.Pen = .BarPen
                        If .Marks(j) Then linePen = .MarkPen
                        gr.DrawLine(linePen, j + 3, .PlotHeight + 3, j + 3, .PlotHeight - CInt(.Bars(j)) + 3)
                    Next
                    gr.Dispose()
                    Dim handle As IntPtr = .Canvas.GetHbitmap
                    .PlotImage.Source = Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(handle, IntPtr.Zero, Windows.Int32Rect.Empty, Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions)
                    WaveView.ReleaseBitmap(handle)

                End With
            Next
            ' Logs each index with every row chart's Values side by side, taking the count from
            ' the first chart.
            For i As Integer = 0 To _rowCharts(0).Values.Length - 1
                Dim line As String = String.Format(StringTable.Get(-1211185720), i)
                For j As Integer = 0 To CInt(SectorMapView.Columns - 1)
                    line &= String.Format(StringTable.Get(-1211185850), _rowCharts(j).Values()(i))
                Next


                Logger.Write(StringTable.Get(-1211221285), line)
            Next
        ElseIf _layout.AnalysisViewToggle.IsChecked Then
            ' The analysis view draws nothing here and hands control to RunAnalysis.
            RunAnalysis()
        End If
    End Sub
    ''' <summary>
    ''' Looks for the largest stride with a phase that stands out. At every position of that phase,
    ''' none of the next stride - 1 samples (wrapping past the end) may exceed 80% of it. The first
    ''' passing stride selects the block size item whose Tag equals it. Example: stride 4, phase 1
    ''' over 4096 samples checks positions 1, 5, …, 4093, 1024 in all.
    ''' </summary>
    Friend Sub SelectPeakSize()
        Dim length As Integer = _master.Length
        For strideIndex As Integer = 0 To _strides.Length - 1
            Dim stride As Integer = _strides(strideIndex)
            ' Strides longer than the profile are skipped.
            If stride > length Then Continue For
            For phase As Integer = 0 To stride - 1
                Dim total As Integer = 0
                Dim good As Integer = 0
                Dim position As Integer = phase
                Do While position < length
                    total += 1
                    Dim found As Boolean = False
                    ' If the sample is 0 the limit is 0, so any positive neighbour fails the
                    ' position.
                    Dim limit As Double = _master(position) * 0.8
                    For k As Integer = 1 To stride - 1
                        If _master((position + k) Mod length) > limit Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        good += 1
                    End If
                    position += stride
                Loop
                ' Stride 1 has no neighbours to check and always passes, so it becomes the
                ' fallback when the list offers a Tag of 1.
                If good = total Then
                    Logger.Write(StringTable.Get(-1211185731), stride, phase, total, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    For itemIndex As Integer = 0 To _layout.BlockSizeBox.Items.Count - 1
                        If Long.Parse(CType(_layout.BlockSizeBox.Items(itemIndex), Windows.Controls.ComboBoxItem).Tag.ToString) = stride Then
                            _layout.BlockSizeBox.SelectedIndex = itemIndex
                            ' If no item has this stride as its Tag, the search goes on with the
                            ' next phase and then smaller strides.
                            Return
                        End If
                    Next
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Folds the master profile by _period, adding slot i into bucket i Mod _period, and writes the
    ''' index of the largest bucket to the offset box. Ties keep the lower index; if no sum is above
    ''' 0 the result is 0. Example: period 4 over 4096 slots puts slots 1, 5, 9, … into bucket 1.
    ''' </summary>
    Friend Sub FindDominantStride()
        _period = Long.Parse(CType(_layout.BlockSizeBox.SelectedItem, Windows.Controls.ComboBoxItem).Tag.ToString)
        Dim sums(CInt(_period - 1)) As Double
        Dim maximum As Double
        For i As Integer = 0 To CInt(_blockCount - 1)
            sums(CInt(i Mod _period)) += _master(i)
        Next
        maximum = 0
        Dim bestIndex As Integer
        For i As Integer = 0 To CInt(_period - 1)
            If sums(i) > maximum Then
                bestIndex = i
                maximum = sums(i)
            End If
        Next
        _layout.OffsetBox.Text = CStr(bestIndex)
    End Sub
#Region "局部线程以及定时器线程"
    ''' <summary>
    ''' Every stride in _strideSizes, each phase below it, skew 0 and extra 0 or 1 give (1 + 2 + … +
    ''' 2048) × 2 = 8190 items.
    ''' </summary>
    Private Sub BuildCombinations()
        _combinations.Clear()
        Dim item As Combination
        For Each stride As Long In _strideSizes
            For phase As Long = 0 To stride - 1
                For skew As Integer = 0 To 0
                    For extra As Integer = 0 To 1
                        item = New Combination
                        item.Stride = stride
                        item.Phase = phase
                        item.Skew = skew
                        item.Extra = extra
                        _combinations.Add(item)
                    Next
                Next
            Next
        Next
        Logger.Write(StringTable.Get(-1211185546), _combinations.Count)
    End Sub
    ''' <summary>
    ''' Tries to recover the order in which rows follow each other across stride-sized zones. The
    ''' last sample of each block is compared with nearby block starts and the closest cell gets a
    ''' vote. The winning targets are then chained from one head cell, and the result is logged, or
    ''' a log line reports why the chain failed.
    ''' </summary>
    Private Sub TestCombination(sender As Object, combination As Combination, index As Integer)
        Dim bestTarget As Long
        ' Only Extra 0 with a skew of 0 or 1 goes on; the half of BuildCombinations' items with
        ' Extra 1 stops here.
        If combination.Extra > 0 Then Exit Sub
        If combination.Skew > 1 Then Exit Sub
        ' size serves as both zone count and row count; cell numbers are zone × size + row.
        Dim size As Long = combination.Extra + Devices.Count
        Dim cells As Long = size * size
        Dim trackers(CInt(cells - 1)) As TopTracker(Of Long)
        For i As Integer = 0 To CInt(cells - 1)
            trackers(i) = New TopTracker(Of Long)
        Next
        Dim sums(CInt(size - 1), CInt(size - 1)) As Double
        Dim peaks(CInt(size - 1), CInt(size - 1)) As Boolean
        '记录已经确定的单元，这些单元不参与组队
        Dim excluded(CInt(cells - 1)) As Boolean
        ' With a skew, step one sums each row per zone and excludes the row with the largest sum
        ' in each zone from pairing.
        If combination.Skew > 0 Then
            For p As Integer = 0 To _scanPasses.Count - 1
                Dim pass As ScanPass = _scanPasses(p)
                Dim position As Long = pass.Offset \ 512
                ' Negative positions are raised by whole strides so the zone arithmetic works on
                ' non-negative numbers.
                Do While position < 0
                    position += combination.Stride
                Loop
                For sample As Long = 0 To 8191
                    Dim zone As Long = (position \ combination.Stride) Mod size
                    For r As Integer = 0 To CInt(size - 1)
                        Dim value As Double = pass.Rows(r)(CInt(sample))
                        sums(CInt(zone), r) += value
                    Next
                    position += 1
                Next
            Next
            For x As Integer = 0 To CInt(size - 1)
                Dim best As Double = sums(x, 0)
                Dim bestY As Integer = 0
                For y As Integer = 1 To CInt(size - 1)
                    If sums(x, y) > best Then
                        best = sums(x, y)
                        bestY = y
                    End If
                Next
                peaks(x, bestY) = True
            Next
            Dim flat As Integer = 0
            For x As Integer = 0 To CInt(size - 1)
                For y As Integer = 0 To CInt(size - 1)
                    excluded(flat) = peaks(x, y)
                    flat += 1
                Next
            Next
        End If
        '第二步骤：计算所有的可行组队关系。
        For p As Integer = 0 To _scanPasses.Count - 1
            Dim pass As ScanPass = _scanPasses(p)
            Dim position As Long = pass.Offset \ 512
            Do While position < 0
                position += combination.Stride
            Loop
            For sample As Long = 0 To 8191
                ' Continue For inside this Try still runs the Finally block, so position advances
                ' on every sample, skipped ones included.
                Try
                    Dim zone As Long = (position \ combination.Stride) Mod size
                    Dim phase As Long = position Mod combination.Stride
                    ' Only the last sample of each stride block is compared. Example: stride 4 at
                    ' position 11 has phase 3 and goes on, comparing against the block start 3
                    ' samples earlier and the next block's first sample.
                    If phase + 1 <> combination.Stride Then Continue For
                    Dim previousSample As Long = sample - combination.Stride + 1
                    Dim nextSample As Long = sample + 1
                    ' The block start must lie inside this pass.
                    If previousSample < 0 Then Continue For
                    ' Index 8192 is valid because each row holds 8193 values.
                    Trace.Assert(nextSample <= 8192)
                    For r As Integer = 0 To CInt(size - 1)
                        Dim cell As Long = zone * size + r
                        If excluded(CInt(cell)) Then Continue For
                        Dim value As Double = pass.Rows(r)(CInt(sample))
                        Dim closest As Double = Double.MaxValue
                        '首先查看与本行其他单元的相似度
                        For other As Integer = 0 To CInt(size - 1)
                            If other = r Then Continue For
                            Dim otherCell As Long = zone * size + other
                            If excluded(CInt(otherCell)) Then Continue For
                            ' Same-zone candidates are the other rows at this block's start.
                            Dim otherValue As Double = pass.Rows(other)(CInt(previousSample))
                            Dim difference As Double = Math.Abs(otherValue - value)
                            If difference < closest Then
                                closest = difference
                                bestTarget = otherCell
                            End If
                        Next
                        '接着查看与下一区域所有单元的相似度
                        For other As Integer = 0 To CInt(size - 1)
                            ' Next-zone candidates are every row, this one included, at the first
                            ' sample of the next block; the zone wraps to 0 after the last.
                            Dim otherCell As Long = ((zone + 1) Mod size) * size + other
                            If excluded(CInt(otherCell)) Then Continue For
                            Dim otherValue As Double = pass.Rows(other)(CInt(nextSample))
                            Dim difference As Double = Math.Abs(otherValue - value)
                            If difference < closest Then
                                closest = difference
                                bestTarget = otherCell
                            End If
                        Next
                        trackers(CInt(cell)).Add(bestTarget)
                    Next
                Finally
                    position += 1
                End Try
            Next
        Next
        '第三步骤：在所有的组队中查找出最有可能的组队
        Dim firstCell As Long = cells - size
        ' Only cells of the last zone may point back into zone 0 (a target below size). Exactly
        ' one such cell becomes the chain head; none or several are logged and end the test.
        Dim head As Long = -1
        For cell As Long = firstCell To cells - 1
            If excluded(CInt(cell)) Then Continue For
            Dim top As Long = trackers(CInt(cell)).GetTop()
            If top < size Then
                If head >= 0 Then
                    Logger.Write(StringTable.Get(-1211185598), combination)
                    Exit Sub
                End If
                head = top
            End If
        Next
        If head < 0 Then
            Logger.Write(StringTable.Get(-1211185617), combination)
        Else
            ' The chain visits size × (size - skew) cells, following each cell's top vote;
            ' reaching a cell twice means a loop and ends the test.
            Dim steps As Long = size * (size - combination.Skew)
            Dim order(CInt(cells - 1)) As Long
            For i As Integer = 0 To CInt(cells - 1)
                order(i) = -1
            Next
            Dim current As Long = head
            For stepIndex As Long = 0 To steps - 1
                If order(CInt(current)) >= 0 Then
                    Logger.Write(StringTable.Get(-1211185653), combination)
                    Exit Sub
                End If
                order(CInt(current)) = stepIndex
                current = trackers(CInt(current)).GetTop()
            Next
            '第四步骤：检查组队顺序是否有意义
            For i As Integer = 0 To CInt(cells - size - 1)
                ' A chain that steps from a cell straight to the same row in the next zone is
                ' rejected.
                If order(i) < 0 Then Continue For
                If order(i) + 1 = order(CInt(i + size)) Then
                    Logger.Write(StringTable.Get(-1211185425), combination)
                    Exit Sub
                End If
            Next
            Dim flat As Integer = 0
            Dim text As String = String.Empty
            ' The order matrix is logged zone by zone with a separator between zones; unvisited
            ' cells show -1.
            For x As Integer = 0 To CInt(size - 1)
                For y As Integer = 0 To CInt(size - 1)
                    text = text & StringTable.Get(-1211223905) & order(flat).ToString
                    flat += 1
                Next
                If x <> size - 1 Then
                    text &= StringTable.Get(-1211185457)
                End If
            Next
            Logger.Write(StringTable.Get(-1211185483), combination, text)
        End If
    End Sub
    ''' <summary>
    ''' Builds the list and runs TestCombination for every item in parallel, blocking until all are
    ''' done.
    ''' </summary>
    Friend Sub RunCombinations()
        BuildCombinations()
        Dim job As Parallel2 = Parallel2.StartItems(StringTable.Get(-1211185530), _combinations, Nothing, Sub(sender As Object, item As Object, position As Integer) TestCombination(sender, CType(item, Combination), position), Parallel2.RunOptions.None)
        Parallel2.Wait(job)
    End Sub
    ''' <summary>
    ''' For one pass, first sums each row's samples per period-long zone into the stats block. Then
    ''' at each period boundary it votes, per row, for the cell whose value is closest to that row's
    ''' last sample in the period. Candidates are the other rows at the period start and every row
    ''' at the next period's start, with zones wrapping at map.Rows.
    ''' </summary>
    Private Sub MatchPass(sender As Object, pass As ScanPass, zoneIndex As Integer)
        Dim map As BoardControl = SectorMapView
        Dim data As ScanData = pass.ForRows(RowIndexes)
        Dim stats As ZoneStats = _zoneStats(zoneIndex)
        Dim baseSector As Long = data.Offset \ 512
        Dim first As Long = BenchMath.AlignUp(baseSector, _offset, _period)
        Dim position As Long = first
        ' Only periods that lie wholly within the block's 8192 sectors are summed.
        Do While position + _period <= baseSector + 8192
            ' Zone is the period number counted from _offset, wrapped by the row count. Example:
            ' _offset 1, _period 4, 5 rows: position 21 gives (20 \ 4) Mod 5 = 0.
            Dim zone As Long = ((position - _offset) \ _period) Mod map.Rows
            For r As Integer = 0 To CInt(map.Columns - 1)
                For k As Integer = 0 To CInt(_period - 1)
                    stats.Sums(r, CInt(zone)) += data.Rows(r)(CInt(position + k - baseSector))
                    stats.Counts(r, CInt(zone)) += 1
                Next
            Next
            position += _period
        Loop
        Dim sampleStart As Long = first
        Dim sampleEnd As Long = first + _period - 1
        Dim sampleNext As Long = first + _period
        Dim currentZone As Long = ((sampleStart - _offset) \ _period) Mod map.Rows
        Dim nextZone As Long = (currentZone + 1) Mod SectorMapView.Rows
        Dim startIndex As Long = sampleStart - baseSector
        Dim endIndex As Long = sampleEnd - baseSector
        Dim nextIndex As Long = sampleNext - baseSector
        ' nextIndex may reach 8192, the extra sector read past the block.
        Do While nextIndex <= 8192
            For r As Long = 0 To SectorMapView.Columns - 1
                Dim cell As Long = currentZone * map.Columns + r
                Dim value As Double = data.Rows(CInt(r))(CInt(endIndex))
                ' A zero end sample casts no vote.
                If value = 0 Then Continue For
                Dim closest As Double = Double.MaxValue
                Dim target As Long = -1
                For other As Long = 0 To map.Columns - 1
                    If other = r Then Continue For
                    Dim otherValue As Double = data.Rows(CInt(other))(CInt(startIndex))
                    Dim difference As Double = Math.Abs(value - otherValue)
                    ' Using > rather than >= lets later candidates win ties, so a next-zone match
                    ' beats an equally close same-zone one.
                    If difference > closest Then Continue For
                    closest = difference
                    target = currentZone * map.Columns + other
                Next
                For other As Long = 0 To map.Columns - 1
                    Dim otherValue As Double = data.Rows(CInt(other))(CInt(nextIndex))
                    Dim difference As Double = Math.Abs(value - otherValue)
                    If difference > closest Then Continue For
                    closest = difference
                    target = nextZone * map.Columns + other
                Next
                If target >= 0 Then
                    stats.Trackers(CInt(cell)).Add(target)
                End If
            Next
            currentZone = (currentZone + 1) Mod map.Rows
            nextZone = (nextZone + 1) Mod map.Rows
            startIndex += _period
            endIndex += _period
            nextIndex += _period
        Loop
    End Sub
    ''' <summary>
    ''' Hands this window to Interop2.Runtime().Invoke in the current Interop2 context; the analysis
    ''' view depends on that call.
    ''' </summary>
    Private Sub RunAnalysis()
        Dim args(0) As Object
        args(0) = Me
        Interop2.Runtime().Invoke(Interop2.Context(), "_SO%(K#bf6", args)
    End Sub
    ''' <summary>
    ''' Turns passes done into a value from 0 to 1000 and applies it through the application
    ''' dispatcher. Example: 3 of 8 passes give 375; no planned passes, or all done, give 1000.
    ''' </summary>
    Private Sub OnTick(sender As Object, e As EventArgs)
        Dim tracker As ProgressTracker = ProgressTracker
        Dim done As Long = _passCount
        Dim total As Long = _maxPasses
        Dim report As New ProgressTracker.ProgressReport
        report.Tracker = tracker
        If BenchMath.IsShuttingDown Then
            Exit Sub
        End If
        report.Value = 0
        If done >= total Or total = 0 Then
            report.Value = 1000
        Else
            Dim progress As Double = done / total * 1000
            Dim value As Integer = CInt(progress)
            If value > 1000 Then
                report.Value = 1000
            ElseIf value < 0 Then
                report.Value = 0
            Else
                report.Value = value
            End If
        End If
        Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf report.Apply))
    End Sub
    ''' <summary>
    ''' Reads blocks from all devices until _maxPasses passes are stored, cancellation is requested,
    ''' or sequential order runs past the last block. Reading the next block overlaps processing of
    ''' the previous one through the swapped buffer sets. Blocks that read all zero on every device
    ''' are skipped and not counted.
    ''' </summary>
    Friend Sub RunScan()
        Dim position As Long
        Dim pass As ScanPass
        Dim progress As New Reporting.ProgressLabel(StringTable.Get(-1211186803), Devices)
        Try
            Dim visited As ZeroSet
            Dim allZero As Boolean
            Dim started As Date = DateTime.Now
            _scanPasses.Clear()
            ' Block index of _startOffset in 4 MiB units; blocks 0 through lastBlock may be read.
            Dim lastBlock As Long = _startOffset \ 4194304
            _passCount = 0
            visited = New ZeroSet
            _readOffset = -1 : _readyOffset = -1
            ' Events left from an earlier run are disposed before new ones are made.
            If _readDone IsNot Nothing Then
                For Each doneEvent As Threading.AutoResetEvent In _readDone
                    If doneEvent IsNot Nothing Then doneEvent.Dispose()
                Next
            End If
            ReDim _readDone(Devices.Count - 1)
            For i As Integer = 0 To Devices.Count - 1
                _readDone(i) = New Threading.AutoResetEvent(True)
            Next

            ReDim _mixBuffers(BenchMath.WorkerCount - 1)
            For i As Integer = 0 To BenchMath.WorkerCount - 1
                Dim buffer(511) As Byte
                _mixBuffers(i) = buffer
            Next

            position = -1
            Do While _passCount < _maxPasses AndAlso Not _cancelRequested AndAlso position <= lastBlock
                progress.Update(_passCount, _maxPasses, String.Empty)
                ' Every pending read must finish before the swap, or a read could still be writing
                ' into the buffer about to be processed.
                For i As Integer = 0 To Devices.Count - 1
                    _readDone(i).WaitOne()
                Next
                '等待所有读取完成后再交换缓冲区
                BenchMath.Swap(Of Long)(_readOffset, _readyOffset)
                ' After the swap, the ready set holds the block just read and the read set is free
                ' for the next one.
                BenchMath.Swap(Of Byte()())(_readBuffers, _readyBuffers)
                If _mode = ScanMode.Random Then
                    ' Random mode draws until an unvisited block turns up, or until cancellation
                    ' stops the draw.
                    Do
                        position = BenchMath.RandomBelow(lastBlock)
                    Loop While visited.Contains(position) AndAlso Not _cancelRequested
                ElseIf _mode = ScanMode.Sequential Then
                    ' Sequential mode starts from -1, so the first block read is block 0.
                    position += 1
                Else
                    Throw New BenchMath.InvalidStateException()
                End If
                ' Once sequential order passes lastBlock no new read starts, but the buffer read
                ' last time is still processed below.
                If position <= lastBlock Then
                visited.Add(position)
                _readOffset = position * 4194304
                For i As Integer = 0 To Devices.Count - 1
                    Dim deviceIndex As Integer = i
                    ' Each device reads its whole 4194816-byte buffer, one sector beyond the 4 MiB
                    ' step, and sets its event whether or not the read succeeded; a failed read is
                    ' only logged.
                    Parallel2.RunAsync(StringTable.Get(-1211186567), Sub(index As Integer)
                                                                         If Not Devices(index).ReadAt(_readOffset, _readBuffers(index), _readBuffers(index).Length, 0, 0) Then
                                                                             Logger.Write(StringTable.Get(-1211186538), index)
                                                                         End If
                                                                         _readDone(index).Set()
                                                                     End Sub, deviceIndex)
                Next
                End If
                ' On the first iteration nothing is ready yet, only a read in flight.
                If _readyOffset < 0 Then Continue Do
                allZero = True
                For i As Integer = 0 To Devices.Count - 1
                    If Not BenchMath.IsZero(_readyBuffers(i)) Then
                        allZero = False
                        Exit For
                    End If
                Next


                ' All-zero data on every device, or a cancel, skips the pass without counting it.
                If allZero Or _cancelRequested Then Continue Do

                pass = New ScanPass(_readyOffset, Devices.Count)
                _currentPass = pass
                ' Mixing runs as a background job while the devices are measured one at a time
                ' below; both only read _readyBuffers, which stays untouched until the next swap.
                Dim mixJob As Parallel2 = Parallel2.Start(StringTable.Get(-1211186594), 0, 8193, AddressOf MixSector, Parallel2.RunOptions.None)
                For i As Integer = 0 To Devices.Count - 1
                    _currentBuffer = _readyBuffers(i)
                    _currentValues = pass.Rows(i)
                    _currentDevice = i
                    ' Run returns after all 8193 sectors of this device are measured, so the
                    ' shared _current fields can then be set for the next device.
                    Parallel2.Run(StringTable.Get(-1211186640), 0, 8193, AddressOf MeasureSector, Parallel2.RunOptions.None)
                Next
                ' The pass is stored only after the mix job has filled Combined.
                Parallel2.Wait(mixJob)
                _scanPasses.Add(pass)
                _passCount += 1
            Loop
            ' If the last iteration started a read, it is awaited so that no read is left pending.
            If position <= lastBlock Then
                For i As Integer = 0 To Devices.Count - 1
                    _readDone(i).WaitOne()
                Next
            End If
            progress.Close()
            Logger.Write(StringTable.Get(-1211186670), Devices.Count, _totalBytes, DateTime.Now.Subtract(started).TotalSeconds)
            ' Dispatcher.Invoke blocks this thread until StartRun has finished on the UI thread.
            Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf StartRun))

        Finally
            ' Cleared on every exit, including exceptions, so IsWorkerStopped then reports true.
            _worker = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Parallel2 callback for one sector of _currentDevice: stores the checksum of its 512 bytes in
    ''' the row and counts the sector, and an all-zero sector also counts as an error for that
    ''' device.
    ''' </summary>
    Private Sub MeasureSector(sector As Integer, worker As Integer)
        Threading.Interlocked.Increment(_sectorCounts(_currentDevice))
        _currentValues(sector) = Checksum.Compute(_currentBuffer, sector * 512, 512)
        If BenchMath.IsZero(_currentBuffer, sector * 512, 512L) Then
            Threading.Interlocked.Increment(_errorCounts(_currentDevice))
        End If
    End Sub
    ''' <summary>
    ''' Combines this sector from every device into the worker's scratch buffer with
    ''' Checksum.Combine, counts a zero result, and stores the checksum of the mix in Combined. Each
    ''' worker has its own scratch buffer, so parallel callbacks never share one.
    ''' </summary>
    Private Sub MixSector(sector As Integer, worker As Integer)
        Dim start As Integer = sector * 512
        Dim buffer() As Byte = _mixBuffers(worker)
        Checksum.Clear(buffer, 0, 512)
        For i As Integer = 0 To Devices.Count - 1
            Checksum.Combine(buffer, _readyBuffers(i), 0, start, 512)
        Next
        If BenchMath.IsZero(buffer, 0L, 512L) Then
            Threading.Interlocked.Increment(_zeroSectors)
        End If
        _currentPass.Combined(sector) = Checksum.Compute(buffer, 0, 512)
    End Sub
    ''' <summary>
    ''' Passes this window to the Interop2 runtime under its own entry key; SetControlsEnabled calls
    ''' it when given True.
    ''' </summary>
    Friend Sub NotifyPaused()
        Dim args(0) As Object
        args(0) = Me
        Interop2.Runtime().Invoke(Interop2.Context(), "_SEt'qT$Ni", args)
    End Sub
    ''' <summary>
    ''' Same dispatch with another entry key; StartRun calls it after the results are computed.
    ''' </summary>
    Friend Sub NotifyFinished()
        Dim args(0) As Object
        args(0) = Me
        Interop2.Runtime().Invoke(Interop2.Context(), "_Sa1*;9-U<", args)
    End Sub
    ''' <summary>
    ''' Same dispatch pattern with its own entry key.
    ''' </summary>
    Friend Sub NotifyProgressed()
        Dim args(0) As Object
        args(0) = Me
        Interop2.Runtime().Invoke(Interop2.Context(), "_SX+)p;b*3", args)
    End Sub
    Friend Sub NotifyReset()
        Dim args(0) As Object
        args(0) = Me
        Interop2.Runtime().Invoke(Interop2.Context(), "_SO%(A]M_7", args)
    End Sub
    Friend Sub NotifyCancelled()
        Dim args(0) As Object
        args(0) = Me
        Interop2.Runtime().Invoke(Interop2.Context(), "_SEt'HH3s>", args)
    End Sub
#End Region
End Class
End Namespace
