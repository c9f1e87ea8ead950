' Lays out a rows-by-columns WPF grid of labelled cells from a two-dimensional state table, and
' draws arrows between cells listed in a one-dimensional swap table. Cells are addressed by
' row-major index (row * columns + column). The Rows setter and SetColumns both reallocate the
' tables once their product is nonzero, resetting every cell to Unknown and every swap entry to
' -1, so sizing must happen before any cell or swap value is set. Render rebuilds all grid
' children: cell labels, one highlight border per column tracking SelectedIndex, then arrows.
' grid_SizeChanged removes only Line and Polygon children and redraws the arrows from the swap
' table.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Analysis
Partial Public Class PuzzleBoard
    Inherits UserControl

    ''' <summary>
    ''' All named states are negative, so a non-negative number stored in a cell is shown as that
    ''' number plus one by Render; for example 0 shows "1".
    ''' </summary>
    Public Enum CellState
        Marked = -3
        Fixed = -2
        Unknown = -1
    End Enum

    ''' <summary>
    ''' Shared by every board; grd is the background of Marked cells and wht of Fixed cells, both at
    ''' alpha 200.
    ''' </summary>
    Shared grd As New SolidColorBrush(Color.FromArgb(200, 169, 169, 169))
    Shared wht As New SolidColorBrush(Color.FromArgb(200, 211, 211, 211))

    ''' <summary>
    ''' nrm is fully transparent and hgl opaque; they paint the column highlight borders, with hgl
    ''' only on the selected column.
    ''' </summary>
    Shared nrm As New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
    Shared hgl As New SolidColorBrush(Color.FromArgb(255, 172, 197, 255))

#Region "Members"
    Private m_numRows As Long
    Private m_numCols As Long
    ''' <summary>
    ''' m_numCellBlocksPerCol backs GetOffset/SetOffset and m_numCellBlocksPerRow backs
    ''' GetPadding/SetPadding.
    ''' </summary>
    Private m_numCellBlocksPerCol As Long
    Private m_numCellBlocksPerRow As Long
    ''' <summary>
    ''' Each entry holds the index of the cell its own cell is swapped to, or -1 for none; length is
    ''' CellCount once both dimensions are set.
    ''' </summary>
    Private m_swapTable() As Integer = {}
    ''' <summary>
    ''' Sized Rows x Columns; starts empty so lookups before sizing throw.
    ''' </summary>
    Private m_matchTable(,) As CellState = New CellState(-1, -1) {}
    ''' <summary>
    ''' Labels stored by row-major cell index; rebuilt by Render and read by DrawLine to find arrow
    ''' endpoints.
    ''' </summary>
    Private m_textBlocks() As Label = {}

    ''' <summary>
    ''' One border per column, added in column order, so a list index equals the column number
    ''' compared against SelectedIndex.
    ''' </summary>
    Private m_lstBgBorders As New List(Of Border)
    ''' <summary>
    ''' The current index position of the player (mouse 'hover' or keyboard cursor position)
    ''' </summary>
    Private m_cursorPos As Integer = -1
    ''' <summary>
    ''' The player color
    ''' </summary>
    Dim m_movingPlayerColor As Color = Colors.DarkGreen
#End Region

#Region "Interface"

    Public Property Rows() As Long
        Get
            Return m_numRows
        End Get
        Set(ByVal value As Long)
            ' set the number of rows to play in
            m_numRows = value

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim column As Integer = 0

            ' Tables are only rebuilt when both dimensions are nonzero; any such set discards
            ' existing states and swaps, even if the value did not change.
            If Me.CellCount <> 0 Then
                ' VB array bounds are upper indices, hence the -1 on each dimension.
                m_matchTable = New CellState(Me.Rows - 1, Me.GetColumns() - 1) {}
                m_swapTable = New Integer(Me.CellCount - 1) {}

                Dim rowEnd As Integer = Me.Rows - 1
                While i <= rowEnd
                    Dim columnEnd As Integer = Me.GetColumns() - 1
                    j = 0
                    While j <= columnEnd
                        m_matchTable(i, j) = CellState.Unknown
                        j += 1
                    End While
                    i += 1
                End While

                ' Despite its name, column walks the flat swap table index.
                Dim indexEnd As Integer = Me.CellCount - 1
                While column <= indexEnd
                    m_swapTable(column) = -1
                    column += 1
                End While
            End If
        End Set
    End Property

    Public Function GetColumns() As Long
        Return m_numCols
    End Function

    ''' <summary>
    ''' Performs the same table reset as the Rows setter, so either dimension may be set first.
    ''' </summary>
    Public Sub SetColumns(ByVal value As Long)
        m_numCols = value

        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim column As Integer = 0

        ' do this so you don't clear the table and set everything up if you 
        ' didn't need to do it
        If Me.CellCount <> 0 Then
            m_matchTable = New CellState(Me.Rows - 1, Me.GetColumns() - 1) {}
            m_swapTable = New Integer(Me.CellCount - 1) {}

            Dim rowEnd As Integer = Me.Rows - 1
            While i <= rowEnd
                Dim columnEnd As Integer = Me.GetColumns() - 1
                j = 0
                While j <= columnEnd
                    m_matchTable(i, j) = CellState.Unknown
                    j += 1
                End While
                i += 1
            End While

            Dim indexEnd As Integer = Me.CellCount - 1
            While column <= indexEnd
                m_swapTable(column) = -1
                column += 1
            End While
        End If
    End Sub

    Public Function GetPadding() As Long
        Return m_numCellBlocksPerRow
    End Function

    Public Sub SetPadding(ByVal value As Long)
        m_numCellBlocksPerRow = value
    End Sub

    Public Function GetOffset() As Long
        Return m_numCellBlocksPerCol
    End Function

    Public Sub SetOffset(ByVal value As Long)
        m_numCellBlocksPerCol = value
    End Sub

    Public ReadOnly Property CellCount() As Long
        Get
            Return Me.Rows * Me.GetColumns()
        End Get
    End Property

    ''' <summary>
    ''' Cells beyond columns times offset; for example 4 rows, 3 columns and offset 2 give 12 - 6 =
    ''' 6.
    ''' </summary>
    Public ReadOnly Property ExtraCells() As Long
        Get
            Return CellCount - GetColumns() * GetOffset()
        End Get
    End Property

    ''' <summary>
    ''' Default property: board(c) treats c as a column and scans it top to bottom, returning the
    ''' first row holding Fixed, or -1 if none.
    ''' </summary>
    Default Public ReadOnly Property FindPRow(ByVal index As Integer) As Long
        Get
            For row As Integer = 0 To m_numRows - 1
                If GetCell(row, index) = CellState.Fixed Then
                    Return row

                End If
            Next

            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Same top-to-bottom column scan as FindPRow, but for Marked.
    ''' </summary>
    Public Function FindQRow(ByVal index As Integer) As Long
        For row As Integer = 0 To m_numRows - 1
            If GetCell(row, index) = CellState.Marked Then
                Return row
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' No bounds check: an index outside 0 to CellCount - 1 throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GetCellValue(ByVal index As Long) As Long
        Return m_swapTable(index)
    End Function

    Public Sub SetCellValue(ByVal index As Long, ByVal value As Long)
        m_swapTable(index) = value
    End Sub

    Public Function GetCell(ByVal row As Long, ByVal col As Long) As CellState
        Return m_matchTable(row, col)
    End Function

    Public Sub SetCell(ByVal row As Long, ByVal col As Long, ByVal value As CellState)
        m_matchTable(row, col) = value
    End Sub

    Public Function GetCellByIndex(ByVal index As Long) As CellState
        ' uses division because you are only interested in
        ' number of times that the array index moves over to 
        ' the side.
        ' has to do with the order of the array, which starts
        ' from the top left corner and moves across the table
        Dim i As Long = index \ m_numCols

        ' this has to do with the number of times that the array index
        ' cycles
        ' determines where you are in the row or which column you are 
        ' positioned in
        Dim j As Long = index Mod m_numCols

        ' With 3 columns, index 7 gives row 7 \ 3 = 2 and column 7 Mod 3 = 1; zero columns throws
        ' DivideByZeroException.
        Return m_matchTable(i, j)
    End Function

    ''' <summary>
    ''' Inverse of the row-major mapping in GetCellByIndex.
    ''' </summary>
    Public Sub SetCellByIndex(ByVal index As Long, ByVal state As CellState)
        Dim i As Long = index \ m_numCols
        Dim j As Long = index Mod m_numCols

        m_matchTable(i, j) = state
    End Sub

    Public Sub Render()
        ' Does nothing when either dimension is zero, leaving whatever children were drawn before.
        If GetColumns() <> 0 AndAlso Rows <> 0 Then
            grid.RowDefinitions.Clear()
            grid.ColumnDefinitions.Clear()
            grid.Children.Clear()
            m_lstBgBorders.Clear()

            Dim nColumnWithinRow As Integer = 0, nRowWithOptions As Integer = 0


            For currentRow As Integer = 0 To Rows - 1
                grid.RowDefinitions.Add(New RowDefinition())
            Next currentRow

            For currentColumn As Integer = 0 To GetColumns() - 1
                grid.ColumnDefinitions.Add(New ColumnDefinition())
            Next currentColumn

            m_textBlocks = New Label(Me.CellCount - 1) {}

            ' Columns outer, rows inner; nIndex is still row-major, so with 3 columns row 1 column
            ' 2 is index 5.
            For nColumnWithinRow = 0 To GetColumns() - 1
                For nRowWithOptions = 0 To Rows - 1
                    Dim nIndex As Long = nRowWithOptions * GetColumns() + nColumnWithinRow
                    Dim ctl As New Label


                    ctl.VerticalContentAlignment = VerticalAlignment.Center
                    ctl.HorizontalContentAlignment = HorizontalAlignment.Center
                    ' use this to display states on cellblock moves
                    ' in the game you are making


                    m_textBlocks(nIndex) = ctl

                    Dim vb As New Viewbox
                    vb.Child = ctl
                    vb.StretchDirection = StretchDirection.Both
                    vb.VerticalAlignment = VerticalAlignment.Stretch
                    vb.HorizontalAlignment = HorizontalAlignment.Stretch

                    Dim nColumnWithinRowB As New Border
                    nColumnWithinRowB.Child = vb

                    grid.Children.Add(nColumnWithinRowB)
                    Grid.SetRow(nColumnWithinRowB, nRowWithOptions)
                    ' Layering: cells at 20 sit above the column highlights at 10, and arrows at
                    ' 30 sit on top.
                    Panel.SetZIndex(nColumnWithinRowB, 20)

                    Grid.SetColumn(nColumnWithinRowB, nColumnWithinRow)

                    ' Fixed shows "P", Marked "-", Unknown "X" with no background; only Fixed and
                    ' Marked get a tint.
                    If GetCell(nRowWithOptions, nColumnWithinRow) = CellState.Fixed Then
                        ctl.Content = "P"
                        nColumnWithinRowB.Background = wht
                    ElseIf (GetCell(nRowWithOptions, nColumnWithinRow) = CellState.Marked) Then
                        ctl.Content = "-"
                        nColumnWithinRowB.Background = grd
                    ElseIf (GetCell(nRowWithOptions, nColumnWithinRow) = CellState.Unknown) Then
                        ctl.Content = "X"
                    Else
                        ' Any other state value is displayed as that value plus one.
                        ctl.Content = (GetCell(nRowWithOptions, nColumnWithinRow) + 1).ToString
                    End If

                Next
            Next

            ' Despite its name, the loop variable runs over columns; each border spans all rows to
            ' highlight a whole column.
            For nRowWithOptions = 0 To (Me.GetColumns() - 1)

                Dim nColumnWithinRowB As New Border
                ' IIf evaluates both brushes and returns Object; the column whose number equals
                ' SelectedIndex gets hgl.
                nColumnWithinRowB.Background = IIf(nRowWithOptions = SelectedIndex, hgl, nrm)
                grid.Children.Add(nColumnWithinRowB)
                Grid.SetColumn(nColumnWithinRowB, nRowWithOptions)
                Panel.SetZIndex(nColumnWithinRowB, 10)
                Grid.SetRowSpan(nColumnWithinRowB, Me.Rows)

                m_lstBgBorders.Add(nColumnWithinRowB)
            Next

            Dim nArrayIndex As Integer = -1, nSwapValue As Integer = -1

            ' Forces a layout pass so labels have real sizes and positions before DrawLine
            ' transforms points into grid coordinates.
            grid.UpdateLayout()

            ' draw lines for those values that are not -1
            ' this is because -1 indicates a value that is not a swap
            For nArrayIndex = 0 To Me.CellCount - 1
                nSwapValue = GetCellValue(nArrayIndex)

                ' Negative entries mean the cell has no swap, so no arrow.
                If nSwapValue >= 0 Then
                    ' now do the actual line drawing with this
                    ' logic that I have come up with.
                    DrawLine(m_textBlocks, nArrayIndex, nSwapValue, m_movingPlayerColor)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The setter repaints only on change; an out-of-range value simply leaves every column
    ''' unhighlighted.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return m_cursorPos
        End Get
        Set(value As Integer)
            If (m_cursorPos <> value) Then
                m_cursorPos = value
                For index = 0 To m_lstBgBorders.Count - 1
                    m_lstBgBorders(index).Background = IIf(index = SelectedIndex, hgl, nrm)
                Next
            End If
        End Set
    End Property

    ''' <param name="start">The labels of the cells</param>
    ''' <param name="source">The (index of the) first cell that is being swapped</param>
    ''' <param name="target">The (index of the) second cell that is being swapped</param>
    Private Sub DrawLine(start As Label(), source As Integer, target As Integer, color As System.Windows.Media.Color)
        ' Row and column of both cells come from their row-major indices.
        Dim r1 As Integer = source \ GetColumns()

        ' finds the (destination) block that was put on 
        Dim r2 As Integer = target \ GetColumns()
        Dim c1 As Integer = source Mod GetColumns()
        Dim c2 As Integer = target Mod GetColumns()


        Dim lbl1 As FrameworkElement = start(source)
        Dim lbl2 As FrameworkElement = start(target)

        Dim pointOnBoxA As Point, pointOnBoxB As Point

        Dim clr As Brush = System.Windows.Media.Brushes.Red
        ' Endpoints are fractions of each label's size, 0.5 being its centre.
        Dim ptFromX As Double = 0.5, ptFromY As Double = 0.5, ptToX As Double = 0.5
        Dim l2 As Double = 0.5
        ' When the target is to the left in the same row, the arrow starts at x 0.3 and y 0.7 on
        ' the source and ends at x 0.7 on the target; otherwise, including the same cell, it
        ' starts at 0.7, 0.3 and ends at 0.3, so opposite arrows in one row sit at different
        ' heights. For a target in a lower row only x shifts; a target in a higher row keeps both
        ' endpoints at the centre.
        If (r2 >= r1) Then
            If ((r2 = r1)) Then
                If c2 < c1 Then
                    ptToX += 0.2
                    ptFromX -= 0.2
                    ptFromY += 0.2
                Else
                    ptToX -= 0.2
                    ptFromX += 0.2
                    ptFromY -= 0.2
                End If
            Else
                If c2 < c1 Then
                    ptFromX -= 0.2
                    ptToX += 0.2
                Else
                    ptFromX += 0.2
                    ptToX -= 0.2
                End If
            End If
        End If

        ' Maps label-local points into grid coordinates; the target end always stays at half the
        ' label height via l2.
        pointOnBoxA = lbl1.TransformToAncestor(Me.grid).Transform(New Point(ptFromX * lbl1.ActualWidth, ptFromY * lbl1.ActualHeight))
        pointOnBoxB = lbl2.TransformToAncestor(Me.grid).Transform(New Point(ptToX * lbl2.ActualWidth, l2 * lbl2.ActualHeight))

        Dim ln As New Shapes.Line With {
           .Stroke = New SolidColorBrush(color),
           .StrokeThickness = 2.0,
           .X1 = pointOnBoxA.X,
           .Y1 = pointOnBoxA.Y,
           .Y2 = pointOnBoxB.Y,
           .X2 = pointOnBoxB.X
       }

        ' Spanning every row and column makes the line's coordinates relative to the whole grid,
        ' matching the transformed points.
        Grid.SetColumnSpan(ln, Me.GetColumns())
        Grid.SetRowSpan(ln, Me.Rows)
        Panel.SetZIndex(ln, 30)
        grid.Children.Add(ln)

        Dim nWidth As Double = 2.0

        Dim arrow As System.Windows.Vector = pointOnBoxB - pointOnBoxA
        Dim normal As Vector
        normal = arrow
        normal.Normalize()

        ' Unit vector perpendicular to the arrow; nLength is half the stroke width along it, 1
        ' unit for width 2.
        Dim nBuffer As New Vector(-normal.Y, normal.X)
        Dim nLength As Vector = nBuffer * nWidth * 0.5

        ' Despite its name, this is the full arrow length; the head is capped at 30% of it, so a
        ' 20-unit arrow gets a 6-unit head and a 100-unit arrow gets 2 * 3.73205081, about 7.46.
        Dim nArrowHeadDepth As Double = arrow.Length
        Dim nArrowHeadLength As Double = nWidth * 3.73205081
        Dim nWingSpanLength As Double

        '// adjust for arrow strokes 2 units or less in length
        If (nArrowHeadDepth * 0.3 < nArrowHeadLength) Then
            nWingSpanLength = nArrowHeadDepth * 0.3
        Else
            nWingSpanLength = nArrowHeadLength
        End If

        ' With nWidth fixed at 2.0 the middle branch applies, giving wings 4 units either side of
        ' the shaft.
        Dim nWingSpanWidth As Double
        If (nWidth <= 1.5) Then
            '// need to counteract the 100-unit cieling imposed on arrowhead dimensions 
            nWingSpanWidth = 3.0
        ElseIf (nWidth <= 2.66) Then
            nWingSpanWidth = 4.0
        Else
            nWingSpanWidth = 1.5 * nWidth
        End If

        Dim wingsPan As Vector = nBuffer * nWingSpanWidth

        ' Seven points trace a filled arrow: tip, one wing, shaft edge at the head base, back
        ' along the shaft to the source, across, and mirrored to the other wing.
        Dim polyGon As New System.Windows.Media.PointCollection(7)
        Dim ptTipBase As Point = pointOnBoxB - normal * nWingSpanLength
        polyGon.Add(pointOnBoxB)
        polyGon.Add(ptTipBase + wingsPan)
        polyGon.Add(ptTipBase + nLength)
        polyGon.Add(pointOnBoxA + nLength)
        polyGon.Add(pointOnBoxA - nLength)
        polyGon.Add(ptTipBase - nLength)
        polyGon.Add(ptTipBase - wingsPan)

        Dim oG As New Shapes.Polygon
        oG.Points = polyGon
        oG.Fill = New SolidColorBrush(color)

        grid.Children.Add(oG)
        Panel.SetZIndex(oG, 30)
        Grid.SetRowSpan(oG, Me.Rows)
        Grid.SetColumnSpan(oG, Me.GetColumns())

    End Sub

    ''' <summary>
    ''' Deletes all lines drawn on the canvas
    ''' </summary>
    Private Sub grid_SizeChanged(sender As Object, e As SizeChangedEventArgs)

        ' Shapes are collected first because removing from grid.Children while enumerating it
        ' would throw.
        Dim inVista As New List(Of Object)

        For Each item In grid.Children
            If TypeOf item Is Shapes.Polygon OrElse TypeOf item Is Shapes.Line Then
                inVista.Add(item)
            End If
        Next

        For Each item In inVista
            grid.Children.Remove(item)
        Next

        Dim nArrayIndex As Integer = -1, nSwapValue As Integer = -1

        ' Labels must be re-measured at the new size before arrow endpoints are recomputed.
        grid.UpdateLayout()

        ' draw lines for those values that are not -1
        ' this is because -1 indicates a value that is not a swap
        For nArrayIndex = 0 To Me.CellCount - 1
            nSwapValue = GetCellValue(nArrayIndex)

            If nSwapValue >= 0 Then
                ' now do the actual line drawing with this
                ' logic that I have come up with.
                DrawLine(m_textBlocks, nArrayIndex, nSwapValue, m_movingPlayerColor)
            End If
        Next
    End Sub

#End Region

End Class

End Namespace
