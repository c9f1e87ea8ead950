' Keeps a rectangular grid of cell states and, for each cell, an optional link to another cell,
' and draws those links as arrows over a grid of labels. SetRows and SetColumns each rebuild both
' arrays and reset every entry, so dimensions must be set before cells or links are filled. Cells
' are addressed either by row and column or by a flat index, row times Columns plus column; the
' same flat index is used for Labels and rowValues. On every size change the grid handler erases
' the previous arrows and redraws one for each non-negative link through DrawArrow.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace App
Public NotInheritable Class BoardControl
    Inherits UserControl

    ''' <summary>
    ''' All three states are negative, and Unknown is what every cell holds right after the grid is
    ''' resized.
    ''' </summary>
    Public Enum CellState
        PPosition = -2
        QPosition = -3
        Unknown = -1
    End Enum

    Friend DarkBrush As Brush = Brushes.DarkGray
    Friend LightBrush As Brush = Brushes.LightGray
    ''' <summary>
    ''' One entry per cell, indexed by flat cell index: the flat index of the cell its arrow points
    ''' to, or a negative number when the cell has no arrow.
    ''' </summary>
    Private rowValues As Integer() = New Integer() {}
    ''' <summary>
    ''' Indexed (row, column); the array bounds are inclusive upper indices, so it is Rows by
    ''' Columns.
    ''' </summary>
    Private cells As CellState(,) = New CellState(,) {}

    ''' <summary>
    ''' Must hold one label per cell in flat-index order, because DrawArrow reads the label at both
    ''' ends of each link.
    ''' </summary>
    Friend Labels As Label() = New Label() {}
    Friend ArrowColor As Color = Colors.DarkGreen

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub


    Public Function Rows() As Int64
        Return rowCount
    End Function

    ''' <summary>
    ''' Rebuilds the cell and link arrays at the new size and discards their contents; if either
    ''' dimension is zero the old arrays stay as they are, so on a fresh board setting rows first
    ''' allocates nothing until columns are set.
    ''' </summary>
    Public Sub SetRows(value As Int64)
        rowCount = value
        If CellCount() = 0 Then
            Return
        End If
        cells = New CellState(Rows() - 1, Columns() - 1) {}
        rowValues = New Integer(CellCount() - 1) {}
        For i As Int32 = 0 To Rows() - 1 Step 1
            For j As Int32 = 0 To Columns() - 1 Step 1
                cells(i, j) = CellState.Unknown
            Next
        Next

        For The_first_number As Int32 = 0 To CellCount() - 1 Step 1
            rowValues(The_first_number) = -1
        Next
    End Sub

    Public Function Columns() As Int64
        Return columnCount
    End Function

    ''' <summary>
    ''' Same rebuild as SetRows: any change of width resets every cell to Unknown and every link to
    ''' -1.
    ''' </summary>
    Public Sub SetColumns(value As Int64)
        columnCount = value

        If CellCount() = 0 Then
            Return
        End If
        cells = New CellState(Rows() - 1, Columns() - 1) {}
        rowValues = New Integer(CellCount() - 1) {}
        For i As Int32 = 0 To Rows() - 1 Step 1
            For j As Int32 = 0 To Columns() - 1 Step 1
                cells(i, j) = CellState.Unknown
            Next
        Next

        For The_first_number As Int32 = 0 To CellCount() - 1 Step 1
            rowValues(The_first_number) = -1
        Next

    End Sub

    Public Function CellCount() As Int64
        Return Rows() * Columns()
    End Function
#Region "PendingRows"
    Public Function PendingRows() As Int64
        Return PendingRowCount
    End Function

    ''' <summary>
    ''' Only stored; setting it does not touch the cell or link arrays.
    ''' </summary>
    Public Sub SetPendingRows(value As Int64)
        PendingRowCount = value
    End Sub

#End Region

#Region "PendingColumns"
    Public Function PendingColumns() As Int64
        Return PendingColumnCount
    End Function

    Public Sub SetPendingColumns(value As Int64)
        PendingColumnCount = value
    End Sub
#End Region


    ''' <summary>
    ''' Counts the cells outside the pending rows, e.g. 5 rows by 4 columns with 2 pending rows
    ''' gives 20 - 8 = 12.
    ''' </summary>
    Public Function PendingCells() As Int64

        Return CellCount() - (Columns() * PendingRows())
    End Function


#Region "FindFirstPRow"

    ''' <summary>
    ''' Scans column nc from the top and returns the first row holding PPosition, or -1 if the
    ''' column has none.
    ''' </summary>
    Public Function FindFirstPRow(nc As Int32) As Int64
        For n As Int32 = 0 To Rows() - 1 Step 1
            Dim flag As Boolean = GetCell(n, nc) = CellState.PPosition
            If (flag) Then
                Return n
            End If
        Next
        Return -1
    End Function
#End Region

    ''' <summary>
    ''' Same top-down scan as FindFirstPRow, but for QPosition.
    ''' </summary>
    Public Function FindFirstQRow(nc As Int32) As Int64
        For n As Integer = 0 To Rows() - 1 Step 1
            Dim flag As Boolean = GetCell(n, nc) = CellState.QPosition
            If (flag) Then
                Return n
            End If
        Next
        Return -1
    End Function

#Region "RowValue"

    ''' <summary>
    ''' No bounds check; an index outside 0 to CellCount - 1 raises the array's own exception.
    ''' </summary>
    Public Function GetRowValue(index As Int64) As Int64
        Return rowValues(index)
    End Function

    Public Sub SetRowValue(index As Int64, value As Int64)
        rowValues(index) = value
    End Sub

#End Region

    Public Function GetCell(ByVal row As Int64, ByVal column As Int64) As CellState
        Return cells(row, column)
    End Function

    Public Sub SetCell(ByVal row As Int64, ByVal column As Int64, value As CellState)
        cells(row, column) = value
    End Sub

    ''' <summary>
    ''' Splits a flat index into row and column; with 4 columns, index 9 gives row 2, column 1.
    ''' </summary>
    Public Function GetCell(ByVal index As Int64) As CellState
        Dim n1 As Int64 = index \ Columns()
        Dim n2 As Int64 = index Mod Columns()

        Return cells(n1, n2)
    End Function

    Public Sub SetCell(ByVal index As Int64, value As CellState)
        Dim n1 As Int64 = index \ Columns()
        Dim n2 As Int64 = index Mod Columns()

        cells(n1, n2) = value
    End Sub

    ''' <summary>
    ''' Old shapes must go before redrawing, or each resize would stack another copy of every arrow;
    ''' this removes every Line and Polygon child of GridPanel, not only those DrawArrow added.
    ''' </summary>
    Private Sub GridPanel_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Dim toRemove = New List(Of Object)() ' List to hold the shapes to be removed
        ' Iterate over all children of the grid and find lines and arrow heads
        For Each child As Object In GridPanel.Children
            If TypeOf child Is Polygon OrElse TypeOf child Is Line Then
                toRemove.Add(child)
            End If
        Next

        ' Iterate through the list of shapes to be removed and remove them from the grid
        For Each line As Object In toRemove
            GridPanel.Children.Remove(line)
        Next

        ' Forces layout so that label sizes and positions reflect the new size before DrawArrow
        ' reads ActualWidth, ActualHeight and the transforms.
        GridPanel.UpdateLayout()

        For First_number As Int32 = 0 To CellCount() - 1 Step 1
            Dim Second_number As Int32 = GetRowValue(First_number)

            ' Negative entries, including the -1 written on resize, mean the cell has no arrow.
            Dim flag As Boolean = Second_number < 0
            If (flag) Then
                Continue For
            End If

            DrawArrow(Me, Labels, First_number, Second_number, ArrowColor)
        Next
    End Sub

    ''' <summary>
    ''' Draws one link as a Line plus a filled Polygon on GridPanel; each endpoint is a fraction of
    ''' its label's size, mapped into GridPanel coordinates.
    ''' </summary>
    Private Shared Sub DrawArrow(board As BoardControl, labels As Label(), fromIndex As Int32, toIndex As Int32, lineColor As Color)
        Dim fromRow As Int32 = CInt(fromIndex \ board.Columns())
        Dim toRow As Int32 = CInt(toIndex \ board.Columns())
        Dim fromColumn As Int32 = CInt(fromIndex Mod board.Columns())
        Dim toColumn As Int32 = CInt(toIndex Mod board.Columns())
        Dim fromElement As FrameworkElement = labels(fromIndex)
        Dim toElement As FrameworkElement = labels(toIndex)

        ' Both ends start at the label centre (0.5, 0.5); the shifts below move them by 0.2 of the
        ' label size, so arrows between the same two cells in opposite directions start and end at
        ' different points.
        Dim fromX As Double = 0.5
        Dim fromY As Double = 0.5
        Dim toX As Double = 0.5
        Dim toY As Double = 0.5

        If toRow >= fromRow Then
            ' Same row, pointing right: start (0.7, 0.3), end (0.3, 0.5); pointing left: start
            ' (0.3, 0.7), end (0.7, 0.5).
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
                ' Target in a lower row gets only horizontal shifts; a target in an earlier row
                ' keeps both ends centred.
                If toColumn < fromColumn Then
                    fromX -= 0.2
                    toX += 0.2
                Else
                    fromX += 0.2
                    toX -= 0.2
                End If
            End If
        End If

        ' TransformToAncestor requires each label to be inside GridPanel's visual tree.
        Dim startPoint As Point = fromElement.TransformToAncestor(board.GridPanel).Transform(New Point(fromX * fromElement.ActualWidth, fromY * fromElement.ActualHeight))
        Dim endPoint As Point = toElement.TransformToAncestor(board.GridPanel).Transform(New Point(toX * toElement.ActualWidth, toY * toElement.ActualHeight))

        Dim arrowLine As New Line With {
            .Stroke = New SolidColorBrush(lineColor),
            .StrokeThickness = 2,
            .X1 = startPoint.X,
            .Y1 = startPoint.Y,
            .Y2 = endPoint.Y,
            .X2 = endPoint.X
        }
        ' Spanning every row and column places the line over the whole grid, so the GridPanel
        ' coordinates computed above are measured from the grid's origin.
        Grid.SetColumnSpan(arrowLine, CInt(board.Columns()))
        Grid.SetRowSpan(arrowLine, CInt(board.Rows()))
        board.GridPanel.Children.Add(arrowLine)

        Dim thickness As Double = 2
        Dim direction As Vector = endPoint - startPoint
        Dim unit As Vector = direction
        unit.Normalize()
        Dim normal As New Vector(-unit.Y, unit.X)
        Dim halfWidth As Vector = normal * thickness * 0.5
        Dim length As Double = direction.Length
        ' With thickness 2 the head is at most about 7.46 long and at most 0.3 of the arrow's
        ' length: a 100-unit arrow gets 7.46, a 20-unit arrow gets 6.
        Dim maxHeadLength As Double = thickness * 3.73205081
        Dim headLength As Double
        If length * 0.3 < maxHeadLength Then
            headLength = length * 0.3
        Else
            headLength = maxHeadLength
        End If

        Dim headWidth As Double
        ' Thickness is fixed at 2 above, so this picks 4.
        If thickness <= 1.5 Then
            headWidth = 3
        ElseIf thickness <= 2.66 Then
            headWidth = 4
        Else
            headWidth = 1.5 * thickness
        End If

        Dim headOffset As Vector = normal * headWidth
        ' Seven points trace the outline: tip, one wing, along one edge of the shaft to the start,
        ' back along the other edge, then the other wing; the shaft is half the thickness on each
        ' side, so the polygon also covers the Line.
        Dim points As New PointCollection(7)
        Dim headBase As Point = endPoint - unit * headLength
        points.Add(endPoint)
        points.Add(headBase + headOffset)
        points.Add(headBase + halfWidth)
        points.Add(startPoint + halfWidth)
        points.Add(startPoint - halfWidth)
        points.Add(headBase - halfWidth)
        points.Add(headBase - headOffset)

        Dim arrowHead As New Polygon With {
            .Points = points,
            .Fill = New SolidColorBrush(lineColor)
        }
        board.GridPanel.Children.Add(arrowHead)
        Grid.SetRowSpan(arrowHead, CInt(board.Rows()))
        Grid.SetColumnSpan(arrowHead, CInt(board.Columns()))
    End Sub
End Class
End Namespace
