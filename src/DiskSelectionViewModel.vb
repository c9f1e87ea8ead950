' Backs a ribbon tab for choosing disks and partitions and for filtering the lists that show them.
' Check-box handlers keep _checkedDisks and _checkedPartitions in step with each device's
' IsChecked, then call NotifyChanged, which reaches the overridable OnRefresh. ReloadDisks clears
' every check, derives distinct filter entries from GetDisks, rebuilds the two drop-down grids of
' filter boxes and calls RefreshViews. Toggling a filter box pins its entry, and OnFilter, run by
' the collection views, accepts items through MatchesFilters. A subclass supplies GetDisks and
' must set the data grid before HookLayoutUpdated.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Public MustInherit Class DiskSelectionViewModel
    Inherits RemoteControlBase

    Friend _viewHost As Views.PartitionManagerView
    Private _dataGrid As DataGrid
    Private _label As String
    ''' <summary>
    ''' Holds the Tag of each checked disk box; the checked handler skips tags already present, and
    ''' ResolveDisk reads element 0.
    ''' </summary>
    Friend _checkedDisks As List(Of Object)
    Friend _checkedPartitions As List(Of Object)
    Private _partitionRows As ObservableCollection(Of SortableEntry)
    Private _diskRows As ObservableCollection(Of SortableEntry)
    ''' <summary>
    ''' Groups disks by one resolved property name; OnFilter compares its sender with this instance
    ''' to choose disk or partition filter entries.
    ''' </summary>
    Protected _diskViewSource As CollectionViewSource
    ''' <summary>
    ''' Row to scroll to after the next layout pass; -1 means nothing is pending, and the
    ''' LayoutUpdated handler resets it after scrolling.
    ''' </summary>
    Friend _pendingScrollIndex As Integer

    Public MustOverride Function GetDisks() As IEnumerable(Of StorageDevice2)

    Public Sub New(ByVal supportsBackgroundProcessing As Boolean)
        Me._label = StringResolver.Lookup(-2108142623)
        Me._checkedDisks = New List(Of Object)
        Me._checkedPartitions = New List(Of Object)
        Me.SetPartitionRows(New ObservableCollection(Of SortableEntry))
        Me.SetDiskRows(New ObservableCollection(Of SortableEntry))
        Me._diskViewSource = New CollectionViewSource
        Me._pendingScrollIndex = -1
        Me._viewHost = New Views.PartitionManagerView(Me, supportsBackgroundProcessing)

        Dim groupByProperty As New PropertyGroupDescription
        Dim segment As New DiskSegment(1024L)
        groupByProperty.PropertyName = StringResolver.Lookup(-2108142607)
        Me._diskViewSource.GroupDescriptions.Add(groupByProperty)

        ' The delete-image button is forced visible only while tracing is on; otherwise the view's
        ' own visibility stands.
        If TraceLog.IsLogging Then
            Me._viewHost.GetDeleteImageButton().Visibility = Visibility.Visible
        End If
    End Sub

    '*****************************************************************************
    '*****PART 1: DATA GRID MANAGEMENT
    '*****************************************************************************
    Public Overrides Function GetRibbonTab() As Views.RibbonPartitionTab
        Return Me._viewHost
    End Function

    Friend Function GetDataGrid() As DataGrid
        Return Me._dataGrid
    End Function

    Friend Sub SetDataGrid(ByVal value As DataGrid)
        Me._dataGrid = value
    End Sub

    Public Overrides Sub Reset()
    End Sub

    Public Overrides Function TryStart() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Always succeeds and never assigns warning, so the caller's value comes back unchanged.
    ''' </summary>
    Public Overrides Function TryGetKey(ByRef warning As String) As Boolean
        Return True
    End Function

    Friend Overrides Function GetLabel() As String
        Return Me._label
    End Function

    Protected Shared Sub SetFlag(ByRef value As Boolean, ByVal newValue As Boolean)
        If value <> newValue Then
            value = newValue
        Else
            Return
        End If
    End Sub

    ''' <summary>
    ''' A check mark changed: the ribbon's buttons follow the new selection.
    ''' </summary>
    Friend Sub NotifyChanged()
        Me.OnRefresh()
    End Sub

    ''' <summary>
    ''' Does nothing here; overrides run after every check change and after ReloadDisks clears the
    ''' selection.
    ''' </summary>
    Friend Overridable Sub OnRefresh()
    End Sub

    '*************************************************************************************************
    '*****PART 3 : button rapid selection
    '*************************************************************************************************
    Friend Sub OnDiskChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' sender must be a CheckBox whose Tag is a StorageDevice2, or the casts throw. The
        ' Contains test keeps the list free of duplicates if Checked fires twice for one tag,
        ' while NotifyChanged runs regardless.
        Dim checkbox As CheckBox = DirectCast(sender, CheckBox)

        If Not Me._checkedDisks.Contains(checkbox.Tag) Then
            Me._checkedDisks.Add(checkbox.Tag)
            DirectCast(checkbox.Tag, StorageDevice2).IsChecked = True
        End If

        Me.NotifyChanged()

    End Sub

    Friend Sub OnDiskUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim checkbox As CheckBox = DirectCast(sender, CheckBox)
        ' List.Remove ignores absent items, so unchecking a tag that was never listed still clears
        ' its IsChecked and notifies.
        Me._checkedDisks.Remove(checkbox.Tag)
        DirectCast(checkbox.Tag, StorageDevice2).IsChecked = False

        Me.NotifyChanged()

    End Sub

    Friend Sub OnPartitionChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim checkbox As CheckBox = DirectCast(sender, CheckBox)

        If Not Me._checkedPartitions.Contains(checkbox.Tag) Then
            Me._checkedPartitions.Add(checkbox.Tag)
            DirectCast(checkbox.Tag, StorageDevice2).IsChecked = True
        End If

        Me.NotifyChanged()

    End Sub

    Friend Sub OnPartitionUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim checkbox As CheckBox = DirectCast(sender, CheckBox)
        Me._checkedPartitions.Remove(checkbox.Tag)
        DirectCast(checkbox.Tag, StorageDevice2).IsChecked = False

        Me.NotifyChanged()

    End Sub

    ''' <summary>
    ''' The one checked disk; OnRefresh asks only when exactly one disk and no partition is checked.
    ''' </summary>
    Friend Function ResolveDisk() As StorageDevice2
        ' Throws ArgumentOutOfRangeException when no disk is checked; with several checked it
        ' returns the earliest one still listed.
        Return DirectCast(Me._checkedDisks(0), StorageDevice2)
    End Function

    ''' <summary>
    ''' The checked disks, then the checked partitions.
    ''' </summary>
    Friend Function ResolveSelection() As List(Of Object)
        ' A new list, so callers may change it without touching the tracked selections; disks
        ' always precede partitions.
        Dim selection As New List(Of Object)(Me._checkedDisks)
        selection.AddRange(Me._checkedPartitions)
        Return selection
    End Function


    Public Function GetPartitionRows() As ObservableCollection(Of SortableEntry)
        Return Me._partitionRows
    End Function

    Public Sub SetPartitionRows(ByVal value As ObservableCollection(Of SortableEntry))
        Me._partitionRows = value
    End Sub

    Public Function GetDiskRows() As ObservableCollection(Of SortableEntry)
        Return Me._diskRows
    End Function

    Public Sub SetDiskRows(ByVal value As ObservableCollection(Of SortableEntry))
        Me._diskRows = value
    End Sub

    '******************************************************************
    '*****PART 5 : FILTER PARTITION BY PHYSICAL DISK
    '************************************************************************
    Friend Sub ReloadDisks()

        'Clear checkbox lists
        For Each disk As StorageDevice2 In Me.GetDisks()
            ' IsChecked is cleared on the model objects before the lists are emptied, so
            ' NotifyChanged lets OnRefresh see an empty selection before any filter work starts.
            disk.IsChecked = False

            For Each partition As Views.PartitionGroup In disk.Partitions
                partition.IsChecked = False
            Next

        Next
        Me._checkedDisks.Clear()
        Me._checkedPartitions.Clear()
        Me.NotifyChanged()


        'Clear filter lists
        Me.GetPartitionRows().Clear()
        Me.GetDiskRows().Clear()

        ' Each disk contributes three entries and each partition two, so two disks with two
        ' partitions each yield 6 disk and 8 partition entries; the loops below then keep the
        ' first of any entries that SortableEntry's Equals treats as the same.
        Dim diskEntries As New List(Of SortableEntry)
        Dim partitionEntries As New List(Of SortableEntry)

        For Each disk As StorageDevice2 In Me.GetDisks()

            'size filter
            diskEntries.Add(New SortableEntry(StringResolver.Lookup(-2108142655), StringResolver.Lookup(-2108060077), disk.DisplaySize, disk.GetSize()))

            'bus type filter
            diskEntries.Add(New SortableEntry(StringResolver.Lookup(-2108142637), StringResolver.Lookup(-2108142673), disk.BusTypeString, disk.BusTypeString))

            'device model filter
            diskEntries.Add(New SortableEntry(StringResolver.Lookup(-2108142671), StringResolver.Lookup(-2108060309), disk.DisplayModel, disk.DisplayModel))


            For Each partition As Views.PartitionGroup In disk.Partitions

                'partition size filter
                partitionEntries.Add(New SortableEntry(StringResolver.Lookup(-2108142655), StringResolver.Lookup(-2108060077), partition.DisplaySize, partition.GetSize()))

                'partition fs filter
                partitionEntries.Add(New SortableEntry(StringResolver.Lookup(-2108142708), StringResolver.Lookup(-2108143006), partition.FilesystemTypeForFilter, partition.FilesystemTypeForFilter))

            Next

        Next

        'fill filter lists
        Dim diskEntry, partitionEntry As SortableEntry

        For Each diskEntry In diskEntries
            If Not Me.GetDiskRows().Contains(diskEntry) Then
                Me.GetDiskRows().Add(diskEntry)
            End If
        Next

        For Each partitionEntry In partitionEntries
            If Not Me.GetPartitionRows().Contains(partitionEntry) Then
                Me.GetPartitionRows().Add(partitionEntry)
            End If
        Next

        'add filter buttons
        Me.BuildFilterButtons(Me._viewHost.GetPartitionDropDownGrid(), Me.GetDiskRows())
        Me.BuildFilterButtons(Me._viewHost.GetSecondaryDropDownGrid(), Me.GetPartitionRows())

        'Set button icons
        Me.SetButtonIcon(Me._viewHost.GetPartitionDropDown(), StringResolver.Lookup(-2108142980))
        Me.SetButtonIcon(Me._viewHost.GetSecondaryDropDown(), StringResolver.Lookup(-2108143029))

        Me.RefreshViews()

    End Sub

    Private Sub SetButtonIcon(ByVal button As Fluent.DropDownButton, ByVal definition As String)
        ' The resolved template is formatted with the icon name and must produce an absolute URI,
        ' or the Uri constructor throws UriFormatException.
        Dim iurl As New Uri(String.Format(StringResolver.Lookup(-2108143057), definition), UriKind.Absolute)
        Dim icon As New BitmapImage(iurl)

        button.Icon = icon
        button.LargeIcon = icon
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch: entries are grouped by GetName in a SortedList, so groups
    ''' appear in key order, with one row per group label plus one per entry. Groups of 3 and 2
    ''' entries need 7 rows: label at row 0, boxes at 1 to 3, label at 4, boxes at 5 and 6.
    ''' </summary>
    Private Sub BuildFilterButtons(ByVal target As Grid,
                                   ByVal items As ObservableCollection(Of SortableEntry))
        Dim i As Integer
        Dim j As Integer
        Dim lastIdx As Integer

        'remove all previous buttons
        target.RowDefinitions.Clear()
        target.Children.Clear()

        'copy items on dictionary class
        Dim ris As New SortedList(Of String, List(Of SortableEntry))

        For i = 0 To items.Count - 1
            If Not ris.ContainsKey(items(i).GetName()) Then
                ris(items(i).GetName()) = New List(Of SortableEntry)
            End If

            ris(items(i).GetName()).Add(items(i))

        Next

        'add row where filters are placed
        For i = 0 To items.Count + ris.Count - 1
            target.RowDefinitions.Add(New RowDefinition())

        Next

        'add label with item group name
        lastIdx = 0
        For Each kvp As KeyValuePair(Of String, List(Of SortableEntry)) In ris
            ' Sorts the group's entries in place by SortableEntry's own ordering, so boxes appear
            ' sorted under each label.
            kvp.Value.Sort()

            'preparing label
            Dim tmp_label As New Label
            tmp_label.Content = kvp.Key

            tmp_label.SetResourceReference(Label.ForegroundProperty, StringResolver.Lookup(-2108143085))
            target.Children.Add(tmp_label)

            'moving label
            Grid.SetRow(tmp_label, lastIdx)

            lastIdx += 1

            For j = 0 To kvp.Value.Count - 1

                Dim tmp_box As New CheckBox
                tmp_box.Content = kvp.Value(j).GetGroup()
                ' The entry itself rides in Tag; Checked and Unchecked share one handler that
                ' copies IsChecked into the entry's pinned flag.
                tmp_box.Tag = kvp.Value(j)

                tmp_box.Padding = New Thickness(5, 2, 5, 2)

                tmp_box.VerticalAlignment = VerticalAlignment.Center
                tmp_box.VerticalContentAlignment = VerticalAlignment.Center

                tmp_box.SetResourceReference(CheckBox.ForegroundProperty, StringResolver.Lookup(-2108143085))
                AddHandler tmp_box.Checked, AddressOf Me.OnFilterEntryToggled
                AddHandler tmp_box.Unchecked, AddressOf Me.OnFilterEntryToggled


                target.Children.Add(tmp_box)

                'moving checkbox
                Grid.SetRow(tmp_box, lastIdx)

                lastIdx += 1

            Next

        Next

    End Sub

    Private Sub OnFilterEntryToggled(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim chkbox As CheckBox

        chkbox = DirectCast(sender, CheckBox)
        ' Only the pinned flag changes here; views are filtered again only when RefreshViews runs.
        ' IsChecked.Value expects a two-state box, as a null value would throw.
        DirectCast(chkbox.Tag, SortableEntry).SetIsPinned(chkbox.IsChecked.Value)

    End Sub

    Friend Sub RefreshViews()
        ' Refreshing a view re-runs its Filter handlers, which is how pinned entries take effect
        ' for the disk list and each disk's partition list.
        Me._diskViewSource.View.Refresh()
        For Each disk As StorageDevice2 In Me.GetDisks()
            disk.PartitionsView.View.Refresh()
        Next

        Dim selectedFilter As Boolean = False
        Dim selectedFilterFs As Boolean = False

        'check if at least one filter button is clicked
        For Each partRel As SortableEntry In Me.GetDiskRows()
            selectedFilter = selectedFilter Or partRel.GetIsPinned()
        Next

        For Each partRel As SortableEntry In Me.GetPartitionRows()
            selectedFilterFs = selectedFilterFs Or partRel.GetIsPinned()
        Next

        'change icon if necessary
        Me.SetButtonIcon(Me._viewHost.GetPartitionDropDown(),
              If(selectedFilter, StringResolver.Lookup(-2108142864), StringResolver.Lookup(-2108142980)))
        Me.SetButtonIcon(Me._viewHost.GetSecondaryDropDown(),
              If(selectedFilterFs, StringResolver.Lookup(-2108142898), StringResolver.Lookup(-2108143029)))

    End Sub

    '************************************************************************************************************
    '****PART X: FILTER STATE MANAGEMENT
    '************************************************************************************************************

    Private Function MatchesFilters(ByVal item As StorageDevice2, ByVal buttonCollection As ObservableCollection(Of SortableEntry)) As Boolean
        ' Pinned entries are pooled across all groups and OR-ed: an item passes when nothing is
        ' pinned, or when at least one pinned entry's GetGroup equals the item's property named by
        ' that entry's _title, read as a string. So with one pinned entry in each of two groups,
        ' an item matching only one still passes; it is rejected only when something is pinned and
        ' nothing matches.
        Dim particolare As SortableEntry
        Dim hasClickedButtons As Boolean = False
        Dim thisParticularButtonHasBeenClicked As Boolean = False

        'hasClickedButtons -> Is at least one button from that group clicked?
        'thisParticularButtonHasBeenClicked -> If yes does the item have the same characteristic as that button?

        For Each particolare In buttonCollection
            If particolare.GetIsPinned() Then
                hasClickedButtons = True

                'if this item has the same characteristic
                If CStr(CallByName(item, particolare._title, CallType.Get, Nothing)) = particolare.GetGroup() Then
                    thisParticularButtonHasBeenClicked = True
                End If
            End If
        Next

        If thisParticularButtonHasBeenClicked Then
            Return True
        ElseIf Not hasClickedButtons Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Null items keep whatever Accepted already holds. Any sender other than _diskViewSource, such
    ''' as a disk's partition view, is judged against partition entries, and its items must also be
    ''' StorageDevice2.
    ''' </summary>
    Friend Sub OnFilter(ByVal sender As Object, ByVal e As FilterEventArgs)
        If e.Item IsNot Nothing Then
            If sender.Equals(Me._diskViewSource) Then
                e.Accepted = Me.MatchesFilters(DirectCast(e.Item, StorageDevice2), Me.GetDiskRows())
            Else
                e.Accepted = Me.MatchesFilters(DirectCast(e.Item, StorageDevice2), Me.GetPartitionRows())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs SetDataGrid to have run, or AddHandler meets Nothing. Each call adds another handler.
    ''' Scrolling waits for LayoutUpdated so the rows exist, and resetting the index makes each
    ''' request fire once; an index past the grid's Items count throws.
    ''' </summary>
    Protected Sub HookLayoutUpdated()
        AddHandler Me.GetDataGrid().LayoutUpdated,
            Sub(sender As Object, e As EventArgs)
                If Me._pendingScrollIndex >= 0 Then
                    Me.GetDataGrid().ScrollIntoView(Me.GetDataGrid().Items(Me._pendingScrollIndex))
                    Me._pendingScrollIndex = -1
                End If
            End Sub
    End Sub

End Class
