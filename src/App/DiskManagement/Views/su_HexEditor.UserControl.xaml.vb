' Shows a Stream as a hex dump on a WPF canvas, one TextBlock per row, each row holding an
' address, sixteen hex bytes and their ASCII text, with three separator lines. ScrollTo reads up
' to 16384 bytes from a 16-aligned offset into _buffer, and RebuildLines (or an in-place reformat
' of existing rows) renders that window. _bufferOffset, _buffer and the measured column positions
' are shared by row formatting, mouse hit-testing and selection drawing. Mouse drags set a
' selection start, length and kind, which is drawn as rectangles behind the text and can be copied
' to the clipboard. The goto panel, keyboard and wheel navigation, the scroll bar and a chunked
' forward or backward search run as a background task all end in ScrollTo.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes


Namespace App.DiskManagement.Views
Partial Public NotInheritable Class HexViewer
    Inherits UserControl


    ''' <summary>
    ''' Shared by every instance: ApplyTheme replaces these with theme brushes. Any line or
    ''' rectangle created afterwards, in any instance, picks up the replacement.
    ''' </summary>
    Private Shared _separatorBrush As New SolidColorBrush(Colors.DarkBlue)
    Private Shared _selectionBrush As New SolidColorBrush(Colors.Wheat)


    ''' <summary>
    ''' Tries three font family names in turn and keeps the first that constructs without throwing.
    ''' If none does, the control cannot be built. It then applies the theme and runs a measure and
    ''' arrange pass at unbounded size immediately, for both the control and DumpCanvas.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' _fontFamily is an instance field that starts as Nothing, so this first attempt always
        ' runs.
        If _fontFamily Is Nothing Then
            Try
                _fontFamily = New FontFamily(StringLookup.GetString(750702720))
            Catch

            End Try
        End If

        If _fontFamily Is Nothing Then
            Try
                _fontFamily = New FontFamily(StringLookup.GetString(750702737))
            Catch

            End Try
        End If

        If _fontFamily Is Nothing Then
            Try
                _fontFamily = New FontFamily(StringLookup.GetString(750702844))
            Catch

            End Try
        End If

        If _fontFamily Is Nothing Then
            Throw New InvalidOperationException(StringLookup.GetString(750702794))
        End If

        ' Runs after the font is chosen but before any rows exist, so the separator lines get
        ' their theme stroke before RebuildLines first adds them to the canvas.
        ApplyTheme()


        Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Arrange(New Rect(0, 0, DesiredSize.Width, DesiredSize.Height))

        DumpCanvas.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        DumpCanvas.Arrange(New Rect(0, 0, DumpCanvas.DesiredSize.Width, DumpCanvas.DesiredSize.Height))

    End Sub

    Private _stream As Stream
    Public Function GetStream() As Stream
        Return _stream
    End Function
    ''' <summary>
    ''' Replacing the stream always shows it from offset 0 and rebuilds or reformats every row.
    ''' </summary>
    Public Sub SetStream(a As Stream)
        _stream = a
        ScrollTo(0L)
    End Sub

    ''' <summary>
    ''' Clamps the offset to [0, Length-16], aligns it down to a row boundary, moves the scroll bar
    ''' to the matching fraction and refills _buffer from that offset. Example: Length 1000 and
    ''' offset 995 give 984, then 976, and a scroll bar value of 0.976. An empty stream only resets
    ''' the offset to 0 and reads nothing.
    ''' </summary>
    Private Sub ScrollTo(offset As Long)
        If GetStream() IsNot Nothing = True Then
            If GetStream().Length = 0 Then
                offset = 0L
                _bufferOffset = offset
            Else
                offset = Clamp(offset, 0L, Math.Max(0L, GetStream().Length - 16L))
                offset = Alignment.AlignDown(offset, 16L)
                _bufferOffset = offset
                ' The scroll bar is driven as a 0..1 fraction of the stream length;
                ' PositionScrollBar_Scroll maps it back the same way.
                PositionScrollBar.Value = offset / GetStream().Length

                GetStream().Seek(offset, SeekOrigin.Begin)
                ' The read count is ignored. Row formatting instead compares each byte's absolute
                ' position against the stream length to decide what to show.
                GetStream().Read(_buffer, 0, _buffer.Length)
            End If

            ' No rows yet means the canvas layout has not been built, so a full rebuild is needed.
            ' Otherwise only the text of each existing row changes, because row count and font
            ' stay the same.
            If _lines.Count = 0 Then
                RebuildLines()
            Else
                For lima = 0L To _lines.Count - 1
                    ' Row i shows the sixteen buffer bytes starting at 16*i; the buffer holds 1024
                    ' rows, which is RebuildLines' row cap.
                    _lines(CInt(lima)).Text = FormatLine(16L * lima)
                Next

                UpdateSelectionHighlight()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tests the maximum first, so if minimum exceeds maximum the maximum wins.
    ''' </summary>
    Private Shared Function Clamp(value As Long, minimum As Long, maximum As Long) As Long
        If value > maximum Then
            Return maximum
        ElseIf value < minimum Then
            Return minimum
        Else
            Return value
        End If
    End Function

    Friend Delegate Sub SelectionChangedHandler()
    Friend Delegate Sub DisplayModeChangedHandler()

    ''' <summary>
    ''' Raised only after an actual mode change, once the rows have been rebuilt with the new
    ''' address format.
    ''' </summary>
    Friend Event DisplayModeChanged As DisplayModeChangedHandler
    ''' <summary>
    ''' Starts at the enum's default value.
    ''' </summary>
    Private _displayMode As DisplayMode = Nothing
    Friend Function GetDisplayMode() As DisplayMode
        Return _displayMode
    End Function
    Friend Sub SetDisplayMode(a As DisplayMode)
        If a <> _displayMode Then
            _displayMode = a

            ' A full rebuild rather than a reformat, because the address width changes the column
            ' positions and may change the font size that fits.
            RebuildLines()

            RaiseEvent DisplayModeChanged()
        End If
    End Sub

    ''' <summary>
    ''' Formats the absolute byte address of a row in the current display mode. Any other mode value
    ''' throws.
    ''' </summary>
    Private Function FormatAddress(a As Long) As String
        Select Case GetDisplayMode()
            Case DisplayMode.[Decimal]
                Return String.Format(StringLookup.GetString(750676034), a)
            Case DisplayMode.Hex
                Return String.Format(StringLookup.GetString(750702800), a)
            Case DisplayMode.Lsn
                ' Splits the address into 512-byte sector and offset within the sector. Example:
                ' 1300 gives sector 2, byte 276.
                Return String.Format(StringLookup.GetString(750702625), a >> 9, a And 511)
        End Select

        Throw New Common.ExportException()
    End Function

    ''' <summary>
    ''' Absolute stream offset of the first displayed byte. After a ScrollTo on a non-empty stream
    ''' it is always a multiple of 16.
    ''' </summary>
    Private _bufferOffset As Long = 0
    Friend Function GetBufferOffset() As Long
        Return _bufferOffset
    End Function


    ''' <summary>
    ''' 16384 bytes is 1024 rows of 16, matching the row cap in RebuildLines, so every visible row
    ''' indexes inside the buffer.
    ''' </summary>
    Private _buffer(0 To 16384 - 1) As Byte
    Private _lines As New List(Of TextBlock)
    ''' <summary>
    ''' Current font size in points. The menu, Ctrl+wheel and RebuildLines' shrink loop keep it
    ''' within 8..32.
    ''' </summary>
    Private _fontSize As Integer = 14

    ''' <summary>
    ''' Each brush is looked up as a resource and applied only when found as a SolidColorBrush, so
    ''' missing keys leave the current brushes in place. Foreground is read by RebuildLines when it
    ''' creates rows, which is why OnThemeChanged rebuilds afterwards.
    ''' </summary>
    Private Sub ApplyTheme()
        Dim backgroundBrush = TryCast(TryFindResource(StringLookup.GetString(750702603)), SolidColorBrush)
        Dim separatorBrush = TryCast(TryFindResource(StringLookup.GetString(750702700)), SolidColorBrush)
        Dim selectionBrush = TryCast(TryFindResource(StringLookup.GetString(750673935)), SolidColorBrush)
        Dim textBrush = TryCast(TryFindResource(StringLookup.GetString(750702708)), SolidColorBrush)

        If backgroundBrush IsNot Nothing Then
            DumpCanvas.Background = backgroundBrush
        End If

        If separatorBrush IsNot Nothing Then
            _separatorBrush = separatorBrush
            _addressLine.Stroke = separatorBrush
            _hexLine.Stroke = separatorBrush
            _textLine.Stroke = separatorBrush
        End If

        If selectionBrush IsNot Nothing Then
            _selectionBrush = selectionBrush
        End If

        If textBrush IsNot Nothing Then
            Foreground = textBrush
        End If
    End Sub


    ''' <summary>
    ''' Ignores resizes while there is no data, because RebuildLines has nothing to lay out.
    ''' </summary>
    Private Sub DumpCanvas_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If GetStream() IsNot Nothing = True AndAlso GetStream().Length <> 0 Then
            RebuildLines()
        End If
    End Sub

    ''' <summary>
    ''' Clears the canvas, then measures one reference row to fix the character width, column edges
    ''' and line height. It shrinks the font until that row fits, creates as many rows as fit
    ''' vertically (at most 1024), re-adds the three separators and fills every row. Children.Clear
    ''' also removes the separator lines and selection rectangles, so both are re-added here.
    ''' </summary>
    Private Sub RebuildLines()
        If GetStream() IsNot Nothing = False Then Exit Sub

        DumpCanvas.Children.Clear()
        _lines.Clear()


        Dim lineCount = CInt(DumpCanvas.ActualHeight - 1)
        Dim lineLength = CInt(DumpCanvas.ActualWidth - 1)

        ' A canvas of one pixel or less in either direction has not been laid out yet, so nothing
        ' is built.
        If lineCount <= 0 Or lineLength <= 0 Then Exit Sub


        Dim lineWidth As Double
        ' Each pass measures growing prefixes of row 0: the sample string gives the per-character
        ' width, address plus gap gives where hex starts, the hex column gives where text starts,
        ' and the full row gives height and width. The font size shrinks one point per pass until
        ' the row fits with 3 pixels spare or 8 points is reached. The shrink persists in
        ' _fontSize.
        Do
            With New TextBlock() With {.FontSize = _fontSize, .FontFamily = _fontFamily, .Padding = New Thickness(0), .Margin = New Thickness(0), .Foreground = Foreground}

                .Text = StringLookup.GetString(750652441)
                .Measure(New Size(Double.MaxValue, Double.MaxValue)) : _charWidth = .DesiredSize.Width

                .Text = FormatAddress(0) & StringLookup.GetString(750669575)
                .Measure(New Size(Double.MaxValue, Double.MaxValue)) : _hexLeft = .DesiredSize.Width

                .Text &= StringLookup.GetString(750669575) & FormatHexColumn(0) & StringLookup.GetString(750669575)
                .Measure(New Size(Double.MaxValue, Double.MaxValue)) : _textLeft = .DesiredSize.Width
                ' The middle separator is drawn halfway between the hex start and the text start.
                _hexMiddle = (_hexLeft + _textLeft) / 2

                .Text &= StringLookup.GetString(750669575) & FormatTextColumn(0)
                .Measure(New Size(Double.MaxValue, Double.MaxValue)) : _lineHeight = .DesiredSize.Height
                lineWidth = .DesiredSize.Width
            End With


            If lineWidth + 3 <= DumpCanvas.ActualWidth Or _fontSize <= 8 Then Exit Do
            _fontSize -= 1
        Loop

        If _lineHeight = 0 Then Exit Sub

        ' Row count is the whole number of line heights that fit. Example: a canvas 400 high with
        ' 17.5 per line gives 22 rows.
        For lima = 0 To CInt(Math.Floor(DumpCanvas.ActualHeight / _lineHeight)) - 1
            Dim lineBlock As New TextBlock() With {.FontSize = _fontSize, .FontFamily = _fontFamily, .Padding = New Thickness(0), .Margin = New Thickness(0), .Foreground = Foreground}
            _lines.Add(lineBlock)
            DumpCanvas.Children.Add(lineBlock)

            Canvas.SetLeft(lineBlock, 0)
            Canvas.SetTop(lineBlock, _lineHeight * lima)

            ' Capped at 1024 rows, which is exactly what the 16384-byte _buffer can feed.
            If _lines.Count = 1024 Then Exit For
        Next


        DumpCanvas.Children.Add(_addressLine)
        With _addressLine
            ' Rounding to a whole pixel and stepping back half the stroke keeps a 1-pixel line on
            ' a single device pixel column next to the column it separates.
            .X1 = CInt(_hexLeft) - .StrokeThickness / 2
            .X2 = .X1
            .Y1 = 0
            .Y2 = DumpCanvas.ActualHeight
        End With

        DumpCanvas.Children.Add(_hexLine)
        With _hexLine
            .X1 = CInt(_hexMiddle) - .StrokeThickness / 2
            .X2 = .X1
            .Y1 = 0
            .Y2 = DumpCanvas.ActualHeight
        End With

        DumpCanvas.Children.Add(_textLine)
        With _textLine
            .X1 = CInt(_textLeft) - .StrokeThickness / 2
            .X2 = .X1
            .Y1 = 0
            .Y2 = DumpCanvas.ActualHeight
        End With

        For lima = 0L To _lines.Count - 1
            _lines(CInt(lima)).Text = FormatLine(16L * lima)
        Next

        ' The old selection rectangles were cleared with the canvas children, so they are
        ' recreated for the new geometry.
        UpdateSelectionHighlight()
    End Sub
    ''' <summary>
    ''' lsi is an index into _buffer, not a stream offset. Bytes at or past the end of the stream
    ''' get a filler string instead of hex, so the last row keeps its width. The leading separator
    ''' of the first byte is trimmed away.
    ''' </summary>
    Private Function FormatHexColumn(lsi As Long) As String 'lsi should be a multiple of 16
        Dim a As String = String.Empty
        For lima = lsi To lsi + 16 - 1
            If lima + GetBufferOffset() >= GetStream().Length Then      'end of stream
                a &= StringLookup.GetString(750702677)
            Else
                a &= StringLookup.GetString(750669575) & _buffer(lima).ToString(StringLookup.GetString(750703019))
            End If
        Next

        Return a.Trim()
    End Function
    ''' <summary>
    ''' Decodes 16 buffer bytes as ASCII, where bytes above 127 become '?'. Control characters
    ''' become a replacement string, and positions past the end of the stream are dropped, so the
    ''' last row's text can be shorter than 16.
    ''' </summary>
    Private Function FormatTextColumn(lsi As Long) As String
        Dim ansi = System.Text.Encoding.ASCII.GetString(_buffer, CInt(lsi), 16)

        Dim a As String = String.Empty
        For lima = 0 To 15
            Dim c = ansi(lima)

            If lsi + lima + GetBufferOffset() < GetStream().Length Then
                If Char.IsControl(c) = True Then
                    a &= StringLookup.GetString(750667500)
                Else
                    a &= c
                End If
            End If
        Next

        Return a
    End Function
    Private Function FormatLine(lsi As Long) As String
        ' The address is absolute (buffer offset plus lsi), while the hex and text columns index
        ' the buffer by lsi alone.
        Return String.Format(StringLookup.GetString(750703010), FormatAddress(GetBufferOffset() + lsi), FormatHexColumn(lsi), FormatTextColumn(lsi))
    End Function


    ''' <summary>
    ''' Created once with the shared brush at construction; RebuildLines re-adds and repositions
    ''' them after every clear.
    ''' </summary>
    Private _addressLine As New Line With {.SnapsToDevicePixels = True, .StrokeThickness = 1, .Stroke = _separatorBrush}
    Private _hexLine As New Line With {.SnapsToDevicePixels = True, .StrokeThickness = 1, .Stroke = _separatorBrush}
    Private _textLine As New Line With {.SnapsToDevicePixels = True, .StrokeThickness = 1, .Stroke = _separatorBrush}
    Private _fontFamily As FontFamily = Nothing
    Private _charWidth As Double
    Private _lineHeight As Double
    Private _hexLeft As Double
    Private _hexMiddle As Double
    Private _textLeft As Double


    ''' <summary>
    ''' -1 means no selection. Otherwise this is an absolute stream offset, and _selectionLength
    ''' counts bytes inclusively from it.
    ''' </summary>
    Private _selectionStart As Long = -1
    ''' <summary>
    ''' Records which column the drag touched: hex, text, or both when the drag crossed columns.
    ''' </summary>
    Private _selectionKind As SelectionKind = SelectionKind.Both
    Private _selectionLength As Long = 0
    Private _selectionRects As New List(Of Rectangle)
    ''' <summary>
    ''' Removes the previous rectangles, clips the selection to the visible slice [bufferOffset,
    ''' bufferOffset + rows*16), then draws one rectangle per row per selected column. Example: 10
    ''' rows at offset 256 with a selection of 40 bytes from 240 becomes 24 bytes from slice index
    ''' 0. A selection wholly outside the slice ends with a length of zero or less, and nothing is
    ''' drawn.
    ''' </summary>
    Private Sub UpdateSelectionHighlight()
        For i = 0 To _selectionRects.Count - 1
            If DumpCanvas.Children.Contains(_selectionRects(i)) = True Then
                DumpCanvas.Children.Remove(_selectionRects(i))
            End If
        Next
        _selectionRects.Clear()

        If GetSelectionStart() < 0 Then Exit Sub


        Dim fileSliceStart = GetBufferOffset()
        Dim fileSliceEnd = fileSliceStart + _lines.Count * 16L

        Dim selStart = GetSelectionStart() - fileSliceStart
        Dim selLength = GetSelectionLength()

        If selStart < 0 Then
            Dim selOffset = -selStart
            selStart = 0
            selLength -= selOffset
        End If

        Dim selEnd = selStart + selLength
        Dim fileSliceLength = fileSliceEnd - fileSliceStart
        If selEnd > fileSliceLength Then
            Dim selOverhang = selEnd - fileSliceLength
            selLength -= selOverhang
        End If


        ' Walks the clipped range one row at a time. Example: start 20 and length 30 draw row 1
        ' columns 4..15, then all of row 2, then row 3 columns 0..1.
        While selLength > 0
            Dim lineIndex As Integer = selStart \ 16
            Dim hexIndex As Integer = selStart - lineIndex * 16
            Dim length = CInt(Math.Min(selLength, 16 - hexIndex))

            'r1 region in text, r2 region in hex
            If GetSelectionKind() = SelectionKind.Text Or GetSelectionKind() = SelectionKind.Both Then
                Dim r1 As New Rectangle
                r1.Fill = _selectionBrush
                DumpCanvas.Children.Add(r1)
                _selectionRects.Add(r1)

                ' ZIndex -1 places the highlight behind the row TextBlocks so the text stays
                ' readable.
                Panel.SetZIndex(r1, -1)
                r1.Height = _lineHeight + 2
                r1.Width = length * _charWidth
                ' Text characters start one character width after _textLeft, past the gap that
                ' precedes the text column.
                Canvas.SetLeft(r1, _textLeft + _charWidth * (hexIndex + 1))
                Canvas.SetTop(r1, _lineHeight * lineIndex - 1)
            End If

            If GetSelectionKind() = SelectionKind.Binary Or GetSelectionKind() = SelectionKind.Both Then
                Dim r2 As New Rectangle
                r2.Fill = _selectionBrush
                DumpCanvas.Children.Add(r2)
                _selectionRects.Add(r2)

                Panel.SetZIndex(r2, -1)
                r2.Height = _lineHeight + 2
                ' Each byte takes three characters in the hex column (separator plus two digits),
                ' so widths and offsets scale by 3. The half-character shift centres the box on
                ' the digits.
                r2.Width = length * 3 * _charWidth
                Canvas.SetLeft(r2, _hexLeft + _charWidth * hexIndex * 3 + _charWidth / 2)
                Canvas.SetTop(r2, _lineHeight * lineIndex - 1)
            End If

            selLength -= length
            selStart += length
        End While
    End Sub

    Private _isSelecting As Boolean = False
    Private _selectAnchorX As Double
    Private _selectAnchorY As Double
    ''' <summary>
    ''' Starts a drag: takes focus, which OnHostKeyPressed requires, clears any selection and
    ''' records the anchor point. The selection itself is resolved only on move or release.
    ''' </summary>
    Private Sub DumpCanvas_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton <> MouseButton.Left Then Exit Sub

        Focus()
        _isSelecting = True
        SetSelectionStart(-1)

        With e.GetPosition(DumpCanvas)
            _selectAnchorX = .X
            _selectAnchorY = .Y
        End With
    End Sub
    Private Sub DumpCanvas_MouseMove(sender As Object, e As MouseEventArgs)
        UpdateSelectionFromMouse(e)
    End Sub
    Private Sub DumpCanvas_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' UpdateSelectionFromMouse returns False when no drag is in progress, so a release without
        ' a prior press does nothing.
        If UpdateSelectionFromMouse(e) = False Then Exit Sub
        _isSelecting = False
    End Sub
    ''' <summary>
    ''' Leaving the canvas mid-drag discards the selection. The rows and highlight are not redrawn
    ''' here.
    ''' </summary>
    Private Sub DumpCanvas_MouseLeave(sender As Object, e As MouseEventArgs)
        If _isSelecting = False Then Exit Sub
        SetSelectionStart(-1)

        _isSelecting = False
    End Sub
    ''' <summary>
    ''' Re-resolves the anchor on every call, because the view may have scrolled since the press,
    ''' then hit-tests the current point. The two ends are ordered, and the length is inclusive.
    ''' Example: anchor byte 40 and pointer byte 35 give start 35 and length 6. Pointer and anchor
    ''' on the same byte, or a pointer outside the byte area, clear the selection. All rows are then
    ''' reformatted and the highlight redrawn.
    ''' </summary>
    Private Function UpdateSelectionFromMouse(a As MouseEventArgs) As Boolean
        If _isSelecting = False Then Return False

        Dim scrx As Double, scry As Double

        With a.GetPosition(DumpCanvas)
            scrx = .X
            scry = .Y
        End With

        ' st starts as the current kind because GetHitPosition leaves it unchanged when the point
        ' misses the byte columns.
        Dim s = GetSelectionStart(), st = GetSelectionKind() : GetHitPosition(_selectAnchorX, _selectAnchorY, s, st)
        SetSelectionKind(st)
        SetSelectionStart(s)

        If GetSelectionStart() >= 0 Then
            Dim es As Long, et As SelectionKind : GetHitPosition(scrx, scry, es, et)

            If (es >= 0) AndAlso (GetSelectionStart() <> es) Then
                If es < GetSelectionStart() Then  'order selection
                    s = GetSelectionStart()
                    Dim swap = es : es = s : s = swap

                    SetSelectionStart(s)
                End If

                ' If anchor and pointer fall in different columns, the selection is shown in both.
                If GetSelectionKind() <> et Then SetSelectionKind(SelectionKind.Both)
                SetSelectionLength(es - GetSelectionStart() + 1)
            Else
                SetSelectionStart(-1)
            End If
        End If

        For lima = 0L To _lines.Count - 1
            _lines(CInt(lima)).Text = FormatLine(16L * lima)
        Next

        UpdateSelectionHighlight()

        Return True
    End Function
    ''' <summary>
    ''' Maps a canvas point to an absolute byte offset and the column it falls in. The row comes
    ''' from y divided by line height. In the hex column the byte is (x - hexLeft) / charWidth / 3;
    ''' in the text column it is (x - textLeft - charWidth) / charWidth, clamped to 0..15. Example:
    ''' hexLeft 100, charWidth 8 and x 150 give byte 2. Points left of the hex column, or a zero
    ''' line height, yield -1.
    ''' </summary>
    Private Sub GetHitPosition(scrx As Double, scry As Double, ByRef s As Long, ByRef st As SelectionKind)
        Dim hexGroup As Long = 0, lsi As Long = 0

        s = -1
        If _lineHeight <> 0 Then
            hexGroup = 0 : lsi = CLng(Math.Floor(scry / _lineHeight))

            If scrx >= _hexLeft Then
                If scrx < _textLeft Then
                    st = SelectionKind.Binary : hexGroup = CLng(Math.Floor((scrx - _hexLeft) / _charWidth / 3))
                Else    'maps cursor pos to hex boundaries
                    st = SelectionKind.Text : hexGroup = CLng(Math.Floor((scrx - _textLeft - _charWidth) / _charWidth)) : hexGroup = Clamp(hexGroup, 0L, 15L)
                End If

                s = GetBufferOffset() + lsi * 16 + hexGroup
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raised only when the control goes from having no selection to having one, or back, not on
    ''' every change of start, length or kind.
    ''' </summary>
    Friend Event SelectionChanged As SelectionChangedHandler
    Private _hasSelection As Boolean
    Friend Function IsSelectionActive() As Boolean
        Return _hasSelection
    End Function
    ''' <summary>
    ''' Every selection setter calls this, so the flag always reflects whether the start is
    ''' non-negative.
    ''' </summary>
    Private Sub OnSelectionStateChanged()
        Dim a As Boolean = IsSelectionActive()

        _hasSelection = GetSelectionStart() >= 0
        If _hasSelection <> a Then RaiseEvent SelectionChanged()
    End Sub

    Private Function GetSelectionStart() As Long
        Return _selectionStart
    End Function
    Private Function GetSelectionLength() As Long
        Return _selectionLength
    End Function
    Private Sub SetSelectionStart(a As Long)
        _selectionStart = a
        OnSelectionStateChanged()
    End Sub
    Private Function GetSelectionKind() As SelectionKind
        Return _selectionKind
    End Function
    Private Sub SetSelectionKind(a As SelectionKind)
        _selectionKind = a
        OnSelectionStateChanged()
    End Sub
    Private Sub SetSelectionLength(a As Long)
        _selectionLength = a
        OnSelectionStateChanged()
    End Sub


    ''' <summary>
    ''' Reads the selected bytes from the stream, moving its position. Hex selections copy
    ''' space-separated hex, and text selections copy the ASCII text with control characters
    ''' replaced. Selections spanning both columns are handed to CopyDumpToClipboard instead, which
    ''' reads the stream again.
    ''' </summary>
    Friend Sub CopySelectionToClipboard()
        If GetSelectionStart() >= 0 Then
            Dim lbs As String = String.Empty
            Dim by(0 To CInt(GetSelectionLength() - 1)) As Byte
            GetStream().Seek(GetSelectionStart(), SeekOrigin.Begin)
            GetStream().Read(by, 0, CInt(GetSelectionLength()))


            Select Case GetSelectionKind()
                Case SelectionKind.Both
                    CopyDumpToClipboard()
                    Exit Sub
                Case SelectionKind.Binary
                    For lima = 0 To CInt(GetSelectionLength() - 1)
                        lbs &= StringLookup.GetString(750669575) & by(lima).ToString(StringLookup.GetString(750703019))
                    Next

                    lbs = lbs.Trim()
                Case SelectionKind.Text
                    Dim ansi = System.Text.Encoding.ASCII.GetString(by, 0, by.Length)

                    For lima = 0 To ansi.Length - 1
                        Dim ansiChar = ansi(lima)

                        If Char.IsControl(ansiChar) = True Then
                            lbs &= StringLookup.GetString(750667500)
                        Else
                            lbs &= ansiChar
                        End If
                    Next
                Case Else
                    Throw New Common.ExportException()
            End Select

            Clipboard.SetText(lbs)
        End If
    End Sub
    ''' <summary>
    ''' Produces dump rows that start at the selection's 16-aligned row. Each row always runs 16
    ''' positions, and positions outside the selection get filler strings. Example: start 20 and
    ''' length 10 give one row, 16..31, whose positions 16..19 and 30..31 are filler. Each row is
    ''' the address, the hex digits, a separator and the text.
    ''' </summary>
    Friend Sub CopyDumpToClipboard()
        If GetSelectionStart() >= 0 Then
            Dim by(0 To CInt(GetSelectionLength() - 1)) As Byte
            GetStream().Seek(GetSelectionStart(), SeekOrigin.Begin)
            GetStream().Read(by, 0, CInt(GetSelectionLength()))

            Dim str = String.Empty
            Dim lsi = Alignment.AlignDown(GetSelectionStart(), 16L)
            ' Adds the lead-in before the selection so the loop runs until the last selected byte
            ' is emitted; the last row is then padded to 16.
            Dim length = GetSelectionLength() + (GetSelectionStart() - lsi)

            While length > 0
                Dim aHex = String.Empty, aAnsi = String.Empty
                aHex = FormatAddress(lsi)

                For lima = 0 To 15
                    If lsi < GetSelectionStart() Or lsi >= GetSelectionStart() + GetSelectionLength() Then
                        aHex &= StringLookup.GetString(750702677)
                        aAnsi &= StringLookup.GetString(750674795)
                    Else
                        aHex &= StringLookup.GetString(750669575) & by(CInt(lsi - GetSelectionStart())).ToString(StringLookup.GetString(750703019))

                        ' ChrW maps each byte to the UTF-16 code unit of the same value, unlike
                        ' the ASCII decoding used by the text column.
                        Dim ansiChar = ChrW(by(CInt(lsi - GetSelectionStart())))

                        If Char.IsControl(ansiChar) = True Then
                            aAnsi &= StringLookup.GetString(750667500)
                        Else
                            aAnsi &= ansiChar
                        End If
                    End If

                    lsi += 1L
                    length -= 1L
                Next

                str &= aHex & StringLookup.GetString(750702990) & aAnsi & Environment.NewLine
            End While

            Clipboard.SetText(str)
        End If
    End Sub


    ''' <summary>
    ''' Refreshes menu state on every opening: copy items need a selection, the mode items reflect
    ''' the current mode, and the font items stay within 8..32 points.
    ''' </summary>
    Private Sub DumpCanvas_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        CopyMenuItem.IsEnabled = GetSelectionStart() >= 0
        CopyDumpMenuItem.IsEnabled = GetSelectionStart() >= 0


        AsciiModeMenuItem.IsChecked = GetDisplayMode() = DisplayMode.Hex
        BytesModeMenuItem.IsChecked = GetDisplayMode() = DisplayMode.[Decimal]
        SectorModeMenuItem.IsChecked = GetDisplayMode() = DisplayMode.Lsn

        IncreaseFontMenuItem.IsEnabled = _fontSize + 1 <= 32
        DecreaseFontMenuItem.IsEnabled = _fontSize - 1 >= 8
    End Sub

    ''' <summary>
    ''' Grows the font by one point within 8..32. RebuildLines may shrink it again if the wider row
    ''' no longer fits the canvas.
    ''' </summary>
    Private Sub IncreaseFontMenuItem_Click(sender As Object, e As RoutedEventArgs)
        With Me
            Const delta = 1 : Dim t = ._fontSize + delta
            If t <= 32 AndAlso t >= 8 Then
                ._fontSize = t

                .RebuildLines()
            End If
        End With
    End Sub

    Private Sub DecreaseFontMenuItem_Click(sender As Object, e As RoutedEventArgs)
        With Me
            Const delta = -1 : Dim t = ._fontSize + delta
            If t <= 32 AndAlso t >= 8 Then
                ._fontSize = t

                .RebuildLines()
            End If
        End With
    End Sub

    ''' <summary>
    ''' _isEditing keeps the goto and search panels from both being open. While one is open, the
    ''' canvas and scroll bar are disabled. The three boxes are pre-filled with the current offset
    ''' in hex, decimal and 512-byte sectors.
    ''' </summary>
    Private Sub GotoMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If _isEditing = False Then
            _isEditing = True

            DumpCanvas.IsEnabled = False
            PositionScrollBar.IsEnabled = False

            GotoPanel.Visibility = Visibility.Visible
            HexAddressBox.Text = GetBufferOffset().ToString(StringLookup.GetString(750702078))

            DecimalAddressBox.Text = GetBufferOffset().ToString()
            SectorBox.Text = (GetBufferOffset() \ 512).ToString()
        End If

        Telemetry.TrackEvent(StringLookup.GetString(750702980), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub
    Private Sub FindMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.TrackEvent(StringLookup.GetString(750703084), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ShowSearchPanel()
    End Sub

    Private Sub CopyMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.TrackEvent(StringLookup.GetString(750703092), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        CopySelectionToClipboard()
    End Sub

    Private Sub CopyDumpMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.TrackEvent(StringLookup.GetString(750703068), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        CopyDumpToClipboard()
    End Sub

    Private Sub BytesModeMenuItem_Click(sender As Object, e As RoutedEventArgs)
        SetDisplayMode(DisplayMode.[Decimal])
    End Sub
    Private Sub AsciiModeMenuItem_Click(sender As Object, e As RoutedEventArgs)
        SetDisplayMode(DisplayMode.Hex)
    End Sub
    Private Sub SectorModeMenuItem_Click(sender As Object, e As RoutedEventArgs)
        SetDisplayMode(DisplayMode.Lsn)
    End Sub

    ''' <summary>
    ''' With Ctrl the wheel changes the font size; without it the view moves one row. The sign bit
    ''' of Delta picks the direction: positive (away from the user) moves up or enlarges.
    ''' </summary>
    Private Sub DumpCanvas_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If Keyboard.Modifiers = ModifierKeys.Control Then
            If (e.Delta And System.Int32.MinValue) = 0 Then
                With Me
                    Const delta = 1 : Dim t = ._fontSize + delta
                    If t <= 32 AndAlso t >= 8 Then
                        ._fontSize = t

                        .RebuildLines()
                    End If
                End With
            Else
                With Me
                    Const delta = -1 : Dim t = ._fontSize + delta
                    If t <= 32 AndAlso t >= 8 Then
                        ._fontSize = t

                        .RebuildLines()
                    End If
                End With
            End If

            Exit Sub
        End If

        Dim lsiPrev As Long

        If (e.Delta And System.Int32.MinValue) = 0 Then
            lsiPrev = GetBufferOffset() - 16
        Else
            lsiPrev = GetBufferOffset() + 16
        End If

        ' Scrolls only when the new offset stays within [0, Length), so the wheel never asks
        ' ScrollTo to clamp.
        If GetStream() IsNot Nothing AndAlso lsiPrev >= 0L AndAlso lsiPrev < GetStream().Length Then
            ScrollTo(lsiPrev)
        End If
    End Sub

    ''' <summary>
    ''' Parses the address from whichever radio is checked, with sectors multiplied by 512 (sector 3
    ''' is 1536), and aligns it down to a row. Offsets at or past the end are rejected. Any failure,
    ''' including a CLng conversion error on the hex text, shows a message and leaves the panel
    ''' open.
    ''' </summary>
    Private Sub GotoButton_Click(sender As Object, e As RoutedEventArgs)
        Dim lsi As Long = 0L

        Try
            If DecimalAddressRadio.IsChecked = True Then
                If Long.TryParse(DecimalAddressBox.Text.Trim(), lsi) = False Then Throw New Exception(StringLookup.GetString(750702906))
            ElseIf HexAddressRadio.IsChecked = True Then
                lsi = CLng(StringLookup.GetString(750702872) & HexAddressBox.Text)
            ElseIf SectorRadio.IsChecked = True Then
                If Long.TryParse(SectorBox.Text.Trim(), lsi) = False Then Throw New Exception(StringLookup.GetString(750702906))
                lsi *= 512
            Else
                Throw New Exception(StringLookup.GetString(750702959))
            End If

            lsi = Alignment.AlignDown(lsi, 16L)

            If lsi >= GetStream().Length Then Throw New Exception(StringLookup.GetString(750702966))

        Catch a As Exception
            Dialogs.ShowMessage(String.Format(StringLookup.GetString(750669599), a.Message), StringLookup.GetString(750672562), MessageBoxImage.Hand)

            Exit Sub
        End Try


        ScrollTo(lsi)

        With GotoPanel
            _isEditing = False
            DumpCanvas.IsEnabled = True
            PositionScrollBar.IsEnabled = True
            .Visibility = Visibility.Collapsed
        End With
    End Sub

    Private Sub CancelGotoButton_Click(sender As Object, e As RoutedEventArgs)
        With GotoPanel
            _isEditing = False
            DumpCanvas.IsEnabled = True
            PositionScrollBar.IsEnabled = True
            .Visibility = Visibility.Collapsed
        End With
    End Sub

    ''' <summary>
    ''' Converts the 0..1 scroll fraction back into an offset. Example: Length 10000 at 0.5 gives
    ''' 5000, aligned down to 4992.
    ''' </summary>
    Private Sub PositionScrollBar_Scroll(sender As Object, e As ScrollEventArgs)
        Dim lsi = Alignment.AlignDown(CLng(GetStream().Length * e.NewValue), 16L)

        ScrollTo(lsi)
    End Sub


    ''' <summary>
    ''' Find Previous is enabled only when the view is not at offset 0, since the backward search
    ''' looks only before the first displayed byte.
    ''' </summary>
    Friend Sub ShowSearchPanel()
        If _isEditing = False Then
            _isEditing = True

            DumpCanvas.IsEnabled = False
            PositionScrollBar.IsEnabled = False

            SearchPanel.Visibility = Visibility.Visible
            FindPreviousButton.IsEnabled = GetBufferOffset() > 0L
        End If
    End Sub

    Friend _isEditing As Boolean = False
    ''' <summary>
    ''' One byte pattern per search encoding. Nothing means "find the next non-zero byte".
    ''' </summary>
    Private _searchPatterns As Byte()()
    ''' <summary>
    ''' Builds _searchPatterns from the panel: text adds one encoding of the text per checked
    ''' encoding, hex parses a single pattern, and any-non-zero clears the patterns. Bad input shows
    ''' a message and returns False so no search is started.
    ''' </summary>
    Private Function PrepareSearch() As Boolean
        Try
            If TextSearchRadio.IsChecked = True Then
                Dim aBitApro As New List(Of Byte())

                Dim s = SearchTextBox.Text
                If String.IsNullOrEmpty(s) = True Then Throw New Exception(StringLookup.GetString(750703278))

                If AsciiCheckBox.IsChecked = True Then aBitApro.Add(System.Text.Encoding.ASCII.GetBytes(s))
                If Utf8CheckBox.IsChecked = True Then aBitApro.Add(System.Text.Encoding.UTF8.GetBytes(s))
                If UnicodeCheckBox.IsChecked = True Then aBitApro.Add(System.Text.Encoding.Unicode.GetBytes(s))
                If aBitApro.Count = 0 Then Throw New Exception(StringLookup.GetString(750703286))

                _searchPatterns = aBitApro.ToArray

            ElseIf HexSearchRadio.IsChecked = True Then
                ReDim _searchPatterns(0)

                _searchPatterns(0) = Common.ParseHex(SearchHexBox.Text)
                If _searchPatterns(0).Length = 0 Then Throw New Exception(StringLookup.GetString(750703352))
            ElseIf AnyNonZeroRadio.IsChecked = True Then
                _searchPatterns = Nothing
            Else
                Throw New Common.ExportException()
            End If

        Catch a As Exception
            Dialogs.ShowMessage(a.Message, StringLookup.GetString(750672562), MessageBoxImage.Hand)

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' If the first byte is zero and every byte equals its successor, every byte is zero. So after
    ''' the first-byte check, one memcmp of the range against itself shifted by one decides.
    ''' Example: 0,0,0 compares [0,0] with [0,0] and returns True. The array is pinned so the raw
    ''' addresses stay valid during the call.
    ''' </summary>
    Private Shared Function IsAllZero(buffer As Byte(), offset As Long, length As Long) As Boolean
        Trace.Assert(offset + length <= buffer.Length)

        If length = 0 Then Return True
        If buffer(CInt(offset)) <> 0 Then Return False
        If length = 1 Then Return True

        Dim handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        Dim first = New IntPtr(handle.AddrOfPinnedObject().ToInt64() + offset)
        Dim second = New IntPtr(first.ToInt64() + 1L)
        Dim result = MemoryCompare.memcmp(first, second, New IntPtr(length - 1L))
        handle.Free()

        Return result = 0
    End Function

    Private _searchResult As Long
    ''' <summary>
    ''' Scans forward from the row after the top displayed row, so repeating Find Next moves past
    ''' the current hit. It reads 256 KiB chunks plus the longest pattern length, so a match that
    ''' starts near a chunk's end can still be completed; only starts within the chunk are tested.
    ''' Cancellation leaves the result at -1.
    ''' </summary>
    Private Sub SearchForward(status As Object)
        _searchResult = -1

        Dim maxAnchorWidth As Long = 0
        If _searchPatterns IsNot Nothing Then
            For i = 0 To _searchPatterns.Length - 1
                maxAnchorWidth = Math.Max(maxAnchorWidth, _searchPatterns(i).Length)
            Next
        End If

        ' One byte more than chunk plus longest pattern, because a VB array's upper bound is
        ' inclusive.
        Dim buffer(0 To CInt(262144L + maxAnchorWidth)) As Byte


        Dim fof = GetBufferOffset() + 16
        Dim tsb = GetStream().Length - fof


        Dim fr As Long = 0

        While fof < GetStream().Length And _searchResult < 0
            If BackgroundTasks.IsCancellationRequested = True Then Exit Sub

            fr += 1
            ' Progress is reported once every 256 chunks, as the fraction of bytes scanned since
            ' the start.
            If (fr And &HFF) = 0 Then
                BackgroundTasks.ReportProgress(String.Format(StringLookup.GetString(750703322), (fof - GetBufferOffset() - 16) / tsb))
            End If

            Dim pickLength = Math.Min(GetStream().Length - fof, 262144L)
            If pickLength <= 0 Then Exit While


            Dim bufferReadLength = Math.Min(GetStream().Length - fof, 262144L + maxAnchorWidth)


            GetStream().Seek(fof, SeekOrigin.Begin)
            GetStream().Read(buffer, 0, CInt(bufferReadLength))

            If _searchPatterns Is Nothing Then
                If IsAllZero(buffer, 0, pickLength) = False Then
                    For lima = 0L To pickLength - 1
                        If buffer(CInt(lima)) <> 0 Then
                            _searchResult = fof + lima
                            Exit For
                        End If
                    Next
                End If
            Else
                'ansi, unicode, utf8
                For infer = 0L To pickLength - 1
                    Dim bitGauge = buffer(CInt(infer))

                    For lima = 0 To _searchPatterns.Length - 1
                        Dim bitApro = _searchPatterns(lima)
                        If bitApro(0) <> bitGauge Then Continue For 'early out

                        Dim satisfy = True

                        For infer2 = 1L To bitApro.Length - 1
                            ' A pattern running past the bytes actually read cannot match here. At
                            ' the true end of the stream this means no partial match is accepted.
                            If infer + infer2 >= bufferReadLength Then satisfy = False : Exit For 'hit buffer limit

                            If buffer(CInt(infer + infer2)) <> bitApro(CInt(infer2)) Then satisfy = False : Exit For
                        Next

                        If satisfy = True Then _searchResult = fof + infer : Exit For
                    Next

                    If _searchResult >= 0 Then Exit For
                Next
            End If


            fof += 262144L
        End While

        If _searchResult >= GetStream().Length Then
            _searchResult = -1
        End If
    End Sub

    ''' <summary>
    ''' Scans backward in 256 KiB chunks that end at the current top offset. Each chunk is searched
    ''' from its end downward, so the nearest earlier match is found first. The first chunk below
    ''' zero is cut short: offset 100000 gives fof -162144, so pickLength becomes 100000 from 0.
    ''' Bytes read past pickLength let a match that starts just before a chunk boundary complete.
    ''' </summary>
    Private Sub SearchBackward(status As Object)
        _searchResult = -1

        Dim maxAnchorWidth As Long = 0
        If _searchPatterns IsNot Nothing Then
            For i = 0 To _searchPatterns.Length - 1
                maxAnchorWidth = Math.Max(maxAnchorWidth, _searchPatterns(i).Length)
            Next
        End If

        Dim buffer(0 To CInt(262144L + maxAnchorWidth)) As Byte


        Dim fof = GetBufferOffset() - 262144L


        Dim fr As Long = 0

        Do
            If BackgroundTasks.IsCancellationRequested = True Then Exit Sub

            fr += 1
            If (fr And &HFF) = 0 Then
                If GetBufferOffset() > 0 Then
                    ' Progress is the fraction of the distance from the top offset down to 0
                    ' already covered; at offset 0 a fixed message is shown instead.
                    BackgroundTasks.ReportProgress(String.Format(StringLookup.GetString(750703322), 1 - CDbl(fof) / CDbl(GetBufferOffset())))
                Else
                    BackgroundTasks.ReportProgress(StringLookup.GetString(750703167))
                End If
            End If


            Dim pickLength As Long = 262144L
            If fof < 0 Then
                pickLength += fof
                fof = 0
                If pickLength <= 0 Then Exit Do
            End If

            Dim bufferReadLength = Math.Min(GetStream().Length - fof, pickLength + maxAnchorWidth)


            GetStream().Seek(fof, SeekOrigin.Begin)
            GetStream().Read(buffer, 0, CInt(bufferReadLength))

            If _searchPatterns Is Nothing Then
                If IsAllZero(buffer, 0, pickLength) = False Then
                    For lima = pickLength - 1 To 0 Step -1
                        If buffer(CInt(lima)) <> 0 Then
                            _searchResult = fof + lima
                            Exit For
                        End If
                    Next
                End If
            Else
                'ansi, unicode, utf8
                For infer = pickLength - 1 To 0 Step -1
                    Dim bitGauge = buffer(CInt(infer))

                    For lima = 0 To _searchPatterns.Length - 1
                        Dim bitApro = _searchPatterns(lima)
                        If bitApro(0) <> bitGauge Then Continue For 'early out

                        Dim satisfy = True

                        For infer2 = 1L To bitApro.Length - 1
                            If infer + infer2 >= bufferReadLength Then satisfy = False : Exit For 'hit buffer limit

                            If buffer(CInt(infer + infer2)) <> bitApro(CInt(infer2)) Then satisfy = False : Exit For
                        Next

                        If satisfy = True Then _searchResult = fof + infer : Exit For
                    Next

                    If _searchResult >= 0 Then Exit For
                Next
            End If

            ' After the chunk that started at 0, fof goes negative and the loop ends.
            fof -= 262144L
        Loop While fof >= 0 And _searchResult < 0

        If _searchResult >= GetStream().Length Then
            _searchResult = -1
        End If
    End Sub

    ''' <summary>
    ''' A hit is scrolled to, which aligns it down to its row. Found or not, the search panel closes
    ''' and the canvas and scroll bar are re-enabled.
    ''' </summary>
    Private Sub ShowSearchResult()
        If _searchResult >= 0 Then
            ScrollTo(_searchResult)
        Else
            Dialogs.ShowMessage(StringLookup.GetString(750703116), StringLookup.GetString(750703125), MessageBoxImage.Asterisk)
        End If

        With SearchPanel
            _isEditing = False
            DumpCanvas.IsEnabled = True
            PositionScrollBar.IsEnabled = True
            .Visibility = Visibility.Collapsed
        End With
    End Sub
    Private Sub FindNextButton_Click(sender As Object, e As RoutedEventArgs)
        If PrepareSearch() = False Then Exit Sub

        ' ShowSearchResult reads _searchResult as soon as RunWithProgress returns.
        BackgroundTasks.RunWithProgress(AddressOf SearchForward, Nothing, True, StringLookup.GetString(750703210))
        ShowSearchResult()
    End Sub
    Private Sub FindPreviousButton_Click(sender As Object, e As RoutedEventArgs)
        If PrepareSearch() = False Then Exit Sub

        BackgroundTasks.RunWithProgress(AddressOf SearchBackward, Nothing, True, StringLookup.GetString(750703210))
        ShowSearchResult()
    End Sub
    Private Sub CloseSearchButton_Click(sender As Object, e As RoutedEventArgs)
        With SearchPanel
            _isEditing = False
            DumpCanvas.IsEnabled = True
            PositionScrollBar.IsEnabled = True
            .Visibility = Visibility.Collapsed
        End With
    End Sub

    ''' <summary>
    ''' The handlers are added on load and removed on unload, so they run only while the control is
    ''' in the tree.
    ''' </summary>
    Private Sub HostWindow_Loaded(sender As Object, e As RoutedEventArgs)
        AddHandler AppHost.MainWindow.KeyPressed, AddressOf OnHostKeyPressed
        AddHandler ConfigStore.ThemeChanged, AddressOf OnThemeChanged
    End Sub

    Private Sub HostWindow_Unloaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler AppHost.MainWindow.KeyPressed, AddressOf OnHostKeyPressed
        RemoveHandler ConfigStore.ThemeChanged, AddressOf OnThemeChanged
    End Sub

    ''' <summary>
    ''' TextBlocks copy Foreground when created, so a rebuild is needed for rows to take new theme
    ''' colours.
    ''' </summary>
    Private Sub OnThemeChanged()
        ApplyTheme()

        If GetStream() IsNot Nothing = True Then
            RebuildLines()
        End If
    End Sub

    ''' <summary>
    ''' Acts only while the canvas is visible and this control has focus; a mouse press on the
    ''' canvas gives it focus. Ctrl+G, Ctrl+F and Ctrl+C work without a stream, while navigation
    ''' keys need one. Page moves step by a screenful (rows times 16). End targets Length minus a
    ''' screenful, which ScrollTo clamps to 0 and aligns to a row.
    ''' </summary>
    Private Sub OnHostKeyPressed(a As KeyEventArgs)
        If DumpCanvas.IsVisible = False Or Me.IsFocused = False Then Exit Sub


        ' Same goto panel setup as GotoMenuItem_Click, without the telemetry event.
        If a.Key = Key.G AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            With Me
                If ._isEditing = False Then
                    ._isEditing = True

                    .DumpCanvas.IsEnabled = False
                    .PositionScrollBar.IsEnabled = False

                    .GotoPanel.Visibility = Visibility.Visible
                    .HexAddressBox.Text = .GetBufferOffset().ToString(StringLookup.GetString(750702078))

                    .DecimalAddressBox.Text = .GetBufferOffset().ToString()
                    .SectorBox.Text = (.GetBufferOffset() \ 512).ToString()
                End If
            End With

            a.Handled = True
        End If


        If a.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            ShowSearchPanel()

            a.Handled = True
        End If


        If a.Key = Key.C AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            CopySelectionToClipboard()

            a.Handled = True
        End If
        If GetStream() Is Nothing Then Exit Sub


        If a.Key = Key.Up Then
            If GetBufferOffset() > 0 Then
                ScrollTo(GetBufferOffset() - 16L)
            End If

            a.Handled = True
        End If

        If a.Key = Key.Down Then
            If (GetBufferOffset() + 16L) < GetStream().Length Then
                ScrollTo(GetBufferOffset() + 16L)
            End If

            a.Handled = True
        End If

        Dim lineInc = _lines.Count * 16L
        ' Key.Prior is Page Up. Ctrl+Page Up and Home both jump to offset 0.
        If (a.Key = Key.Prior And Keyboard.Modifiers = ModifierKeys.Control) Or (a.Key = Key.Home) Then 'start of document
            ScrollTo(0)
            a.Handled = True
        End If

        ' Plain Page Up moves up a screenful, or to 0 when less than a screenful remains above.
        If a.Key = Key.Prior And (Keyboard.Modifiers <> ModifierKeys.Control) Then
            If GetBufferOffset() - lineInc > 0 Then
                ScrollTo(GetBufferOffset() - lineInc)
            Else 'start of document
                ScrollTo(0)
            End If

            a.Handled = True
        End If

        If (a.Key = Key.Next And Keyboard.Modifiers = ModifierKeys.Control) Or (a.Key = Key.End) Then 'end of document
            ScrollTo(GetStream().Length - lineInc)
            a.Handled = True
        End If

        ' Key.Next is Page Down. It moves a screenful down while that stays inside the stream,
        ' otherwise it shows the last screenful.
        If a.Key = Key.Next And (Keyboard.Modifiers <> ModifierKeys.Control) Then
            If GetBufferOffset() + lineInc < GetStream().Length Then
                ScrollTo(GetBufferOffset() + lineInc)
            Else 'end of document
                ScrollTo(GetStream().Length - lineInc)
            End If

            a.Handled = True
        End If
    End Sub

    Private Sub OnCanvasMouseButton(sender As Object, e As MouseButtonEventArgs)
    End Sub
End Class
End Namespace
