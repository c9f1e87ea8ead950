' Draws sample values as a bar graph sized to the control, with one vertical line per pixel
' column, and shows the result in ImageView. SetSamples, SetStride and SetPhase only store values.
' Redraw then scales the samples to the usable height, maps them onto columns, paints the graph
' into a GDI+ bitmap and hands a copy to WPF. Samples whose index modulo the stride equals the
' phase are drawn red and the rest blue. Each size change redraws the graph.
Imports System.Windows

Namespace App.Layout
Public NotInheritable Class SegmentGraph

	''' <summary>
	''' Frees the GDI bitmap handle that GetHbitmap creates in Redraw.
	''' </summary>
	<Runtime.InteropServices.DllImport("gdi32.dll")>
	Private Shared Function DeleteObject(ByVal p0 As System.IntPtr) As Boolean
	End Function

	Private _points() As Single = {}
	Friend Function GetSamples() As Single()
		Return _points
	End Function

	Friend Sub SetSamples(ByVal value() As Single)
		' The array is reallocated only when the length changes, and the values are copied, so
		' later edits to the caller's array do not reach the graph.
		If _points.Length <> value.Length Then ReDim _points(value.Length - 1)
		Array.Copy(value, _points, value.Length)
	End Sub

	Private _segmentSize As Long = 1
	Friend Function GetStride() As Long
		Return _segmentSize
	End Function

	Friend Sub SetStride(value As Long)
		_segmentSize = value
	End Sub

	Private _phase As Long
	Friend Function GetPhase() As Long
		Return _phase
	End Function

	Friend Sub SetPhase(value As Long)
		_phase = value
	End Sub

	Private _nspoints() As Single = {}
	Private _hlen As Integer
	Private _wlen As Integer
	Private _wfact As Integer
	Private _mpoints() As Double = {}
	Private _mclr() As Boolean = {}
	Private _bitmap As System.Drawing.Bitmap
	Private _bluePen As System.Drawing.Pen = System.Drawing.Pens.Blue
	Private _redPen As System.Drawing.Pen = System.Drawing.Pens.Red
	Private _blackPen As System.Drawing.Pen = System.Drawing.Pens.Black

	''' <summary>
	''' Scales the samples so that the largest one reaches hval. Example: a maximum of 50 and hval
	''' 100 give a factor of 2. Because the running maximum starts at 0, negative samples never set
	''' the scale, and if no sample is above 0 the values are copied unscaled.
	''' </summary>
	Private Shadows Sub Initialize(ByVal points() As Single, ByRef newPoints() As Single, ByVal hval As Single)
		If points.Length <> newPoints.Length Then ReDim newPoints(points.Length - 1)
		Dim msum As Single = 0
		For i = 0 To points.Length - 1
			msum = Math.Max(points(i), msum)
		Next

		If msum = 0 Then Array.Copy(points, newPoints, newPoints.Length) : Exit Sub

		Dim f = hval / msum
		For i = 0 To points.Length - 1
			newPoints(i) = points(i) * f
		Next

	End Sub

	Friend Sub Redraw()
		Dim hraw As Double

		' Nothing is drawn until there are samples and the control has been laid out.
		If _points.Length = 0 OrElse Me.ActualHeight = 0 OrElse Me.ActualWidth = 0 Then Exit Sub

		' The 6-pixel reduction leaves a 3-pixel margin on each side, which matches the +3 offsets
		' used when drawing.
		hraw = Me.ActualHeight - 6
		_hlen = hraw
		_wlen = Me.ActualWidth - 6
		If _wlen <= 0 Then Exit Sub

		Initialize(_points, _nspoints, _hlen)

		' Each redraw disposes the previous bitmap before creating a new one.
		If _bitmap IsNot Nothing Then _bitmap.Dispose()
		_bitmap = New System.Drawing.Bitmap(CInt(Me.ActualWidth), CInt(Me.ActualHeight), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
		Dim x As Integer
		Dim y2 As Double
		Dim i As Integer
		Dim i2 As Integer
		' With no more samples than columns, each sample fills _wfact adjacent columns. Example:
		' 50 samples and 200 usable pixels give _wfact 4 and 200 columns.
		If _nspoints.Length <= _wlen Then
			_wfact = _wlen \ _nspoints.Length
			_wlen = _nspoints.Length * _wfact

			If _mpoints.Length <> _wlen Then
				ReDim _mpoints(_wlen - 1)
				ReDim _mclr(_wlen - 1)
			Else
				Array.Clear(_mpoints, 0, _mpoints.Length)
				Array.Clear(_mclr, 0, _mclr.Length)
			End If

			For x = 0 To _nspoints.Length - 1
				i = x * _wfact
				' A sample is highlighted when its index modulo the stride equals the phase. Every
				' column it fills is highlighted too.
				Dim bi = (x Mod GetStride()) = GetPhase()

				For i2 = i To i + _wfact - 1
					_mpoints(i2) = _nspoints(x)
					_mclr(i2) = bi
				Next
			Next
		Else
			' With more samples than columns, each column shows the peak of _wfact samples,
			' rounded up. Example: 1000 samples, 194 px gives 6 per column and 167 columns. The
			' negative sign marks this mode.
			_wfact = _nspoints.Length \ _wlen
			If _nspoints.Length Mod _wlen <> 0 Then _wfact += 1
			' Rounding up here gives the number of columns actually needed, so the last column may
			' hold fewer samples.
			_wlen = (_nspoints.Length + _wfact - 1) \ _wfact
			_wfact = -_wfact
			If _mpoints.Length <> _wlen Then
				ReDim _mpoints(_wlen - 1)
				ReDim _mclr(_wlen - 1)
			Else
				Array.Clear(_mpoints, 0, _mpoints.Length)
				Array.Clear(_mclr, 0, _mclr.Length)
			End If
			For x = 0 To _wlen - 1
				' _wfact is negative in this mode, so negating it again gives the first sample of
				' the column.
				i = -x * _wfact
				If i >= _nspoints.Length Then Exit For
				y2 = 0
				For i2 = i To i - _wfact - 1
					If i2 >= _nspoints.Length Then Exit For
					y2 = Math.Max(y2, _nspoints(i2))
					' A column turns red when any of its samples matches the stride and phase.
					If i2 Mod GetStride() = GetPhase() Then
						_mclr(x) = True
					End If
				Next

				_mpoints(x) = y2
			Next
		End If

		Dim nGraph = System.Drawing.Graphics.FromImage(_bitmap)
		nGraph.FillRectangle(System.Drawing.Brushes.White, 0, 0, CInt(Me.ActualWidth), CInt(Me.ActualHeight))
		nGraph.DrawRectangle(_blackPen, 1, 1, _wlen + 3 + 1, CInt(Me.ActualHeight) - 2)

		Dim pen As System.Drawing.Pen
		For x = 0 To _wlen - 1
			pen = _bluePen
			If _mclr(x) Then pen = _redPen
			' GDI+ y grows downward, so each bar runs from the baseline up by its scaled height.
			nGraph.DrawLine(pen, x + 3, _hlen + 3, x + 3, _hlen - CInt(_mpoints(x)) + 3)
		Next
		nGraph.Dispose()

		' CreateBitmapSourceFromHBitmap copies the pixels. The GDI handle can therefore be deleted
		' right afterwards, and it must be deleted, or each redraw leaks a handle.
		Dim hb = _bitmap.GetHbitmap()
		ImageView.Source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hb, Nothing, Nothing, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions)
		DeleteObject(hb)
	End Sub

	Private Sub Segmentation_SizeChanged(sender As Object, e As SizeChangedEventArgs)
		Redraw()
	End Sub
End Class
End Namespace
