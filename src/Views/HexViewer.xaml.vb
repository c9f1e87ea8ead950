' Renders a Stream as a scrolling hex dump on a WPF Canvas, with one TextBlock per row of 16 bytes
' showing the offset, hex and ASCII columns, plus mouse selection, clipboard copy, a goto panel
' and a forward or backward byte search. LoadStream, the scroll bar, the mouse wheel and the keys
' all lead to ScrollToOffset, which reads up to 16384 bytes into _buffer and then calls RedrawAll
' on first use or RefreshLines afterwards. RedrawAll measures the layout into _charWidth,
' _hexStart, _asciiStart and _lineHeight. DrawSelection and HitTest both use those fields, so a
' layout change has to pass through RedrawAll before either runs. The selection lives in
' SelectionStart, SelectionLength and SelectedArea, whose setters keep _hasSelection current.
' _isGotoOpen is shared by the goto and search panels, so only one of them can open at a time, and
' the canvas and scroll bar stay disabled while it is open.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Views
Partial Public NotInheritable Class HexViewer
  Inherits UserControl

  ''' <summary>
  ''' Parameterless callback for SelectionStateChanged, which UpdateSelectionState raises only when
  ''' the selection goes from none to some, or back.
  ''' </summary>
  Friend Delegate Sub SelectionStateChangedHandler()
  ''' <summary>
  ''' Parameterless callback for ViewModeChanged, which SetViewMode raises only when the mode really
  ''' changes.
  ''' </summary>
  Friend Delegate Sub ViewModeChangedHandler()

  'how byte offsets are shown
  Friend Enum ViewMode
    FILE_HEX
    FILE_DECIMAL
    SECTOR_OFFSET
  End Enum

  'the column a selection covers
  Friend Enum SelectionArea
    Hex
    Ascii
    Both
  End Enum

  'Some brushes for the separator lines and the selection
  Private Shared _lineBrush As New SolidColorBrush(Colors.DarkBlue)
  ''' <summary>
  ''' Both brushes are Shared across every HexViewer instance. ApplyTheme overwrites them, and each
  ''' selection rectangle takes whichever value is current when AddSelectionRectangle runs.
  ''' </summary>
  Private Shared _selectionBrush As New SolidColorBrush(Colors.Wheat)

  ''' <summary>
  ''' Set only by LoadStream. ScrollToOffset and RedrawAll do nothing while it is Nothing.
  ''' </summary>
  Private _stream As Stream
  Private _viewMode As ViewMode = ViewMode.FILE_DECIMAL
  ''' <summary>
  ''' 16384 bytes is exactly 1024 rows of 16, which matches the 1024-row cap in RedrawAll, so the
  ''' row formatters stay inside this buffer.
  ''' </summary>
  Private _buffer As Byte() = New Byte(16383) {}
  ''' <summary>
  ''' Absolute stream offset of _buffer(0) and of the top row. ScrollToOffset clamps it to
  ''' 0..Length-16 and passes it through AlignDown with 16.
  ''' </summary>
  Private _offset As Long = 0
  ''' <summary>
  ''' One TextBlock per visible row. It stays empty until RedrawAll first runs, and ScrollToOffset
  ''' uses that to choose a full rebuild.
  ''' </summary>
  Private _lines As New List(Of TextBlock)
  ''' <summary>
  ''' Point size for every row. ChangeFontSize keeps it within 8..32, and RedrawAll may lower it as
  ''' far as 8 to fit the width.
  ''' </summary>
  Private _fontSize As Integer = 14
  ''' <summary>
  ''' The three separators are drawn by AddSeparator at _hexStart, _hexMiddle and _asciiStart. They
  ''' are re-added after every Children.Clear in RedrawAll.
  ''' </summary>
  Private _offsetSeparator As New Line() With {.SnapsToDevicePixels = True, .StrokeThickness = 1, .Stroke = _lineBrush}
  Private _middleSeparator As New Line() With {.SnapsToDevicePixels = True, .StrokeThickness = 1, .Stroke = _lineBrush}
  Private _asciiSeparator As New Line() With {.SnapsToDevicePixels = True, .StrokeThickness = 1, .Stroke = _lineBrush}
  ''' <summary>
  ''' Set by the first TrySetFont call that succeeds. The constructor throws if it is still Nothing.
  ''' </summary>
  Private _fontFamily As FontFamily = Nothing
  ''' <summary>
  ''' Absolute stream offset of the first selected byte, or -1 when nothing is selected.
  ''' </summary>
  Private _selectionStart As Long = -1
  Private _selectedArea As SelectionArea = SelectionArea.Both
  ''' <summary>
  ''' Inclusive count of selected bytes from SelectionStart, written by UpdateSelection.
  ''' </summary>
  Private _selectionLength As Long = 0
  ''' <summary>
  ''' Rectangles currently on the canvas for the selection. Each DrawSelection call removes and
  ''' rebuilds them.
  ''' </summary>
  Private _selectionRectangles As New List(Of Rectangle)
  ''' <summary>
  ''' True from a left press on the canvas until the release, or until the mouse leaves.
  ''' </summary>
  Private _isSelecting As Boolean = False

  'this prevents response to the canvas while a panel is shown
  Friend _isGotoOpen As Boolean = False

  'the sizes of the displayed text
  Private _charWidth, _lineHeight, _hexStart, _hexMiddle, _asciiStart As Double

  'where the mouse selection started
  Private _selectStartX, _selectStartY As Double

  ''' <summary>
  ''' Cached SelectionStart &gt;= 0. UpdateSelectionState compares against it to detect a change.
  ''' </summary>
  Private _hasSelection As Boolean

  'the byte-sequences to search for, Nothing searches for a non-zero byte
  Private _searchPatterns As Byte()()
  ''' <summary>
  ''' Absolute offset found by SearchForward or SearchBackward. It is -1 when nothing matched or the
  ''' search was cancelled.
  ''' </summary>
  Private _foundOffset As Long

  Friend Event ViewModeChanged As ViewModeChangedHandler
  Friend Event SelectionStateChanged As SelectionStateChangedHandler

  ''' <summary>
  ''' Builds the control and picks the first of three candidate fonts that WPF can construct. It
  ''' then applies theme resources and forces a measure and arrange pass, so the Canvas has sizes
  ''' before any stream is loaded.
  ''' </summary>
  Public Sub New()
    InitializeComponent()

    'use the first font that can be created
    TrySetFont(StringResolver.Lookup(-2108052026))
    ' TrySetFont does nothing once _fontFamily is set, so the order of these calls is the order of
    ' preference.
    TrySetFont(StringResolver.Lookup(-2108052011))
    TrySetFont(StringResolver.Lookup(-2108052062))
    If _fontFamily Is Nothing Then
      Throw New InvalidOperationException(StringResolver.Lookup(-2108052036))
    End If
    ApplyTheme()

    'make sure the sizes are known
    Me.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
    ' The measure and arrange pass gives ActualWidth and ActualHeight values, which RedrawAll
    ' reads. RedrawAll draws nothing while either is 1 or less.
    Me.Arrange(New Rect(0, 0, Me.DesiredSize.Width, Me.DesiredSize.Height))
    Canvas.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
    Canvas.Arrange(New Rect(0, 0, Canvas.DesiredSize.Width, Canvas.DesiredSize.Height))
  End Sub

  ''' <summary>
  ''' Any exception from the FontFamily constructor is swallowed, so the caller simply tries the
  ''' next candidate.
  ''' </summary>
  Private Sub TrySetFont(name As String)
    If _fontFamily Is Nothing Then
      Try
        _fontFamily = New FontFamily(name)
      Catch ex As Exception
      End Try
    End If
  End Sub

#Region "Accessors"
  ''' <summary>
  ''' These wrappers let other code in the assembly attach or detach handlers for the two events.
  ''' </summary>
  Friend Sub AddSelectionStateChangedHandler(handler As SelectionStateChangedHandler)
    AddHandler SelectionStateChanged, handler
  End Sub

  Friend Sub RemoveSelectionStateChangedHandler(handler As SelectionStateChangedHandler)
    RemoveHandler SelectionStateChanged, handler
  End Sub

  Friend Sub AddViewModeChangedHandler(handler As ViewModeChangedHandler)
    AddHandler ViewModeChanged, handler
  End Sub

  Friend Sub RemoveViewModeChangedHandler(handler As ViewModeChangedHandler)
    RemoveHandler ViewModeChanged, handler
  End Sub

  ''' <summary>
  ''' These accessors expose the XAML-named parts to other code in the assembly.
  ''' </summary>
  Friend Function GetCanvas() As System.Windows.Controls.Canvas
    Return Canvas
  End Function

  Friend Function GetScrollBar() As System.Windows.Controls.Primitives.ScrollBar
    Return ScrollBar
  End Function

  Friend Function GetGotoPanel() As Border
    Return GotoPanel
  End Function

  Friend Function GetHexInput() As TextBox
    Return HexInput
  End Function

  Friend Function GetDecimalInput() As TextBox
    Return DecimalInput
  End Function

  Friend Function GetSectorInput() As TextBox
    Return SectorInput
  End Function
#End Region

#Region "Stream"
  'the underlying Stream object
  Public Function GetStream() As Stream
    Return _stream
  End Function

  'what to do when we'd like to show another stream
  Public Sub LoadStream(a As Stream)
    ' Replacing the stream keeps the current selection and view mode. ScrollToOffset(0) reads the
    ' first block and builds the rows if none exist yet.
    _stream = a
    ScrollToOffset(0)
  End Sub

  'shows the bytes from the given offset onwards
  Private Sub ScrollToOffset(value As Long)
    If GetStream() IsNot Nothing Then
      ' An empty stream skips the seek and read, so _buffer keeps its old content. FormatHex and
      ' FormatAscii hide that content because every index is at or past Length.
      If GetStream().Length = 0 Then
        value = 0
        _offset = value
      Else
        'ensure the byte offset still exists
        value = SizeFormatter.AlignDown(Clamp(value, 0, GetStream().Length - 16), 16)
        _offset = value
        ' The scroll bar holds a fraction of the length, not a byte offset, and ScrollBar_Scroll
        ' multiplies it back. Example: offset 80 of 100 gives 0.8.
        ScrollBar.Value = value / GetStream().Length
        GetStream().Seek(value, SeekOrigin.Begin)
        ' Near the end of the stream fewer than 16384 bytes arrive, and the rest of _buffer keeps
        ' old bytes. The formatters hide those by comparing each index against Length.
        GetStream().Read(_buffer, 0, _buffer.Length)
      End If
      ' The first load builds rows and separators. Later scrolls only rewrite the text of the
      ' existing rows.
      If _lines.Count = 0 Then
        RedrawAll()
      Else
        RefreshLines()
      End If
    End If
  End Sub

  ''' <summary>
  ''' The maximum is checked first, so when maximum is below minimum the result is maximum.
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

  'the first byte offset displayed
  Friend Function GetBufferOffset() As Long
    ' Adding this to a buffer index gives the absolute stream offset.
    Return _offset
  End Function
#End Region

#Region "Offset display"
  'the display mode of the byte offset
  Friend Function GetViewMode() As ViewMode
    Return _viewMode
  End Function

  ''' <summary>
  ''' A full redraw is needed because the offset column's width depends on the mode, and that moves
  ''' _hexStart and every column after it.
  ''' </summary>
  Friend Sub SetViewMode(a As ViewMode)
    If a <> _viewMode Then
      _viewMode = a
      RedrawAll()
      RaiseEvent ViewModeChanged()
    End If
  End Sub

  ''' <summary>
  ''' In SECTOR_OFFSET mode the value splits into a 512-byte sector number and a position within
  ''' that sector. For example, 1300 gives 2 and 276.
  ''' </summary>
  Private Function FormatOffset(a As Long) As String
    Select Case GetViewMode()
      Case ViewMode.FILE_HEX
        Return String.Format(StringResolver.Lookup(-2108052074), a)
      Case ViewMode.FILE_DECIMAL
        Return String.Format(StringResolver.Lookup(-2108090999), a)
      Case ViewMode.SECTOR_OFFSET
        Return String.Format(StringResolver.Lookup(-2108052379), a >> 9, a And 511)
      Case Else
        ' Reached only for a value outside the three enum members.
        Throw New Helpers.EngineException()
    End Select
  End Function
#End Region

#Region "Drawing"
  'when the theme changes, take over its colors
  Private Sub ApplyTheme()
    ' Each resource is optional: a missing key, or a brush of another type, leaves the current
    ' value in place.
    Dim background = TryCast(Me.TryFindResource(StringResolver.Lookup(-2108052365)), SolidColorBrush)
    Dim lines = TryCast(Me.TryFindResource(StringResolver.Lookup(-2108052398)), SolidColorBrush)
    Dim selection = TryCast(Me.TryFindResource(StringResolver.Lookup(-2108088892)), SolidColorBrush)
    Dim foreground = TryCast(Me.TryFindResource(StringResolver.Lookup(-2108052438)), SolidColorBrush)
    If background IsNot Nothing Then
      Canvas.Background = background
    End If
    If lines IsNot Nothing Then
      ' This writes the Shared field, so separators of instances constructed later start with this
      ' brush too.
      _lineBrush = lines
      _offsetSeparator.Stroke = lines
      _middleSeparator.Stroke = lines
      _asciiSeparator.Stroke = lines
    End If
    If selection IsNot Nothing Then
      _selectionBrush = selection
    End If
    If foreground IsNot Nothing Then
      Me.Foreground = foreground
    End If
  End Sub

  ''' <summary>
  ''' Rows and separators are rebuilt for the new size. With no stream or an empty one, nothing is
  ''' drawn.
  ''' </summary>
  Private Sub Canvas_SizeChanged(sender As Object, e As SizeChangedEventArgs)
    If GetStream() IsNot Nothing AndAlso GetStream().Length <> 0 Then
      RedrawAll()
    End If
  End Sub

  Private Function CreateTextBlock() As TextBlock
    ' Every row and the sample in MeasureLayout share these font settings, so the measured widths
    ' match the drawn rows.
    Return New TextBlock() With {.FontSize = _fontSize, .FontFamily = _fontFamily, .Padding = New Thickness(0), .Margin = New Thickness(0), .Foreground = Me.Foreground}
  End Function

  'measure the widths of the columns with the current font
  Private Sub MeasureLayout(ByRef charWidth As Double, ByRef lineHeight As Double, ByRef hexStart As Double, ByRef hexMiddle As Double, ByRef asciiStart As Double, ByRef totalWidth As Double)
    ' One sample TextBlock is measured while its text grows column by column. Each measured width
    ' is therefore the left edge of the next column.
    Dim sample = CreateTextBlock()
    sample.Text = StringResolver.Lookup(-2108067374)
    sample.Measure(New Size(Double.MaxValue, Double.MaxValue))
    ' This single-character width is used as the advance of every character. HitTest,
    ' DrawSelection and the ASCII column layout multiply or divide by it.
    charWidth = sample.DesiredSize.Width
    sample.Text = FormatOffset(0) & StringResolver.Lookup(-2108083508)
    sample.Measure(New Size(Double.MaxValue, Double.MaxValue))
    hexStart = sample.DesiredSize.Width
    ' FormatHex(0) and FormatAscii(0) read _buffer and the stream length, so this needs a loaded
    ' stream, which RedrawAll checks first.
    sample.Text &= StringResolver.Lookup(-2108083508) & FormatHex(0) & StringResolver.Lookup(-2108083508)
    sample.Measure(New Size(Double.MaxValue, Double.MaxValue))
    asciiStart = sample.DesiredSize.Width
    ' The middle separator sits halfway between the start of the hex column and the start of the
    ' ASCII column.
    hexMiddle = (hexStart + asciiStart) / 2
    sample.Text &= StringResolver.Lookup(-2108083508) & FormatAscii(0)
    sample.Measure(New Size(Double.MaxValue, Double.MaxValue))
    lineHeight = sample.DesiredSize.Height
    totalWidth = sample.DesiredSize.Width
  End Sub

  'rebuild all lines and separators
  Private Sub RedrawAll()
    Dim totalWidth As Double
    If GetStream() IsNot Nothing Then
      Canvas.Children.Clear()
      _lines.Clear()
      ' After subtracting 1 and converting to Integer, a canvas of 1 pixel or less in either
      ' direction gets no rows.
      Dim height = CInt(Canvas.ActualHeight - 1)
      Dim width = CInt(Canvas.ActualWidth - 1)
      If Not (height <= 0 Or width <= 0) Then
        'shrink the font until a line fits
        Do
          ' Example: a total width of 700 on a 650-wide canvas at size 14 drops to 13 and is
          ' measured again. The loop stops at size 8 even if the line still does not fit, and it
          ' never enlarges the font.
          MeasureLayout(_charWidth, _lineHeight, _hexStart, _hexMiddle, _asciiStart, totalWidth)
          If Not (totalWidth + 3 > Canvas.ActualWidth And _fontSize > 8) Then
            Exit Do
          End If
          _fontSize -= 1
        Loop

        If _lineHeight <> 0 Then
          ' Only whole rows are created: a height of 400 with a line height of 18.6 gives 21 rows.
          For a = 0 To CInt(Math.Floor(Canvas.ActualHeight / _lineHeight)) - 1
            Dim row = CreateTextBlock()
            _lines.Add(row)
            Canvas.Children.Add(row)
            Canvas.SetLeft(row, 0)
            Canvas.SetTop(row, _lineHeight * a)
            ' The 1024-row cap keeps RefreshLines within the 16384-byte _buffer.
            If _lines.Count = 1024 Then
              Exit For
            End If
          Next
          ' Separators go on after the rows, at the measured column edges converted with CInt.
          AddSeparator(_offsetSeparator, CInt(_hexStart))
          AddSeparator(_middleSeparator, CInt(_hexMiddle))
          AddSeparator(_asciiSeparator, CInt(_asciiStart))
          RefreshLines()
        End If
      End If
    End If
  End Sub

  Private Sub AddSeparator(separator As Line, x As Integer)
    Canvas.Children.Add(separator)
    ' Shifting by half the stroke thickness centres the line on the measured edge.
    separator.X1 = x - separator.StrokeThickness / 2
    separator.X2 = separator.X1
    separator.Y1 = 0
    separator.Y2 = Canvas.ActualHeight
  End Sub

  'write the text of every line
  Private Sub RefreshLines()
    ' Row i shows the 16 bytes starting at buffer index 16*i, so after any scroll the text and the
    ' selection must be redrawn together.
    For i As Long = 0 To _lines.Count - 1
      _lines(CInt(i)).Text = FormatLine(16 * i)
    Next
    ' The selection is positioned relative to the top row, which may just have changed, so it is
    ' redrawn here.
    DrawSelection()
  End Sub

  ''' <summary>
  ''' Builds the hex column for the 16 bytes at buffer index a. Positions at or past the stream end
  ''' add a fixed string instead of a value, and the final Trim removes the leading separator.
  ''' </summary>
  Private Function FormatHex(a As Long) As String
    Dim result = String.Empty
    For i As Long = a To a + 16 - 1
      If i + GetBufferOffset() >= GetStream().Length Then
        result &= StringResolver.Lookup(-2108052471)
      Else
        result = result & StringResolver.Lookup(-2108083508) & _buffer(CInt(i)).ToString(StringResolver.Lookup(-2108052461))
      End If
    Next
    Return result.Trim()
  End Function

  ''' <summary>
  ''' The ASCII decoder turns every byte above 127 into its replacement character. Control
  ''' characters are replaced by a lookup string, and bytes past the stream end are dropped, so the
  ''' last row's ASCII text can be shorter.
  ''' </summary>
  Private Function FormatAscii(a As Long) As String
    Dim text = System.Text.Encoding.ASCII.GetString(_buffer, CInt(a), 16)
    Dim result = String.Empty
    For i = 0 To 15
      Dim c = text(i)
      If a + i + GetBufferOffset() < GetStream().Length Then
        If Char.IsControl(c) Then
          result &= StringResolver.Lookup(-2108081369)
        Else
          result &= c
        End If
      End If
    Next
    Return result
  End Function

  ''' <summary>
  ''' Joins the absolute offset, hex text and ASCII text of the row at buffer index a through one
  ''' format string.
  ''' </summary>
  Private Function FormatLine(a As Long) As String
    Return String.Format(StringResolver.Lookup(-2108052252), FormatOffset(GetBufferOffset() + a), FormatHex(a), FormatAscii(a))
  End Function

  'draw the rectangles behind the selected bytes
  Private Sub DrawSelection()
    For i = 0 To _selectionRectangles.Count - 1
      If Canvas.Children.Contains(_selectionRectangles(i)) Then
        Canvas.Children.Remove(_selectionRectangles(i))
      End If
    Next
    _selectionRectangles.Clear()

    If SelectionStart >= 0 Then
      Dim endOffset = GetBufferOffset() + _lines.Count * 16L
      Dim start = SelectionStart - GetBufferOffset()
      Dim length = SelectionLength
      ' A selection that starts above the top row loses its hidden bytes. With offset 64, start 40
      ' and length 30, 24 bytes are cut, leaving 6 bytes on row 0.
      If start < 0 Then
        Dim hidden = 0 - start
        start = 0
        length -= hidden
      End If
      ' The end is cut at the last visible byte. If the whole selection lies outside the rows, the
      ' length ends at zero or below and nothing is drawn.
      If Not (start + length <= endOffset - GetBufferOffset()) Then
        Dim overflow = start + length - (endOffset - GetBufferOffset())
        length -= overflow
      End If

      ' Each pass covers the rest of one row. With offset 32, selection start 40 and length 30,
      ' the passes draw 8 bytes on row 0 from column 8, then 16 bytes on row 1, then 6 bytes on
      ' row 2.
      While length > 0
        Dim row = CInt(start \ 16)
        Dim column = CInt(start - row * 16)
        Dim count = CInt(Math.Min(length, CLng(16 - column)))
        Dim rect As Rectangle
        If SelectedArea = SelectionArea.Ascii Or SelectedArea = SelectionArea.Both Then
          rect = AddSelectionRectangle()
          rect.Width = count * _charWidth
          ' The extra character width matches the one HitTest subtracts for the ASCII column.
          Canvas.SetLeft(rect, _asciiStart + _charWidth * (column + 1))
          Canvas.SetTop(rect, _lineHeight * row - 1)
        End If
        If SelectedArea = SelectionArea.Hex Or SelectedArea = SelectionArea.Both Then
          rect = AddSelectionRectangle()
          rect.Width = count * 3 * _charWidth
          ' Each hex byte takes three characters, and the rectangle is shifted half a character
          ' from the column edge.
          Canvas.SetLeft(rect, _hexStart + _charWidth * column * 3 + _charWidth / 2)
          Canvas.SetTop(rect, _lineHeight * row - 1)
        End If
        length -= count
        start += count
      End While
    End If
  End Sub

  ''' <summary>
  ''' A negative ZIndex paints the rectangle behind the row text. It is 2 pixels taller than a line,
  ''' and DrawSelection places it 1 pixel up so it covers the whole row.
  ''' </summary>
  Private Function AddSelectionRectangle() As Rectangle
    Dim rect = New Rectangle()
    rect.Fill = _selectionBrush
    Canvas.Children.Add(rect)
    _selectionRectangles.Add(rect)
    Panel.SetZIndex(rect, -1)
    rect.Height = _lineHeight + 2
    Return rect
  End Function
#End Region

#Region "selection interaction"
  ''' <summary>
  ''' Every write calls UpdateSelectionState, even when the value is unchanged, but the event fires
  ''' only when SelectionStart crosses between negative and non-negative.
  ''' </summary>
  Private Property SelectionStart As Long
    Get
      Return _selectionStart
    End Get
    Set(value As Long)
      _selectionStart = value
      UpdateSelectionState()
    End Set
  End Property

  'which part is being selected, the hex value or the ASCII-value
  Private Property SelectedArea As SelectionArea
    Get
      Return _selectedArea
    End Get
    Set(value As SelectionArea)
      _selectedArea = value
      UpdateSelectionState()
    End Set
  End Property

  Private Property SelectionLength As Long
    Get
      Return _selectionLength
    End Get
    Set(value As Long)
      _selectionLength = value
      UpdateSelectionState()
    End Set
  End Property

  'get the index of the byte at a position, or -1 if there is none
  Private Sub HitTest(x As Double, y As Double, ByRef area As SelectionArea, ByRef index As Long)
    ' Converts a canvas point to an absolute byte offset using the layout from the last RedrawAll.
    ' When x is left of the hex column, area keeps the value the caller passed and index stays -1.
    Dim column As Long = 0
    Dim row As Long = 0
    index = -1
    If _lineHeight <> 0 Then
      column = 0
      row = CLng(Math.Floor(y / _lineHeight))

      'nothing is hit left of the first byte
      If Not (x < _hexStart) Then
        'determine if the mouse is pointing at the left (hex) or right (ASCII) part
        If x < _asciiStart Then
          area = SelectionArea.Hex
          ' Each hex byte is three characters wide. With _hexStart 100 and _charWidth 8, x = 150
          ' gives floor(50 / 8 / 3) = 2.
          column = CLng(Math.Floor((x - _hexStart) / _charWidth / 3))
        Else
          area = SelectionArea.Ascii
          ' The ASCII column starts one character after _asciiStart, and clamping maps points past
          ' the last character to column 15. With _asciiStart 500 and _charWidth 8, x = 530 gives
          ' column 2.
          column = CLng(Math.Floor((x - _asciiStart - _charWidth) / _charWidth))
          column = Clamp(column, 0, 15)
        End If
        index = GetBufferOffset() + row * 16 + column
      End If
    End If
  End Sub

  ''' <summary>
  ''' Drops any selection and records the press point, which UpdateSelection hit-tests again on each
  ''' later move.
  ''' </summary>
  Private Sub Canvas_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
    If e.ChangedButton = MouseButton.Left Then
      'capture the focus (so keyboard shortcuts work)
      Me.Focus()

      'start possible selection
      _isSelecting = True
      SelectionStart = -1
      Dim position = e.GetPosition(Canvas)
      _selectStartX = position.X
      _selectStartY = position.Y
    End If
  End Sub

  Private Sub Canvas_MouseMove(sender As Object, e As MouseEventArgs)
    UpdateSelection(e)
  End Sub

  ''' <summary>
  ''' The release runs one final UpdateSelection, and ends the drag only if a drag was in progress.
  ''' </summary>
  Private Sub Canvas_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
    If UpdateSelection(e) Then
      _isSelecting = False
    End If
  End Sub

  ''' <summary>
  ''' Leaving the canvas during a drag throws away the partial selection.
  ''' </summary>
  Private Sub Canvas_MouseLeave(sender As Object, e As MouseEventArgs)
    If _isSelecting Then
      SelectionStart = -1
      _isSelecting = False
    End If
  End Sub

  ''' <summary>
  ''' Rebuilds the whole selection from the press point and the current point on every call, so
  ''' moving back toward the start shrinks it. Returns False only when no drag is in progress.
  ''' </summary>
  Private Function UpdateSelection(a As MouseEventArgs) As Boolean
    If Not _isSelecting Then
      Return False
    End If

    Dim position = a.GetPosition(Canvas)

    'get the byte where the selection started
    Dim startIndex As Long = SelectionStart
    Dim startArea As SelectionArea = SelectedArea
    ' The start point is hit-tested again on each call because an earlier backward drag may have
    ' moved SelectionStart to the other end.
    HitTest(_selectStartX, _selectStartY, startArea, startIndex)
    SelectedArea = startArea
    SelectionStart = startIndex

    ' A press left of the hex column leaves SelectionStart at -1, so nothing is selected.
    If SelectionStart >= 0 Then
      'get the byte under the mouse
      Dim endIndex As Long
      Dim endArea As SelectionArea
      HitTest(position.X, position.Y, endArea, endIndex)
      ' A point on the pressed byte itself, or left of the hex column, clears the selection. A
      ' click without movement therefore selects nothing.
      If endIndex >= 0 AndAlso SelectionStart <> endIndex Then
        ' A backward drag swaps the ends, so SelectionStart always holds the lower offset.
        If endIndex < SelectionStart Then
          startIndex = SelectionStart
          Dim swap = startIndex
          startIndex = endIndex
          endIndex = swap
          SelectionStart = startIndex
        End If
        ' Dragging from the hex column into the ASCII column, or the other way, selects both
        ' columns.
        If SelectedArea <> endArea Then
          SelectedArea = SelectionArea.Both
        End If
        ' The count is inclusive: from 40 to 45 gives 6 bytes.
        SelectionLength = endIndex - SelectionStart + 1
      Else
        SelectionStart = -1
      End If
    End If

    RefreshLines()
    Return True
  End Function

  'check if something is selected
  Friend Function IsSelectionActive() As Boolean
    Return _hasSelection
  End Function

  ''' <summary>
  ''' Compares the new state with the cached one, so repeated writes that keep a selection raise no
  ''' event.
  ''' </summary>
  Private Sub UpdateSelectionState()
    Dim a = IsSelectionActive()
    _hasSelection = SelectionStart >= 0
    If _hasSelection <> a Then
      RaiseEvent SelectionStateChanged()
    End If
  End Sub

  'if there is a selected area, copy the representation of it
  Friend Sub CopySelection()
    ' The selected bytes are read straight from the stream, so bytes outside the visible rows are
    ' copied too. This moves the stream position, but ScrollToOffset seeks before each read, so
    ' the display does not depend on it.
    If SelectionStart >= 0 Then
      Dim a = String.Empty
      Dim bytes = New Byte(CInt(SelectionLength - 1)) {}
      GetStream().Seek(SelectionStart, SeekOrigin.Begin)
      GetStream().Read(bytes, 0, CInt(SelectionLength))

      Select Case SelectedArea
        ' A selection spanning both columns is copied as full dump lines by CopyAllLines.
        Case SelectionArea.Both
          CopyAllLines()
          Return
        Case SelectionArea.Hex
          ' Each byte uses the same lookup format as FormatHex, preceded by the separator string.
          For i = 0 To CInt(SelectionLength - 1)
            a = a & StringResolver.Lookup(-2108083508) & bytes(i).ToString(StringResolver.Lookup(-2108052461))
          Next
          a = a.Trim()       'removes the first space
        Case SelectionArea.Ascii
          ' This uses the same control-character substitution as FormatAscii.
          Dim text = System.Text.Encoding.ASCII.GetString(bytes, 0, bytes.Length)
          For i = 0 To text.Length - 1
            Dim c = text(i)
            If Char.IsControl(c) Then
              a &= StringResolver.Lookup(-2108081369)
            Else
              a &= c
            End If
          Next
        Case Else
          Throw New Helpers.EngineException()
      End Select

      'copy it to the clipboard
      Clipboard.SetText(a)
    End If
  End Sub

  'copy the selected lines with offset, hex and ASCII columns
  Friend Sub CopyAllLines()
    ' Copies whole 16-position dump lines covering the selection. Positions outside the selection
    ' get fixed strings in both columns, so every line keeps its layout.
    If SelectionStart >= 0 Then
      Dim bytes = New Byte(CInt(SelectionLength - 1)) {}
      GetStream().Seek(SelectionStart, SeekOrigin.Begin)
      GetStream().Read(bytes, 0, CInt(SelectionLength))

      Dim result = String.Empty
      ' Example: start 20 and length 10, with AlignDown giving 16, make remaining 14. One line of
      ' 16 positions is written: 16..19 and 30..31 are fixed strings, and 20..29 are bytes.
      Dim position = SizeFormatter.AlignDown(SelectionStart, 16)
      Dim remaining = SelectionLength + (SelectionStart - position)
      While remaining > 0
        'write the offset
        Dim hexPart = String.Empty
        Dim asciiPart = String.Empty
        hexPart = FormatOffset(position)

        For i = 0 To 15
          If position < SelectionStart Or position >= SelectionStart + SelectionLength Then
            hexPart &= StringResolver.Lookup(-2108052471)
            asciiPart &= StringResolver.Lookup(-2108088672)
          Else
            hexPart = hexPart & StringResolver.Lookup(-2108083508) & bytes(CInt(position - SelectionStart)).ToString(StringResolver.Lookup(-2108052461))

            ' ChrW maps each byte to the code point with the same number, unlike the ASCII decoder
            ' in CopySelection. Bytes 127..159 are control characters here and get the substitute,
            ' while 160..255 appear as characters.
            Dim c = ChrW(bytes(CInt(position - SelectionStart)))
            If Char.IsControl(c) Then
              asciiPart &= StringResolver.Lookup(-2108081369)
            Else
              asciiPart &= c
            End If
          End If
          position += 1
          remaining -= 1
        Next

        'make a new line
        result = result & hexPart & StringResolver.Lookup(-2108052240) & asciiPart & Environment.NewLine
      End While

      'copy it to the clipboard
      Clipboard.SetText(result)
    End If
  End Sub
#End Region

#Region "Menu and mouse wheel"
  ''' <summary>
  ''' Changes that would leave 8..32 are ignored. A larger size can still be lowered again by the
  ''' fitting loop in RedrawAll.
  ''' </summary>
  Private Sub ChangeFontSize(delta As Integer)
    Dim size = _fontSize + delta
    If Not (size > 32 Or size < 8) Then
      _fontSize = size
      RedrawAll()
    End If
  End Sub

  Private Sub DecreaseFontMenuItem_Click(sender As Object, e As RoutedEventArgs)
    ChangeFontSize(-1)
  End Sub

  Private Sub IncreaseFontMenuItem_Click(sender As Object, e As RoutedEventArgs)
    ChangeFontSize(1)
  End Sub

  ''' <summary>
  ''' Like the menu handlers below, this logs through TraceLog and then performs the action.
  ''' </summary>
  Private Sub GotoMenuItem_Click()
    ShowGotoPanel()
    TraceLog.LogPrefixed(StringResolver.Lookup(-2108052230), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
  End Sub

  Private Sub FindMenuItem_Click(sender As Object, e As RoutedEventArgs)
    TraceLog.LogPrefixed(StringResolver.Lookup(-2108052270), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    ShowSearchPanel()
  End Sub

  Private Sub CopyMenuItem_Click(sender As Object, e As RoutedEventArgs)
    TraceLog.LogPrefixed(StringResolver.Lookup(-2108052310), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    CopySelection()
  End Sub

  Private Sub CopyAllMenuItem_Click()
    TraceLog.LogPrefixed(StringResolver.Lookup(-2108052350), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    CopyAllLines()
  End Sub

  Private Sub ByteOffsetMenuItem_Click(sender As Object, e As RoutedEventArgs)
    SetViewMode(ViewMode.FILE_DECIMAL)
  End Sub

  Private Sub DecimalOffsetMenuItem_Click(sender As Object, e As RoutedEventArgs)
    SetViewMode(ViewMode.FILE_HEX)
  End Sub

  Private Sub SectorOffsetMenuItem_Click()
    SetViewMode(ViewMode.SECTOR_OFFSET)
  End Sub

  ' scroll with mousewheel + <<ctrl>>: changes fontsize
  ' scroll with mousewheel: changes starting byte
  Private Sub Canvas_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
    ' Only the exact Control modifier counts, so Ctrl+Shift with the wheel scrolls instead of
    ' resizing.
    If Keyboard.Modifiers = ModifierKeys.Control Then
      'change fontsize
      If (e.Delta And Integer.MinValue) = 0 Then
        ChangeFontSize(1)
        Return
      End If
      ChangeFontSize(-1)
      Return
    End If

    'change byteoffset
    Dim newOffset As Long
    ' A positive Delta moves up one row and a negative one moves down one row.
    If (e.Delta And Integer.MinValue) = 0 Then
      newOffset = GetBufferOffset() - 16
    Else
      newOffset = GetBufferOffset() + 16
    End If

    ' Targets outside 0..Length-1 are ignored, and ScrollToOffset clamps the rest.
    If newOffset >= 0 And newOffset < GetStream().Length Then
      ScrollToOffset(newOffset)
    End If
  End Sub

  ''' <summary>
  ''' Refreshes menu state each time the menu opens: copy items need a selection, the item for the
  ''' current offset mode is checked, and the font items are disabled at the 8 and 32 limits.
  ''' </summary>
  Private Sub Canvas_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
    CopyMenuItem.IsEnabled = SelectionStart >= 0
    CopyAllMenuItem.IsEnabled = SelectionStart >= 0
    DecimalOffsetMenuItem.IsChecked = GetViewMode() = ViewMode.FILE_HEX
    ByteOffsetMenuItem.IsChecked = GetViewMode() = ViewMode.FILE_DECIMAL
    SectorOffsetMenuItem.IsChecked = GetViewMode() = ViewMode.SECTOR_OFFSET
    IncreaseFontMenuItem.IsEnabled = _fontSize + 1 <= 32
    DecreaseFontMenuItem.IsEnabled = _fontSize - 1 >= 8
  End Sub

  Private Sub ScrollBar_Scroll(sender As Object, e As ScrollEventArgs)
    ' NewValue is read as a fraction of the length, the same unit ScrollToOffset writes to
    ' ScrollBar.Value. For example, 0.5 on a 1000-byte stream gives 500 before AlignDown.
    Dim newOffset = SizeFormatter.AlignDown(CLng(GetStream().Length * e.NewValue), 16)
    ScrollToOffset(newOffset)
  End Sub
#End Region

#Region "Find and goto panels"
  ''' <summary>
  ''' Does nothing while either panel is open. Otherwise it fills all three inputs from the current
  ''' top row.
  ''' </summary>
  Private Sub ShowGotoPanel()
    Dim value As Long = 0
    If Not _isGotoOpen Then
      'block access to the canvas
      _isGotoOpen = True
      Canvas.IsEnabled = False
      ScrollBar.IsEnabled = False
      GotoPanel.Visibility = Visibility.Visible

      'fill in the current offset
      value = GetBufferOffset()
      HexInput.Text = value.ToString(StringResolver.Lookup(-2108051296))
      value = GetBufferOffset()
      DecimalInput.Text = value.ToString()
      ' Sectors are 512 bytes, as in FormatOffset, so offset 1040 shows sector 2.
      value = GetBufferOffset() \ 512
      SectorInput.Text = value.ToString()
    End If
  End Sub

  ''' <summary>
  ''' Used by both panels. It clears the shared flag and re-enables the canvas and scroll bar.
  ''' </summary>
  Private Sub ClosePanel(panel As Border)
    _isGotoOpen = False
    Canvas.IsEnabled = True
    ScrollBar.IsEnabled = True
    panel.Visibility = Visibility.Hidden
  End Sub

  ''' <summary>
  ''' Any parse or range problem throws inside the Try, the message is shown, and the panel stays
  ''' open. Only a valid offset scrolls the view and closes the panel.
  ''' </summary>
  Private Sub GotoButton_Click(sender As Object, e As RoutedEventArgs)
    Dim goToOffset As Long = 0

    Try
      If DecimalRadio.IsChecked Then
        If Not Long.TryParse(DecimalInput.Text.Trim(), goToOffset) Then
          Throw New Exception(StringResolver.Lookup(-2108051604))
        End If

      ElseIf HexRadio.IsChecked Then
        ' CLng throws for text it cannot convert, and the Catch below reports that like the other
        ' input errors.
        goToOffset = CLng(StringResolver.Lookup(-2108051634) & HexInput.Text)

      ElseIf SectorRadio.IsChecked Then
        If Not Long.TryParse(SectorInput.Text.Trim(), goToOffset) Then
          Throw New Exception(StringResolver.Lookup(-2108051604))
        End If
        'convert sectors into an offset
        goToOffset = goToOffset * 512
      Else
        Throw New Exception(StringResolver.Lookup(-2108051625))
      End If

      ' A sector of 3 arrives here as offset 1536.
      goToOffset = SizeFormatter.AlignDown(goToOffset, 16)

      'check if still within range
      If goToOffset >= GetStream().Length Then
        ' Offsets at or past the end are rejected rather than clamped.
        Throw New Exception(StringResolver.Lookup(-2108051672))
      End If

    Catch ex As Exception
      Dialogs.CreateMessage(String.Format(StringResolver.Lookup(-2108083500), ex.Message), StringResolver.Lookup(-2108086407), MessageBoxImage.Hand)
      Return
    End Try

    ' ScrollToOffset still clamps, so a target in the last 16 bytes is drawn from Length-16
    ' onward.
    ScrollToOffset(goToOffset)
    ClosePanel(GotoPanel)
  End Sub

  Private Sub CancelGotoButton_Click()
    ClosePanel(GotoPanel)
  End Sub

  ''' <summary>
  ''' Backward search is disabled when the top row is already at offset 0.
  ''' </summary>
  Friend Sub ShowSearchPanel()
    If Not _isGotoOpen Then
      _isGotoOpen = True
      Canvas.IsEnabled = False
      ScrollBar.IsEnabled = False
      SearchPanel.Visibility = Visibility.Visible
      SearchBackwardButton.IsEnabled = GetBufferOffset() > 0
    End If
  End Sub

  'prepare searching for text or byte strings
  Private Function PrepareSearch() As Boolean
    ' Fills _searchPatterns from the panel's inputs, and returns False after showing a message
    ' when they are unusable. The search routines read the patterns afterwards.
    Try
      If TextSearchRadio.IsChecked Then
        'get the string to search
        Dim patterns = New List(Of Byte())()
        Dim text = SearchTextBox.Text
        If String.IsNullOrEmpty(text) Then
          Throw New Exception(StringResolver.Lookup(-2108051696))
        End If

        'check the type of encoding
        If AsciiCheckBox.IsChecked Then
          ' One pattern is added per checked encoding, and the searches stop at the first position
          ' where any pattern matches.
          patterns.Add(System.Text.Encoding.ASCII.GetBytes(text))
        End If
        If Utf8CheckBox.IsChecked Then
          patterns.Add(System.Text.Encoding.UTF8.GetBytes(text))
        End If
        If UnicodeCheckBox.IsChecked Then
          patterns.Add(System.Text.Encoding.Unicode.GetBytes(text))
        End If

        'stop if no single encoding is selected
        If patterns.Count = 0 Then
          Throw New Exception(StringResolver.Lookup(-2108051480))
        End If

        _searchPatterns = patterns.ToArray()

      ElseIf HexSearchRadio.IsChecked Then
        _searchPatterns = New Byte(0)() {}
        ' An empty parse result is rejected just below.
        _searchPatterns(0) = Helpers.ParseHexString(HexSearchBox.Text)

        'something failed
        If _searchPatterns(0).Length = 0 Then
          Throw New Exception(StringResolver.Lookup(-2108051538))
        End If

      ElseIf AnyPatternRadio.IsChecked Then
        ' Nothing makes the search routines look for the first non-zero byte instead of a pattern.
        _searchPatterns = Nothing
      Else
        Throw New Helpers.EngineException()
      End If
    Catch ex As Exception
      Dialogs.CreateMessage(ex.Message, StringResolver.Lookup(-2108086407), MessageBoxImage.Hand)
      Return False
    End Try

    Return True
  End Function

  'true if all bytes in the range are zero
  Private Shared Function IsAllZero(data As Byte(), start As Long, count As Long) As Boolean
    ' An empty range counts as all zero. Otherwise the first byte must be zero and, for longer
    ' ranges, every byte must equal the one after it, which together force every byte to zero.
    Dim result As Boolean = False
    Dim handle As GCHandle
    Dim first, second, address, length As IntPtr
    Trace.Assert(start + count <= data.Length)
    If count = 0 Then
      result = True
    ElseIf data(CInt(start)) <> 0 Then
      result = False
    ElseIf count = 1 Then
      result = True
    Else
      'compare the range with itself shifted by one byte
      handle = GCHandle.Alloc(data, GCHandleType.Pinned)
      ' The array is pinned so its address cannot move during the native comparison, and the
      ' handle is freed right after.
      address = handle.AddrOfPinnedObject()
      ' Compares count-1 bytes from start against count-1 bytes from start+1. For count 4 at 0,
      ' bytes 0..2 are compared with bytes 1..3.
      first = New IntPtr(address.ToInt64() + start)
      second = New IntPtr(first.ToInt64() + 1)
      length = New IntPtr(count - 1)
      Dim compared = NativeCrypto.Compare(first, second, length)
      handle.Free()
      result = compared = 0
    End If
    Return result
  End Function

  ''' <summary>
  ''' Returns 0 for the non-zero byte search. The result sizes the extra read beyond each chunk.
  ''' </summary>
  Private Function GetMaxPatternLength() As Long
    Dim maxLength As Long = 0
    If _searchPatterns IsNot Nothing Then
      For i = 0 To _searchPatterns.Length - 1
        maxLength = Math.Max(maxLength, CLng(_searchPatterns(i).Length))
      Next
    End If
    Return maxLength
  End Function

  'search from the line after the first displayed one to the end of the stream
  Private Sub SearchForward(state As Object)
    ' Cleared first so that a cancelled or unsuccessful search leaves -1.
    _foundOffset = -1
    Dim maxLength = GetMaxPatternLength()
    ' Each pass tries 262144 starting positions but reads up to maxLength more bytes, so a pattern
    ' that begins near the end of a chunk can still be compared in full.
    Dim buffer = New Byte(CInt(262144 + maxLength)) {}
    ' The search starts one row past the top row, so a match already on the top row is skipped and
    ' repeated searches step to the next occurrence.
    Dim position = GetBufferOffset() + 16
    Dim total = GetStream().Length - position
    Dim counter As Long = 0

    Do While position < GetStream().Length And _foundOffset < 0
      ' Cancellation is polled once per chunk.
      If ProgressRunner._isFinished Then
        Return
      End If

      'update the current progress once every 256 loops
      counter += 1
      ' Progress is reported every 256 chunks, that is every 64 MiB scanned.
      If (counter And 255) = 0 Then
        ProgressRunner.UpdateStatus(String.Format(StringResolver.Lookup(-2108051572), CDbl(position - GetBufferOffset() - 16) / total))
      End If

      'calculate which bytes to read in
      Dim chunk = Math.Min(GetStream().Length - position, 262144L)
      If chunk <= 0 Then
        Exit Do
      End If
      ' Near the end, readLength shrinks to the remaining bytes, and the i + m >= readLength test
      ' keeps comparisons off stale buffer bytes.
      Dim readLength = Math.Min(GetStream().Length - position, 262144L + maxLength)
      GetStream().Seek(position, SeekOrigin.Begin)
      GetStream().Read(buffer, 0, CInt(readLength))

      ' IsAllZero lets an all-zero chunk be skipped without the per-byte loop.
      If _searchPatterns Is Nothing Then
        'look for a non-zero byte
        If Not IsAllZero(buffer, 0, chunk) Then
          For i As Long = 0 To chunk - 1
            If buffer(CInt(i)) <> 0 Then
              _foundOffset = position + i
              Exit For
            End If
          Next
        End If
      Else
        ' Every pattern is tried at each position in turn, and the first full match ends both
        ' loops, so the lowest offset wins.
        For i As Long = 0 To chunk - 1
          Dim current = buffer(CInt(i))
          For p = 0 To _searchPatterns.Length - 1
            Dim pattern = _searchPatterns(p)
            If pattern(0) = current Then
              'compare the other bytes
              Dim matches = True
              ' Example: with a pattern of length 5 starting at i 262142, bytes 262143..262146
              ' come from the extra read beyond the chunk.
              For m As Long = 1 To pattern.Length - 1
                If i + m >= readLength Then
                  matches = False
                  Exit For
                End If
                If buffer(CInt(i + m)) <> pattern(CInt(m)) Then
                  matches = False
                  Exit For
                End If
              Next
              If matches Then
                _foundOffset = position + i
                Exit For
              End If
            End If
          Next
          If _foundOffset >= 0 Then
            Exit For
          End If
        Next
      End If

      ' The step is the full chunk size, so the extra bytes read past the chunk become starting
      ' positions on the next pass.
      position += 262144
    Loop

    ' A match at or past the end of the stream is discarded.
    If _foundOffset >= GetStream().Length Then
      _foundOffset = -1
    End If
  End Sub

  'search from the first displayed byte back to the start of the stream
  Private Sub SearchBackward(state As Object)
    ' Cleared first so that a cancelled or unsuccessful search leaves -1.
    _foundOffset = -1
    Dim maxLength = GetMaxPatternLength()
    Dim buffer = New Byte(CInt(262144 + maxLength)) {}
    ' Starts one chunk before the top row, so the first pass covers starting positions up to the
    ' byte just before GetBufferOffset().
    Dim position = GetBufferOffset() - 262144
    Dim counter As Long = 0

    Do
      If ProgressRunner._isFinished Then
        Return
      End If

      'update the current progress once every 256 loops
      counter += 1
      If (counter And 255) = 0 Then
        If GetBufferOffset() > 0 Then
          ' The reported fraction grows as position falls toward 0.
          ProgressRunner.UpdateStatus(String.Format(StringResolver.Lookup(-2108051572), 1 - position / GetBufferOffset()))
        Else
          ProgressRunner.UpdateStatus(StringResolver.Lookup(-2108051865))
        End If
      End If

      'calculate which bytes to read in
      Dim chunk As Long = 262144
      ' Example: with the top row at 100000, the first position is -162144. The chunk shrinks to
      ' 100000 and position becomes 0, so one pass scans 0..99999. A chunk of zero or less means
      ' nothing is left to scan.
      If position < 0 Then
        chunk += position
        position = 0
        If chunk <= 0 Then
          Exit Do
        End If
      End If
      ' The read still extends up to maxLength bytes past the chunk, possibly into the top row, so
      ' a match that starts before the top row can end inside it.
      Dim readLength = Math.Min(GetStream().Length - position, chunk + maxLength)
      GetStream().Seek(position, SeekOrigin.Begin)
      GetStream().Read(buffer, 0, CInt(readLength))

      If _searchPatterns Is Nothing Then
        'look for a non-zero byte
        If Not IsAllZero(buffer, 0, chunk) Then
          ' Scanning from the end of the chunk downward finds the non-zero byte nearest to the
          ' start point first.
          For i As Long = chunk - 1 To 0 Step -1
            If buffer(CInt(i)) <> 0 Then
              _foundOffset = position + i
              Exit For
            End If
          Next
        End If
      Else
        ' Positions are tried from the highest down, so the match closest to the top row is
        ' returned.
        For i As Long = chunk - 1 To 0 Step -1
          Dim current = buffer(CInt(i))
          For p = 0 To _searchPatterns.Length - 1
            Dim pattern = _searchPatterns(p)
            If pattern(0) = current Then
              'compare the other bytes
              Dim matches = True
              For m As Long = 1 To pattern.Length - 1
                If i + m >= readLength Then
                  matches = False
                  Exit For
                End If
                If buffer(CInt(i + m)) <> pattern(CInt(m)) Then
                  matches = False
                  Exit For
                End If
              Next
              If matches Then
                _foundOffset = position + i
                Exit For
              End If
            End If
          Next
          If _foundOffset >= 0 Then
            Exit For
          End If
        Next
      End If

      ' The loop condition lets the final pass run while position is still above -262144; that
      ' pass shrinks the chunk and starts at 0. The loop then stops.
      position -= 262144
    Loop While position > -262144 And _foundOffset < 0

    ' A match at or past the end of the stream is discarded.
    If _foundOffset >= GetStream().Length Then
      _foundOffset = -1
    End If
  End Sub

  ''' <summary>
  ''' Scrolls to the match, which ScrollToOffset brings to the start of a row, or shows a message
  ''' when there is none. The panel closes either way.
  ''' </summary>
  Private Sub ShowSearchResult()
    If _foundOffset >= 0 Then
      'jump to the found byte
      ScrollToOffset(_foundOffset)
    Else
      Dialogs.CreateMessage(StringResolver.Lookup(-2108051854), StringResolver.Lookup(-2108051895), MessageBoxImage.Asterisk)
    End If

    'close the panel
    ClosePanel(SearchPanel)
  End Sub

  ''' <summary>
  ''' If PrepareSearch fails, the panel stays open and no search runs.
  ''' </summary>
  Private Sub SearchForwardButton_Click(sender As Object, e As RoutedEventArgs)
    If PrepareSearch() Then
      ProgressRunner.RunWithProgress(New ProgressRunner.WorkCallback(AddressOf SearchForward), Nothing, True, StringResolver.Lookup(-2108051876))
      ShowSearchResult()
    End If
  End Sub

  Private Sub SearchBackwardButton_Click(sender As Object, e As RoutedEventArgs)
    If PrepareSearch() Then
      ProgressRunner.RunWithProgress(New ProgressRunner.WorkCallback(AddressOf SearchBackward), Nothing, True, StringResolver.Lookup(-2108051876))
      ShowSearchResult()
    End If
  End Sub

  'Cancel find text process
  Private Sub CloseSearchButton_Click(sender As Object, e As RoutedEventArgs)
    ClosePanel(SearchPanel)
  End Sub
#End Region

#Region "Keyboard shortcuts"
  ''' <summary>
  ''' Subscribes when loaded and unsubscribes when unloaded, each time with a new delegate for the
  ''' same method.
  ''' </summary>
  Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
    DisplayHelpers._currentDevice.AddKeyPreviewHandler(New MainWindow2.KeyPreviewHandler(AddressOf OnKeyPreview))
    ThemeSwitcher.AddThemeChanged(New ThemeSwitcher.ThemeChangedHandler(AddressOf OnThemeChanged))
  End Sub

  Private Sub UserControl_Unloaded(sender As Object, e As RoutedEventArgs)
    DisplayHelpers._currentDevice.RemoveKeyPreviewHandler(New MainWindow2.KeyPreviewHandler(AddressOf OnKeyPreview))
    ThemeSwitcher.RemoveThemeChanged(New ThemeSwitcher.ThemeChangedHandler(AddressOf OnThemeChanged))
  End Sub

  'when the theme changes, redraw everything
  Private Sub OnThemeChanged()
    ' ApplyTheme only swaps brushes. RedrawAll rebuilds the rows so they take the new Foreground
    ' through CreateTextBlock.
    ApplyTheme()
    If GetStream() IsNot Nothing Then
      RedrawAll()
    End If
  End Sub

  Private Sub OnKeyPreview(a As KeyEventArgs)
    ' Shortcuts apply only while the canvas is visible and this control itself has focus, which a
    ' left press on the canvas gives it.
    If Canvas.IsVisible AndAlso Me.IsFocused Then

      'ctrl+G -> jump to position
      If a.Key = Key.G AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
        ShowGotoPanel()
        a.Handled = True
      End If

      'ctrl+F -> find text
      If a.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
        ShowSearchPanel()
        a.Handled = True
      End If

      'ctrl+C -> copy selection
      If a.Key = Key.C AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
        CopySelection()
        a.Handled = True
      End If

      'arrow up -> previous line
      If a.Key = Key.Up Then
        ' At offset 0, Up is ignored but still marked handled.
        If GetBufferOffset() > 0 Then
          ScrollToOffset(GetBufferOffset() - 16)
        End If
        a.Handled = True
      End If

      'arrow down -> next line
      If a.Key = Key.Down Then
        ' Down is ignored once the next row would start at or past the end, but is still marked
        ' handled.
        If GetBufferOffset() + 16 < GetStream().Length Then
          ScrollToOffset(GetBufferOffset() + 16)
        End If
        a.Handled = True
      End If

      'the number of bytes currently displayed
      Dim pageSize = _lines.Count * 16L

      'ctrl+pgup or home -> start
      If a.Key = Key.PageUp And Keyboard.Modifiers = ModifierKeys.Control Or a.Key = Key.Home Then
        ' VB evaluates And before Or, so the test above matches Ctrl+PageUp, or Home with any
        ' modifiers.
        ScrollToOffset(0)
        a.Handled = True
      End If

      'pgup -> previous page
      If a.Key = Key.PageUp And Not (Keyboard.Modifiers = ModifierKeys.Control) Then
        ' Example: with 20 rows the page is 320 bytes, so Page Up from offset 200 goes to 0
        ' instead of -120.
        If GetBufferOffset() - pageSize > 0 Then
          ScrollToOffset(GetBufferOffset() - pageSize)
        Else
          ScrollToOffset(0)
        End If
        a.Handled = True
      End If

      'ctrl+pgdn or end -> last page
      If a.Key = Key.PageDown And Keyboard.Modifiers = ModifierKeys.Control Or a.Key = Key.End Then
        ' Example: a 10000-byte stream with a 320-byte page targets 9680. A page longer than the
        ' stream gives a negative target, which ScrollToOffset clamps to 0.
        ScrollToOffset(GetStream().Length - pageSize)
        a.Handled = True
      End If

      'pgdn -> next page
      If a.Key = Key.PageDown And Not (Keyboard.Modifiers = ModifierKeys.Control) Then
        ' When a full page forward would pass the end, the last page is shown instead.
        If GetBufferOffset() + pageSize < GetStream().Length Then
          ScrollToOffset(GetBufferOffset() + pageSize)
        Else
          ScrollToOffset(GetStream().Length - pageSize)
        End If
        a.Handled = True
      End If
    End If
  End Sub
#End Region

End Class
End Namespace
