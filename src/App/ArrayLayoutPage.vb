' Shows a grid diagram of how data and parity blocks are striped across a set of devices, with one
' row and one column per entry on the board. The constructor copies the devices, fills ccc with
' the identity order and sizes the board before the first RebuildBoard. RebuildBoard reads the
' parity count, the start column and the per-row shift from ribbon selectors. It fills the board
' cells, then rebuilds the WPF grid with labels and draws an arrow from each cell to its target
' cell. MoveUp, MoveDown, ShrinkBoard and GrowBoard change ccc or the board size and then call
' UpdateOverview, while the selection handler enables the move controls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace App
Partial Public NotInheritable Class ArrayLayoutPage
    Inherits PageBase

#Region "Fields"
    ''' <summary>
    ''' Steuerelemente des Menübands.
    ''' </summary>
    Private ribbonControls As SolutionControls
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Konstruktor.
    ''' </summary>
    ''' <param name="deviceCopies">
    ''' Kopien der Datenträger.
    ''' </param>
    Public Sub New(ByVal deviceCopies As List(Of Object))
        ' ribbonControls is created first because the code below reads its controls, and
        ' RebuildBoard reads its selectors.
        Me.ribbonControls = New SolutionControls(Me)
        Me.InitializeComponent()
        DirectCast(Me.ribbonControls.__n7dea46935d430a55cb46153e, FrameworkElement).Tag = StringTable.bia(-1211186373)

        ' Datenträger übernehmen.
        For i = 0 To deviceCopies.Count - 1
            ' Each entry must be a Device, or DirectCast throws InvalidCastException.
            Me.ccb.Add(DirectCast(deviceCopies(i), Device))
        Next

        ' Reihenfolge auf Standard zurücksetzen.
        For i = 0 To deviceCopies.Count - 1
            ' ccc starts as the identity order 0..n-1, so three devices give 0, 1, 2. MoveUp and
            ' MoveDown permute these values, and GrowBoard appends -1.
            Me.ccc.Add(i)
        Next

        ' The board is square: rows and columns both equal the device count. RebuildBoard reads
        ' the sizes back from GetBoard, so they must be set before it runs.
        Dim board As BoardControl = Me.GetBoard

        With board
            ' Spalten.
            .SetColumns(deviceCopies.Count)
            ' Zeilen.
            .SetRows(deviceCopies.Count)

            ' Aktuelles Layout generieren.
            Me.RebuildBoard()
        End With

        board = Nothing

        ' Übersicht anzeigen.
        Me.UpdateOverview()
    End Sub
#End Region

#Region "Page"
    ''' <summary>
    ''' Ruft die Steuerelemente des Menübands ab.
    ''' </summary>
    Public Overrides ReadOnly Property __n72636de1272128ccad42db61 As RibbonPageBase
        Get
            ' Returns the same SolutionControls instance built in the constructor.
            Return Me.ribbonControls
        End Get
    End Property

    ''' <summary>
    ''' Setzt den Zustand zurück.
    ''' </summary>
    Public Overrides Sub ClearState()
    End Sub

    ''' <summary>
    ''' Gibt an, ob die Eingabe übernommen werden kann.
    ''' </summary>
    ''' <returns>
    ''' Status, ob die Eingabe korrekt ist.
    ''' </returns>
    Public Overrides Function CanCommit() As Boolean
        ' No input is checked, so a commit is always allowed.
        Return True
    End Function
#End Region

#Region "Array"
    ''' <summary>
    ''' Ruft die aktuelle Konfiguration des Arrays ab.
    ''' </summary>
    Public Overrides ReadOnly Property __n1ffae9cb394aed8283d9a21c As BoardControl
        Get
            Return Me.GetBoard
        End Get
    End Property
#End Region

#Region "Segment properties"
    ''' <summary>
    ''' Ruft den Startversatz des Segmentes in Bytes ab.
    ''' </summary>
    Protected Overrides ReadOnly Property GetStartOffset As Long
        Get
            ' The selected item's Tag is parsed as a count of 512-byte units. A Tag of "2048"
            ' gives 1,048,576 bytes, and a non-numeric Tag makes Long.Parse throw FormatException.
            Return Long.Parse(DirectCast(DirectCast(Me.ribbonControls.__n190ed90c7a482442df810842, Primitives.Selector).SelectedItem, ComboBoxItem).Tag.ToString) * 512
        End Get
    End Property

    ''' <summary>
    ''' Ruft den Endversatz des Segmentes in Bytes ab.
    ''' </summary>
    Protected Overrides ReadOnly Property GetEndOffset As Long
        Get
            ' Trim lets surrounding spaces pass. Text "100" gives 51,200 bytes, and non-numeric
            ' text throws FormatException.
            Return Long.Parse(Me.ribbonControls.__n23c0f3e187ac9c8ad6d408c5.Text.Trim) * 512
        End Get
    End Property
#End Region

#Region "Overview"
    ''' <summary>
    ''' Aktualisiert und zeigt die Übersicht an.
    ''' </summary>
    Private Sub UpdateOverview()
        ' Called after every change to ccc or the board size, so the overview always receives this
        ' page in its current state.
        Interop2.bvm.baz(Interop2.bvn, StringTable.bia(-1211186549), Me)
    End Sub
#End Region

#Region "Movement"
    ''' <summary>
    ''' Bewegt die ausgewählte Festplatte nach oben.
    ''' </summary>
    Friend Sub MoveUp()
        ' Indizes finden.
        Dim index As Integer = Me.GetStepList.SelectedIndex
        ' The selected index must be at least 1, which matches the enable rule in
        ' OnStepSelectionChanged. Removing and then inserting at index-1 swaps the entry with its
        ' predecessor: 0,1,2 with index 2 becomes 0,1, then 0,2,1.
        Dim entry As Integer = Me.ccc(index)
        Me.ccc.RemoveAt(index)

        ' Positionen tauschen.
        Me.ccc.Insert(index - 1, entry)
        Me.UpdateOverview()
        ' The selection is moved so it stays on the entry that was moved.
        Me.GetStepList.SelectedIndex = index - 1
    End Sub

    ''' <summary>
    ''' Bewegt die ausgewählte Festplatte nach unten.
    ''' </summary>
    Friend Sub MoveDown()
        ' Indizes finden.
        Dim index As Integer = Me.GetStepList.SelectedIndex
        ' The selected index must be below Count-1. With 0,1,2 and index 0, the removal leaves
        ' 1,2, and inserting at 1 gives 1,0,2.
        Dim entry As Integer = Me.ccc(index)
        Me.ccc.RemoveAt(index)

        ' Positionen tauschen.
        Me.ccc.Insert(index + 1, entry)
        Me.UpdateOverview()
        Me.GetStepList.SelectedIndex = index + 1
    End Sub

    ''' <summary>
    ''' Entfernt die fehlende Festplatte.
    ''' </summary>
    Friend Sub ShrinkBoard()
        ' Remove(-1) drops only the first -1 entry, which is the one GrowBoard appends. Rows and
        ' columns shrink together so the board stays square.
        Me.ccc.Remove(-1)
        With Me.GetBoard
            .SetRows(.Rows - 1)
            .SetColumns(.Columns - 1)
        End With

        ' These two flags are the inverse of those GrowBoard sets, so each method leaves the
        ' opposite control enabled.
        DirectCast(Me.ribbonControls.__nb2316556e1f08968ec596a17, UIElement).IsEnabled = True
        DirectCast(Me.ribbonControls.__n2254f34051fb6edb06faead0, UIElement).IsEnabled = False
        Me.RebuildBoard()
        Me.UpdateOverview()
    End Sub

    ''' <summary>
    ''' Fügt eine fehlende Festplatte hinzu.
    ''' </summary>
    Friend Sub GrowBoard()
        ' Appends a -1 entry to the order and grows the board by one row and one column, so four
        ' devices give a 5x5 board.
        Me.ccc.Add(-1)
        With Me.GetBoard
            .SetRows(.Rows + 1)
            .SetColumns(.Columns + 1)
        End With

        DirectCast(Me.ribbonControls.__nb2316556e1f08968ec596a17, UIElement).IsEnabled = False
        DirectCast(Me.ribbonControls.__n2254f34051fb6edb06faead0, UIElement).IsEnabled = True
        Me.RebuildBoard()
        Me.UpdateOverview()
    End Sub

    ''' <summary>
    ''' Wenn eine neue Festplatte ausgewählt wird.
    ''' </summary>
    Private Sub OnStepSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Both move controls are disabled first, so they stay off when nothing is selected or
        ' fewer than two entries exist.
        DirectCast(Me.ribbonControls.__nc20c8339f0e7ba1653646e69, UIElement).IsEnabled = False
        DirectCast(Me.ribbonControls.__nfc6ce1a15be5b57a8660fe7c, UIElement).IsEnabled = False
        If Me.GetStepList.SelectedIndex < 0 Then Exit Sub
        If Me.ccc.Count < 2 Then Exit Sub
        ' Up is enabled when the entry is not first and down when it is not last. With Count 3 and
        ' index 2, only up is enabled.
        DirectCast(Me.ribbonControls.__nc20c8339f0e7ba1653646e69, UIElement).IsEnabled = (Me.GetStepList.SelectedIndex > 0)
        DirectCast(Me.ribbonControls.__nfc6ce1a15be5b57a8660fe7c, UIElement).IsEnabled = (Me.GetStepList.SelectedIndex < Me.ccc.Count - 1)
    End Sub
#End Region

#Region "Layout"
    ''' <summary>
    ''' Erstellt das Streifen- bzw. Paritätsdiagramm.
    ''' </summary>
    Friend Sub RebuildBoard()
        ' Declared outside the row loop because parityColumn carries its value from one row to the
        ' next.
        Dim dataColumn, parityColumn As Integer

        With Me.GetBoard
            ' Alle Zellen zurücksetzen.
            For rowIndex As Integer = 0 To CInt(.Rows - 1)
                For columnIndex As Integer = 0 To CInt(.Columns - 1)
                    ' Every cell is reset to state 0 before parity and data are written again. The
                    ' search loop further down treats any negative state as occupied.
                    .SetCell(rowIndex, columnIndex, CType(0, BoardControl.CellState))
                Next
            Next

            ' Zähler der Datenblöcke.
            Dim dataIndex As Integer = 0
            ' (Diagramm) Spaltenanzahl.
            Dim columnCount As Integer = CInt(.Columns)
            ' Anzahl der Paritätsblöcke je Zeile.
            Dim parityCount As Integer = DirectCast(Me.ribbonControls.__n31d0bc6c2e0ac6e0a5f354e7, Primitives.Selector).SelectedIndex
            ' The selector's index is used directly as the parity count. Only 0, 1 or 2 pass the
            ' Select Case inside the row loop.
            .SetPendingRows(parityCount)

            ' Anzahl der Datenblöcke je Zeile.
            Dim dataCount As Integer = columnCount - parityCount

            ' Startspalte der Parität.
            Dim startKind As ShiftKind = CType(DirectCast(Me.ribbonControls.__n0b70fcf2e3039c68e4445977, Primitives.Selector).SelectedIndex, ShiftKind)

            ' With 4 columns and 1 parity block, AfterData starts at column 3. LastColumn's -1 is
            ' turned into columnCount-1 by the normalisation at the top of the row loop.
            Select Case startKind
                Case ShiftKind.FirstColumn
                    parityColumn = 0
                Case ShiftKind.AfterData
                    parityColumn = columnCount - parityCount
                Case ShiftKind.LastColumn
                    parityColumn = -1
                Case Else
                    Throw New BenchMath.InvalidStateException
            End Select

            ' Verschiebung der Parität je Zeile.
            Dim parityStep As Integer

            ' parityStep is added after each row. With 4 columns, a start of 3 and a step of -1,
            ' the parity lands in columns 3, 2, 1, 0.
            Select Case CType(DirectCast(Me.ribbonControls.__n89e312b26f74bad32008f4bb, Primitives.Selector).SelectedIndex, SlideDirection)
                Case SlideDirection.Right
                    parityStep = 1
                Case SlideDirection.Left
                    parityStep = -1
                Case SlideDirection.DoubleRight
                    parityStep = 2
                Case SlideDirection.DoubleLeft
                    parityStep = -2
                Case Else
                    Throw New BenchMath.InvalidStateException
            End Select

            For rowIndex As Integer = 0 To CInt(.Rows - 1)
                ' Paritätsspalte normalisieren.
                While parityColumn < 0
                    parityColumn += columnCount
                End While

                ' Mod wraps values past the last column, so 5 becomes 1 with 4 columns.
                parityColumn = parityColumn Mod columnCount

                Select Case parityCount
                    Case 0
                        dataColumn = 0
                    Case 1
                        .SetCell(rowIndex, parityColumn, BoardControl.CellState.PPosition)
                        ' Selector index 1 starts the data at column 0 in every row; any other
                        ' index starts it right after the parity. With parity at column 2 of 4,
                        ' the data goes to 3, then wraps to 0 and 1.
                        dataColumn = CInt(IIf(DirectCast(Me.ribbonControls.__n3e6dfad648ddefbd0735c5bf, Primitives.Selector).SelectedIndex = 1, 0, parityColumn + 1))
                    Case 2
                        .SetCell(rowIndex, parityColumn, BoardControl.CellState.PPosition)
                        ' Q follows P and wraps, so P at column 3 of 4 puts Q at column 0.
                        .SetCell(rowIndex, (parityColumn + 1) Mod columnCount, BoardControl.CellState.QPosition)
                        dataColumn = CInt(IIf(DirectCast(Me.ribbonControls.__n3e6dfad648ddefbd0735c5bf, Primitives.Selector).SelectedIndex = 1, 0, parityColumn + 2))
                    Case Else
                        Throw New BenchMath.InvalidStateException
                End Select

                While dataColumn < 0
                    dataColumn += columnCount
                End While

                ' parityColumn+1 or parityColumn+2 can pass the last column, so the start is
                ' wrapped here.
                dataColumn = dataColumn Mod columnCount

                ' Datenblöcke der Zeile verteilen.
                For blockIndex As Integer = 0 To dataCount - 1
                    ' The increment at the end of the loop can step past the last column, so the
                    ' column is wrapped again before use.
                    dataColumn = dataColumn Mod columnCount

                    ' Zelle auffinden, die nicht von der Parität belegt ist.
                    While CInt(.GetCell(rowIndex, dataColumn)) < 0
                        dataColumn = (dataColumn + 1) Mod columnCount
                    End While

                    ' Zelleninhalt festlegen.
                    .SetCell(rowIndex, dataColumn, CType(dataIndex, BoardControl.CellState))

                    ' Nächster Datenblock.
                    dataIndex += 1

                    dataColumn += 1
                Next

                ' Parität für die nächste Zeile verschieben.
                parityColumn += parityStep
            Next

            If .Columns = 0 OrElse .Rows = 0 Then
                ' Nichts zu zeichnen.
            Else
                ' The grid is cleared completely, including the arrows from the last call, because
                ' RebuildBoard runs after every change.
                .GetGridPanel.RowDefinitions.Clear()
                .GetGridPanel.ColumnDefinitions.Clear()
                .GetGridPanel.Children.Clear()
                For rowIndex As Integer = 0 To CInt(.Rows - 1)
                    .GetGridPanel.RowDefinitions.Add(New RowDefinition)
                Next

                For columnIndex As Integer = 0 To CInt(.Columns - 1)
                    .GetGridPanel.ColumnDefinitions.Add(New ColumnDefinition)
                Next

                ' Labels is indexed linearly as row*Columns+column, the same index GetRowValue
                ' targets use, so the arrows can find their labels.
                .Labels = New Label(CInt(.CellCount - 1)) {}
                For columnIndex As Integer = 0 To CInt(.Columns - 1)

                    For rowIndex As Integer = 0 To CInt(.Rows - 1)
                        ' With 4 columns, row 1 and column 2 give index 6.
                        Dim cellIndex As Long = (rowIndex * .Columns) + columnIndex

                        Dim cellLabel As New Label With {.VerticalContentAlignment = VerticalAlignment.Center, .HorizontalContentAlignment = HorizontalAlignment.Center}
                        .Labels(CInt(cellIndex)) = cellLabel

                        ' The Viewbox scales the label text with the cell, and the Border carries
                        ' the cell's background.
                        Dim cellBox = New Viewbox With {.Child = cellLabel, .StretchDirection = StretchDirection.Both, .VerticalAlignment = VerticalAlignment.Stretch, .HorizontalAlignment = HorizontalAlignment.Stretch}

                        Dim cellBorder = New Border With {.Child = cellBox}

                        .GetGridPanel.Children.Add(cellBorder)
                        Grid.SetRow(cellBorder, rowIndex)
                        Grid.SetColumn(cellBorder, columnIndex)

                        If .GetCell(rowIndex, columnIndex) = BoardControl.CellState.PPosition Then
                            cellLabel.Content = StringTable.bia(-1211225364)
                            cellBorder.Background = .LightBrush
                        ElseIf .GetCell(rowIndex, columnIndex) = BoardControl.CellState.QPosition Then
                            cellLabel.Content = StringTable.bia(-1211225388)
                            cellBorder.Background = .DarkBrush
                        ElseIf .GetCell(rowIndex, columnIndex) = BoardControl.CellState.Unknown Then
                            cellLabel.Content = StringTable.bia(-1211225380)
                        Else
                            ' Data blocks are shown 1-based, so block 0 is labelled 1.
                            cellLabel.Content = (CInt(.GetCell(rowIndex, columnIndex)) + 1).ToString
                        End If
                    Next
                Next

                ' Forces a layout pass so that ActualWidth, ActualHeight and TransformToAncestor
                ' below give real positions for labels that were just added.
                .GetGridPanel.UpdateLayout()
                For cellIndex As Integer = 0 To CInt(.CellCount - 1)
                    ' Zielzelle der Verbindung finden.
                    Dim targetIndex As Integer = CInt(.GetRowValue(cellIndex))

                    ' A negative target means this cell has no arrow.
                    If targetIndex < 0 Then Continue For

                    ' Verbindungspfeil zeichnen.
                    Dim arrowColor As Color = .ArrowColor
                    ' The linear index is split back into row and column. With 4 columns, cell 6
                    ' is row 1, column 2.
                    Dim fromRow As Integer = CInt(cellIndex \ .Columns)
                    Dim toRow As Integer = CInt(targetIndex \ .Columns)
                    Dim fromColumn As Integer = CInt(cellIndex Mod .Columns)
                    Dim toColumn As Integer = CInt(targetIndex Mod .Columns)
                    Dim fromElement As FrameworkElement = .Labels(cellIndex)
                    Dim toElement As FrameworkElement = .Labels(targetIndex)
                    Dim startX As Double = 0.5
                    Dim startY As Double = 0.5
                    Dim endX As Double = 0.5
                    Dim endY As Double = 0.5

                    ' For arrows within one row, the start is also shifted 0.2 vertically, so
                    ' opposite arrows between the same pair do not overlap. A leftward arrow
                    ' starts at (0.3, 0.7) of its label and ends at x 0.7 of the target. Arrows to
                    ' later rows shift only horizontally, and arrows to earlier rows run centre to
                    ' centre.
                    If toRow < fromRow Then
                        ' Keine Verschiebung.
                    ElseIf toRow = fromRow Then
                        If toColumn < fromColumn Then
                            endX += 0.2
                            startX -= 0.2
                            startY += 0.2
                        Else
                            endX -= 0.2
                            startX += 0.2
                            startY -= 0.2
                        End If
                    Else
                        If toColumn < fromColumn Then
                            startX -= 0.2
                            endX += 0.2
                        Else
                            startX += 0.2
                            endX -= 0.2
                        End If
                    End If

                    ' The fractional positions are scaled by each label's size and mapped into
                    ' grid coordinates.
                    Dim startPoint As Point = fromElement.TransformToAncestor(.GetGridPanel).Transform(New Point(startX * fromElement.ActualWidth, startY * fromElement.ActualHeight))
                    Dim endPoint As Point = toElement.TransformToAncestor(.GetGridPanel).Transform(New Point(endX * toElement.ActualWidth, endY * toElement.ActualHeight))

                    Dim arrowLine As New Line With {.Stroke = New SolidColorBrush(arrowColor), .StrokeThickness = 2, .X1 = startPoint.X, .Y1 = startPoint.Y, .Y2 = endPoint.Y, .X2 = endPoint.X}
                    ' The line spans the whole grid, so its origin is the grid's top-left corner,
                    ' which matches the transformed points.
                    Grid.SetColumnSpan(arrowLine, CInt(.Columns))
                    Grid.SetRowSpan(arrowLine, CInt(.Rows))
                    .GetGridPanel.Children.Add(arrowLine)

                    ' Pfeilspitze berechnen.
                    Dim thickness As Double = 2
                    Dim delta As Vector = endPoint - startPoint
                    Dim direction As Vector = delta
                    direction.Normalize()
                    Dim normal As New Vector(-direction.Y, direction.X)
                    Dim halfWidth As Vector = normal * thickness * 0.5
                    Dim length As Double = delta.Length
                    ' With thickness 2 the head can be at most about 7.46 long. A 20-long arrow
                    ' gets 30 percent of its length, which is 6.
                    Dim maxHeadLength As Double = thickness * 3.73205081
                    Dim headLength As Double

                    If length * 0.3 < maxHeadLength Then
                        headLength = length * 0.3
                    Else
                        headLength = maxHeadLength
                    End If

                    Dim headWidth As Double

                    ' thickness is fixed at 2 here, so headWidth is always 4.
                    If thickness <= 1.5 Then
                        headWidth = 3
                    ElseIf thickness <= 2.66 Then
                        headWidth = 4
                    Else
                        headWidth = 1.5 * thickness
                    End If

                    Dim headOffset As Vector = normal * headWidth
                    ' The seven points trace the tip, one barb, the shaft edge at the head base,
                    ' both shaft edges at the start, the other shaft edge at the base and the
                    ' other barb. The shaft and head are therefore filled as one shape.
                    Dim points As New PointCollection(7)
                    ' basePoint lies headLength back from the tip along the arrow's direction.
                    Dim basePoint As Point = endPoint - direction * headLength
                    points.Add(endPoint)
                    points.Add(basePoint + headOffset)
                    points.Add(basePoint + halfWidth)
                    points.Add(startPoint + halfWidth)
                    points.Add(startPoint - halfWidth)
                    points.Add(basePoint - halfWidth)
                    points.Add(basePoint - headOffset)

                    Dim arrowHead As New Polygon
                    arrowHead.Points = points
                    arrowHead.Fill = New SolidColorBrush(arrowColor)
                    .GetGridPanel.Children.Add(arrowHead)
                    Grid.SetRowSpan(arrowHead, CInt(.Rows))
                    Grid.SetColumnSpan(arrowHead, CInt(.Columns))
                Next
            End If
        End With
    End Sub
#End Region

End Class
End Namespace
