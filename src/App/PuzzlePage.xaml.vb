' Lays out a square board of numbered cells on a WPF grid from a list of page entries, and lets
' the user reorder, grow or shrink it. The constructor stores the entries and an order list, sizes
' CurrentBoard to the entry count and calls RebuildGrid. RebuildGrid fills CurrentBoard's cells
' from the combo-box selections and then redraws the grid with labels, column backgrounds and
' arrows. Every method that changes the order or the board size ends by calling
' NotifyLayoutChanged. The selection handler enables the two reorder controls only where a move
' stays inside the list.
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Media
Namespace App
Partial Public NotInheritable Class PuzzlePage : Inherits ViewBase


    ''' <summary>
    ''' Built with this page as its argument; as a field initializer it exists before the
    ''' constructor body runs, so every method here can use it.
    ''' </summary>
    Private controlSet As New PageControls(Me)

    Sub New(ByVal entries As List(Of Object))
        ' 设计器理需要此调用。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        controlSet.__n714349fdc0964c3d10db99c3.Tag = StringTable.afu(-162089859)
        ' Each entry is cast to PageEntry, so an entry of any other type throws
        ' InvalidCastException here.
        For i = 0 To entries.Count - 1
            fsw.Add(CType(entries(i), PageEntry))
        Next
        ' fsx starts as the identity order 0..n-1, e.g. three entries give 0, 1, 2; the move
        ' methods later permute it and GrowBoard appends -1.
        For i = 0 To entries.Count - 1
            fsx.Add(i)
        Next
        ' Both dimensions are set to the entry count, so the board starts square with one row and
        ' one column per entry.
        With CurrentBoard
            .klo(entries.Count)
            .klm(entries.Count)
        End With
        RebuildGrid()

        NotifyLayoutChanged()
    End Sub
    Public Overrides Function GetControls() As IControlHost
        Return controlSet
    End Function
    Public Overrides Sub ResetState()

    End Sub

    ''' <summary>
    ''' Always True: this page sets no condition on readiness.
    ''' </summary>
    Public Overrides Function IsReady() As Boolean
        Return True
    End Function
    Public Overrides Function __n31362ddd77adc80adfe37047() As ChannelLayout
        Return CurrentBoard
    End Function


    Protected Overrides Function GetSizeFromSelector() As Long
        ' The selected item's Tag is parsed as a count and scaled by 512, e.g. a Tag of "8" gives
        ' 4096; a non-numeric Tag throws FormatException.
        Return Long.Parse(CType(controlSet.__na41dd2231bbfba603163a8a7.SelectedItem, ComboBoxItem).Tag.ToString()) * 512
    End Function

    Protected Overrides Function GetSizeFromText() As Long
        ' Same scaling as the selector, after trimming the text, so " 16 " gives 8192; empty or
        ' non-numeric text throws.
        Return Long.Parse(controlSet.__n547710222ff3e2ef4646887c.Text.Trim()) * 512
    End Function

    Private Sub NotifyLayoutChanged()
        ' Passes an empty string and an array holding only this page; every reorder or resize ends
        ' with this call.
        CommandRouter.dfy().bba(CommandRouter.dfz, "", {Me})
    End Sub

    ''' <summary>
    ''' Swaps the selected position with the one above it; needs index ≥ 1, because Insert at -1
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Friend Sub MoveSelectedUp()
        Dim idx As Integer = GetPageList.SelectedIndex
        Dim term As Integer = Me.fsx(idx)
        Me.fsx.RemoveAt(idx)
        Me.fsx.Insert(idx - 1, term)
        NotifyLayoutChanged()
        ' Reselects the moved item at its new position, after the notification has gone out.
        GetPageList.SelectedIndex = idx - 1
    End Sub

    ''' <summary>
    ''' Swaps with the position below; this is valid only while index &lt; Count - 1, which is the
    ''' bound the selection handler uses to enable this move.
    ''' </summary>
    Friend Sub MoveSelectedDown()
        Dim idx As Integer = GetPageList.SelectedIndex
        Dim term As Integer = Me.fsx(idx)
        Me.fsx.RemoveAt(idx)
        Me.fsx.Insert(idx + 1, term)
        NotifyLayoutChanged()
        GetPageList.SelectedIndex = idx + 1
    End Sub

    ''' <summary>
    ''' Undoes GrowBoard. List.Remove drops only the first -1 in fsx, and both dimensions shrink by
    ''' one so the board stays square.
    ''' </summary>
    Friend Sub ShrinkBoard()
        fsx.Remove(-1)
        CurrentBoard.klm(CurrentBoard.kll - 1)
        CurrentBoard.klo(CurrentBoard.kln - 1)
        ' Sets the two controls to the opposite of GrowBoard's settings.
        controlSet.__n2fb27b83702468ef56728048.IsEnabled = True
        controlSet.__ndcd146385a613246ef0e623b.IsEnabled = False

        RebuildGrid()
        NotifyLayoutChanged()
    End Sub

    Friend Sub GrowBoard()
        ' Appends -1 as a placeholder position, then grows both dimensions by one.
        fsx.Add(-1)
        CurrentBoard.klm(CurrentBoard.kll + 1)
        CurrentBoard.klo(CurrentBoard.kln + 1)
        controlSet.__n2fb27b83702468ef56728048.IsEnabled = False
        controlSet.__ndcd146385a613246ef0e623b.IsEnabled = True

        RebuildGrid()
        NotifyLayoutChanged()
    End Sub

    ''' <summary>
    ''' The whole layout is recomputed from scratch on each call, so it can follow any change in
    ''' board size or combo-box selection.
    ''' </summary>
    Friend Sub RebuildGrid()
        With CurrentBoard
            ' Every cell is reset to blank first, so no marks or numbers carry over from the
            ' previous layout.
            For i = 0 To .kll - 1
                For j = 0 To .kln - 1
                    .kma(i, j, ChannelLayout.aev.blank)
                Next
            Next

            Dim count As Integer = 0
            Dim len As Integer = .kln
            ' The selector index is used as ofs, the number of cells per row that get marks; each
            ' row receives len - ofs numbers.
            Dim ofs As Integer = controlSet.__n6b063387c46649d29059e80b.SelectedIndex
            .klr(ofs)
            Dim lens As Integer = len - ofs
            Dim base, step_, mix As Integer
            ' Chooses the column of the first mark in row 0; only the three listed modes are
            ' accepted, and anything else throws.
            Select Case CType(controlSet.__nd1cc8ee67ddcb5d28bb09295.SelectedIndex, ShiftMode)
                Case ShiftMode.blank_unused
                    base = 0
                Case ShiftMode.len_sub_ofs
                    base = len - ofs
                Case ShiftMode.blank_used
                    base = -1
                Case Else
                    Throw New SignalMath.SignalException()
            End Select
            ' Picks how far the mark column moves from one row to the next: ±1 or ±2 columns.
            Select Case CType(controlSet.__na98e8bb0d0c099d16804ed9c.SelectedIndex, SlideDirection)
                Case SlideDirection.reverse_shift_left_one
                    step_ = 1
                Case SlideDirection.shift_left_one
                    step_ = -1
                Case SlideDirection.reverse_shift_left_two
                    step_ = 2
                Case SlideDirection.shift_left_two
                    step_ = -2
                Case Else
                    Throw New SignalMath.SignalException()
            End Select
            For s = 0 To .kll - 1
                ' Wraps base into 0..len-1; the column count must be nonzero, since Mod by zero
                ' throws.
                While base < 0 : base += len : End While
                base = base Mod len
                ' Only ofs 0, 1 or 2 is handled; any other value, including -1 when nothing is
                ' selected, throws.
                Select Case ofs
                    Case 0
                        mix = 0
                    Case 1
                        ' p0
                        .kma(s, base, ChannelLayout.aev.P)
                        ' Numbering starts right after the mark, or at column 0 when that selector
                        ' is at index 1.
                        mix = IIf(controlSet.__n735742e0c2533815d85b478a.SelectedIndex = 1, 0, base + 1)
                    Case 2
                        ' p0, q1
                        .kma(s, base, ChannelLayout.aev.P)
                        .kma(s, ((base + 1) Mod len), ChannelLayout.aev.Q)
                        mix = IIf(controlSet.__n735742e0c2533815d85b478a.SelectedIndex = 1, 0, base + 2)
                    Case Else
                        Throw New SignalMath.SignalException()
                End Select
                While mix < 0 : mix += len : End While
                mix = mix Mod len
                ' Example with len 4, ofs 1, len_sub_ofs and shift_left_one: row 0 has P at column
                ' 3 and numbers 0, 1, 2 in columns 0–2; row 1 has P at column 2, and numbering
                ' starts at 3 with 3, 4, 5 in columns 3, 0, 1.
                For i = 0 To lens - 1
                    mix = mix Mod len
                    ' Cells whose value is negative are stepped over, wrapping past the row's end.
                    While .klz(s, mix) < 0
                        mix = (mix + 1) Mod len
                    End While
                    .kma(s, mix, count)
                    ' count is not reset per row, so numbering runs on across the whole board.
                    count += 1
                    mix += 1
                Next
                base += step_
            Next

            ' Drawing is skipped when the board has zero rows or zero columns.
            If .kln <> 0 AndAlso .kll <> 0 Then
                .__n2e3fb5d06d7293383c94924e.RowDefinitions.Clear()
                .__n2e3fb5d06d7293383c94924e.ColumnDefinitions.Clear()
                .__n2e3fb5d06d7293383c94924e.Children.Clear()
                .klg.Clear()
                For row = 0 To CInt(.kll - 1)
                    .__n2e3fb5d06d7293383c94924e.RowDefinitions.Add(New RowDefinition())
                Next
                For col = 0 To CInt(.kln - 1)
                    .__n2e3fb5d06d7293383c94924e.ColumnDefinitions.Add(New ColumnDefinition())
                Next
                .kld = New Label(CInt(.klp - 1)) {}
                For col = 0 To CInt(.kln - 1)
                    For row = 0 To CInt(.kll - 1)
                        ' Labels are stored row-major, e.g. with 4 columns the cell at row 1,
                        ' column 2 is index 6; the arrow pass below uses the same mapping.
                        Dim index As Long = row * .kln + col
                        Dim cellLabel As New Label() With {.VerticalContentAlignment = VerticalAlignment.Center, .HorizontalContentAlignment = HorizontalAlignment.Center}
                        .kld(CInt(index)) = cellLabel
                        Dim box As New Viewbox() With {.Child = cellLabel, .StretchDirection = StretchDirection.Both, .VerticalAlignment = VerticalAlignment.Stretch, .HorizontalAlignment = HorizontalAlignment.Stretch}
                        Dim cell As New Border()
                        cell.Child = box
                        .__n2e3fb5d06d7293383c94924e.Children.Add(cell)
                        Grid.SetRow(cell, row)
                        ' Cells sit at Z 20, above the column backgrounds (10) and below the
                        ' arrows (30).
                        Panel.SetZIndex(cell, 20)
                        Grid.SetColumn(cell, col)
                        If .klz(row, col) = ChannelLayout.aev.P Then
                            cellLabel.Content = StringTable.afu(-162028478)
                            cell.Background = ChannelLayout.kla
                        ElseIf .klz(row, col) = ChannelLayout.aev.Q Then
                            cellLabel.Content = StringTable.afu(-162028470)
                            cell.Background = ChannelLayout.kkz
                        ElseIf .klz(row, col) = ChannelLayout.aev.Unknown Then
                            cellLabel.Content = StringTable.afu(-162028462)
                        Else
                            ' Numeric cell values are shown one-based, so stored value 0 displays
                            ' as "1".
                            cellLabel.Content = (CInt(.klz(row, col)) + 1).ToString()
                        End If
                    Next
                Next
                For col = 0 To CInt(.kln - 1)
                    Dim columnBack As New Border()
                    ' The column equal to kmb gets the klf brush; every other column gets kle.
                    columnBack.Background = CType(IIf(col = .kmb, ChannelLayout.klf, ChannelLayout.kle), Brush)
                    .__n2e3fb5d06d7293383c94924e.Children.Add(columnBack)
                    Grid.SetColumn(columnBack, col)
                    Panel.SetZIndex(columnBack, 10)
                    Grid.SetRowSpan(columnBack, CInt(.kll))
                    .klg.Add(columnBack)
                Next

                ' Forces a layout pass so that ActualWidth, ActualHeight and TransformToAncestor
                ' give real positions for the labels below.
                .__n2e3fb5d06d7293383c94924e.UpdateLayout()
                For cellIndex = 0 To CInt(.klp - 1)
                    Dim target As Integer = CInt(.klx(cellIndex))
                    ' An arrow is drawn only for cells whose klx value is a non-negative target
                    ' index.
                    If target >= 0 Then
                        Dim arrowColor As Color = .kli
                        Dim fromRow As Integer = CInt(cellIndex \ .kln)
                        Dim toRow As Integer = CInt(target \ .kln)
                        Dim fromCol As Integer = CInt(cellIndex Mod .kln)
                        Dim toCol As Integer = CInt(target Mod .kln)
                        Dim fromLabel As FrameworkElement = .kld(cellIndex)
                        Dim toLabel As FrameworkElement = .kld(target)
                        Dim fromX As Double = 0.5
                        Dim fromY As Double = 0.5
                        Dim toX As Double = 0.5
                        Dim toY As Double = 0.5
                        ' Endpoints are nudged away from the label centres so arrows do not cross
                        ' the digits: in the same row they shift sideways and vertically, in a
                        ' lower row only sideways, and toward an upper row they stay centred.
                        If toRow >= fromRow Then
                            If toRow = fromRow Then
                                If toCol < fromCol Then
                                    toX += 0.2
                                    fromX -= 0.2
                                    fromY += 0.2
                                Else
                                    toX -= 0.2
                                    fromX += 0.2
                                    fromY -= 0.2
                                End If
                            ElseIf toCol < fromCol Then
                                fromX -= 0.2
                                toX += 0.2
                            Else
                                fromX += 0.2
                                toX -= 0.2
                            End If
                        End If
                        Dim startPoint As Point = fromLabel.TransformToAncestor(.__n2e3fb5d06d7293383c94924e).Transform(New Point(fromX * fromLabel.ActualWidth, fromY * fromLabel.ActualHeight))
                        Dim endPoint As Point = toLabel.TransformToAncestor(.__n2e3fb5d06d7293383c94924e).Transform(New Point(toX * toLabel.ActualWidth, toY * toLabel.ActualHeight))
                        Dim shaft As New Line() With {.Stroke = New SolidColorBrush(arrowColor), .StrokeThickness = 2, .X1 = startPoint.X, .Y1 = startPoint.Y, .Y2 = endPoint.Y, .X2 = endPoint.X}
                        ' The line spans the whole grid, so its coordinates, which are already
                        ' relative to the grid, land in the right place.
                        Grid.SetColumnSpan(shaft, CInt(.kln))
                        Grid.SetRowSpan(shaft, CInt(.kll))
                        Panel.SetZIndex(shaft, 30)
                        .__n2e3fb5d06d7293383c94924e.Children.Add(shaft)
                        Dim thickness As Double = 2
                        Dim span As Vector = endPoint - startPoint
                        Dim direction As Vector = span
                        direction.Normalize()
                        Dim normal As New Vector(-direction.Y, direction.X)
                        Dim halfWidth As Vector = normal * thickness * 0.5
                        Dim length As Double = span.Length
                        Dim maxHead As Double = thickness * 3.73205081
                        Dim headLength As Double
                        ' Head length is 30% of the arrow length, capped at thickness ×
                        ' 3.73205081; for example, a 20-unit arrow gets 6, while a 40-unit arrow
                        ' is capped near 7.46.
                        If length * 0.3 < maxHead Then
                            headLength = length * 0.3
                        Else
                            headLength = maxHead
                        End If
                        Dim headWidth As Double
                        ' With thickness fixed at 2, the middle branch applies and the head is 4
                        ' units wide on each side.
                        If thickness <= 1.5 Then
                            headWidth = 3
                        ElseIf thickness <= 2.66 Then
                            headWidth = 4
                        Else
                            headWidth = 1.5 * thickness
                        End If
                        Dim headSide As Vector = normal * headWidth
                        ' Seven points trace the outline: the tip, one head corner, the shaft's
                        ' sides down to the start and back, and then the other head corner.
                        Dim points As New PointCollection(7)
                        Dim headBase As Point = endPoint - direction * headLength
                        points.Add(endPoint)
                        points.Add(headBase + headSide)
                        points.Add(headBase + halfWidth)
                        points.Add(startPoint + halfWidth)
                        points.Add(startPoint - halfWidth)
                        points.Add(headBase - halfWidth)
                        points.Add(headBase - headSide)
                        Dim head As New Polygon()
                        head.Points = points
                        head.Fill = New SolidColorBrush(arrowColor)
                        .__n2e3fb5d06d7293383c94924e.Children.Add(head)
                        Panel.SetZIndex(head, 30)
                        Grid.SetRowSpan(head, CInt(.kll))
                        Grid.SetColumnSpan(head, CInt(.kln))
                    End If
                Next
            End If
        End With
    End Sub

    Private Sub PageList_SelectionChanged(ByVal sender As Object, ByVal args As SelectionChangedEventArgs)
        ' Passes the new index, which can be -1, to kmc before anything else.
        CurrentBoard.kmc(GetPageList.SelectedIndex)
        ' Both reorder controls are disabled first, so they stay disabled on every path unless
        ' re-enabled below.
        controlSet.__n51968c58d70091ca1e399cc9.IsEnabled = False
        controlSet.__ne2876cceafa482055e9b936f.IsEnabled = False
        If GetPageList.SelectedIndex < 0 Then
            controlSet.__n76b11f3e2ca77b8a08f26cac.DisableReason = StringTable.afu(-162089581)
            controlSet.__n1f2fec35fc00fdf8b85cbb82.DisableReason = StringTable.afu(-162089581)
            Return
        End If
        controlSet.__n76b11f3e2ca77b8a08f26cac.DisableReason = StringTable.afu(-162089557)
        controlSet.__n1f2fec35fc00fdf8b85cbb82.DisableReason = StringTable.afu(-162089522)
        ' A move is possible only with at least two positions: the first control is enabled when
        ' the item is not first, and the second when it is not last, which matches the bounds of
        ' MoveSelectedUp and MoveSelectedDown.
        If fsx.Count >= 2 Then
            controlSet.__n51968c58d70091ca1e399cc9.IsEnabled = GetPageList.SelectedIndex > 0
            controlSet.__ne2876cceafa482055e9b936f.IsEnabled = GetPageList.SelectedIndex < fsx.Count - 1
        End If
    End Sub

End Class
End Namespace
