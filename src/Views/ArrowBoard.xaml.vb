' A WPF control that stores a grid of cell states plus, for each cell, an optional target cell,
' and draws them in RootGrid as labeled cells, a highlight strip per column and arrows from each
' cell to its target. Setting Rows or calling SetColumns reallocates both arrays and resets every
' state to Unknown and every target to -1, so sizes must be set before cells are filled. Redraw
' rebuilds all children and needs a layout pass before arrows can be placed from label positions.
' On resize, only the arrow shapes are removed and redrawn. SelectedRow recolors the column strips
' that Redraw creates.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Views
    ''' <summary>
    ''' ArrowBoard.xaml 的交互逻辑
    ''' </summary>
    Public NotInheritable Class ArrowBoard
        ''' <summary>
        ''' The named states are negative. Any non-negative value stored in a cell is shown by
        ''' Redraw as that number plus one, so 0 displays as "1".
        ''' </summary>
        Public Enum CellState
            Crossed = -3
            Marked = -2
            Unknown = -1
        End Enum

        Private rowCount As Long
        Private columnCount As Long
        Private spareCount As Long
        Private extraCount As Long

        ''' <summary>
        ''' Holds one target cell index per cell, addressed by the flat index row * columns +
        ''' column, with length CellCount. A value of -1 means no arrow starts at that cell.
        ''' </summary>
        Private rowValues(-1) As Integer
        ''' <summary>
        ''' Indexed as (row, column) and sized Rows by columns.
        ''' </summary>
        Private cellStates(-1, -1) As CellState

        ''' <summary>
        ''' Filled by Redraw using the same flat index as rowValues. DrawArrow reads the laid-out
        ''' size and position of these labels, so the array is empty until the first Redraw.
        ''' </summary>
        Private cellLabels(-1) As Label
        Private Shared transparentBrush As New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
        ''' <summary>
        ''' This field is Shared, so when LoadSelectedBrush runs in any instance it replaces the
        ''' highlight brush for every instance.
        ''' </summary>
        Private Shared selectedBrush As New SolidColorBrush(Color.FromArgb(255, 172, 197, 255))
        Private columnBorders As New List(Of Border)
        ''' <summary>
        ''' A value of -1 means no column is highlighted.
        ''' </summary>
        Private selectedIndex As Integer = -1

        ''' <summary>
        ''' If the resource is missing or is not a SolidColorBrush, the built-in light blue brush is
        ''' kept.
        ''' </summary>
        Private Sub LoadSelectedBrush()
            Dim brush As SolidColorBrush = TryCast(TryFindResource("uic_selectCol_Def_brush1"), SolidColorBrush)
            If brush IsNot Nothing Then
                selectedBrush = brush
            End If
        End Sub

        Public Sub New()
            ' 此调用是设计器所必需的。
            InitializeComponent()

            ' 在 InitializeComponent() 调用之后添加任何初始化。
            LoadSelectedBrush()
        End Sub

        Public Property Rows As Long
            Get
                Return rowCount
            End Get
            Set(ByVal value As Long)
                ' Reallocation happens only when CellCount is nonzero. For example, Rows = 3 while
                ' there are 0 columns leaves the arrays untouched, and a later SetColumns(4) then
                ' allocates 3x4 states and 12 targets.
                rowCount = value
                Dim rowIndex As Integer = 0
                Dim index As Integer = 0
                Dim lastRow As Integer = 0
                Dim lastCell As Integer = 0
                Dim lastColumn As Integer = 0
                If CellCount <> 0 Then
                    ' ReDim without Preserve discards all earlier states and targets, so setting
                    ' the same size again still wipes the board.
                    ReDim cellStates(CInt(Rows - 1), CInt(GetColumns() - 1))
                    ReDim rowValues(CInt(CellCount - 1))
                    lastRow = CInt(Rows - 1)
                    rowIndex = 0
                    While rowIndex <= lastRow
                        lastColumn = CInt(GetColumns() - 1)
                        index = 0
                        While index <= lastColumn
                            cellStates(rowIndex, index) = CellState.Unknown
                            index += 1
                        End While
                        rowIndex += 1
                    End While
                    lastCell = CInt(CellCount - 1)
                    index = 0
                    While index <= lastCell
                        rowValues(index) = -1
                        index += 1
                    End While
                End If
            End Set
        End Property

        Public Function GetColumns() As Long
            Return columnCount
        End Function

        ''' <summary>
        ''' Mirrors the Rows setter and has the same reset behavior, so any change in size clears
        ''' all cell data.
        ''' </summary>
        Public Sub SetColumns(ByVal value As Long)
            columnCount = value
            Dim rowIndex As Integer = 0
            Dim columnIndex As Integer = 0
            Dim cellIndex As Integer = 0
            Dim lastColumn As Integer = 0
            Dim lastRow As Integer = 0
            Dim lastCell As Integer = 0
            If CellCount <> 0 Then
                ReDim cellStates(CInt(Rows - 1), CInt(GetColumns() - 1))
                ReDim rowValues(CInt(CellCount - 1))
                lastRow = CInt(Rows - 1)
                rowIndex = 0
                While rowIndex <= lastRow
                    lastColumn = CInt(GetColumns() - 1)
                    columnIndex = 0
                    While columnIndex <= lastColumn
                        cellStates(rowIndex, columnIndex) = CellState.Unknown
                        columnIndex += 1
                    End While
                    rowIndex += 1
                End While
                lastCell = CInt(CellCount - 1)
                cellIndex = 0
                While cellIndex <= lastCell
                    rowValues(cellIndex) = -1
                    cellIndex += 1
                End While
            End If
        End Sub

        Public ReadOnly Property CellCount As Long
            Get
                Return Rows * GetColumns()
            End Get
        End Property

        Public Function GetSpare() As Long
            Return spareCount
        End Function

        Public Sub SetSpare(ByVal value As Long)
            spareCount = value
        End Sub

        Public Function GetExtra() As Long
            Return extraCount
        End Function

        Public Sub SetExtra(ByVal value As Long)
            extraCount = value
        End Sub

        ''' <summary>
        ''' Gives the cell count minus one row of cells per spare. For example, 5 rows, 4 columns
        ''' and a spare of 2 give 20 - 8 = 12.
        ''' </summary>
        Public ReadOnly Property Leftover As Long
            Get
                Return CellCount - GetColumns() * GetSpare()
            End Get
        End Property

        ''' <summary>
        ''' The default indexer takes a column and scans rows from the top. It returns the first row
        ''' whose state is Marked, so with duplicates the smallest row wins, and it returns -1 when
        ''' no row matches.
        ''' </summary>
        Default Public ReadOnly Property MarkedRow(ByVal column As Integer) As Long
            Get
                Dim lastRow As Integer = 0
                Dim row As Integer = 0
                lastRow = CInt(Rows - 1)
                row = 0
                While row <= lastRow
                    If GetCell(row, column) = CellState.Marked Then
                        Return row
                    End If
                    row += 1
                End While
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Scans the same way as the default indexer but looks for Crossed, returning the topmost
        ''' matching row or -1.
        ''' </summary>
        Public Function FindCrossedRow(ByVal column As Integer) As Long
            Dim lastRow As Integer = 0
            Dim row As Integer = 0
            lastRow = CInt(Rows - 1)
            row = 0
            While row <= lastRow
                If GetCell(row, column) = CellState.Crossed Then
                    Return row
                End If
                row += 1
            End While
            Return -1
        End Function

        ''' <summary>
        ''' Takes a flat cell index, not a row.
        ''' </summary>
        Public Function GetRowValue(ByVal index As Long) As Long
            Return rowValues(CInt(index))
        End Function

        Public Sub SetRowValue(ByVal index As Long, ByVal value As Long)
            rowValues(CInt(index)) = CInt(value)
        End Sub

        Public Function GetCell(ByVal row As Long, ByVal column As Long) As CellState
            Return cellStates(CInt(row), CInt(column))
        End Function

        Public Sub SetCell(ByVal row As Long, ByVal column As Long, ByVal state As CellState)
            cellStates(CInt(row), CInt(column)) = state
        End Sub

        ''' <summary>
        ''' Splits the flat index into row and column. With 4 columns, index 9 gives row 2 and
        ''' column 1. With zero columns the Long division throws DivideByZeroException.
        ''' </summary>
        Public Function GetCellByIndex(ByVal index As Long) As CellState
            Dim row As Long = index \ GetColumns()
            Dim column As Long = index Mod GetColumns()
            Return cellStates(CInt(row), CInt(column))
        End Function

        Public Sub SetCellByIndex(ByVal index As Long, ByVal state As CellState)
            Dim row As Long = index \ GetColumns()
            Dim column As Long = index Mod GetColumns()
            cellStates(CInt(row), CInt(column)) = state
        End Sub

        Public Sub Redraw()
            ' With an empty size the method returns early and leaves the previous children on
            ' screen.
            If GetColumns() = 0 OrElse Rows = 0 Then
                Return
            End If
            ' Clearing Children also removes the old arrows and column strips, and columnBorders
            ' is emptied so that SelectedRow only touches the new strips.
            RootGrid.RowDefinitions.Clear()
            RootGrid.ColumnDefinitions.Clear()
            RootGrid.Children.Clear()
            columnBorders.Clear()
            For rowIndex As Integer = 0 To CInt(Rows - 1)
                RootGrid.RowDefinitions.Add(New RowDefinition())
            Next
            For columnIndex As Integer = 0 To CInt(GetColumns() - 1)
                RootGrid.ColumnDefinitions.Add(New ColumnDefinition())
            Next
            ReDim cellLabels(CInt(CellCount - 1))
            For column As Integer = 0 To CInt(GetColumns() - 1)
                For row As Integer = 0 To CInt(Rows - 1)
                    ' The loop runs column-first, but the index is computed from row and column,
                    ' so labels still land at row * columns + column. With 4 columns, row 2 and
                    ' column 1 give 9.
                    Dim cellIndex As Long = row * GetColumns() + column
                    Dim cellBorder As New Border
                    Dim cellLabel As New Label
                    cellLabel.VerticalContentAlignment = VerticalAlignment.Center
                    cellLabel.HorizontalContentAlignment = HorizontalAlignment.Center
                    cellLabels(CInt(cellIndex)) = cellLabel
                    Dim box As New Viewbox
                    box.Child = cellLabel
                    box.StretchDirection = StretchDirection.Both
                    box.VerticalAlignment = VerticalAlignment.Stretch
                    box.HorizontalAlignment = HorizontalAlignment.Stretch
                    cellBorder.Child = box
                    RootGrid.Children.Add(cellBorder)
                    Grid.SetRow(cellBorder, row)
                    ' Z-order: column strips at 10, cells at 20, arrows at 30. Cells without a
                    ' background let the strip show through, while Marked and Crossed cells cover
                    ' it with their resource background.
                    Panel.SetZIndex(cellBorder, 20)
                    Grid.SetColumn(cellBorder, column)
                    If GetCell(row, column) = CellState.Marked Then
                        cellLabel.Content = "♂"
                        cellBorder.SetResourceReference(Border.BackgroundProperty, "uic_ChromosomeBack_Male")
                    ElseIf GetCell(row, column) = CellState.Crossed Then
                        cellLabel.Content = "♀"
                        cellBorder.SetResourceReference(Border.BackgroundProperty, "uic_ChromosomeBack_Female")
                    ElseIf GetCell(row, column) = CellState.Unknown Then
                        cellLabel.Content = "?"
                    Else
                        cellLabel.Content = (CInt(GetCell(row, column)) + 1).ToString()
                    End If
                Next
            Next
            For column As Integer = 0 To CInt(GetColumns() - 1)
                ' Applies a SelectedRow value that was set before this Redraw, because the setter
                ' has no strips to color at that point.
                Dim columnBorder As New Border With {
                    .Background = If(column <> selectedIndex, transparentBrush, selectedBrush)
                }
                RootGrid.Children.Add(columnBorder)
                Grid.SetColumn(columnBorder, column)
                Panel.SetZIndex(columnBorder, 10)
                ' Each strip spans every row so that it highlights the whole column.
                Grid.SetRowSpan(columnBorder, CInt(Rows))
                columnBorders.Add(columnBorder)
            Next
            ' Forces a layout pass so that the new labels have an ActualWidth and ActualHeight and
            ' a position. Without it, arrows would be computed from zero-size elements.
            RootGrid.UpdateLayout()
            For cell As Integer = 0 To CInt(CellCount - 1)
                Dim target As Integer = CInt(GetRowValue(cell))
                ' A negative target means no arrow is drawn.
                If target >= 0 Then
                    DrawArrow(cellLabels, cell, target)
                End If
            Next
        End Sub

        Public Property SelectedRow As Integer
            Get
                Return selectedIndex
            End Get
            Set(ByVal value As Integer)
                ' Repaints only on a change. A value outside 0 to columns-1 leaves every strip
                ' transparent.
                If selectedIndex <> value Then
                    selectedIndex = value
                    For index As Integer = 0 To columnBorders.Count - 1
                        If index = selectedIndex Then
                            columnBorders(index).Background = selectedBrush
                        Else
                            columnBorders(index).Background = transparentBrush
                        End If
                    Next
                End If
            End Set
        End Property

        ''' <summary>
        ''' Converts both flat indices to row and column, picks an anchor point inside each label,
        ''' maps those points into RootGrid coordinates, and adds a line and an arrow-shaped polygon
        ''' that both span the whole grid.
        ''' </summary>
        Private Sub DrawArrow(ByVal labels() As Label, ByVal fromIndex As Integer, ByVal toIndex As Integer)
            Dim fromRow As Integer = CInt(fromIndex \ GetColumns())
            Dim toRow As Integer = CInt(toIndex \ GetColumns())
            Dim fromColumn As Integer = CInt(fromIndex Mod GetColumns())
            Dim toColumn As Integer = CInt(toIndex Mod GetColumns())
            Dim fromElement As FrameworkElement = labels(fromIndex)
            Dim toElement As FrameworkElement = labels(toIndex)
            Dim fromX As Double = 0.5
            Dim fromY As Double = 0.5
            Dim toX As Double = 0.5
            Dim toY As Double = 0.5
            ' Anchors start at the label center. When the target is in the same row, the ends
            ' shift 0.2 horizontally toward each other and the start shifts 0.2 vertically, so
            ' arrows in opposite directions between the same two cells stay apart. For a target to
            ' the left, the start is at (0.3, 0.7) and the end at (0.7, 0.5). A target in a lower
            ' row shifts only X. A target in a higher row keeps both centers.
            If toRow >= fromRow Then
                If toRow = fromRow Then
                    If toColumn < fromColumn Then
                        toX += 0.2
                        fromX -= 0.2
                        fromY += 0.2
                    Else
                        toX -= 0.2
                        fromX += 0.2
                        fromY -= 0.2
                    End If
                Else
                    If toColumn < fromColumn Then
                        fromX -= 0.2
                        toX += 0.2
                    Else
                        fromX += 0.2
                        toX -= 0.2
                    End If
                End If
            End If
            ' The point is given in the label's own unscaled size, and TransformToAncestor applies
            ' the Viewbox scaling and the cell offset to produce a RootGrid coordinate.
            Dim e_from = fromElement.TransformToAncestor(RootGrid).Transform(New Point(fromX * fromElement.ActualWidth, fromY * fromElement.ActualHeight))
            Dim e_to = toElement.TransformToAncestor(RootGrid).Transform(New Point(toX * toElement.ActualWidth, toY * toElement.ActualHeight))
            Dim e_line As New Line With {.StrokeThickness = 2, .X1 = e_from.X, .Y1 = e_from.Y, .Y2 = e_to.Y, .X2 = e_to.X}
            e_line.SetResourceReference(Line.StrokeProperty, "uic_selectCol_Arrow_brush")
            ' Spanning every row and column places the shape's origin at the top-left of RootGrid,
            ' which matches the coordinates computed above.
            Grid.SetColumnSpan(e_line, CInt(GetColumns()))
            Grid.SetRowSpan(e_line, CInt(Rows))
            Panel.SetZIndex(e_line, 30)
            RootGrid.Children.Add(e_line)

            ' This value serves as a width scale. The shaft half-width is 2 * 0.5 = 1, the head
            ' length is at most 2 * 3.73205081 ≈ 7.46, and the head half-width is 8 because 2
            ' falls between 1.5 and 2.66.
            Dim ArrowAngle As Double = 2
            '计算分向量并单位化
            Dim e_vec = e_to - e_from
            ' Vector is a structure, so normalizing this copy leaves e_vec at full length. If the
            ' start and end points coincide, the components become NaN.
            Dim e_unit = e_vec
            e_unit.Normalize()
            ' Perpendicular to the line direction, used to widen the shaft and the head sideways.
            Dim e_bunit As New Vector(-e_unit.Y, e_unit.X)
            Dim e_offs = e_bunit * ArrowAngle * 0.5
            Dim e_vecLen = e_vec.Length
            '底边长
            Dim e_bs = ArrowAngle * 3.73205081
            '箭头的长度不应大于线长的40%
            Dim e_offs_h As Double
            ' Caps the head length. For a 10-unit line the head is 4 long instead of 7.46.
            If e_vecLen * 0.4 < e_bs Then
                e_offs_h = e_vecLen * 0.4
            Else
                e_offs_h = e_bs
            End If
            Dim e_offs_h2 As Double
            If ArrowAngle <= 1.5 Then
                e_offs_h2 = 5
            ElseIf ArrowAngle <= 2.66 Then
                e_offs_h2 = 8
            Else
                e_offs_h2 = ArrowAngle * 1.5
            End If
            Dim e_offs2 = e_bunit * e_offs_h2

            '整理多边形的数组
            Dim e_points As New PointCollection(7)
            ' e_pol1 is the base of the head on the line. The seven points run from the tip to one
            ' wing, along one side of the shaft to the start, back along the other side, and out
            ' to the opposite wing.
            Dim e_pol0 = e_to
            Dim e_pol1 = e_to - e_unit * e_offs_h
            Dim e_pol2 = e_pol1 + e_offs2
            Dim e_pol3 = e_pol1 + e_offs
            Dim e_pol4 = e_from + e_offs
            Dim e_pol5 = e_from - e_offs
            Dim e_pol6 = e_pol1 - e_offs
            e_points.Add(e_pol0)
            e_points.Add(e_pol2)
            e_points.Add(e_pol3)
            e_points.Add(e_pol4)
            e_points.Add(e_pol5)
            e_points.Add(e_pol6)
            e_points.Add(e_pol1 - e_offs2)
            Dim e_arrow As New Polygon
            e_arrow.Points = e_points
            e_arrow.SetResourceReference(Polygon.FillProperty, "uic_selectCol_Arrow_brush")
            RootGrid.Children.Add(e_arrow)
            Panel.SetZIndex(e_arrow, 30)
            Grid.SetRowSpan(e_arrow, CInt(Rows))
            Grid.SetColumnSpan(e_arrow, CInt(GetColumns()))
        End Sub

        ''' <summary>
        ''' Arrow coordinates are absolute, so they become stale when the grid is resized. Every
        ''' Line and Polygon child is collected first and then removed, because Children cannot be
        ''' changed while it is being enumerated. The arrows are then rebuilt from the stored
        ''' targets after a fresh layout pass.
        ''' </summary>
        Private Sub RootGrid_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
            Dim removed = New List(Of Object)()
            For Each child As Object In RootGrid.Children
                If TypeOf child Is Polygon OrElse TypeOf child Is Line Then
                    removed.Add(child)
                End If
            Next
            For Each child As Object In removed
                RootGrid.Children.Remove(CType(child, UIElement))
            Next
            RootGrid.UpdateLayout()
            For cell As Integer = 0 To CInt(CellCount - 1)
                Dim target As Integer = CInt(GetRowValue(cell))
                If target >= 0 Then
                    DrawArrow(cellLabels, cell, target)
                End If
            Next
        End Sub
    End Class
End Namespace
