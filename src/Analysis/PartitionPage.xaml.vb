' Builds and maintains a square grid of partition cells for a set of copy sources, with one row
' and one column per entry in the disk order. The constructor records the sources, fills the order
' with their indices, sizes the grid and lays it out. The move, add and remove actions edit the
' order list, resize the grid where needed and lay it out again. Each change ends by sending a
' LayoutChanged command carrying this page.
Imports System.Windows
Imports System.Windows.Controls, System.Windows.Media

Namespace Analysis
Partial Public NotInheritable Class PartitionPage
    Inherits ViewBase

    ''' <summary>
    ''' Created in the constructor before InitializeComponent runs; ViewControls returns it, and
    ''' every layout setting is read from its controls.
    ''' </summary>
    Private pageControls As PartitionControls

#Region "Settings"
    ''' <summary>
    ''' The SelectedIndex of ifirstParDir is cast to this enum, so its order must match that combo's
    ''' items.
    ''' </summary>
    Private Enum ComboMode As Long
        Start
        [End]
        Before
        After
    End Enum
    ''' <summary>
    ''' The SelectedIndex of ifirstParPos is cast to this enum to pick the column of the first row's
    ''' fixed cell.
    ''' </summary>
    Private Enum FillMode As Long
        Start
        proportion
        [End]
    End Enum
    Private Sub NotifyChanged()
        Commands.Instance.Execute(Commands.LayoutChanged, "", {Me})
    End Sub
#End Region

    Public Sub New(sources As List(Of Object))
        pageControls = New PartitionControls(Me)
        InitializeComponent()
        pageControls.itab.Tag = Resources.GetString(-1552289344)
        For i = 0 To sources.Count - 1
            SourceItems.Add(CType(sources(i), CopySource))
        Next
        For i = 0 To sources.Count - 1
            DiskOrder.Add(i)
        Next
        ' The grid stays square, with one row and one column per source.
        Dim board = Layout
        board.Columns = sources.Count
        board.Rows = sources.Count
        RecalculateLayout()
        NotifyChanged()
    End Sub

    Public Overrides ReadOnly Property ViewControls As DiskPageHost
        Get
            Return pageControls
        End Get
    End Property

    Public Overrides Sub OnActivate()
    End Sub

    Public Overrides Function CanNavigate() As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property DiskLayout As PuzzleBoard
        Get
            Return Layout
        End Get
    End Property

    Protected Overrides ReadOnly Property SelectedSizeBytes As Long
        Get
            ' The selected item's Tag holds a sector count, and multiplying by 512 gives bytes.
            Return Long.Parse(CType(pageControls.irecoverySector.SelectedItem, ComboBoxItem).Tag.ToString()) * 512L
        End Get
    End Property

    Protected Overrides ReadOnly Property EnteredSizeBytes As Long
        Get
            ' Text that is not a whole number makes Long.Parse throw.
            Return Long.Parse(pageControls.ilength.Text.Trim()) * 512L
        End Get
    End Property

    ''' <summary>
    ''' Moves the selected entry one place earlier and keeps it selected; the selection handler
    ''' enables this only when the index is above zero.
    ''' </summary>
    Friend Sub MoveUp() 'move left
        Dim index = PartitionList.SelectedIndex
        Dim item = DiskOrder(index)
        DiskOrder.RemoveAt(index)
        DiskOrder.Insert(index - 1, item)
        NotifyChanged()
        PartitionList.SelectedIndex = index - 1
    End Sub
    Friend Sub MoveDown() 'move right
        Dim index = PartitionList.SelectedIndex
        Dim item = DiskOrder(index)
        DiskOrder.RemoveAt(index)
        DiskOrder.Insert(index + 1, item)
        NotifyChanged()
        PartitionList.SelectedIndex = index + 1
    End Sub
    Friend Sub RemovePartition() 'disable
        ' Removes the first -1 placeholder, then shrinks the grid by one row and one column.
        DiskOrder.Remove(-1)
        Layout.Rows -= 1
        Layout.Columns -= 1
        pageControls.ifirstParVar.IsEnabled = True
        pageControls.ifirstParOff.IsEnabled = False
        RecalculateLayout()
        NotifyChanged()
    End Sub
    Friend Sub AddPartition() 'enable
        ' Appends a -1 placeholder rather than a source index, and the two first-partition
        ' controls swap their enabled state.
        DiskOrder.Add(-1)
        Layout.Rows += 1
        Layout.Columns += 1
        pageControls.ifirstParVar.IsEnabled = False
        pageControls.ifirstParOff.IsEnabled = True
        RecalculateLayout()
        NotifyChanged()
    End Sub

    ''' <summary>
    ''' Clears every cell, then in each row places a fixed cell (plus a marked one for block size 2)
    ''' and numbers the other cells with a counter that keeps running across rows.
    ''' </summary>
    Friend Sub RecalculateLayout()
        Dim t = Layout
        For r As Integer = 0 To CInt(t.Rows - 1)
            For c As Integer = 0 To CInt(t.Columns - 1)
                t.SetCell(r, c, Nothing)
            Next
        Next
        Dim spots = 0
        Dim numColumns As Integer = CInt(t.Columns)
        ' The combo index is used directly as the block size, 0 to 2; any other value throws in
        ' the row loop.
        Dim blocksize = pageControls.ilayoutSectorSize.SelectedIndex
        t.SetOffset(blocksize)
        'get prev block size
        Dim prevBlock = numColumns - blocksize
        Dim firstOid As Integer
        Dim pos As Integer
        Select Case CType(pageControls.ifirstParPos.SelectedIndex, FillMode)
            Case FillMode.Start
                firstOid = 0
            Case FillMode.proportion
                firstOid = numColumns - blocksize
            Case FillMode.End
                firstOid = -1
            Case Else
                Throw New Engine.EngineException()
        End Select
        Dim inc As Integer
        Select Case CType(pageControls.ifirstParDir.SelectedIndex, ComboMode)
            Case ComboMode.Start
                inc = -1
            Case ComboMode.End
                inc = 1
            Case ComboMode.Before
                inc = -2
            Case ComboMode.After
                inc = 2
            Case Else
                Throw New Engine.EngineException()
        End Select
        For r As Integer = 0 To CInt(t.Rows - 1)
            ' Brings a negative column, such as -1 from FillMode.End, back into range, because
            ' Visual Basic's Mod keeps the sign.
            While firstOid < 0
                firstOid += numColumns
            End While
            firstOid = firstOid Mod numColumns
            Select Case blocksize
                Case 0
                    pos = 0
                Case 1
                    t.SetCell(r, firstOid, PuzzleBoard.CellState.Fixed)
                    ' Choice index 1 starts data at column 0; otherwise data starts just after the
                    ' fixed cell.
                    pos = CInt(IIf(pageControls.ilayoutChoice2.SelectedIndex = 1, 0, firstOid + 1))
                Case 2
                    t.SetCell(r, firstOid, PuzzleBoard.CellState.Fixed)
                    t.SetCell(r, (firstOid + 1) Mod numColumns, PuzzleBoard.CellState.Marked)
                    pos = CInt(IIf(pageControls.ilayoutChoice2.SelectedIndex = 1, 0, firstOid + 2))
                Case Else
                    Throw New Engine.EngineException()
            End Select
            While pos < 0
                pos += numColumns
            End While
            pos = pos Mod numColumns
            For x = 0 To prevBlock - 1 'for each data block
                pos = pos Mod numColumns
                ' Skips cells that read below zero. With 4 columns, block size 1, Start and End,
                ' row 0 fixes column 0 and numbers columns 1 to 3 as 0, 1, 2; row 1 fixes column 1
                ' and numbers columns 2, 3, 0 as 3, 4, 5.
                While t.GetCell(r, pos) < 0
                    pos = (pos + 1) Mod numColumns
                End While
                t.SetCell(r, pos, spots)
                spots += 1
                pos += 1
            Next
            ' Shifts the fixed column for the next row by the direction step.
            firstOid += inc
        Next
        t.Render()
    End Sub

    ''' <summary>
    ''' Mirrors the list selection onto the grid, then enables the move buttons only where a
    ''' neighbour exists.
    ''' </summary>
    Private Sub PartitionList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Layout.SelectedIndex = PartitionList.SelectedIndex
        pageControls.ileft.IsEnabled = False
        pageControls.iright.IsEnabled = False
        If PartitionList.SelectedIndex < 0 Then
            pageControls.ileftTip.DisableReason = Resources.GetString(-1552289294)
            pageControls.irightTip.DisableReason = Resources.GetString(-1552289294)
            Return
        End If
        pageControls.ileftTip.DisableReason = Resources.GetString(-1552289382)
        pageControls.irightTip.DisableReason = Resources.GetString(-1552289353)
        If DiskOrder.Count >= 2 Then
            pageControls.ileft.IsEnabled = PartitionList.SelectedIndex > 0
            pageControls.iright.IsEnabled = PartitionList.SelectedIndex < DiskOrder.Count - 1
        End If
    End Sub

End Class
End Namespace
