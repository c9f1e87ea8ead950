' Lays out numbered cells and marked cells on a square grid, one row and one column per entry of
' ItemIndices, where -1 marks a column with no device. RebuildSectors clears the grid and fills it
' again from the ribbon's combo selections. The constructor, AddSector and RemoveLastSector resize
' the grid first, then rebuild it and refresh the list, in that order. MoveUp and MoveDown only
' reorder ItemIndices and the list.
Imports System.Windows.Controls
Namespace Views
Partial Public NotInheritable Class SectorLayoutPage
    Inherits ShapeResolver
    ''' <summary>
    ''' The items of the ribbon's parity-start and parity-shift combos, in order.
    ''' </summary>
    Friend Enum LayoutDirection
        FromStart
        FromEnd
        ''' <summary>
        ''' Gives a start column of -1, which RebuildSectors wraps around to the last column.
        ''' </summary>
        BeforeStart
    End Enum
    ''' <summary>
    ''' Sets how far the marked column moves from one row to the next: +1, -1, +2 or -2.
    ''' </summary>
    Friend Enum ShiftDirection
        Forward
        Backward
        DoubleForward
        DoubleBackward
    End Enum
    Private ribbonTab As New SectorLayoutRibbonTab(Me)
    Private pageCommand As RemoteControlBase.Command = RemoteControlBase.Command.ShowLayout
    Private pageLabel As String = StringResolver.Lookup(-2108113268)
    Public Sub New(ByVal image_files As List(Of Object))

        ' This call is required by the designer.
        InitializeComponent()
        ' Each object is cast to StorageDevice2, so any other type throws here.
        For i As Integer = 0 To image_files.Count - 1
            Items.Add(CType(image_files(i), StorageDevice2))

        Next
        ' The starting column order is the identity order, 0 to n-1.
        For slc As Integer = 0 To image_files.Count - 1
            ItemIndices.Add(slc)
        Next
        ' The grid starts at n by n for n images.
        With SectorMapStore
            .SetColumns(image_files.Count)
            .Rows = image_files.Count
        End With

        RebuildSectors()
        RefreshLayoutList()
    End Sub
    Friend Overrides Function GetCommand() As RemoteControlBase.Command
        Return pageCommand
    End Function
    Friend Overrides Function GetLabel() As String
        Return pageLabel
    End Function
    Public Overrides Function GetRibbonTab() As RibbonPartitionTab
        Return ribbonTab
    End Function
    Public Overrides Sub Reset()
    End Sub
    Public Overrides Function TryStart() As Boolean
        Return True
    End Function
    Public Overrides Function TryGetKey(ByRef key As String) As Boolean
        Return True
    End Function
    Public Overrides Function GetShape() As ArrowBoard
        Return SectorMapStore
    End Function
    Protected Overrides Function GetDimension() As Long
        ' The selected combo item's Tag is parsed as a sector count and multiplied by 512 bytes. A
        ' Tag that is not numeric throws.
        Return Long.Parse(CType(ribbonTab.GetSortFieldCombo().SelectedItem, ComboBoxItem).Tag.ToString()) * 512L
    End Function
    Protected Overrides Function GetBlockSize() As Long
        Dim sectors As Long
        ' If parsing fails, sectors stays 0, so the block size is 0.
        Long.TryParse(ribbonTab.GetSortTextBox().Text.Trim(), sectors)
        Return sectors * 512L
    End Function
    Friend Sub MoveUp()
        ' Needs a selection at index 1 or higher. At 0 or -1, Insert gets a negative index and
        ' throws.
        Dim ss As Integer = LayoutList.SelectedIndex
        Dim ttemp As Integer = ItemIndices(ss)
        ItemIndices.RemoveAt(ss)
        ItemIndices.Insert(ss - 1, ttemp)
        RefreshLayoutList()
        ' The refresh replaces ItemsSource, so the moved entry is selected again here.
        LayoutList.SelectedIndex = ss - 1
    End Sub
    Friend Sub MoveDown()
        ' Needs a selection below the last entry, or Insert goes past the end and throws.
        Dim ss As Integer = LayoutList.SelectedIndex
        Dim ttemp As Integer = ItemIndices(ss)
        ItemIndices.RemoveAt(ss)
        ItemIndices.Insert(ss + 1, ttemp)
        RefreshLayoutList()
        LayoutList.SelectedIndex = ss + 1
    End Sub
    Friend Sub RemoveLastSector()
        ' Removes the first entry equal to -1, found by value rather than by position. The grid
        ' shrinks whether or not one was found.
        ItemIndices.Remove(-1)
        With SectorMapStore
            .Rows -= 1
            .SetColumns(.GetColumns() - 1)
        End With
        ribbonTab.GetRefreshButton().IsEnabled = True
        ribbonTab.GetExportButton().IsEnabled = False
        RebuildSectors()
        RefreshLayoutList()
    End Sub
    Friend Sub AddSector()
        ' -1 marks a column with no device behind it.
        ItemIndices.Add(-1)
        With SectorMapStore
            .Rows += 1
            .SetColumns(.GetColumns() + 1)
        End With
        ribbonTab.GetRefreshButton().IsEnabled = False
        ribbonTab.GetExportButton().IsEnabled = True
        RebuildSectors()
        RefreshLayoutList()
    End Sub
    Friend Sub RebuildSectors()
        Dim st As Integer
        Dim sn As Integer
        Dim sh As Integer
        With SectorMapStore
            ' Every cell is reset to state 0 before the layout is drawn again.
            For iw As Integer = 0 To .Rows - 1
                For ih As Integer = 0 To .GetColumns() - 1
                    .SetCell(iw, ih, CType(0, ArrowBoard.CellState))
                Next
            Next
            ' s numbers the unmarked cells one after another across all rows.
            Dim s As Integer = 0
            Dim yc As Integer = .GetColumns()
            Dim za As Integer = ribbonTab.GetFilterFieldCombo().SelectedIndex
            .SetSpare(za)
            ' za cells in each row are marked, so sc cells in each row are numbered.
            Dim sc As Integer = yc - za
            Select Case CType(ribbonTab.GetFilterOperatorCombo().SelectedIndex, LayoutDirection)
                Case LayoutDirection.FromStart
                    st = 0
                Case LayoutDirection.FromEnd
                    st = yc - za
                Case LayoutDirection.BeforeStart
                    st = -1
                Case Else
                    Throw New Helpers.EngineException()
            End Select
            Select Case CType(ribbonTab.GetFilterValueCombo().SelectedIndex, ShiftDirection)
                Case ShiftDirection.Forward
                    sh = 1
                Case ShiftDirection.Backward
                    sh = -1
                Case ShiftDirection.DoubleForward
                    sh = 2
                Case ShiftDirection.DoubleBackward
                    sh = -2
                Case Else
                    Throw New Helpers.EngineException()
            End Select
            For iw As Integer = 0 To .Rows - 1
                ' Brings st into the range 0 to yc-1. For example, the -1 from BeforeStart becomes
                ' yc-1.
                Do While st < 0
                    st += yc
                Loop
                st = st Mod yc

                Select Case za
                    Case 0
                        sn = 0
                    Case 1
                        ' With yc=4, za=1, FromEnd and Forward, row 0 marks column 3, and sn=4
                        ' wraps to 0, so columns 0 to 2 get 0, 1 and 2. Row 1 marks column 0, and
                        ' columns 1 to 3 get 3, 4 and 5.
                        .SetCell(iw, st, ArrowBoard.CellState.Marked)
                        sn = If(ribbonTab.GetSortOrderCombo().SelectedIndex = 1, 0, st + 1)
                    Case 2
                        .SetCell(iw, st, ArrowBoard.CellState.Marked)
                        ' The cell after the marked one, wrapping around, is set to Crossed.
                        .SetCell(iw, (st + 1) Mod yc, ArrowBoard.CellState.Crossed)
                        sn = If(ribbonTab.GetSortOrderCombo().SelectedIndex = 1, 0, st + 2)
                    Case Else
                        Throw New Helpers.EngineException()
                End Select
                Do While sn < 0
                    sn += yc
                Loop
                sn = sn Mod yc

                For i3 As Integer = 0 To sc - 1
                    sn = sn Mod yc
                    ' Moves right, wrapping around, past cells whose state is negative. Cells
                    ' cleared to 0 are never skipped.
                    Do While .GetCell(iw, sn) < 0
                        sn = (sn + 1) Mod yc
                    Loop

                    .SetCell(iw, sn, CType(s, ArrowBoard.CellState))
                    s += 1

                    sn += 1
                Next
                ' Shifts the marked column for the next row. The wrap at the top of the loop keeps
                ' it in range.
                st += sh
            Next
            ' The grid is redrawn once, after all rows are filled.
            .Redraw()
        End With
    End Sub
    ''' <summary>
    ''' Lists the disks in column order; a missing-disk column has no device to name.
    ''' </summary>
    Friend Sub RefreshLayoutList()
        Dim names As New List(Of String)
        For column As Integer = 0 To ItemIndices.Count - 1
            ' A -1 entry gets a looked-up placeholder string instead of a device name.
            names.Add(If(ItemIndices(column) >= 0, GetItem(column).DisplayName, StringResolver.Lookup(-2108114162)))
        Next
        LayoutList.ItemsSource = names
    End Sub
    Friend Overrides Sub FlushState()
    End Sub
    Friend Sub ClearSelection()
    End Sub
    Private Sub LayoutList_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' A selection of -1 is passed on to SelectedRow as it is.
        SectorMapStore.SelectedRow = LayoutList.SelectedIndex
        ' Both buttons start disabled and are enabled only when there are at least two entries and
        ' the selection is not at that button's end.
        ribbonTab.GetNewButton().IsEnabled = False
        ribbonTab.GetOpenButton().IsEnabled = False
        If LayoutList.SelectedIndex < 0 Then
            ribbonTab.GetNewScreenTip().DisableReason = StringResolver.Lookup(-2108113250)
            ribbonTab.GetOpenScreenTip().DisableReason = StringResolver.Lookup(-2108113250)
            Return
        End If
        ribbonTab.GetNewScreenTip().DisableReason = StringResolver.Lookup(-2108116618)
        ribbonTab.GetOpenScreenTip().DisableReason = StringResolver.Lookup(-2108116653)
        If ItemIndices.Count >= 2 Then
            ribbonTab.GetNewButton().IsEnabled = LayoutList.SelectedIndex > 0
            ribbonTab.GetOpenButton().IsEnabled = LayoutList.SelectedIndex < ItemIndices.Count - 1
        End If
    End Sub
End Class
End Namespace
