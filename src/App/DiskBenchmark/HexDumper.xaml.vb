' Displays a seekable stream as a hex dump on a WPF canvas, where each visible line shows an
' offset label, 16 bytes in hex and the same bytes as ASCII text. RenderAllOffsets is the central
' path: it clamps the start offset, aligns it to 16, reads up to 16384 bytes into a shared buffer
' and has RedrawAllOffsets refill the TextBlocks that FillViewer laid out from measured font
' metrics. Mouse handlers turn canvas coordinates into a byte offset and a pane, which gives a
' start/length selection drawn as rectangles behind the text; the copy commands read that range
' back from the stream. Go To, Find, the wheel, the scrollbar and the keyboard shortcuts all
' finish by calling RenderAllOffsets, and Find scans the stream in 262144-byte blocks, forward or
' backward. The metric fields are only meaningful after FillViewer has run, and the selection math
' depends on them.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace App.DiskBenchmark
Partial Public NotInheritable Class HexEditorControl
    'Supports keyboard shortcuts

    Private Shared NAV_COLOR As New SolidColorBrush(Colors.DarkBlue)
    Private Shared SELECT_COLOR As New SolidColorBrush(Colors.Wheat)

    Private _sourceStream As Stream
    Private _showChanges As OffsetFormat = OffsetFormat.Decimal
    ''' <summary>
    ''' Holds the bytes for the visible window, starting at _offset. Its 16384 elements are exactly
    ''' 1024 lines of 16 bytes, which matches the cap FillViewer puts on the number of lines.
    ''' </summary>
    Private _bytesReplaceValue(16383) As Byte
    ''' <summary>
    ''' Stream position of the first visible line; RenderAllOffsets always leaves it a multiple of
    ''' 16.
    ''' </summary>
    Private _offset As Long = 0
    Private _lines As New List(Of TextBlock)
    ''' <summary>
    ''' Font size for every dump TextBlock, kept between 8 and 32; FillViewer lowers it whenever a
    ''' line is too wide for the canvas.
    ''' </summary>
    Private _charCount As Integer = 14
    ''' <summary>
    ''' All three divider lines are vertical (X1 equals X2 in drawSelectDividers). They mark the
    ''' start of the hex column, the middle of the gap between hex and text, and the start of the
    ''' text column.
    ''' </summary>
    Private _horSelLine As Line = prepSelLine()
    Private _verSelLine1 As Line = prepSelLine()
    Private _verSelLine2 As Line = prepSelLine()
    ''' <summary>
    ''' Stays Nothing until ensureFont constructs a FontFamily; after that, later ensureFont calls
    ''' leave it unchanged.
    ''' </summary>
    Private _dumpFont As FontFamily = Nothing

#Region "Select"
    'Selection is stored as a start position and a length
    Private SelectStart As Long = -1
    ''' <summary>
    ''' Which pane the selection is drawn in; UpdateSelection changes it to Both when a drag crosses
    ''' from the hex pane to the text pane or back.
    ''' </summary>
    Private SelectMode As SelectionPane = SelectionPane.Both
    ''' <summary>
    ''' Counts bytes inclusively, so a click-drag from offset 10 to offset 12 stores 3.
    ''' </summary>
    Private SelectLength As Long = 0
    ''' <summary>
    ''' Highlight rectangles currently on the canvas; redrawSelection removes them all and creates
    ''' new ones on every redraw.
    ''' </summary>
    Private _selectRects As New List(Of Rectangle)
#End Region

    ''' <summary>
    ''' True only between a left-button press and the mouse-up or mouse-leave that ends the drag;
    ''' UpdateSelection does nothing while it is false.
    ''' </summary>
    Private _isMouseDn As Boolean = False
    ''' <summary>
    ''' Keeps a second Go To or Find pane from opening while one is already showing; HidePane clears
    ''' it.
    ''' </summary>
    Private dialogOpen As Boolean = False

    Private _checkXHexSpacing As Double 'For the current Font, the width of a single character
    Private _checkSpacing As Double 'For the current Font, the spacing between each line
    Private _checkXHexOffset As Double 'The X offset of the first hexadecimal digit
    Private _checkXDividerOffset As Double 'The X offset of the divider between hex and text
    Private _checkXTextOffset As Double 'The X offset for the text characters

    ''' <summary>
    ''' Canvas position of the mouse press. Every mouse move recomputes the selection start from
    ''' this anchor.
    ''' </summary>
    Private _previousMousePositionX As Double
    Private _previousMousePositionY As Double

    Private _hasSelection As Boolean

    ''' <summary>
    ''' Byte patterns to search for, with one entry per chosen text encoding or a single hex
    ''' pattern; Nothing means "search for the first non-zero byte".
    ''' </summary>
    Private SearchArrays As Byte()()
    ''' <summary>
    ''' Stream offset of the last search hit, or -1 when nothing was found; doDisplaySearch reads it
    ''' after a search.
    ''' </summary>
    Private SearchContext As Long

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Each candidate is tried in turn, and the first FontFamily that constructs without
        ' throwing is kept.
        ensureFont("Courier New")
        ensureFont("GNU Unifont")
        ensureFont("Consolas")
        If _dumpFont Is Nothing Then
            Throw New InvalidOperationException("Consolas is missing! Can not display hexdump!")
        End If

        ' Forces an initial layout of the control and the canvas before anything is shown.
        Me.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Me.Arrange(New Rect(0, 0, Me.DesiredSize.Width, Me.DesiredSize.Height))
        HexCanvas.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        HexCanvas.Arrange(New Rect(0, 0, HexCanvas.DesiredSize.Width, HexCanvas.DesiredSize.Height))
    End Sub

#Region "SourceStream"
    Public Function GetDataStream() As Stream
        Return _sourceStream
    End Function
    Public Sub SetDataStream(ByVal a As Stream)
        _sourceStream = a
        ' Starts at offset 0; if no lines have been laid out yet, RenderAllOffsets calls
        ' FillViewer to build them.
        RenderAllOffsets(0)
    End Sub
#End Region

#Region "OffsetFormat"
    Friend Event OffsetFormatChanged As OffsetFormatChangedHandler

    Friend Function GetOffsetFormat() As OffsetFormat
        Return _showChanges
    End Function
    Friend Sub SetOffsetFormat(ByVal a As OffsetFormat)
        ' Only a real change triggers work: the offset label width changes the column positions,
        ' so FillViewer measures and lays out everything again before listeners are told.
        If a <> _showChanges Then
            _showChanges = a
            FillViewer()
            RaiseEvent OffsetFormatChanged()
        End If
    End Sub
    ''' <summary>
    ''' Formats a stream offset in the current format. For example, 255 becomes "0x000000FF" in hex,
    ''' and 1000 becomes "1:488" in sectors, because 1000 &gt;&gt; 9 is 1 and 1000 And 511 is 488
    ''' (512-byte sectors).
    ''' </summary>
    Private Function GetStatusOffsetString(ByVal a As Long) As String
        Dim s As String
        Select Case GetOffsetFormat()
            Case OffsetFormat.HexDecimal
                s = String.Format("0x{0:X8}", a)
            Case OffsetFormat.Decimal
                s = String.Format("{0}", a)
            Case OffsetFormat.Sectors
                s = String.Format("{0}:{1:#0}", a >> 9, (a And (&H1FF)))
            Case Else
                Throw New BenchmarkEngine.EngineException
        End Select
        Return s
    End Function
#End Region

    Private Function GetStatusOffset() As Long
        Return _offset
    End Function
    Private Function GetStatusSelectStart() As Long
        Return SelectStart
    End Function
    ''' <summary>
    ''' Each status setter goes through doHasSelectionChanged, so HasSelectionChanged fires whenever
    ''' a write makes the selection start become negative or non-negative.
    ''' </summary>
    Private Sub SetStatusSelectStart(ByVal a As Long)
        SelectStart = a
        doHasSelectionChanged()
    End Sub
    Private Function GetStatusSelectMode() As SelectionPane
        Return SelectMode
    End Function
    Private Sub SetStatusSelectMode(ByVal a As SelectionPane)
        SelectMode = a
        doHasSelectionChanged()
    End Sub
    Private Function GetStatusSelectLength() As Long
        Return SelectLength
    End Function
    Private Sub SetStatusSelectLength(ByVal a As Long)
        SelectLength = a
        doHasSelectionChanged()
    End Sub

#Region "Font"
    ''' <summary>
    ''' Any exception thrown while building the FontFamily is swallowed, so a missing font only
    ''' leaves _dumpFont Nothing and lets the next candidate be tried.
    ''' </summary>
    Private Sub ensureFont(ByVal a As String)
        If _dumpFont Is Nothing Then
            Try
                If _dumpFont Is Nothing Then
                    _dumpFont = New FontFamily(a)
                End If
            Catch ex As Exception
                'Prevent crash if font not present
            End Try
        End If
    End Sub
#End Region

    Private Function prepSelLine() As Line
        ' SnapsToDevicePixels together with the 1-unit stroke keeps the divider a crisp single
        ' pixel.
        Return New Line With {.SnapsToDevicePixels = True, .StrokeThickness = 1, .Stroke = NAV_COLOR}
    End Function
    Private Function getNewTextBlock() As TextBlock
        Return New TextBlock With {.FontSize = _charCount, .FontFamily = _dumpFont, .Padding = New Thickness(0), .Margin = New Thickness(0)}
    End Function

    ''' <summary>
    ''' Measures growing prefixes of a sample dump line to find each column's x position. The hex
    ''' and text parts are built from buffer row 0 through dmpOn_Target, which reads
    ''' _sourceStream.Length, so a stream must already be set.
    ''' </summary>
    Private Sub getFontMetrics(ByRef charWidth As Double, ByRef lineWidth As Double, ByRef lineHeight As Double,
            ByRef hexOffset As Double, ByRef dividerOffset As Double, ByRef textOffset As Double)
        Dim tb As TextBlock = getNewTextBlock()

        'Width of a single character
        tb.Text = ResourceStrings.dyq(726958089)
        tb.Measure(New Size(Double.MaxValue, Double.MaxValue))
        charWidth = tb.DesiredSize.Width

        'Where the hex part begins
        tb.Text = GetStatusOffsetString(0) & vbTab
        tb.Measure(New Size(Double.MaxValue, Double.MaxValue))
        ' The hex column starts where the offset label and its tab end, measured at the current
        ' font size.
        hexOffset = tb.DesiredSize.Width

        'Where the text part begins
        tb.Text &= vbTab & dmpOn_Target(0) & vbTab
        tb.Measure(New Size(Double.MaxValue, Double.MaxValue))
        textOffset = tb.DesiredSize.Width
        ' The divider sits halfway between the start of the hex column and the start of the text
        ' column.
        dividerOffset = (hexOffset + textOffset) / 2

        'The whole line
        tb.Text &= vbTab & dmpOn_Text(0)
        tb.Measure(New Size(Double.MaxValue, Double.MaxValue))
        ' The height of the full sample line becomes the vertical spacing between lines, and its
        ' width is used to test whether a line fits.
        lineHeight = tb.DesiredSize.Height
        lineWidth = tb.DesiredSize.Width
    End Sub

    Private Sub dmpSizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        ' An empty or missing stream is skipped on resize, because the metrics would have no data
        ' to measure.
        If _sourceStream IsNot Nothing AndAlso _sourceStream.Length <> 0 Then
            FillViewer()
        End If
    End Sub

    ''' <summary>
    ''' Throws away every canvas child and rebuilds the line TextBlocks, the dividers and the
    ''' selection for the current size and font. It has to run again whenever the size, font size or
    ''' offset format changes.
    ''' </summary>
    Private Sub FillViewer()

        'The Canvas to place the lines on
        HexCanvas.Children.Clear()
        _lines.Clear()

        'The height of the panel
        Dim dmp_h As Integer = CInt(HexCanvas.ActualHeight - 1)

        'Accessors for the textblock to be created
        Dim item As TextBlock

        'The width of the panel
        Dim dmp_w As Integer = CInt(HexCanvas.ActualWidth - 1)

        'Number of lines we can display
        Dim dmp_l As Integer

        'Width of a whole line
        Dim vLine2Off As Double = 0

        ' A collapsed canvas, one pixel or less in either direction, gets no lines at all.
        If dmp_h > 0 And dmp_w > 0 Then

            'Shrink the font until a line fits the panel
            Do
                getFontMetrics(_checkXHexSpacing, vLine2Off, _checkSpacing, _checkXHexOffset, _checkXDividerOffset, _checkXTextOffset)
                ' Keeps the 3-unit margin; the shrinking stops at size 8 even if a line still does
                ' not fit. Zooming in can therefore be undone here when the wider line overflows.
                If Not (vLine2Off + 3 > HexCanvas.ActualWidth And _charCount > 8) Then
                    Exit Do
                End If
                _charCount -= 1
            Loop

            'Make sure we can draw lines
            If _checkSpacing <> 0 Then
                'Get the number of visual lines that *fit* in the panel
                dmp_l = CInt(Math.Floor(HexCanvas.ActualHeight / _checkSpacing)) - 1
                ' The loop runs from 0 to dmp_l inclusive, so it creates floor(height / spacing)
                ' lines. For example, a height of 400 with a spacing of 16 gives dmp_l = 24 and 25
                ' lines.
                For i As Integer = 0 To dmp_l
                    item = getNewTextBlock()

                    _lines.Add(item)
                    HexCanvas.Children.Add(item)

                    Canvas.SetLeft(item, 0.0)
                    Canvas.SetTop(item, _checkSpacing * i)
                    ' Stops at 1024 lines, which is all the 16384-byte buffer can fill.
                    If _lines.Count = 1024 Then
                        Exit For
                    End If
                Next

                drawSelectDividers(_horSelLine, CInt(_checkXHexOffset))
                drawSelectDividers(_verSelLine1, CInt(_checkXDividerOffset))
                drawSelectDividers(_verSelLine2, CInt(_checkXTextOffset))
                RedrawAllOffsets()
            End If

        End If
    End Sub

    Private Sub drawSelectDividers(ByVal line As Line, ByVal x As Integer)
        HexCanvas.Children.Add(line)
        ' Shifts the line left by half its stroke so the stroke is centred on x.
        line.X1 = x - line.StrokeThickness / 2
        line.X2 = line.X1
        line.Y1 = 0
        line.Y2 = HexCanvas.ActualHeight
    End Sub

    ''' <summary>
    ''' Builds the 16 hex cells of one line from buffer index start onward, each cell being a tab
    ''' and two lowercase hex digits. Positions at or past the stream end show two spaces, so the
    ''' columns stay aligned; Trim removes the leading tab.
    ''' </summary>
    Private Function dmpOn_Target(ByVal start As Long) As String
        Dim bln As New StringBuilder
        For i As Long = start To start + 16 - 1
            If i + GetStatusOffset() >= _sourceStream.Length Then
                bln.Append(vbTab & "  ")
            Else
                bln.Append(vbTab)
                bln.Append(_bytesReplaceValue(CInt(i)).ToString("x2"))
            End If
        Next
        Return bln.ToString.Trim
    End Function

    Private Function dmpOn_Text(ByVal start As Long) As String
        'Convert to string based on ASCII
        Dim text As String = Encoding.ASCII.GetString(_bytesReplaceValue, CInt(start), 16)

        Dim bln2 As New StringBuilder

        'Search the string for control characters and replace them with a dot
        For Each c As Char In text
            If Char.IsControl(c) Then
                ' U+00B7 (middle dot) stands in for control characters so they neither break the
                ' line nor change its layout.
                bln2.Append(ChrW(&HB7))
            Else
                bln2.Append(c)
            End If
        Next

        Return bln2.ToString
    End Function

    Private Function dmpOn_Line(ByVal start As Long) As String
        ' The line label is the absolute stream offset (_offset + start), while the hex and text
        ' parts index the buffer relative to _offset.
        Return String.Format("{0}" & vbTab & "{1}   |   {2}", GetStatusOffsetString(GetStatusOffset() + start),
            dmpOn_Target(start), dmpOn_Text(start))
    End Function

    Private Sub RedrawAllOffsets()
        'Loop through each pre-added TextBlock and update it
        For i As Long = 0 To _lines.Count - 1
            ' TextBlock i shows buffer bytes 16*i to 16*i+15.
            _lines(CInt(i)).Text = dmpOn_Line(16 * i)
        Next

        redrawSelection()
    End Sub

    Private Function GetSelectRectangle() As Rectangle
        Dim r As New Rectangle
        r.Fill = SELECT_COLOR
        HexCanvas.Children.Add(r)
        _selectRects.Add(r)
        System.Windows.Controls.Panel.SetZIndex(r, -1)
        ' Two units taller than the line spacing; together with the top set at spacing*line - 1,
        ' this covers the glyphs of the line completely. Z-index -1 keeps it behind the text.
        r.Height = _checkSpacing + 2
        Return r
    End Function

    Private Sub redrawSelection()

        For i As Integer = 0 To _selectRects.Count - 1
            If HexCanvas.Children.Contains(_selectRects(i)) Then
                HexCanvas.Children.Remove(_selectRects(i))
            End If
        Next

        'Re-add selection controls and adjust offsets
        _selectRects.Clear()

        'Check which controls need to be selected
        If GetStatusSelectStart() >= 0 Then

            Dim max_offset As Long = _lines.Count * 16L
            ' Converts the absolute selection start to an offset into the visible window.
            Dim offset As Long = GetStatusSelectStart() - GetStatusOffset()
            Dim length As Long = GetStatusSelectLength()

            ' Clips a selection that begins above the window: offset becomes 0 and the length
            ' shrinks by the hidden part.
            If offset < 0 Then
                Dim verify As Long = -offset
                offset += verify
                length -= verify
            End If

            'Cut off the part of the selection beyond the visible lines
            If length + offset > max_offset Then
                Dim remove As Long = (length + offset) - max_offset
                length -= remove
            End If

            'Add rectangles to mark the position
            While length > 0
                Dim line As Integer = CInt(offset \ 16) 'the line through which we identify our position
                'Where we begin on the line
                Dim pos As Integer = CInt(offset - (line * 16))
                Dim len As Integer = CInt(Math.Min(length, 16 - pos))
                'Draw text
                If GetStatusSelectMode() = SelectionPane.Text Or GetStatusSelectMode() = SelectionPane.Both Then
                    Dim x As Rectangle = GetSelectRectangle()

                    x.Width = len * _checkXHexSpacing
                    ' The text column begins one character width after _checkXTextOffset, the same
                    ' shift that CalcSelectPosition subtracts.
                    Canvas.SetLeft(x, _checkXTextOffset + _checkXHexSpacing * (pos + 1))
                    Canvas.SetTop(x, _checkSpacing * (line) - 1)
                End If

                'Draw hex
                If GetStatusSelectMode() = SelectionPane.Byte Or GetStatusSelectMode() = SelectionPane.Both Then
                    Dim x As Rectangle = GetSelectRectangle()

                    x.Width = len * 3 * _checkXHexSpacing
                    ' Assumes each byte cell spans three character widths, and adds half a
                    ' character to start the highlight in the middle of the gap before the digits.
                    Canvas.SetLeft(x, _checkXHexOffset + _checkXHexSpacing * pos * 3 + _checkXHexSpacing / 2)
                    Canvas.SetTop(x, _checkSpacing * (line) - 1)
                End If

                length -= len
                offset += len
            End While

        End If
    End Sub

    ''' <summary>
    ''' Maps a canvas point to an absolute byte offset and the pane it falls in, setting off to -1
    ''' when the point is left of the hex column or the metrics are not set. Only the text-pane
    ''' column is clamped to 0..15.
    ''' </summary>
    Private Sub CalcSelectPosition(ByVal x As Double, ByVal y As Double,
            ByRef off As Long, ByRef SelectMode2 As SelectionPane)
        'Calculate the offset that this mouse position represents
        off = -1
        If _checkSpacing <> 0 Then
            Dim Column As Long = 0
            Dim LineNum As Long = CLng(Math.Floor(y / _checkSpacing))

            'Get the column
            If x >= _checkXHexOffset Then
                If x < _checkXTextOffset Then
                    'In hex
                    SelectMode2 = SelectionPane.Byte
                    ' For example, with a character width of 8 and the hex column starting at 80,
                    ' x = 130 gives floor(50 / 8 / 3) = 2, the third byte of the line.
                    Column = CLng(Math.Floor((x - _checkXHexOffset) / _checkXHexSpacing / 3))
                Else
                    'In text
                    SelectMode2 = SelectionPane.Text
                    ' Subtracts one character width to match the text highlight shift in
                    ' redrawSelection, then clamps so that clicks in the margins map to the first
                    ' or last byte.
                    Column = CLng(Math.Floor((x - _checkXTextOffset - _checkXHexSpacing) / _checkXHexSpacing))
                    'Keep the column within the line
                    If Column > 15 Then
                        Column = 15
                    ElseIf Column < 0 Then
                        Column = 0
                    End If
                End If

                off = GetStatusOffset() + (LineNum * 16) + Column
            End If
        End If
    End Sub

    ''' <summary>
    ''' A left press clears any old selection and records the anchor point; the selection is only
    ''' built once the mouse moves or the button is released.
    ''' </summary>
    Private Sub dmpMouseDn(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            _isMouseDn = True

            SetStatusSelectStart(-1)
            Dim p As Point = e.GetPosition(HexCanvas)
            _previousMousePositionX = p.X
            _previousMousePositionY = p.Y
        End If
    End Sub

    Private Sub dmpMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        UpdateSelection(e)
    End Sub

    Private Sub dmpMouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' UpdateSelection returns True only while a drag is active, so only a release that ends a
        ' drag clears the flag.
        If UpdateSelection(e) Then
            _isMouseDn = False
        End If
    End Sub

    Private Sub dmpMouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        If _isMouseDn Then
            'Cancel the selection, we moused off the control
            SetStatusSelectStart(-1)
            _isMouseDn = False
        End If
    End Sub

    'Returns true if the selection was updated
    Private Function UpdateSelection(ByVal e As MouseEventArgs) As Boolean
        Dim start As Long
        Dim off As Long = 0
        Dim result As Boolean
        Dim x, y As Integer
        Dim md As SelectionPane
        Dim md2 As SelectionPane = Nothing

        If Not _isMouseDn Then
            result = False
        Else
            Dim p As Point = e.GetPosition(HexCanvas)

            'Grab the end position of the selection
            x = CInt(p.X)
            y = CInt(p.Y)

            'Grab the start position of the selection
            start = GetStatusSelectStart()
            md = GetStatusSelectMode()
            ' The start is recomputed from the press anchor on every call, which also sets the
            ' pane in which the drag began.
            CalcSelectPosition(_previousMousePositionX, _previousMousePositionY, start, md)

            SetStatusSelectMode(md)
            SetStatusSelectStart(start)

            If GetStatusSelectStart() >= 0 Then
                'Grab the current position and calculate the length
                CalcSelectPosition(x, y, off, md2)

                ' When the pointer maps to no offset, or to the start byte itself, the selection
                ' is cleared, so a simple click selects nothing.
                If off >= 0 AndAlso GetStatusSelectStart() <> off Then
                    ' A drag that ends before its anchor passes start and off to
                    ' BenchmarkEngine.kjt before the start is stored.
                    If off < GetStatusSelectStart() Then
                        start = GetStatusSelectStart()
                        BenchmarkEngine.kjt(start, off)
                        SetStatusSelectStart(start)
                    End If

                    If GetStatusSelectMode() <> md2 Then
                        SetStatusSelectMode(SelectionPane.Both)
                    End If
                    ' Inclusive length, for example start 10 and end 12 give 3. When the end lies
                    ' in the other pane, the mode is widened to Both.
                    SetStatusSelectLength(off - GetStatusSelectStart() + 1)

                    If GetStatusSelectMode() <> md2 Then
                        SetStatusSelectMode(SelectionPane.Both)
                    End If
                Else
                    'Invalid offset or nothing selected
                    SetStatusSelectStart(-1)
                End If
            End If
            ' Redraws every line, which in turn redraws the selection rectangles.
            RedrawAllOffsets()
            result = True
        End If

        Return result
    End Function

#Region "HasSelection"
    Friend Event HasSelectionChanged As HasSelectionChangedHandler

    Friend Function GetHasSelection() As Boolean
        Return _hasSelection
    End Function

    ''' <summary>
    ''' Fires HasSelectionChanged only when a selection appears or disappears, not on every change
    ''' of start or length.
    ''' </summary>
    Private Sub doHasSelectionChanged()
        Dim prev As Boolean = GetHasSelection()

        _hasSelection = GetStatusSelectStart() >= 0

        If _hasSelection <> prev Then
            RaiseEvent HasSelectionChanged()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Reads the selected bytes from the stream and puts them on the clipboard in a form that
    ''' depends on the pane: tab-separated hex for Byte, dotted ASCII for Text, and the full dump
    ''' layout for Both.
    ''' </summary>
    Friend Sub CopyAsText()
        'Copy the bytes selected; usually intended to be pasted into a hex editor

        If GetStatusSelectStart() >= 0 Then
            Dim startStr As String = String.Empty

            'Bytes => Text
            Dim b(CInt(GetStatusSelectLength() - 1)) As Byte
            ' Moves the stream position; RenderAllOffsets and the searches seek again before they
            ' read, so the move does not affect them.
            _sourceStream.Seek(GetStatusSelectStart(), SeekOrigin.Begin)
            _sourceStream.Read(b, 0, CInt(GetStatusSelectLength()))

            'CopyMode-specific
            Select Case GetStatusSelectMode()
                Case SelectionPane.Both
                    CopyAsHexDump()
                    Exit Sub
                Case SelectionPane.Byte
                    'Each byte as a hex value
                    For i As Integer = 0 To CInt(GetStatusSelectLength() - 1)
                        startStr &= vbTab & b(i).ToString("x2")
                    Next
                    startStr = startStr.Trim
                Case SelectionPane.Text
                    'ASCII String
                    Dim str As String = Encoding.ASCII.GetString(b, 0, b.Length)
                    Dim strUni As String = startStr
                    For Each c As Char In str
                        If Char.IsControl(c) Then
                            'Control character
                            strUni &= ChrW(&HB7)
                        Else
                            strUni &= c
                        End If
                    Next
                    startStr = strUni
                Case Else
                    Throw New BenchmarkEngine.EngineException
            End Select

            Clipboard.SetText(startStr)

        End If
    End Sub

    ''' <summary>
    ''' Copies the selection laid out like the on-screen dump: lines aligned to 16, offset labels in
    ''' the current format, and blanks in the cells before and after the selection.
    ''' </summary>
    Friend Sub CopyAsHexDump()

        If GetStatusSelectStart() >= 0 Then
            Dim off2 As Long
            Dim ux As String
            Dim tx As String

            'Bytes => Text
            Dim b(CInt(GetStatusSelectLength() - 1)) As Byte
            _sourceStream.Seek(GetStatusSelectStart(), SeekOrigin.Begin)
            _sourceStream.Read(b, 0, CInt(GetStatusSelectLength()))

            'Each line: offset, 16 hex values and the text
            Dim startStr As String = String.Empty
            ' Starts from the 16-aligned line that holds the first selected byte. For example,
            ' start 20 with length 5 gives a single line at 16: cells 16 to 19 and 25 to 31 are
            ' blank and cells 20 to 24 are filled.
            off2 = SizeFormatter.AlignDown(GetStatusSelectStart(), 16)
            Dim fakeLen As Long = GetStatusSelectLength()

            While fakeLen > 0
                'Offset
                tx = String.Empty
                ux = String.Empty
                tx = GetStatusOffsetString(off2)
                For i As Integer = 0 To 15
                    If off2 < GetStatusSelectStart() Or off2 >= GetStatusSelectStart() + GetStatusSelectLength() Then
                        'Outside the range of the valid selection
                        tx &= vbTab & "  "
                        ux &= " "
                    Else
                        tx &= vbTab & b(CInt(off2 - GetStatusSelectStart())).ToString("x2")
                        Dim c As Char = ChrW(b(CInt(off2 - GetStatusSelectStart())))
                        If Char.IsControl(c) Then
                            ux &= ChrW(&HB7)
                        Else
                            ux &= c
                        End If
                        ' Only selected bytes count down fakeLen, so the loop ends after the line
                        ' that holds the last selected byte.
                        fakeLen -= 1
                    End If
                    off2 += 1
                Next
                startStr = startStr & tx & "   |   " & ux & System.Environment.NewLine
            End While
            Clipboard.SetText(startStr)

        End If
    End Sub

    Private Sub ChangeFontSize(ByVal delta As Integer)
        Dim size As Integer = _charCount + delta
        ' Sizes outside 8..32 are ignored; the same bounds enable or disable the zoom menu items
        ' in dmpContextMenu.
        If Not (size > 32 Or size < 8) Then
            _charCount = size
            FillViewer()
        End If
    End Sub

#Region "Context menu handlers"
    Private Sub ZoomOutMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ChangeFontSize(-1)
    End Sub

    Private Sub ZoomInMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ChangeFontSize(1)
    End Sub

    Private Sub GotoMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowGotoPanel()
        Logger.elw(ResourceStrings.dyq(726981667), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub FindMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.elw("Context Menu: Find", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ShowFindPanel()
    End Sub

    Private Sub CopyTextMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.elw("Context Menu: Copy String As Shown", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        CopyAsText()
    End Sub

    Private Sub CopyDumpMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.elw("Context Menu: Copy Visual", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        CopyAsHexDump()
    End Sub

    Private Sub DecimalOffsetMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetOffsetFormat(OffsetFormat.Decimal)
    End Sub

    Private Sub HexOffsetMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetOffsetFormat(OffsetFormat.HexDecimal)
    End Sub

    Private Sub SectorOffsetMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SetOffsetFormat(OffsetFormat.Sectors)
    End Sub
#End Region

#Region "Mouse wheel scroll"
    Private Sub dmpScroll(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        If Keyboard.Modifiers = ModifierKeys.Control Then
            ' A test of the sign bit: a clear bit means a zero or positive Delta (wheel away from
            ' the user), which zooms in or scrolls up one line.
            If (e.Delta And Integer.MinValue) = 0 Then
                'increase font size
                ChangeFontSize(1)
            Else
                'decrease font size
                ChangeFontSize(-1)
            End If
            Exit Sub
        End If
        Dim off As Long
        If (e.Delta And Integer.MinValue) = 0 Then
            'Scroll up
            off = _offset - 16
        Else
            'scroll down
            off = _offset + 16
        End If

        ' Moves only when the new offset stays inside the stream; with no stream the wheel only
        ' changes the zoom.
        If _sourceStream IsNot Nothing AndAlso off >= 0 AndAlso off < _sourceStream.Length Then
            RenderAllOffsets(off)
        End If
    End Sub
#End Region

#Region "Context"
    ''' <summary>
    ''' Refreshes the menu state each time it opens: the copy items need a selection, exactly one
    ''' offset format is checked, and zoom stops at 8 and 32.
    ''' </summary>
    Private Sub dmpContextMenu(ByVal sender As Object, ByVal e As ContextMenuEventArgs)
        CopyTextMenuItem.IsEnabled = GetStatusSelectStart() >= 0
        CopyDumpMenuItem.IsEnabled = GetStatusSelectStart() >= 0

        HexOffsetMenuItem.IsChecked = (GetOffsetFormat() = OffsetFormat.HexDecimal)
        DecimalOffsetMenuItem.IsChecked = (GetOffsetFormat() = OffsetFormat.Decimal)
        SectorOffsetMenuItem.IsChecked = (GetOffsetFormat() = OffsetFormat.Sectors)

        'if we can't change the font size any further, disable the menu option
        ZoomInMenuItem.IsEnabled = _charCount + 1 <= 32
        ZoomOutMenuItem.IsEnabled = _charCount - 1 >= 8
    End Sub
#End Region

#Region "GoTo"
    ''' <summary>
    ''' Turns the canvas and the scrollbar back on, which ShowGotoPanel and ShowFindPanel had turned
    ''' off, and lets another pane open.
    ''' </summary>
    Private Sub HidePane(ByVal current As Border)
        'Closes the Go To or Find pane
        dialogOpen = False
        HexCanvas.IsEnabled = True
        ScrollBar.IsEnabled = True
        current.Visibility = System.Windows.Visibility.Hidden
    End Sub

    Friend Sub ShowGotoPanel()
        'Opens the Go To Offset/Sector pane
        If Not dialogOpen Then
            dialogOpen = True
            HexCanvas.IsEnabled = False
            ScrollBar.IsEnabled = False
            GotoPanel.Visibility = System.Windows.Visibility.Visible

            ' Fills all three boxes from the current offset, so each radio choice starts from
            ' where the view is. For example, offset 1536 shows "00000600", "1536" and sector 3.
            GotoHexTextBox.Text = GetStatusOffset().ToString("X8")
            GotoDecimalTextBox.Text = GetStatusOffset().ToString
            GotoSectorTextBox.Text = (GetStatusOffset() \ 512).ToString
        End If
    End Sub

    ''' <summary>
    ''' Parses the chosen box, aligns the result down to 16 and jumps. Any parse or range error
    ''' shows a message box and leaves both the view and the pane open.
    ''' </summary>
    Private Sub doGoTo(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim jump As Long = 0
        Try
            If GotoDecimalRadio.IsChecked Then
                If Not Long.TryParse(GotoDecimalTextBox.Text.Trim, jump) Then
                    Throw New Exception("Invalid Offset")
                End If
            ElseIf GotoHexRadio.IsChecked Then
                ' Relies on VB's "&H" string conversion; text that is not hex throws here and is
                ' reported by the Catch below.
                jump = CLng("&H" & GotoHexTextBox.Text)
            ElseIf GotoSectorRadio.IsChecked Then
                If Not Long.TryParse(GotoSectorTextBox.Text.Trim, jump) Then
                    Throw New Exception("Invalid Offset")
                End If
                ' Sector numbers count 512-byte units, so sector 3 becomes byte 1536.
                jump *= 512
            Else
                Throw New Exception("No valid range selected!")
            End If
            jump = SizeFormatter.AlignDown(jump, 16)
            ' The check runs after alignment, so any offset inside the last partial line is
            ' accepted.
            If jump >= _sourceStream.Length Then
                Throw New Exception("Location out of range")
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("There was an error parsing your input, and no action has been taken." & vbCrLf &
                                          "Error Message: {0}", ex.Message), "Error Parsing Data", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try
        RenderAllOffsets(jump)
        HidePane(GotoPanel)
    End Sub

    Private Sub CancelDoGoTo(ByVal sender As Object, ByVal e As RoutedEventArgs)
        HidePane(GotoPanel)
    End Sub
#End Region

    Private Sub ScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.ScrollEventArgs)
        ' The scrollbar value is the fraction of the stream length set by RenderAllOffsets. For
        ' example, a value of 0.5 on a 1,000,000-byte stream gives offset 500000, already a
        ' multiple of 16.
        Dim off As Long = SizeFormatter.AlignDown(CLng(_sourceStream.Length * e.NewValue), 16)
        RenderAllOffsets(off)
    End Sub

    ''' <summary>
    ''' Clamps the offset to [0, max(Length - 16, 0)] and aligns it down to 16. For example, with
    ''' Length 100, a request of 200 becomes 84 and then 80. The window buffer is then reloaded and
    ''' every line redrawn.
    ''' </summary>
    Private Sub RenderAllOffsets(ByVal off As Long)
        If _sourceStream IsNot Nothing Then
            'Keep the offset within the stream
            Dim maxOff As Long = Math.Max(_sourceStream.Length - 16, 0)
            Dim clamped As Long = 0
            If off > maxOff Then
                clamped = maxOff
            ElseIf off < 0 Then
                clamped = 0
            Else
                clamped = off
            End If
            off = SizeFormatter.AlignDown(clamped, 16)
            _offset = off
            ' Keeps the scrollbar as a 0..1 fraction of the stream, the inverse of
            ' ScrollBar_Scroll; an empty stream is pinned at 0 so nothing is divided by zero.
            ScrollBar.Value = If(_sourceStream.Length > 0, off / _sourceStream.Length, 0)
            _sourceStream.Seek(off, SeekOrigin.Begin)
            ' Clearing first makes bytes past the stream end read as zero instead of data left
            ' over from an earlier window.
            Array.Clear(_bytesReplaceValue, 0, _bytesReplaceValue.Length)
            _sourceStream.Read(_bytesReplaceValue, 0, _bytesReplaceValue.Length)
            ' Before the first layout there are no TextBlocks, so FillViewer builds them and draws
            ' them itself.
            If _lines.Count = 0 Then
                FillViewer()
                Exit Sub
            End If
            RedrawAllOffsets()
        End If
    End Sub

#Region "Find"

    Friend Sub ShowFindPanel()
        If Not dialogOpen Then
            dialogOpen = True
            HexCanvas.IsEnabled = False
            ScrollBar.IsEnabled = False

            FindPanel.Visibility = System.Windows.Visibility.Visible

            ' Find Previous is only offered when there is data above the current top line.
            FindPreviousButton.IsEnabled = GetStatusOffset() > 0
        End If
    End Sub

    ''' <summary>
    ''' Fills SearchArrays from the Find pane and returns False after showing the error when the
    ''' input is empty or no encoding is chosen. Text mode adds one pattern per checked encoding,
    ''' with Encoding.Unicode giving UTF-16 little-endian.
    ''' </summary>
    Private Function getSearches() As Boolean

        Try
            If FindTextRadio.IsChecked Then

                Dim listt As New List(Of Byte())

                Dim strng As String = FindTextBox.Text
                If String.IsNullOrEmpty(strng) Then Throw New Exception("Search value can't be empty")

                If FindAsciiCheck.IsChecked Then
                    listt.Add(Encoding.ASCII.GetBytes(strng))
                End If
                If FindUtf8Check.IsChecked Then
                    listt.Add(Encoding.UTF8.GetBytes(strng))
                End If
                If FindUnicodeCheck.IsChecked Then
                    listt.Add(Encoding.Unicode.GetBytes(strng))
                End If
                If listt.Count = 0 Then Throw New Exception("No search encoding selected! Please select at least one encoding to search for!")

                SearchArrays = listt.ToArray
            ElseIf FindHexRadio.IsChecked Then
                ReDim SearchArrays(0)
                ' The hex text goes through BenchmarkEngine.kjc, and an empty result is rejected.
                SearchArrays(0) = BenchmarkEngine.kjc(FindHexTextBox.Text)
                If SearchArrays(0).Length = 0 Then Throw New Exception("No hexadecimal string supplied!")
            ElseIf FindNonZeroRadio.IsChecked Then
                SearchArrays = Nothing
            Else
                Throw New BenchmarkEngine.EngineException
            End If
        Catch ex As Exception
            MessageBox.Show(owner:=gy.cvc, messageBoxText:=ex.Message, caption:="Error Parsing Data", button:=MessageBoxButton.OK, icon:=MessageBoxImage.Stop)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Scans forward from the line after the current top line and sets SearchContext to the first
    ''' match, or -1. Each pass reads a 262144-byte block plus up to sl extra bytes, so a pattern
    ''' that starts near the end of a block can still be matched in full; match starts are only
    ''' taken within the block itself.
    ''' </summary>
    Private Sub doNextSearch(ByVal o As Object)
        SearchContext = -1
        Dim i, j, y As Long
        Dim b As Byte()
        Dim bl As Long
        Dim z As Integer
        Dim sl As Long = 0
        Dim x As Long
        Dim sa As Byte()
        Dim isFound As Boolean
        'Get the largest search value
        'Note: This is for header/footer support, in the event they get into a read buffer split scenario
        If SearchArrays IsNot Nothing Then
            For z = 0 To SearchArrays.Length - 1
                sl = Math.Max(sl, SearchArrays(z).Length)
            Next
        End If
        'make buffer of block size + longest search item
        ReDim b(CInt(262144 + sl))
        'Read block after block beginning after the current line
        'continuing until we've covered all space
        i = GetStatusOffset() + 16
        ' Bytes left to scan, used as the denominator of the progress percentage.
        Dim m As Long = _sourceStream.Length - i
        x = 0
        While i < _sourceStream.Length And SearchContext < 0
            ' If ajz.jtn is true, the search returns at once and SearchContext stays -1.
            If ajz.jtn Then Exit Sub
            'Update the status every 256 reads
            x += 1
            If (x And 255) = 0 Then
                ajz.jtx(String.Format("Full Hexdump search, {0:0.00%} read",
                                      (i - GetStatusOffset() - 16) / m))
            End If
            'Size of the next block
            bl = Math.Min(_sourceStream.Length - i, 262144)
            If bl <= 0 Then Exit While
            'Read the block from the stream
            _sourceStream.Seek(i, SeekOrigin.Begin)
            Dim rl As Long = _sourceStream.Read(b, 0, CInt(Math.Min(_sourceStream.Length - i, 262144 + sl)))
            If SearchArrays Is Nothing Then
                'Skip the block at once if it holds only zeros
                Dim isZero As Boolean = False
                Trace.Assert(bl <= b.Length)
                If bl = 0 Then
                    isZero = True
                ElseIf b(0) <> 0 Then
                    isZero = False
                ElseIf bl = 1 Then
                    isZero = True
                Else
                    Dim handle As GCHandle = GCHandle.Alloc(b, GCHandleType.Pinned)
                    Dim first As IntPtr = handle.AddrOfPinnedObject()
                    ' Compares the buffer with itself shifted by one byte over bl - 1 bytes; a
                    ' result of 0 is taken to mean all bytes equal b(0), which is already known to
                    ' be 0.
                    Dim cmp As Integer = NativeMemory.eqf(first, New IntPtr(first.ToInt64() + 1), New IntPtr(bl - 1))
                    handle.Free()
                    isZero = cmp = 0
                End If
                If Not isZero Then
                    'Check if a new run begins
                    For j = 0 To bl - 1
                        If b(CInt(j)) <> 0 Then
                            SearchContext = i + j
                            Exit For
                        End If
                    Next
                End If
            Else
                For j = 0 To bl - 1
                    Dim test As Byte = b(CInt(j))
                    'Check each search until we find a match
                    For z = 0 To SearchArrays.Length - 1
                        sa = SearchArrays(z)
                        ' A match must fit within the bytes actually read (rl). This also keeps
                        ' the y loop from running past the end of the stream.
                        If sa(0) = test AndAlso j + sa.Length <= rl Then
                            isFound = True
                            For y = 1 To sa.Length - 1
                                If b(CInt(j + y)) <> sa(CInt(y)) Then
                                    isFound = False
                                    Exit For
                                End If
                            Next
                            If isFound Then
                                SearchContext = i + j
                                ' The first pattern that matches at position j wins; the outer
                                ' check then stops the byte loop as well.
                                Exit For
                            End If
                        End If
                    Next
                    'Exit search loop across bytes if we found the result
                    If SearchContext >= 0 Then Exit For
                Next
            End If
            i += 262144
        End While

        If SearchContext >= _sourceStream.Length Then SearchContext = -1
    End Sub

    ''' <summary>
    ''' Scans backward one 262144-byte block at a time, starting with the block that ends at the
    ''' current offset, and inside each block checks positions from last to first. The first hit is
    ''' therefore the closest one before the offset.
    ''' </summary>
    Private Sub doPrevSearch(ByVal o As Object)
        SearchContext = -1
        Dim i, j, y As Long
        Dim b As Byte()
        Dim bl As Long
        Dim z As Integer
        Dim sl As Long = 0
        Dim x As Long
        Dim sa As Byte()
        Dim isFound As Boolean
        'Get the largest search value
        'Note: This is for header/footer support, in the event they get into a read buffer split scenario
        If SearchArrays IsNot Nothing Then
            For z = 0 To SearchArrays.Length - 1
                sl = Math.Max(sl, SearchArrays(z).Length)
            Next
        End If
        'make buffer of block size + longest search item
        ReDim b(CInt(262144 + sl))
        'Read block after block backwards, beginning before the current position
        'continuing until we've covered all space
        i = GetStatusOffset() - 262144
        x = 0
        Do
            If ajz.jtn Then Exit Sub
            'Update the status every 256 reads
            x += 1
            If (x And 255) = 0 Then
                ' Progress is the share of the distance back to offset 0 that has been covered.
                ' Find Previous is only enabled when the offset is above 0, so the division is not
                ' by zero.
                ajz.jtx(String.Format("Full Hexdump search, {0:0.00%} read",
                                      (1 - (i / GetStatusOffset()))))
            End If
            'Size of the next block
            bl = 262144
            If i < 0 Then
                bl += i
                i = 0
                If bl <= 0 Then Exit Do
            End If

            'Read the block from the stream
            _sourceStream.Seek(i, SeekOrigin.Begin)
            ' Reads sl bytes beyond the block, so a match that starts in the block but crosses
            ' into the next one, or past the original offset, is still seen whole.
            Dim rl As Long = _sourceStream.Read(b, 0, CInt(Math.Min(_sourceStream.Length - i, bl + sl)))

            If SearchArrays Is Nothing Then
                'Skip the block at once if it holds only zeros
                Dim isZero As Boolean = False
                Trace.Assert(bl <= b.Length)
                If bl = 0 Then
                    isZero = True
                ElseIf b(0) <> 0 Then
                    isZero = False
                ElseIf bl = 1 Then
                    isZero = True
                Else
                    Dim handle As GCHandle = GCHandle.Alloc(b, GCHandleType.Pinned)
                    Dim first As IntPtr = handle.AddrOfPinnedObject()
                    Dim cmp As Integer = NativeMemory.eqf(first, New IntPtr(first.ToInt64() + 1), New IntPtr(bl - 1))
                    handle.Free()
                    isZero = cmp = 0
                End If
                If Not isZero Then
                    'Check where the last run ends
                    For j = bl - 1 To 0 Step -1
                        If b(CInt(j)) <> 0 Then
                            SearchContext = i + j
                            Exit For
                        End If
                    Next
                End If
            Else
                For j = bl - 1 To 0 Step -1
                    Dim test As Byte = b(CInt(j))
                    'Check each search until we find a match
                    For z = 0 To SearchArrays.Length - 1
                        sa = SearchArrays(z)
                        If sa(0) = test AndAlso j + sa.Length <= rl Then
                            isFound = True
                            For y = 1 To sa.Length - 1
                                If b(CInt(j + y)) <> sa(CInt(y)) Then
                                    isFound = False
                                    Exit For
                                End If
                            Next
                            If isFound Then
                                SearchContext = i + j
                                Exit For
                            End If
                        End If
                    Next
                    'Exit search loop across bytes if we found the result
                    If SearchContext >= 0 Then Exit For
                Next
            End If
            ' After the clamped first block, i becomes -262144 and the loop condition ends the
            ' scan.
            i -= 262144
        Loop While i > -262144 And SearchContext < 0

        'Exit if not found
        If SearchContext >= _sourceStream.Length Then SearchContext = -1
        If SearchContext < 0 Then SearchContext = -1
    End Sub

    Private Sub doDisplaySearch()
        If SearchContext >= 0 Then
            ' A hit becomes the top line after RenderAllOffsets aligns it down to 16, so the match
            ' is somewhere on the first line shown. The pane closes whether or not a match was
            ' found.
            RenderAllOffsets(SearchContext)
        Else
            MessageBox.Show(gy.cvc, "Search Complete, Search Phrase was not found", "Search Complete", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        HidePane(FindPanel)

    End Sub

    Private Sub FindNextButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If getSearches() Then
            ' doNextSearch runs through ajz.jtw, and doDisplaySearch then acts on the
            ' SearchContext the search left behind.
            ajz.jtw(AddressOf doNextSearch, Nothing, True, "Searching Entire File")
            doDisplaySearch()
        End If
    End Sub

    Private Sub doSearchPrev(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not getSearches() Then Exit Sub
        ajz.jtw(AddressOf doPrevSearch, Nothing, True, "Searching Entire File")
        doDisplaySearch()
    End Sub

    Private Sub FindCloseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        HidePane(FindPanel)
    End Sub

#End Region

#Region "Keyboard shortcuts"
    'Hook the key press while the control is loaded
    Private Sub HexEditorControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' KeyPressed is passed to gy.cvc.kuo on Loaded and to gy.cvc.kup on Unloaded; the two
        ' calls come as a pair.
        gy.cvc.kuo(AddressOf KeyPressed)
    End Sub

    Private Sub HexEditorControl_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        gy.cvc.kup(AddressOf KeyPressed)
    End Sub

    Private Sub KeyPressed(ByVal e As KeyEventArgs)
        ' Shortcuts only act while the canvas is visible. Each branch is tested on its own, and a
        ' handled key is marked so it is not processed again.
        If HexCanvas.IsVisible Then
            If e.Key = Key.G AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                'goto dialog
                ShowGotoPanel()
                e.Handled = True
            End If

            If e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                ShowFindPanel()
                e.Handled = True
            End If

            If e.Key = Key.C AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                CopyAsText()
                e.Handled = True
            End If
            If e.Key = Key.Up Then
                If _offset > 0 Then
                    RenderAllOffsets(_offset - 16)
                End If
                e.Handled = True
            End If
            If e.Key = Key.Down Then
                If _sourceStream IsNot Nothing AndAlso _offset + 16 < _sourceStream.Length Then
                    RenderAllOffsets(_offset + 16)
                End If
                e.Handled = True
            End If

            ' One page is every visible line, so 25 lines move 400 bytes.
            Dim length As Long = _lines.Count * 16L

            If (e.Key = Key.PageUp And Keyboard.Modifiers = ModifierKeys.Control) Or e.Key = Key.Home Then
                RenderAllOffsets(0)
                e.Handled = True
            End If
            ' Plain Page Up goes back one page, or to 0 when less than a page lies above.
            If e.Key = Key.PageUp And Keyboard.Modifiers <> ModifierKeys.Control Then
                If _offset - length > 0 Then
                    RenderAllOffsets(_offset - length)
                Else
                    RenderAllOffsets(0)
                End If
                e.Handled = True
            End If

            If (e.Key = Key.PageDown And Keyboard.Modifiers = ModifierKeys.Control) Or e.Key = Key.End Then
                ' Aims at the last full page; RenderAllOffsets clamps a negative result to 0 when
                ' the stream is shorter than a page.
                If _sourceStream IsNot Nothing Then RenderAllOffsets(_sourceStream.Length - length)
                e.Handled = True
            End If
            ' Page Down moves forward one page, or to the last page when the next page would start
            ' past the end.
            If e.Key = Key.PageDown And Keyboard.Modifiers <> ModifierKeys.Control Then
                'Page down
                If _sourceStream IsNot Nothing AndAlso _offset + length < _sourceStream.Length Then
                    RenderAllOffsets(_offset + length)
                ElseIf _sourceStream IsNot Nothing Then
                    RenderAllOffsets(_sourceStream.Length - length)
                End If
                e.Handled = True
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Both events pass no arguments; listeners read the state back through GetHasSelection and
    ''' GetOffsetFormat.
    ''' </summary>
    Friend Delegate Sub HasSelectionChangedHandler()
    Friend Delegate Sub OffsetFormatChangedHandler()
End Class
End Namespace
