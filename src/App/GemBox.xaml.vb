' Draws a sample series as a bar plot inside a WPF control by painting a GDI+ bitmap and showing
' it as an image. When the control's size changes, the handler scales the samples to the drawable
' height and builds a new bitmap. It then calls DrawBars, which fits the scaled samples to the
' drawable width and paints one vertical line per bar. A bar is drawn in the highlight pen when
' its sample index modulo the highlight interval equals the highlight offset. SetSamples only
' stores data; the plot is rebuilt in the size-changed handler.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls

Namespace App
Partial Public NotInheritable Class HistogramView
    Inherits UserControl

    ''' <summary>
    ''' Private copy of the caller's data, filled by SetSamples; an empty array makes the
    ''' size-changed handler skip drawing.
    ''' </summary>
    Friend Samples() As Single = New Single(-1) {}
    Private highlightInterval As Long
    Private highlightOffset As Long
    ''' <summary>
    ''' Samples scaled so that the largest positive value equals BarHeight; ResampleData reallocates
    ''' it by reference.
    ''' </summary>
    Friend ScaledSamples() As Single = New Single(-1) {}
    Friend BarHeight As Integer
    ''' <summary>
    ''' Holds the usable pixel width until DrawBars replaces it with the number of bars actually
    ''' drawn.
    ''' </summary>
    Friend BarCount As Integer
    ''' <summary>
    ''' Positive means screen columns per sample when the samples are widened; negative means
    ''' samples per bar when they are narrowed.
    ''' </summary>
    Friend BarStep As Integer
    Friend BarValues() As Double = New Double(-1) {}
    Friend BarHighlights() As Boolean = New Boolean(-1) {}
    Friend PlotBitmap As System.Drawing.Bitmap
    Friend NormalPen As System.Drawing.Pen = System.Drawing.Pens.Blue
    Friend HighlightPen As System.Drawing.Pen = System.Drawing.Pens.Red
    Friend FramePen As System.Drawing.Pen = System.Drawing.Pens.Black

    <DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
    Friend Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    Public Sub New()
        ' With interval 1 and offset 0, every index gives x Mod 1 = 0, so every bar is highlighted
        ' until these values change.
        SetHighlightInterval(1)
        InitializeComponent()
    End Sub

    Friend Function GetSamples() As Single()
        Return Me.Samples
    End Function

    Friend Sub SetSamples(ByVal values() As Single)
        ' copy the data
        If Me.Samples.Length <> values.Length Then
            ' Reallocates only when the length differs, and the copy keeps the caller's array
            ' separate from the plotted data.
            ReDim Me.Samples(values.Length - 1)
        End If
        Array.Copy(values, Me.Samples, values.Length)
    End Sub

    Friend Function GetHighlightInterval() As Long
        Return Me.highlightInterval
    End Function

    Friend Sub SetHighlightInterval(ByVal value As Long)
        Me.highlightInterval = value
    End Sub

    Friend Function GetHighlightOffset() As Long
        Return Me.highlightOffset
    End Function

    Friend Sub SetHighlightOffset(ByVal value As Long)
        Me.highlightOffset = value
    End Sub

    Private Sub HistogramView_SizeChanged(sender As Object, e As SizeChangedEventArgs)

        ' Nothing can be drawn without data or before layout gives the control a size.
        If Me.Samples.Length = 0 OrElse
            Me.ActualHeight = 0.0 OrElse
            Me.ActualWidth = 0.0 Then
            Exit Sub
        End If

        ' get dimensions of bitmap and resample
        Me.BarHeight = CInt(Me.ActualHeight - 6.0)
        ' Three pixels of margin are kept on each side, so a width of 6 or less leaves no bars.
        Me.BarCount = CInt(Me.ActualWidth - 6.0)
        If Me.BarCount <= 0 Then Exit Sub

        ' resample data to fill bitmap vertically
        Me.ResampleData(Me.Samples, Me.BarHeight, Me.ScaledSamples)

        ' Create a bitmap.
        If Me.PlotBitmap IsNot Nothing Then Me.PlotBitmap.Dispose()
        ' The previous bitmap is disposed first so that each resize keeps only one GDI+ bitmap
        ' alive.
        Me.PlotBitmap =
            New System.Drawing.Bitmap(CInt(Me.ActualWidth), CInt(Me.ActualHeight), System.Drawing.Imaging.PixelFormat.Format32bppArgb)

        ' DrawBars reads ActualWidth, ActualHeight and PlotBitmap, so it must run after the bitmap
        ' is created.
        DrawBars()

        ' Get the bitmap selected for a control.
        Dim hbmp As IntPtr = Me.PlotBitmap.GetHbitmap()

        ' Get the image source.
        Me.PlotImage.Source =
            System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hbmp, IntPtr.Zero, Int32Rect.Empty,
            System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())

        ' Free memory used by bitmap.
        DeleteObject(hbmp)

    End Sub

    ''' <summary>
    ''' Scales every value by yRange / max. For example, max 50 and yRange 94 give a factor of 1.88,
    ''' so 25 becomes 47. The maximum starts at 0, so negative values never raise it.
    ''' </summary>
    Private Sub ResampleData(ByVal sourceArray() As Single, ByVal yRange As Integer, ByRef destinationArray() As Single)

        Dim maxValue, yStep As Single
        Dim x As Integer

        If destinationArray.Length <> sourceArray.Length Then
            ReDim destinationArray(sourceArray.Length - 1)
        End If

        ' find the maximum value in the array
        maxValue = 0.0
        For x = 0 To sourceArray.Length - 1
            maxValue = Math.Max(sourceArray(x), maxValue)
        Next

        ' When no value is positive, the values are copied unscaled.
        If maxValue = 0.0 Then ' Don't divide by 0 !
            Array.Copy(sourceArray, destinationArray, destinationArray.Length)
        Else
            ' resample the values
            yStep = yRange / maxValue
            For x = 0 To sourceArray.Length - 1
                destinationArray(x) = sourceArray(x) * yStep
            Next
        End If

    End Sub

    Private Sub DrawBars()

        ' decide how to display waveform
        If Me.ScaledSamples.Length <= Me.BarCount Then
            ' fewer data values than the display width
            Me.BarStep = Me.BarCount \ Me.ScaledSamples.Length
            ' Widening case: 100 samples in 250 columns give BarStep 250 \ 100 = 2, so 200 bars,
            ' with each sample repeated in two adjacent columns.
            Me.BarCount = Me.ScaledSamples.Length * Me.BarStep

            If Me.BarValues.Length <> Me.BarCount Then
                ReDim Me.BarValues(Me.BarCount - 1)
                ReDim Me.BarHighlights(Me.BarCount - 1)
            Else
                Array.Clear(Me.BarValues, 0, Me.BarValues.Length)
                Array.Clear(Me.BarHighlights, 0, Me.BarHighlights.Length)
            End If

            For x As Integer = 0 To Me.ScaledSamples.Length - 1
                Dim d As Integer = x * Me.BarStep
                Dim highlight As Boolean = (x Mod Me.GetHighlightInterval()) = Me.GetHighlightOffset()

                For z As Integer = d To d + Me.BarStep - 1
                    Me.BarValues(z) = Me.ScaledSamples(x)
                    Me.BarHighlights(z) = highlight
                Next
            Next
        Else
            ' more data values than display width
            Me.BarStep = Me.ScaledSamples.Length \ Me.BarCount

            ' Narrowing case: 1000 samples in 300 columns give 1000 \ 300 = 3. The remainder
            ' pushes the step to 4, so the bar count becomes (1000 + 3) \ 4 = 250.
            If (Me.ScaledSamples.Length Mod Me.BarCount) <> 0 Then Me.BarStep += 1

            Me.BarCount = (Me.ScaledSamples.Length + Me.BarStep - 1) \ Me.BarStep
            Me.BarStep = -Me.BarStep

            If Me.BarValues.Length <> Me.BarCount Then
                ReDim Me.BarValues(Me.BarCount - 1)
                ReDim Me.BarHighlights(Me.BarCount - 1)
            Else
                Array.Clear(Me.BarValues, 0, Me.BarValues.Length)
                Array.Clear(Me.BarHighlights, 0, Me.BarHighlights.Length)
            End If

            For x As Integer = 0 To Me.BarCount - 1

                ' With BarStep = -4, bar x covers samples z = 4x through n = z + 3. For example,
                ' bar 249 covers samples 996 to 999.
                Dim z As Integer = -x * Me.BarStep

                If z >= Me.ScaledSamples.Length Then
                    Exit For
                End If

                Dim maxvalue As Double = 0.0
                Dim n As Integer = z - Me.BarStep - 1

                For y1 As Integer = z To n
                    If y1 >= Me.ScaledSamples.Length Then
                        Exit For
                    End If

                    maxvalue = Math.Max(maxvalue, CDbl(Me.ScaledSamples(y1)))

                    ' A bar is highlighted if any sample in its group matches the interval and
                    ' offset rule.
                    If (y1 Mod Me.GetHighlightInterval()) = Me.GetHighlightOffset() Then
                        Me.BarHighlights(x) = True
                    End If
                Next

                ' Each bar shows the largest value in its group, floored at 0.
                Me.BarValues(x) = maxvalue
            Next
        End If

        ' draw waveform
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Me.PlotBitmap)
        g.FillRectangle(System.Drawing.Brushes.White, 0, 0, CInt(Me.ActualWidth), CInt(Me.ActualHeight))
        ' The frame starts at pixel 1 and is BarCount + 4 wide, so it encloses the bars at columns
        ' 3 through BarCount + 2.
        g.DrawRectangle(Me.FramePen, 1, 1, Me.BarCount + 3 + 1, CInt(Me.ActualHeight) - 2)

        Dim barPen As System.Drawing.Pen

        For z As Integer = 0 To Me.BarCount - 1
            barPen = Me.NormalPen

            If Me.BarHighlights(z) Then
                barPen = Me.HighlightPen
            End If
            ' Each bar runs upward from the baseline at BarHeight + 3 by its scaled value, offset
            ' by the 3-pixel margin.
            g.DrawLine(barPen, z + 3, Me.BarHeight + 3, z + 3, Me.BarHeight - CInt(Me.BarValues(z)) + 3)
        Next
        g.Dispose()
    End Sub

End Class
End Namespace
