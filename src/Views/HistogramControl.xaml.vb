' Draws a list of samples as vertical bars into a GDI+ bitmap and shows that image in GraphImage,
' redrawing whenever the control's size changes. Redraw scales the samples to the plot height,
' then either spreads each sample over several pixel columns or folds runs of samples into one
' column that keeps their peak. It marks every column whose samples fall on the chosen stripe,
' where sample index mod stripe count equals stripe index. The setters do not redraw, so callers
' must call Redraw after changing samples or stripes.
Namespace Views
''' <summary>
''' Interaction logic for HistogramControl.xaml
''' </summary>
Public NotInheritable Class HistogramControl
  Dim _samples() As Single = New Single() {}
  ''' <summary>
  ''' With the default count of 1 and index 0, every sample matches the stripe test and is drawn
  ''' highlighted.
  ''' </summary>
  Dim _stripeCount As Long = 1
  Dim _stripeIndex As Long
  Dim _normalized() As Single = New Single() {}

  ''' <summary>
  ''' A positive _step is pixels per sample; a negative _step is the number of samples folded into
  ''' one column, negated.
  ''' </summary>
  Dim _plotHeight As Integer, _plotWidth As Integer, _step As Integer
  ''' <summary>
  ''' Due to the nature of the line-based control, the graph results are captured in
  ''' to-be-drawn array)
  ''' </summary>
  Dim _columns() As Double = New Double() {}

  Dim _highlighted() As Boolean = New Boolean() {}
  Dim _bitmap As System.Drawing.Bitmap
  Dim _normalPen As Drawing.Pen = Drawing.Pens.Blue
  Dim _highlightPen As Drawing.Pen = Drawing.Pens.Red
  Dim _framePen As Drawing.Pen = Drawing.Pens.Black
  ''' <summary>
  ''' <para>This is a resource leak. See: <see href="https://stackoverflow.com/questions/8311394/gdi-object-leak"/>
  ''' </para>
  ''' </summary>
  <Runtime.InteropServices.DllImport("gdi32.dll")> Private Shared Function DeleteObject(ByVal hObject As System.IntPtr) As Boolean
  End Function

  Friend Function GetSamples() As Single()
    Return _samples
  End Function
  Friend Sub SetSamples(values() As Single)
    ' The values are copied in, so later changes to the caller's array do not affect the graph
    ' until SetSamples is called again.
    If _samples.Length <> values.Length Then ReDim _samples(values.Length - 1)
    Array.Copy(values, _samples, values.Length)
  End Sub

  Friend Function GetStripeCount() As Long
    Return _stripeCount
  End Function
  Friend Sub SetStripeCount(value As Long)
    _stripeCount = value
  End Sub

  Friend Function GetStripeIndex() As Long
    Return _stripeIndex
  End Function
  Friend Sub SetStripeIndex(value As Long)
    _stripeIndex = value
  End Sub

  ''' <summary>
  ''' Utility method that normalizes values to a maximum of maxValue
  ''' </summary>
  ''' <param name="source">values to normalize</param>
  ''' <param name="target">receives the normalized values</param>
  ''' <param name="maxValue">value to normalize to</param>
  Private Sub Normalize(source() As Single, ByRef target() As Single, maxValue As Single)
    ' The peak starts at 0, so negative samples never raise it; if no sample is above 0, the
    ' values are copied without scaling.
    If source.Length <> target.Length Then ReDim target(source.Length - 1)
    Dim peak As Single = 0, index As Integer
    For index = 0 To source.Length - 1
      peak = Math.Max(source(index), peak)
    Next
    If peak = 0 Then
      Array.Copy(source, target, target.Length) : Return
    End If
    'Normalize to the absolute maximum
    Dim scale As Single = maxValue / peak
    For index = 0 To source.Length - 1
      target(index) = source(index) * scale
    Next
  End Sub

  Friend Sub Redraw()
    If _samples.Length = 0 Then Return
    If ActualHeight = 0 OrElse ActualWidth = 0 Then Return
    ' A 3-pixel margin is left on each side; a height of 100 leaves a plot height of 94.
    _plotHeight = ActualHeight - 6
    _plotWidth = ActualWidth - 6
    If _plotWidth <= 0 Then Return

    Normalize(_samples, _normalized, _plotHeight)

    If _bitmap IsNot Nothing Then _bitmap.Dispose()
    _bitmap = New Drawing.Bitmap(ActualWidth, ActualHeight, Drawing.Imaging.PixelFormat.Format32bppArgb)

    If _normalized.Length <= _plotWidth Then
      ' For example, 10 samples in a 94-pixel plot give a step of 9, and the plot width shrinks to
      ' 90.
      _step = _plotWidth \ _normalized.Length 'force no less than one pixel per data point

      _plotWidth = _normalized.Length * _step

      If _columns.Length <> _plotWidth Then
        ReDim _columns(_plotWidth - 1)
        ReDim _highlighted(_plotWidth - 1)
      Else
        Array.Clear(_columns, 0, _columns.Length)
        Array.Clear(_highlighted, 0, _highlighted.Length)
      End If

      Dim isStripe As Boolean
      For k As Integer = 0 To _normalized.Length - 1
        Dim start = k * _step
        isStripe = (k Mod GetStripeCount()) = GetStripeIndex()
        For column = start To start + _step - 1
          _columns(column) = _normalized(k)
          _highlighted(column) = isStripe
        Next
      Next k
    Else
      ' Ceiling division: 500 samples in 94 columns gives 500 \ 94 = 5 with a remainder, so step 6
      ' and (500 + 5) \ 6 = 84 columns.
      _step = _normalized.Length \ _plotWidth
      If _normalized.Length Mod _plotWidth <> 0 Then _step += 1
      _plotWidth = (_normalized.Length + _step - 1) \ _step

      _step = 0 - _step

      If _columns.Length <> _plotWidth Then
        ReDim _columns(_plotWidth - 1)
        ReDim _highlighted(_plotWidth - 1)
      Else
        Array.Clear(_columns, 0, _columns.Length)
        Array.Clear(_highlighted, 0, _highlighted.Length)
      End If

      For k As Integer = 0 To _plotWidth - 1
        Dim first As Integer = (0 - k) * _step
        ' The last column may hold fewer samples, so both loops stop at the end of the data.
        If first >= _normalized.Length Then Exit For
        Dim peak As Double = 0, sample As Integer
        For sample = first To first - _step - 1
          If sample >= _normalized.Length Then Exit For
          peak = Math.Max(peak, _normalized(sample))
          If (sample Mod GetStripeCount()) = GetStripeIndex() Then _highlighted(k) = True
        Next
        _columns(k) = peak
      Next k
    End If

    Dim canvas = Drawing.Graphics.FromImage(_bitmap)
    Using backgroundBrush As New Drawing.SolidBrush(ThemeSwitcher.GetResourceColor("Windows 10", Drawing.Color.White))
      canvas.FillRectangle(backgroundBrush, 0, 0, CInt(ActualWidth), CInt(ActualHeight))
    End Using
    ' The frame is sized to the narrowed plot width, not to the full control.
    canvas.DrawRectangle(_framePen, 1, 1, _plotWidth + 3 + 1, CInt(ActualHeight) - 2)

    Dim pen As Drawing.Pen
    For k As Integer = 0 To _plotWidth - 1
      pen = _normalPen
      If _highlighted(k) = True Then pen = _highlightPen
      ' Each bar rises from the baseline at plotHeight + 3 by its scaled value, shifted 3 pixels
      ' in by the margin.
      canvas.DrawLine(pen, k + 3, _plotHeight + 3, k + 3, _plotHeight - CInt(_columns(k)) + 3)
    Next k
    canvas.Dispose()

    ' GetHbitmap creates a GDI handle. The WPF source copies it, and DeleteObject then frees the
    ' handle; without that, every redraw would leave one handle behind.
    Dim hBitmap As IntPtr = _bitmap.GetHbitmap

    GraphImage.Source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())

    DeleteObject(hBitmap)
  End Sub

  Private Sub OnSizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
    Redraw()
  End Sub

End Class
End Namespace
