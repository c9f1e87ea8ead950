' Displays a rows-by-columns board of cells in a WPF grid and draws arrows between cells. Callers
' set the dimensions, which reallocates the cell-state matrix and the flat target array. They then
' fill cells and targets by row and column or by row-major flat index, and call RebuildGrid.
' RebuildGrid recreates every label, cell border and column-highlight border, then draws one arrow
' for each cell whose target is non-negative. When the grid is resized, every line and polygon
' child is removed and the arrows are redrawn from the labels' new positions.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace App.Layout
Partial Public NotInheritable Class ArrowBoard
    Inherits UserControl

    ''' <summary>
    ''' Cell values below zero are these markers; a zero or positive value is a number that
    ''' RebuildGrid shows one-based, so a stored 0 appears as 1.
    ''' </summary>
    Public Enum CellState
        Closed = -3
        Open = -2
        Unknown = -1
    End Enum

    Private _rowCount As Int64
    Private _columnCount As Int64
    Private _cursorRow As Int64
    Private _cursorColumn As Int64

    Private Shared _closedBrush As New SolidColorBrush(Color.FromArgb(200, 169, 169, 169))
    Private Shared _openBrush As New SolidColorBrush(Color.FromArgb(200, 211, 211, 211))

    ''' <summary>
    ''' One entry per cell in row-major order: the flat index that cell's arrow points to, or -1 for
    ''' no arrow.
    ''' </summary>
    Private _targets As Integer() = New Integer() {}
    ''' <summary>
    ''' Starts as an empty matrix and is only reallocated once both dimensions are non-zero.
    ''' </summary>
    Private _cells As CellState(,) = New CellState(-1, -1) {}
    ''' <summary>
    ''' Labels in row-major flat-index order, refilled by RebuildGrid and read by DrawArrow for
    ''' arrow end points.
    ''' </summary>
    Private _labels As Label() = New Label() {}

    Private Shared _transparentBrush As New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
    Private Shared _highlightBrush As New SolidColorBrush(Color.FromArgb(255, 172, 197, 255))
    ''' <summary>
    ''' One full-height border per column, drawn behind the cells, whose background marks the
    ''' highlighted column.
    ''' </summary>
    Private _columnBorders As New List(Of Border)
    ''' <summary>
    ''' -1 highlights no column.
    ''' </summary>
    Private _highlightedColumn As Integer = -1
    Private _arrowColor As Color = Colors.DarkGreen

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Function GetRowCount() As Long
        Return _rowCount
    End Function

    ''' <summary>
    ''' Setting either dimension discards all cell states and targets, so set both dimensions before
    ''' filling cells.
    ''' </summary>
    Public Sub SetRowCount(ByVal value As Long)
        _rowCount = value
        ResetCells()
    End Sub

    Public Function GetColumnCount() As Long
        Return _columnCount
    End Function

    Public Sub SetColumnCount(ByVal value As Long)
        _columnCount = value
        ResetCells()
    End Sub

    ''' <summary>
    ''' With either dimension zero nothing is reallocated, so arrays from the previous non-zero size
    ''' stay in place. Otherwise every cell becomes Unknown and every target -1; for example, 2 rows
    ''' by 3 columns gives a 2x3 matrix and six targets.
    ''' </summary>
    Private Sub ResetCells()
        If GetCellCount() <> 0 Then
            _cells = New CellState(GetRowCount() - 1, GetColumnCount() - 1) {}
            _targets = New Integer(GetCellCount() - 1) {}
            For row As Integer = 0 To GetRowCount() - 1
                For col As Integer = 0 To GetColumnCount() - 1
                    _cells(row, col) = CellState.Unknown
                Next col
            Next row
            For index As Integer = 0 To GetCellCount() - 1
                _targets(index) = -1
            Next index
        End If
    End Sub

    Public Function GetCellCount() As Long
        Return GetRowCount() * GetColumnCount()
    End Function

    Public Function GetCursorRow() As Long
        Return _cursorRow
    End Function

    Public Sub SetCursorRow(ByVal value As Long)
        _cursorRow = value
    End Sub

    Public Function GetCursorColumn() As Long
        Return _cursorColumn
    End Function

    Public Sub SetCursorColumn(ByVal value As Long)
        _cursorColumn = value
    End Sub

    ''' <summary>
    ''' Counts cells in rows at or after the cursor row and ignores the cursor column. For example,
    ''' 4 rows by 3 columns with cursor row 1 gives 12 - 3 = 9.
    ''' </summary>
    Public Function GetRemainingCells() As Long
        Return GetCellCount() - GetColumnCount() * GetCursorRow()
    End Function

    ''' <summary>
    ''' Scans the column top to bottom and returns the first Open row, or -1 when no row is Open.
    ''' </summary>
    Public Function FindFirstOpenIndex(ByVal column As Integer) As Long
        For row As Integer = 0 To GetRowCount() - 1
            If GetCell(row, column) = CellState.Open Then
                Return row
            End If
        Next row

        Return -1
    End Function

    ''' <summary>
    ''' Same scan as FindFirstOpenIndex, matching Closed instead.
    ''' </summary>
    Public Function FindFirstClosedIndex(ByVal column As Integer) As Long
        For row As Integer = 0 To GetRowCount() - 1
            If GetCell(row, column) = CellState.Closed Then
                Return row
            End If
        Next row

        Return -1
    End Function

    Public Function GetTarget(ByVal index As Long) As Long
        Return _targets(index)
    End Function

    Public Sub SetTarget(ByVal index As Long, ByVal target As Long)
        _targets(index) = target
    End Sub

    Public Function GetCell(ByVal row As Long, ByVal column As Long) As CellState
        Return _cells(row, column)
    End Function

    Public Sub SetCell(ByVal row As Long, ByVal column As Long, ByVal state As CellState)
        _cells(row, column) = state
    End Sub

    ''' <summary>
    ''' The flat index is row-major: with 3 columns, index 7 maps to row 2, column 1.
    ''' </summary>
    Public Function GetCellByIndex(ByVal index As Long) As CellState
        Dim row As Int64 = index \ GetColumnCount()
        Dim column As Int64 = index Mod GetColumnCount()
        Return GetCell(row, column)
    End Function

    ''' <summary>
    ''' Uses the same row-major mapping as GetCellByIndex.
    ''' </summary>
    Public Sub SetCellByIndex(ByVal index As Long, ByVal state As CellState)
        Dim row As Int64 = index \ GetColumnCount()
        Dim column As Int64 = index Mod GetColumnCount()
        SetCell(row, column, state)
    End Sub

    ''' <summary>
    ''' Does nothing while either dimension is zero. Arrows are only drawn through here, because
    ''' DrawArrows reads the labels this method creates.
    ''' </summary>
    Public Sub RebuildGrid()
        If GetColumnCount() = 0 OrElse GetRowCount() = 0 Then
            Return
        End If

        Matrix.RowDefinitions.Clear()
        Matrix.ColumnDefinitions.Clear()
        Matrix.Children.Clear()

        _columnBorders.Clear()

        For index As Integer = 0 To GetRowCount() - 1
            Matrix.RowDefinitions.Add(New RowDefinition)
        Next

        For index As Integer = 0 To GetColumnCount() - 1
            Matrix.ColumnDefinitions.Add(New ColumnDefinition)
        Next

        ' ReDim without Preserve replaces the label array with one sized to the current cell
        ' count.
        ReDim _labels(GetCellCount() - 1)

        For col As Integer = 0 To GetColumnCount() - 1
            For row As Integer = 0 To GetRowCount() - 1
                ' The loops run column by column, but the index is row-major, so it matches
                ' _targets and GetCellByIndex.
                Dim index As Long = row * GetColumnCount() + col

                Dim Lab As New Label
                Lab.VerticalContentAlignment = VerticalAlignment.Center
                Lab.HorizontalContentAlignment = HorizontalAlignment.Center
                _labels(index) = Lab

                ' The Viewbox scales the label text to fit the cell.
                Dim viewbox As New Viewbox
                viewbox.Child = Lab
                viewbox.StretchDirection = StretchDirection.Both

                viewbox.VerticalAlignment = Windows.VerticalAlignment.Stretch
                viewbox.HorizontalAlignment = Windows.HorizontalAlignment.Stretch

                Dim border As New Border
                border.Child = viewbox

                Matrix.Children.Add(border)
                Grid.SetRow(border, row)
                ' Cell borders sit at Z 20, above the column highlights at 10 and below the arrows
                ' at 30.
                Panel.SetZIndex(border, 20)
                Grid.SetColumn(border, col)

                ' Open and Closed cells get a text and a tinted background, Unknown gets text
                ' only, and any other value is shown one-based.
                If GetCell(row, col) = CellState.Open Then
                    Lab.Content = Strings.GetText(1821470089)
                    border.Background = _openBrush
                ElseIf GetCell(row, col) = CellState.Closed Then
                    Lab.Content = Strings.GetText(1821470097)
                    border.Background = _closedBrush
                ElseIf GetCell(row, col) = CellState.Unknown Then
                    Lab.Content = Strings.GetText(1821470105)
                Else
                    Lab.Content = (GetCell(row, col) + 1).ToString()
                End If
            Next row
        Next col

        ' Highlight borders span every row of their column and are kept in _columnBorders, so
        ' SetHighlightedColumn can recolor them without a rebuild.
        For pos As Integer = 0 To GetColumnCount() - 1
            Dim c As New Border With {
                .Background = IIf(pos = GetHighlightedColumn(), _highlightBrush, _transparentBrush)}

            Matrix.Children.Add(c)
            Grid.SetColumn(c, pos)
            Panel.SetZIndex(c, 10)
            Grid.SetRowSpan(c, GetRowCount())

            _columnBorders.Add(c)
        Next pos

        ' Arrows are drawn last, once the new labels are in the grid.
        DrawArrows()
    End Sub

    Public Function GetHighlightedColumn() As Integer
        Return _highlightedColumn
    End Function

    ''' <summary>
    ''' An unchanged column returns early. Otherwise only the existing column borders are recolored;
    ''' before the first RebuildGrid the value is just stored and applied by the next rebuild.
    ''' </summary>
    Public Sub SetHighlightedColumn(ByVal column As Integer)
        If _highlightedColumn = column Then
            Return
        End If
        _highlightedColumn = column
        For pos As Integer = 0 To _columnBorders.Count - 1
            _columnBorders(pos).Background = IIf(pos = GetHighlightedColumn(), _highlightBrush, _transparentBrush)
        Next pos
    End Sub

    Private Sub DrawArrows()

        ' Forces a layout pass so the labels created by RebuildGrid have their actual sizes and
        ' positions before DrawArrow transforms points from them.
        Me.Matrix.UpdateLayout()

        ' Each cell with a non-negative target gets one arrow from its label to the target's
        ' label.
        For index As Integer = 0 To GetCellCount() - 1
            Dim targetIndex As Integer = GetTarget(index)
            If targetIndex >= 0 Then
                DrawArrow(_labels, index, targetIndex, _arrowColor)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Both end points start at their label centers and are shifted by fractions of the label size
    ''' so arrows between neighbours do not meet dead center. An arrow to a higher row stays center
    ''' to center.
    ''' </summary>
    Private Sub DrawArrow(ByVal labels As Label(), ByVal fromIndex As Integer, ByVal toIndex As Integer, ByVal lineColor As Color)
        Dim originRow As Int64 = fromIndex \ GetColumnCount()
        Dim destRow As Int64 = toIndex \ GetColumnCount()
        Dim originCol As Int64 = fromIndex Mod GetColumnCount()
        Dim destCol As Int64 = toIndex Mod GetColumnCount()
        Dim origin As Label = labels(fromIndex), dest As Label = labels(toIndex)

        Dim originOffX As Double = 0.5, originOffY As Double = 0.5
        Dim destOffX As Double = 0.5
        Dim destOffHeight As Double = 0.5

        If destRow >= originRow Then
            If destRow = originRow Then
                ' Same row, pointing left: the head lands right of the target center, and the tail
                ' starts left of and below the origin center. For example, the tail is at (0.3,
                ' 0.7) and the head at (0.7, 0.5) of the label sizes. Pointing right, or to the
                ' same column, mirrors this with the tail above.
                If destCol < originCol Then
                    destOffX += 0.2

                    originOffX -= 0.2
                    originOffY += 0.2
                Else
                    destOffX -= 0.2

                    originOffX += 0.2
                    originOffY -= 0.2
                End If
            Else
                ' For a lower row only horizontal shifts apply, each toward the side of the other
                ' end.
                If destCol < originCol Then
                    originOffX -= 0.2
                    destOffX += 0.2
                Else
                    originOffX += 0.2
                    destOffX -= 0.2
                End If
            End If
        End If

        ' Fractions are scaled by the label's actual size and mapped into Matrix coordinates.
        Dim matPos1 As Point = origin.TransformToAncestor(Matrix).Transform(New Point(originOffX * origin.ActualWidth, originOffY * origin.ActualHeight))

        Dim matPos2 As Point = dest.TransformToAncestor(Matrix).Transform(New Point(destOffX * dest.ActualWidth, destOffHeight * dest.ActualHeight))

        Dim newLine As New Shapes.Line With {
            .Stroke = New SolidColorBrush(lineColor),
            .StrokeThickness = 2.0,
            .X1 = matPos1.X,
            .Y1 = matPos1.Y,
            .Y2 = matPos2.Y,
            .X2 = matPos2.X
        }

        ' Spanning every row and column puts the shape's origin at the grid's top-left, so the
        ' Matrix coordinates above apply directly.
        Grid.SetColumnSpan(newLine, GetColumnCount())
        Grid.SetRowSpan(newLine, GetRowCount())

        Panel.SetZIndex(newLine, 30)
        Matrix.Children.Add(newLine)

        Dim arrowThickness As Double = 2.0

        ' dNorm is the unit direction from tail to head, and nNorm is that direction turned a
        ' quarter turn. nudge is half the thickness along nNorm, so the shaft is arrowThickness
        ' wide.
        Dim delta As Vector = matPos2 - matPos1
        Dim dNorm As Vector = delta
        dNorm.Normalize()

        Dim nNorm As Vector = New Vector(-dNorm.Y, dNorm.X)

        Dim nudge As Vector = nNorm * arrowThickness * 0.5

        ' Head length is 30 percent of the arrow length, capped at 2.0 * 3.73205081, about 7.46. A
        ' 20-unit arrow gets a 6-unit head, and a 100-unit arrow a 7.46-unit head.
        Dim arrowLen As Double = delta.Length
        Dim arrowRequiredHeight As Double = arrowThickness * 3.73205081
        Dim arrowHeight As Double
        If (arrowLen * 0.3) < arrowRequiredHeight Then
            arrowHeight = arrowLen * 0.3
        Else
            arrowHeight = arrowRequiredHeight
        End If

        ' With arrowThickness fixed at 2.0 the middle branch applies, so each barb reaches 4 units
        ' to the side of the shaft.
        Dim headSize As Double
        If arrowThickness <= 1.5 Then
            headSize = 3.0
        ElseIf arrowThickness <= 2.66 Then
            headSize = 4.0
        Else
            headSize = 1.5 * arrowThickness
        End If

        Dim headOffset As Vector = nNorm * headSize

        ' Seven points outline the tip, one barb, that side of the shaft back to the tail, the
        ' other side forward, and the second barb. The polygon therefore covers the shaft as well
        ' as the head.
        Dim arrowPoints As New System.Windows.Media.PointCollection(7)

        Dim target As Point = matPos2 - dNorm * arrowHeight
        arrowPoints.Add(matPos2)
        arrowPoints.Add(target + headOffset)
        arrowPoints.Add(target + nudge)
        arrowPoints.Add(matPos1 + nudge)
        arrowPoints.Add(matPos1 - nudge)
        arrowPoints.Add(target - nudge)
        arrowPoints.Add(target - headOffset)

        Dim arrow As New Shapes.Polygon

        arrow.Points = arrowPoints
        arrow.Fill = New SolidColorBrush(lineColor)

        Matrix.Children.Add(arrow)
        Panel.SetZIndex(arrow, 30)
        Grid.SetRowSpan(arrow, GetRowCount())
        Grid.SetColumnSpan(arrow, GetColumnCount())
    End Sub

    ''' <summary>
    ''' Line and polygon children are gathered first and removed afterwards, because the collection
    ''' cannot change while it is being enumerated. Cell and highlight borders stay, and the arrows
    ''' are redrawn for the new cell positions.
    ''' </summary>
    Private Sub Matrix_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs)
        Dim remove As New List(Of Object)
        For Each o As Object In Matrix.Children
            If TypeOf o Is Shapes.Polygon OrElse TypeOf o Is Shapes.Line Then
                remove.Add(o)
            End If
        Next
        For Each o As Object In remove
            Matrix.Children.Remove(o)
        Next
        DrawArrows()
    End Sub

End Class
End Namespace
