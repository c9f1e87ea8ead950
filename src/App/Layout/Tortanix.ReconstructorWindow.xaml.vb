' Lets the user arrange a set of disks and preview how data and parity blocks fall across them,
' row by row, on an ArrowBoard grid. The constructor fills Disks and an identity DiskOrder, sizes
' the grid square to the disk count and draws the first layout. The move and track methods edit
' DiskOrder or the grid size, then redraw or reselect and pass the page to NotifyTagChanged.
' RebuildLayout reads the parity, direction, pattern and symmetry combos and numbers every data
' cell in one running sequence.
Imports System.Windows
Imports System.Windows.Controls

Namespace App.Layout
Partial Public NotInheritable Class LayoutPage
    Inherits PageBase2

    Private pageControls As New LayoutControls(Me)

    ''' <summary>
    ''' Each source is cast to Disk, so any other item type throws; with three sources DiskOrder
    ''' starts as 0, 1, 2 and the grid is 3 by 3.
    ''' </summary>
    Public Sub New(sources As List(Of Object))
        MyBase.New()
        InitializeComponent()
        Me.pageControls.Tab.Tag = "Reconstructor"
        For index = 0 To sources.Count - 1
            Me.Disks.Add(CType(sources(index), Disk))
        Next
        For position = 0 To sources.Count - 1
            Me.DiskOrder.Add(position)
        Next
        Me.Grid.SetColumnCount(sources.Count)
        Me.Grid.SetRowCount(sources.Count)
        Me.RebuildLayout()
        Me.NotifyTagChanged()
    End Sub

    Public Overrides ReadOnly Property ControlsHost As IControlHost
        Get
            Return Me.pageControls
        End Get
    End Property

    Public Overrides Sub RefreshPage()
    End Sub

    Public Overrides Function CanClose() As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property SectorGrid As ArrowBoard
        Get
            Return Me.Grid
        End Get
    End Property

    Protected Overrides ReadOnly Property StripeSize As Long
        Get
            ' The selected item's Tag is parsed and scaled by 512, so a tag of "128" gives 65536;
            ' a non-numeric tag makes Long.Parse throw.
            Return Long.Parse(CType(Me.pageControls.StripeSizeCombo.SelectedItem, ComboBoxItem).Tag.ToString()) * 512L
        End Get
    End Property

    Protected Overrides ReadOnly Property SizeFromTextBox As Long
        Get
            ' Surrounding spaces are trimmed first; empty or non-numeric text makes Long.Parse
            ' throw.
            Return Long.Parse(Me.pageControls.SizeTextBox.Text.Trim()) * 512L
        End Get
    End Property

    Private Sub NotifyTagChanged()
        ' The page itself is the single argument passed to the runner.
        Dim args As Object() = New Object(0) {}
        args(0) = Me
        CommandRunner.GetRunner().Invoke(CommandRunner.GetTarget(), "/1iJ-.4Ha.", args)
    End Sub

    ''' <summary>
    ''' Swaps the selected entry with the one above it; SectorList_SelectionChanged enables this
    ''' only when the index is above zero.
    ''' </summary>
    Friend Sub MoveItemUp()
        Dim index = Me.SectorList.SelectedIndex
        Dim item As Integer = Me.DiskOrder(index)
        Me.DiskOrder.RemoveAt(index)
        Me.DiskOrder.Insert(index - 1, item)
        Me.NotifyTagChanged()
        ' Reselecting fires SectorList_SelectionChanged again, which moves the highlighted column
        ' and re-checks the up and down buttons.
        Me.SectorList.SelectedIndex = index - 1
    End Sub
    Friend Sub MoveItemDown()
        Dim index = Me.SectorList.SelectedIndex
        Dim item As Integer = Me.DiskOrder(index)
        Me.DiskOrder.RemoveAt(index)
        Me.DiskOrder.Insert(index + 1, item)
        Me.NotifyTagChanged()
        Me.SectorList.SelectedIndex = index + 1
    End Sub
    ''' <summary>
    ''' Removes the first -1 placeholder that AddTrack appended and shrinks the grid by one row and
    ''' one column; the button toggles allow one extra track at a time.
    ''' </summary>
    Friend Sub RemoveTrack()
        Me.DiskOrder.Remove(-1)
        Dim board As ArrowBoard = Me.Grid
        board.SetRowCount(board.GetRowCount() - 1)
        Dim nextBoard As ArrowBoard = Me.Grid
        board = nextBoard
        nextBoard.SetColumnCount(board.GetColumnCount() - 1)
        Me.pageControls.AddTrackButton.IsEnabled = True
        Me.pageControls.RemoveTrackButton.IsEnabled = False
        Me.RebuildLayout()
        Me.NotifyTagChanged()
    End Sub
    Friend Sub AddTrack()
        ' The added entry is -1 rather than a disk position, and the grid grows by one row and one
        ' column to match.
        Me.DiskOrder.Add(-1)
        Dim board As ArrowBoard = Me.Grid
        board.SetRowCount(board.GetRowCount() + 1)
        Dim nextBoard As ArrowBoard = Me.Grid
        board = nextBoard
        nextBoard.SetColumnCount(board.GetColumnCount() + 1)
        Me.pageControls.AddTrackButton.IsEnabled = False
        Me.pageControls.RemoveTrackButton.IsEnabled = True
        Me.RebuildLayout()
        Me.NotifyTagChanged()
    End Sub
    Private Sub SectorList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The highlighted column follows the selected index, which is -1 when nothing is selected.
        Me.Grid.SetHighlightedColumn(Me.SectorList.SelectedIndex)
        Me.pageControls.MoveUpButton.IsEnabled = False
        Me.pageControls.MoveDownButton.IsEnabled = False
        If Me.SectorList.SelectedIndex < 0 Then
            Me.pageControls.MoveUpReason.DisableReason = "Select a file from the list below"
            Me.pageControls.MoveDownReason.DisableReason = "Select a file from the list below"
            Return
        End If
        Me.pageControls.MoveUpReason.DisableReason = "Maximum one selected item is supported"
        Me.pageControls.MoveDownReason.DisableReason = ""
        ' Up needs an entry above the selection and down needs one below, so with a single entry
        ' both stay disabled.
        If Me.DiskOrder.Count >= 2 Then
            Me.pageControls.MoveUpButton.IsEnabled = (Me.SectorList.SelectedIndex > 0)
            Me.pageControls.MoveDownButton.IsEnabled = (Me.SectorList.SelectedIndex < Me.DiskOrder.Count - 1)
        End If
    End Sub

    ''' <summary>
    ''' Any combo index outside its listed cases, including -1, throws CancelException.
    ''' </summary>
    Friend Sub RebuildLayout()
        Dim board As ArrowBoard = Me.Grid
        For i As Integer = 0 To board.GetRowCount() - 1
            For j As Integer = 0 To board.GetColumnCount() - 1
                board.SetCell(CLng(i), CLng(j), ArrowBoard.CellState.None)
            Next
        Next
        Dim dataIndex As Integer = 0
        Dim dataColumn As Integer
        Dim columns As Integer = CInt(board.GetColumnCount())
        ' The combo index is used directly as the parity count, 0 to 2, and the remaining columns
        ' hold data.
        Dim parityCount As Integer = Me.pageControls.ParityCombo.SelectedIndex
        board.SetCursorRow(parityCount)
        Dim dataCount As Integer = columns - parityCount
        Dim parityColumn As Integer
        Select Case Me.pageControls.DirectionCombo.SelectedIndex
            Case 0
                parityColumn = 0
            Case 1
                ' Direction 1 starts parity at the right edge; direction 2 starts at -1, which the
                ' wrap loop below turns into the last column.
                parityColumn = columns - parityCount
            Case 2
                parityColumn = -1
            Case Else
                Throw New AppState.CancelException()
        End Select
        Dim shift As Integer
        Select Case Me.pageControls.PatternCombo.SelectedIndex
            Case 0
                shift = -1
            Case 1
                shift = 1
            Case 2
                shift = -2
            Case 3
                shift = 2
            Case Else
                Throw New AppState.CancelException()
        End Select
        Dim lastRow As Integer = CInt(board.GetRowCount() - 1)
        Dim row As Integer = 0
        While row <= lastRow
            ' Adding columns until non-negative, then Mod, wraps the shifted parity column into
            ' range.
            While parityColumn < 0
                parityColumn += columns
            End While
            parityColumn = parityColumn Mod columns
            Select Case parityCount
                Case 0
                    dataColumn = 0
                Case 1
                    board.SetCell(CLng(row), CLng(parityColumn), ArrowBoard.CellState.Open)
                    ' Symmetry index 1 restarts data at column 0 each row; otherwise data begins
                    ' just after the parity.
                    dataColumn = CInt(IIf(Me.pageControls.SymmetryCombo.SelectedIndex = 1, 0, parityColumn + 1))
                Case 2
                    board.SetCell(CLng(row), CLng(parityColumn), ArrowBoard.CellState.Open)
                    board.SetCell(CLng(row), CLng(((parityColumn + 1) Mod columns)), ArrowBoard.CellState.Closed)
                    dataColumn = CInt(IIf(Me.pageControls.SymmetryCombo.SelectedIndex = 1, 0, parityColumn + 2))
                Case Else
                    Throw New AppState.CancelException()
            End Select
            While dataColumn < 0
                dataColumn += columns
            End While
            dataColumn = dataColumn Mod columns
            Dim lastData As Integer = dataCount - 1
            Dim slot As Integer = 0
            While slot <= lastData
                dataColumn = dataColumn Mod columns
                ' Cells reading below zero are skipped. With 4 columns, one parity, direction 1
                ' and shift -1, row 0 has parity at 3 and data 0, 1, 2 in columns 0 to 2; row 1
                ' has parity at 2 and data 3, 4, 5 in columns 3, 0, 1.
                While board.GetCell(CLng(row), CLng(dataColumn)) < 0
                    dataColumn = (dataColumn + 1) Mod columns
                End While
                board.SetCell(CLng(row), CLng(dataColumn), CType(dataIndex, ArrowBoard.CellState))
                dataIndex += 1
                dataColumn += 1
                slot += 1
            End While
            ' The parity column moves by the pattern's shift each row, so parity rotates across
            ' the disks.
            parityColumn += shift
            row += 1
        End While
        board.RebuildGrid()
    End Sub

End Class
End Namespace
