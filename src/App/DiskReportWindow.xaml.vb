' Lists disks in a report window, rescans device slots on a worker thread and rebuilds the grid,
' the filter panels and the SMART and NVMe buttons from the result. ScanDisks runs in three steps:
' it removes catalog disks that are no longer available and not part of the target set, probes 256
' device slots in parallel, and then appends the opened disks on the UI thread and rebuilds the
' selection and filters. Each probe opens a slot's device, may read NVMe or SMART data, and
' detects file systems on the disk and its partitions. It reports progress through
' UpdateStatesFromMessage, which shares mScanStateList under mDeviceQue. DetectFileSystem tries a
' fixed chain of boot-sector parsers on the first 128 KiB of each disk or partition, and
' UpdateActionState sets the SMART and NVMe buttons from the current selection.
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Namespace App
    Partial Public NotInheritable Class DiskReportWindow
        Inherits ReportWindowBase

        ''' <summary>
        ''' Lock taken by UpdateStatesFromMessage, so parallel slot workers write mScanStateList and
        ''' compute progress one at a time.
        ''' </summary>
        Private mDeviceQue As New DiskMath.LockObject
        Private mDevicePtr As Integer = 0
        Private mMaxParallelScanThreads As Integer = 256
        ''' <summary>
        ''' One entry per probed slot, indexed by slot number. After probing, a non-Nothing entry is
        ''' an opened disk that the UI step appends to the catalog. Every entry is reset to Nothing
        ''' at the start of each scan.
        ''' </summary>
        Private mScannedDevices(255) As Disk
        ''' <summary>
        ''' The start argument is cast to HashSet(Of Disk) and handed to ScanDisks, so the thread
        ''' has to be started with that set; any other argument type fails the cast.
        ''' </summary>
        Friend _scanThread As New System.Threading.Thread(Sub(state As Object) ScanDisks(CType(state, HashSet(Of Disk))))
        Friend _threadCount As Integer
        ''' <summary>
        ''' Progress state of each of the 256 slots, indexed like mScannedDevices. ScanDisks gives
        ''' every entry a fresh SlotStatus before probing, so no entry is Nothing while the workers
        ''' run.
        ''' </summary>
        Private mScanStateList(255) As SlotStatus

        Private NotInheritable Class SlotStatus
            Friend Enum eScanState
                Scanning = 0
                Scanned = 1
                Skipped = 2
            End Enum

            ''' <summary>
            ''' A new slot starts as Scanning, so after a reset every slot counts as unfinished
            ''' until its worker reports Scanned or Skipped.
            ''' </summary>
            Friend _state As eScanState = eScanState.Scanning
            Friend _message As String = String.Empty
        End Class

        Public Sub New()
            MyBase.New(True)
            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            InitializeDataGrid(DiskGrid)
            ' The grid shows Catalog.Disks through DiskViewSource so that MyCollectionView_Filter
            ' can hide rows; ScanDisks later attaches the same handler to each scanned disk's
            ' partition view.
            DiskViewSource.Source = Catalog.Disks
            AddHandler DiskViewSource.Filter, AddressOf MyCollectionView_Filter
            DiskGrid.ItemsSource = DiskViewSource.View
            View.GroupingToggleButton.Tag = Global.Resources.GetString(-162094924)
            InitializeView()
        End Sub

        ''' <summary>
        ''' Returns Catalog.Disks itself rather than a snapshot; ScanDisks walks it through this
        ''' method when it rebuilds the filter rows.
        ''' </summary>
        Public Overrides Function GetDisks() As IEnumerable(Of Disk)
            Return Catalog.Disks
        End Function

        Public Overrides Function GetReportView() As ReportView
            Return View
        End Function

        ''' <summary>
        ''' All writes to the view happen in Finally, so every early Exit Sub still applies the
        ''' values gathered so far. With a partition selected, or with anything other than exactly
        ''' one disk selected, both buttons stay disabled and both hints keep their initial text.
        ''' </summary>
        Friend Overrides Sub UpdateActionState()
            Dim lSelectedDevice As Disk
            Dim isContextmenu As Boolean = False
            Dim nvmeEnabled As Boolean = False
            ' Both hint texts start from the same resource string, which is what remains when the
            ' checks below exit early.
            Dim smartnvmeStatusText As String = Global.Resources.GetString(-162094908)
            Dim nvmeStatusText As String = Global.Resources.GetString(-162094908)

            Try
                ' check if there are selected partitions. We only allow smart reading for a single disk.
                If mDeviceScanPartitionList.Count > 0 Then
                    Exit Sub
                End If

                ' check if exactly one device is selected
                If mDeviceScanDeviceList.Count <> 1 Then
                    Exit Sub
                End If

                lSelectedDevice = GetSelectedDisk()
                ' SMART reading is offered only when the selected disk already holds SMART data.
                isContextmenu = lSelectedDevice.SmartData.Count > 0

                ' Without SMART data the hint gets a generic text, which is replaced by a
                ' bus-specific one for RAID and file-backed virtual disks.
                If Not isContextmenu Then
                    smartnvmeStatusText = Global.Resources.GetString(-162094865)
                    Select Case lSelectedDevice.BusType
                        Case DiskEnums.BusType.BusTypeRAID
                            smartnvmeStatusText = Global.Resources.GetString(-162095020)
                        Case DiskEnums.BusType.BusTypeFileBackedVirtual
                            smartnvmeStatusText = Global.Resources.GetString(-162095062)
                    End Select
                End If

                nvmeEnabled = True
                ' For a disk that is not on the NVMe bus, leaving here skips the NvmeData check;
                ' Finally still disables the NVMe button with the non-NVMe hint.
                If lSelectedDevice.BusType <> DiskEnums.BusType.BusTypeNvme Then
                    nvmeEnabled = False
                    nvmeStatusText = Global.Resources.GetString(-162094704)
                    Exit Sub
                End If
                ' An NVMe disk without NVMe data gets a disabled button and its own hint.
                ' Otherwise the button stays enabled and the hint keeps its initial text.
                If lSelectedDevice.NvmeData.Count = 0 Then
                    nvmeEnabled = False
                    nvmeStatusText = Global.Resources.GetString(-162094666)
                End If
            Finally
                ' read smart
                View.SmartButton.IsEnabled = isContextmenu
                ' read nvme
                View.NvmeButton.IsEnabled = nvmeEnabled
                ' report
                View.SmartHintItem.DisableReason = smartnvmeStatusText
                View.NvmeHintItem.DisableReason = nvmeStatusText
            End Try
        End Sub

        ''' <summary>
        ''' Stores the state of one scan slot and reports the overall progress
        ''' </summary>
        Private Sub UpdateStatesFromMessage(mDeviceTempIndex As Integer, mDeviceTempString As String,
                                      mDeviceTempState As SlotStatus.eScanState)
            ' The whole update runs under mDeviceQue, including the synchronous Dispatcher.Invoke.
            ' A worker therefore blocks until the UI thread has shown its progress, and no two
            ' workers interleave their reductions.
            SyncLock mDeviceQue
                Dim _successCount As Integer
                Dim _failureCount As Integer
                Dim _lastMessage As String
                mScanStateList(mDeviceTempIndex)._state = mDeviceTempState
                mScanStateList(mDeviceTempIndex)._message = mDeviceTempString

                ' reduce the state into the prog bar
                _failureCount = 0
                _successCount = 0
                _lastMessage = String.Empty
                ' All 256 slots are re-read on every call. The counts of Scanned and Skipped slots
                ' are summed for the bar, and _lastMessage ends as the message of the
                ' highest-numbered slot still in Scanning.
                For lDeviceIdx As Integer = 0 To 255
                    Select Case mScanStateList(lDeviceIdx)._state
                        Case SlotStatus.eScanState.Scanned
                            _failureCount += 1
                        Case SlotStatus.eScanState.Skipped
                            _successCount += 1
                        Case SlotStatus.eScanState.Scanning
                            _lastMessage = mScanStateList(lDeviceIdx)._message
                    End Select
                Next
                ' A message is passed on only when exactly 255 slots are finished, so a single
                ' slot is still Scanning. Example: every slot except 17 has finished, so slot 17's
                ' message is shown with progress 255 of 256. With two or more slots open, the text
                ' is blank.
                If _successCount + _failureCount <> 255 Then
                    _lastMessage = String.Empty
                End If
                ' WPF controls belong to the UI thread, so the progress call is marshalled there;
                ' Invoke returns only after SetProgress has run.
                Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                      ProgressWindow.SetProgress(_successCount + _failureCount, 256, _lastMessage)
                                                                  End Sub))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs on a worker thread and marshals every change to the catalog or the view through the
        ''' dispatcher. A disk in _targetDisks, or one owning a partition in it, is never removed.
        ''' Any disk still in the catalog after the removal pass has its slot skipped rather than
        ''' reopened.
        ''' </summary>
        Friend Sub ScanDisks(_targetDisks As HashSet(Of Disk))
            ' The parallel loop below fills this list concurrently, which is why each Add is
            ' wrapped in SyncLock.
            Dim _removalIndexes As New List(Of Integer)

            ' drop devices which are gone and not in use
            Parallel.For(0, Catalog.Disks.Count, New Action(Of Integer)(Sub(lDeviceIdx As Integer)
                                                                            Dim lDevice As Disk = Catalog.Disks(lDeviceIdx)
                                                                            If _targetDisks.Contains(lDevice) Then
                                                                                Return
                                                                            End If
                                                                            For lPartIdx As Integer = 0 To lDevice.Partitions.Count - 1
                                                                                If _targetDisks.Contains(lDevice.Partitions(lPartIdx)) Then
                                                                                    Return
                                                                                End If
                                                                            Next
                                                                            If Not lDevice.IsAvailable() Then
                                                                                SyncLock _removalIndexes
                                                                                    _removalIndexes.Add(lDeviceIdx)
                                                                                End SyncLock
                                                                            End If
                                                                        End Sub))
            ' The indexes are ordered with Comparers.Descending so that removing from the highest
            ' index down keeps the remaining indexes valid. Example: with indexes 1 and 3,
            ' removing 1 first would shift the old item 4 into index 3, while removing 3 and then
            ' 1 deletes the intended items.
            _removalIndexes.Sort(DirectCast(Comparers.Descending, IComparer(Of Integer)))
            ' Catalog.Disks is bound to the grid, so the removals run on the UI thread.
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                  For lIdx As Integer = 0 To _removalIndexes.Count - 1
                                                                      Catalog.Disks.RemoveAt(_removalIndexes(lIdx))
                                                                  Next
                                                              End Sub))
            ' Captured after the removals and before any new disk is added. At the end,
            ' OnScanFinished is called and the elapsed time is logged only when no disk survived
            ' the removal pass.
            Dim _hasDisks As Boolean = Catalog.Disks.Count > 0

            ' clear progress bar
            ProgressWindow.SetProgress(0, 256, Global.Resources.GetString(-162094608))

            ' Every slot is reset before probing. The progress reduction then starts from 256
            ' unfinished slots, and disks from an earlier scan are not added again.
            For lPtr As Integer = 0 To 255
                mScanStateList(lPtr) = New SlotStatus()
                mScannedDevices(lPtr) = Nothing
            Next
            ' The probe workers refill the cache with the newly opened disks and their partitions.
            Cache.Clear()

            ' probe every device slot
            Parallel.For(0, 256, New Action(Of Integer)(Sub(lSlot As Integer)
                                                            Dim lFound As Boolean = False
                                                            Try
                                                                ' The device path is built from a format resource
                                                                ' and the slot number. A catalog disk with the same
                                                                ' DevicePath marks the slot as known, and it is not
                                                                ' reopened.
                                                                Dim lDevicePath As String = String.Format(Global.Resources.GetString(-162070219), lSlot)
                                                                For lIdx As Integer = 0 To Catalog.Disks.Count - 1
                                                                    If Catalog.Disks(lIdx).DevicePath = lDevicePath Then
                                                                        lFound = True
                                                                    End If
                                                                Next
                                                                If Not lFound Then
                                                                    ' The disk is stored in its slot before Open, so the
                                                                    ' catch block can clear the slot if opening or
                                                                    ' reading fails.
                                                                    mScannedDevices(lSlot) = New NvmeDisk()
                                                                    ' Each probe step posts its own Scanning message for
                                                                    ' this slot. The message reaches the progress window
                                                                    ' only while this is the last unfinished slot.
                                                                    UpdateStatesFromMessage(lSlot, String.Format(Global.Resources.GetString(-162093362), lSlot), SlotStatus.eScanState.Scanning)
                                                                    ' Opened read-only with no sharing. Any exception
                                                                    ' from here onward ends in the catch block, which
                                                                    ' logs it and clears the slot.
                                                                    mScannedDevices(lSlot).Open(lDevicePath, Disk.AccessMode.Read, Disk.ShareMode.None, 0L, Nothing)
                                                                    ' Device data is read only when
                                                                    ' ScanSettings.SmartMode is 0. Disks on the NVMe bus
                                                                    ' go through NvmeReader into NvmeData, all others
                                                                    ' through SmartReader into SmartData, and both write
                                                                    ' to SmartLog.
                                                                    If ScanSettings.SmartMode = 0 Then
                                                                        Dim lDevice As Disk = mScannedDevices(lSlot)
                                                                        If lDevice.BusType = DiskEnums.BusType.BusTypeNvme Then
                                                                            UpdateStatesFromMessage(lSlot, String.Format(Global.Resources.GetString(-162093337), lDevice.DisplayName), SlotStatus.eScanState.Scanning)
                                                                            NvmeReader.ReadNvme(DirectCast(lDevice, NvmeDisk), mScannedDevices(lSlot).NvmeData, mScannedDevices(lSlot).SmartLog)
                                                                        Else
                                                                            UpdateStatesFromMessage(lSlot, String.Format(Global.Resources.GetString(-162093568), lDevice.DisplayName), SlotStatus.eScanState.Scanning)
                                                                            SmartReader.ReadSmart(DirectCast(lDevice, SmartDisk), mScannedDevices(lSlot).SmartData, mScannedDevices(lSlot).SmartLog)
                                                                        End If
                                                                    End If
                                                                    UpdateStatesFromMessage(lSlot, String.Format(Global.Resources.GetString(-162093525), mScannedDevices(lSlot).DisplayName), SlotStatus.eScanState.Scanning)
                                                                    Cache.Add(mScannedDevices(lSlot))
                                                                    UpdateStatesFromMessage(lSlot, String.Format(Global.Resources.GetString(-162093491), mScannedDevices(lSlot).DisplayName), SlotStatus.eScanState.Scanning)
                                                                    Dim lDisk As Disk = mScannedDevices(lSlot)
                                                                    ' File systems are detected on the whole disk first.
                                                                    ' If one is found, the disk itself is wrapped in a
                                                                    ' PartitionWrapper and listed together with its real
                                                                    ' partitions.
                                                                    DetectFileSystem(lDisk)
                                                                    Cache.Add(lDisk)
                                                                    Dim lPartitions As New List(Of Partition)
                                                                    ' CollectPartitions fills lPartitions for this disk.
                                                                    ' Each entry then gets its own file system detection
                                                                    ' and is added to the cache and to the disk's
                                                                    ' Partitions before the UI step builds the partition
                                                                    ' view.
                                                                    DiskGroup.CollectPartitions(lDisk, Nothing, lPartitions, False)
                                                                    If lDisk.FileSystem IsNot Nothing Then
                                                                        lPartitions.Add(New PartitionWrapper(lDisk))
                                                                    End If
                                                                    For Each lPartition As Partition In lPartitions
                                                                        DetectFileSystem(lPartition)
                                                                        Cache.Add(lPartition)
                                                                        lDisk.Partitions.Add(lPartition)
                                                                    Next
                                                                End If
                                                            Catch ex As Exception
                                                                ' An exception whose message ends with one
                                                                ' particular resource text is not logged; all others
                                                                ' are logged with the slot, the message and the
                                                                ' stack trace. In both cases the slot is cleared, so
                                                                ' the UI step does not add a half-opened disk.
                                                                If Not ex.Message.EndsWith(Global.Resources.GetString(-162093459)) Then
                                                                    Logger.Write(Global.Resources.GetString(-162093443), lSlot, ex.Message, ex.StackTrace)
                                                                End If
                                                                mScannedDevices(lSlot) = Nothing
                                                            End Try
                                                            ' lFound is True only when the slot was not probed,
                                                            ' so a known disk is reported as Skipped and every
                                                            ' probed slot as Scanned.
                                                            If lFound Then
                                                                UpdateStatesFromMessage(lSlot, String.Empty, SlotStatus.eScanState.Skipped)
                                                                Return
                                                            End If
                                                            UpdateStatesFromMessage(lSlot, String.Empty, SlotStatus.eScanState.Scanned)
                                                        End Sub))

            ' While the application is closing, the UI step is skipped entirely and the scanned
            ' disks are not added.
            If Not DiskReader.IsClosing Then
                Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                      ' Disks are appended in slot order. Each gets a
                                                                      ' fresh partition view with the same filter handler
                                                                      ' as the disk grid.
                                                                      For lSlot As Integer = 0 To mScannedDevices.Length - 1
                                                                          Dim lDevice As Disk = mScannedDevices(lSlot)
                                                                          If lDevice IsNot Nothing Then
                                                                              lDevice.PartitionsView = New CollectionViewSource() With {.Source = lDevice.Partitions}
                                                                              AddHandler lDevice.PartitionsView.Filter, AddressOf MyCollectionView_Filter
                                                                              Catalog.Disks.Add(lDevice)
                                                                          End If
                                                                      Next
                                                                      View.DeviceTextFilter.IsEnabled = True
                                                                      View.ToggleAbstractButton.IsEnabled = True
                                                                      View.ToggleVirtualButton.IsEnabled = True

                                                                      ' reset the selection
                                                                      For Each lDisk As Disk In Catalog.Disks
                                                                          lDisk.IsChecked = False
                                                                          For Each lPartition As Partition In lDisk.Partitions
                                                                              lPartition.IsChecked = False
                                                                          Next
                                                                      Next
                                                                      ' Every check mark was cleared just above, so both
                                                                      ' selection lists are emptied to match before
                                                                      ' UpdateSelection runs.
                                                                      mDeviceScanDeviceList.Clear()
                                                                      mDeviceScanPartitionList.Clear()
                                                                      UpdateSelection()
                                                                      ' The filter rows are rebuilt from scratch from the
                                                                      ' current catalog.
                                                                      PartitionFilterRows.Clear()
                                                                      DiskFilterRows.Clear()

                                                                      ' collect the filter values
                                                                      Dim lDiskRows As New List(Of InfoRow)
                                                                      Dim lPartitionRows As New List(Of InfoRow)
                                                                      ' Three rows per disk (size, bus type, model) and
                                                                      ' two per partition (size, file system type). The
                                                                      ' size rows carry both the display text and the raw
                                                                      ' size.
                                                                      For Each lDisk As Disk In GetDisks()
                                                                          lDiskRows.Add(New InfoRow(Global.Resources.GetString(-162093118), Global.Resources.GetString(-162019548), lDisk.DisplaySize, lDisk.Size))
                                                                          lDiskRows.Add(New InfoRow(Global.Resources.GetString(-162093104), Global.Resources.GetString(-162093084), lDisk.BusTypeString, lDisk.BusTypeString))
                                                                          lDiskRows.Add(New InfoRow(Global.Resources.GetString(-162093070), Global.Resources.GetString(-162021132), lDisk.DisplayModel, lDisk.DisplayModel))
                                                                          For Each lPartition As Partition In lDisk.Partitions
                                                                              lPartitionRows.Add(New InfoRow(Global.Resources.GetString(-162093118), Global.Resources.GetString(-162019548), lPartition.DisplaySize, lPartition.Size))
                                                                              lPartitionRows.Add(New InfoRow(Global.Resources.GetString(-162093305), Global.Resources.GetString(-162093279), lPartition.FilesystemTypeForFilter, lPartition.FilesystemTypeForFilter))
                                                                          Next
                                                                      Next
                                                                      ' Duplicates are dropped with Contains, so disks
                                                                      ' that share a bus type or a model yield one row.
                                                                      ' This depends on how InfoRow defines equality.
                                                                      For Each lRow As InfoRow In lDiskRows
                                                                          If Not DiskFilterRows.Contains(lRow) Then
                                                                              DiskFilterRows.Add(lRow)
                                                                          End If
                                                                      Next
                                                                      For Each lRow As InfoRow In lPartitionRows
                                                                          If Not PartitionFilterRows.Contains(lRow) Then
                                                                              PartitionFilterRows.Add(lRow)
                                                                          End If
                                                                      Next
                                                                      ' The filter panels are built from the deduplicated
                                                                      ' rows, and both filter buttons first get their
                                                                      ' default icons.
                                                                      BuildFilterGrid(View.DiskFilterGrid, DiskFilterRows)
                                                                      BuildFilterGrid(View.PartitionFilterGrid, PartitionFilterRows)
                                                                      SetButtonIcon(View.DiskFilterButton, Global.Resources.GetString(-162093257))
                                                                      SetButtonIcon(View.PartitionFilterButton, Global.Resources.GetString(-162093240))

                                                                      ' apply the filters
                                                                      DiskViewSource.View.Refresh()
                                                                      For Each lDisk As Disk In Catalog.Disks
                                                                          lDisk.PartitionsView.View.Refresh()
                                                                      Next
                                                                      ' A filter counts as active when any of its rows is
                                                                      ' selected. Its button icon then switches between
                                                                      ' the active resource icon and the default one.
                                                                      Dim lDiskFilterActive As Boolean = False
                                                                      Dim lPartitionFilterActive As Boolean = False
                                                                      For Each lRow As InfoRow In DiskFilterRows
                                                                          lDiskFilterActive = lDiskFilterActive Or lRow.IsSelected
                                                                      Next
                                                                      For Each lRow As InfoRow In PartitionFilterRows
                                                                          lPartitionFilterActive = lPartitionFilterActive Or lRow.IsSelected
                                                                      Next
                                                                      SetButtonIcon(View.DiskFilterButton, CStr(IIf(lDiskFilterActive, Global.Resources.GetString(-162093936), Global.Resources.GetString(-162093257))))
                                                                      SetButtonIcon(View.PartitionFilterButton, CStr(IIf(lPartitionFilterActive, Global.Resources.GetString(-162093910), Global.Resources.GetString(-162093240))))

                                                                      ' False makes LogDiskTree log Catalog.Disks rather
                                                                      ' than the partition list.
                                                                      LogDiskTree(False)
                                                                      If Not _hasDisks Then
                                                                          AppShell.Instance.OnScanFinished()
                                                                          Logger.Write(Global.Resources.GetString(-162064083), DiskReader.GetElapsedTime(2147483647L).ToString(Global.Resources.GetString(-162023559)), StatusService.GetStatusText())
                                                                      End If
                                                                  End Sub))
            End If
        End Sub

        ''' <summary>
        ''' Lays out a filter panel as a single list: a header Label for each group, followed by one
        ''' CheckBox for each row of that group. Groups come out in SortedList key order, and rows
        ''' within a group in List.Sort order, which relies on InfoRow being comparable.
        ''' </summary>
        Private Sub BuildFilterGrid(lGrid As Grid, lRows As ObservableCollection(Of InfoRow))
            lGrid.RowDefinitions.Clear()
            lGrid.Children.Clear()
            Dim lGroups As New SortedList(Of String, List(Of InfoRow))
            For lIdx As Integer = 0 To lRows.Count - 1
                If Not lGroups.ContainsKey(lRows(lIdx).Group) Then
                    lGroups(lRows(lIdx).Group) = New List(Of InfoRow)
                End If
                lGroups(lRows(lIdx).Group).Add(lRows(lIdx))
            Next
            ' One grid row per header plus one per item. Example: group A with 3 rows and group B
            ' with 2 give 5 + 2 = 7 row definitions. A's header takes row 0 and its items rows
            ' 1–3; B's header takes row 4 and its items rows 5–6.
            For lIdx As Integer = 0 To lRows.Count + lGroups.Count - 1
                lGrid.RowDefinitions.Add(New RowDefinition())
            Next
            Dim lRowPtr As Integer = 0
            For Each lGroup As KeyValuePair(Of String, List(Of InfoRow)) In lGroups
                lGroup.Value.Sort()
                Dim lHeader As New Label() With {.Content = lGroup.Key}
                lGrid.Children.Add(lHeader)
                Grid.SetRow(lHeader, lRowPtr)
                lRowPtr += 1
                For lIdx As Integer = 0 To lGroup.Value.Count - 1
                    ' The InfoRow is kept in Tag so that FilterCheckBox_Changed can reach it; both
                    ' Checked and Unchecked go to that handler.
                    Dim lCheckBox As New CheckBox() With {
                        .Content = lGroup.Value(lIdx).Label,
                        .Tag = lGroup.Value(lIdx),
                        .Padding = New Thickness(5, 2, 5, 2),
                        .VerticalAlignment = System.Windows.VerticalAlignment.Center,
                        .VerticalContentAlignment = System.Windows.VerticalAlignment.Center
                    }
                    AddHandler lCheckBox.Checked, AddressOf FilterCheckBox_Changed
                    AddHandler lCheckBox.Unchecked, AddressOf FilterCheckBox_Changed
                    lGrid.Children.Add(lCheckBox)
                    Grid.SetRow(lCheckBox, lRowPtr)
                    lRowPtr += 1
                Next
            Next
        End Sub

        ''' <summary>
        ''' Builds an absolute image URI from a format resource and the icon name, and uses one
        ''' BitmapImage for both the small and the large icon.
        ''' </summary>
        Private Shared Sub SetButtonIcon(lButton As Fluent.DropDownButton, lIconName As String)
            Dim lImage As New BitmapImage(New Uri(String.Format(Global.Resources.GetString(-162093212), lIconName), UriKind.Absolute))
            lButton.Icon = lImage
            lButton.LargeIcon = lImage
        End Sub

        ''' <summary>
        ''' Reads the first 131,072 bytes of the target and hands them to the parsers in a fixed
        ''' order. The first parser that claims the buffer sets FileSystem, and the remaining
        ''' parsers are skipped. The read sits outside the Try, so a read error reaches the caller
        ''' without any result being logged.
        ''' </summary>
        Private Shared Sub DetectFileSystem(lTarget As Disk)
            Dim lBuffer(131071) As Byte
            lTarget.Read(0L, lBuffer, lBuffer.Length, 0, 0)
            Try
                If TryReadFat16(lTarget, lBuffer) Then
                    Return
                End If
                If TryReadFat32(lTarget, lBuffer) Then
                    Return
                End If
                If TryReadNtfs(lTarget, lBuffer) Then
                    Return
                End If
                If TryReadExFat(lTarget, lBuffer) Then
                    Return
                End If
                If TryReadBootRecord(lTarget, lBuffer) Then
                    Return
                End If
                ' The container parser is the last candidate, so its return value is not needed.
                TryReadContainer(lTarget, lBuffer)
            Finally
                ' Each parser assigns FileSystem before it parses the remaining fields. If a
                ' parser throws, the partly filled volume is still logged here and the exception
                ' then propagates to the caller.
                If lTarget.FileSystem IsNot Nothing Then
                    ' The lock keeps the summary line and its property lines together in the log
                    ' while other slots log in parallel.
                    SyncLock SharedState.LogLock
                        Logger.Write(Global.Resources.GetString(-162012810), lTarget.DisplayName, lTarget.FileSystem.ToString())
                        For Each lProperty As KeyValuePair(Of String, String) In lTarget.FileSystem.GetProperties()
                            Logger.Write(Global.Resources.GetString(-162011511), lProperty.Key, lProperty.Value)
                        Next
                    End SyncLock
                Else
                    Logger.Write(Global.Resources.GetString(-162011489), lTarget.DisplayName)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reads the fields these boot sectors share: an 8-byte ASCII name at offset 3, a 16-bit
        ''' bytes-per-sector value at 11 and a one-byte sectors-per-cluster value at 13. On a
        ''' little-endian machine, bytes 00 02 at offset 11 give 512. Callers pass volume members as
        ''' the ByRef targets so the values land in the volume.
        ''' </summary>
        Private Shared Sub ReadCommonHeader(lBuffer As Byte(), ByRef lOemName As String, ByRef lBytesPerSector As Long, ByRef lSectorsPerCluster As Long)
            lOemName = Encoding.ASCII.GetString(lBuffer, 3, 8).Trim()
            lBytesPerSector = BitConverter.ToUInt16(lBuffer, 11)
            lSectorsPerCluster = lBuffer(13)
        End Sub

        ''' <summary>
        ''' Fills the FAT geometry from the boot sector. It needs BytesPerSector and the cluster
        ''' values already set, so callers run ReadCommonHeader first. A 16-bit sectors-per-FAT or
        ''' total-sectors value of 0 falls back to the 32-bit field at offset 36 or 32.
        ''' </summary>
        Private Shared Sub ReadFatLayout(lBuffer As Byte(), lVolume As FatVolume)
            With lVolume
                .ReservedSectors = BitConverter.ToUInt16(lBuffer, 14)
                .SectorsPerFat = BitConverter.ToUInt16(lBuffer, 22)
                If .SectorsPerFat = 0L Then
                    .SectorsPerFat = BitConverter.ToUInt32(lBuffer, 36)
                End If
                .FatCount = lBuffer(16)
                .TotalSectors = BitConverter.ToUInt16(lBuffer, 19)
                If .TotalSectors = 0L Then
                    .TotalSectors = BitConverter.ToUInt32(lBuffer, 32)
                End If
                ' The root directory size is the entry count at offset 17 times 32 bytes, passed
                ' to DiskMath.RoundUp together with the sector size.
                Dim lRootDirBytes As Long = DiskMath.RoundUp(CLng(BitConverter.ToUInt16(lBuffer, 17)) * 32L, .BytesPerSector)
                .FatOffset = .BytesPerSector * .ReservedSectors
                ' FAT numbers its first data cluster 2, so subtracting two cluster sizes puts
                ' DataStart at a notional cluster 0. Example: 512-byte sectors, 32 reserved
                ' sectors, 2 FATs of 1000 sectors, no root entries and 4096-byte clusters give 512
                ' × 2032 = 1,040,384, minus 8,192, which is 1,032,192.
                .DataStart = .BytesPerSector * (.ReservedSectors + .FatCount * .SectorsPerFat) + lRootDirBytes - 2L * .ClusterSize
            End With
        End Sub

        ''' <summary>
        ''' Claims the buffer when the 8-byte type field at offset 54 matches either of two resource
        ''' strings; FileSystemName is set to the first of them in both cases.
        ''' </summary>
        Private Shared Function TryReadFat16(lTarget As Disk, lBuffer As Byte()) As Boolean
            Dim lTypeName As String = Encoding.ASCII.GetString(lBuffer, 54, 8).Trim()
            If lTypeName <> Global.Resources.GetString(-162013004) And lTypeName <> Global.Resources.GetString(-162010808) Then
                Return False
            End If
            Dim lVolume As New FatVolume()
            lVolume.FatBits = 16
            lVolume.FileSystemName = Global.Resources.GetString(-162013004)
            lTarget.FileSystem = lVolume
            ReadCommonHeader(lBuffer, lVolume.OemName, lVolume.BytesPerSector, lVolume.SectorsPerCluster)
            ReadFatLayout(lBuffer, lVolume)
            lVolume.SerialNumber = BitConverter.ToUInt32(lBuffer, 39)
            lVolume.VolumeLabel = Encoding.ASCII.GetString(lBuffer, 43, 11).Trim()
            Dim lRootEntries As ULong = BitConverter.ToUInt16(lBuffer, 17)
            ' The root directory follows the reserved sectors and all copies of the FAT.
            Dim lRootOffset As Long = lVolume.BytesPerSector * (lVolume.ReservedSectors + lVolume.FatCount * lVolume.SectorsPerFat)
            Dim lClusters As New HashSet(Of Long)
            ' Each 32-byte root entry is mapped to a cluster number by DiskReader.GetCluster, and
            ' the HashSet keeps each cluster once. With a root entry count of 0 the loop does not
            ' run and RootDirectoryClusters stays unset.
            For lEntry As Long = 0L To CLng(lRootEntries) - 1L
                lClusters.Add(DiskReader.GetCluster(lRootOffset + 32L * lEntry, lVolume.DataStart, lVolume.ClusterSize))
            Next
            If lClusters.Count > 0 Then
                lVolume.RootDirectoryClusters = lClusters.ToArray()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Checks the type field at offset 82. The serial number, label and root cluster come from
        ''' offsets 67, 71 and 44, after the shared layout has been filled.
        ''' </summary>
        Private Shared Function TryReadFat32(lTarget As Disk, lBuffer As Byte()) As Boolean
            If Encoding.ASCII.GetString(lBuffer, 82, 8).Trim() <> Global.Resources.GetString(-162012992) Then
                Return False
            End If
            Dim lVolume As New FatVolume()
            lVolume.FatBits = 32
            lVolume.FileSystemName = Global.Resources.GetString(-162012992)
            lTarget.FileSystem = lVolume
            ReadCommonHeader(lBuffer, lVolume.OemName, lVolume.BytesPerSector, lVolume.SectorsPerCluster)
            ReadFatLayout(lBuffer, lVolume)
            lVolume.SerialNumber = BitConverter.ToUInt32(lBuffer, 67)
            lVolume.VolumeLabel = Encoding.ASCII.GetString(lBuffer, 71, 11).Trim()
            lVolume.RootDirectoryCluster = BitConverter.ToUInt32(lBuffer, 44)
            Return True
        End Function

        ''' <summary>
        ''' Identifies the volume by the name field at offset 3 and stores it in an ExtVolume. The
        ''' sector count, the two cluster numbers and the serial number are read at offsets 40, 48,
        ''' 56 and 72.
        ''' </summary>
        Private Shared Function TryReadNtfs(lTarget As Disk, lBuffer As Byte()) As Boolean
            If Encoding.ASCII.GetString(lBuffer, 3, 8).Trim() <> Global.Resources.GetString(-162011434) Then
                Return False
            End If
            Dim lVolume As New ExtVolume()
            lTarget.FileSystem = lVolume
            ReadCommonHeader(lBuffer, lVolume.OemName, lVolume.BytesPerSector, lVolume.SectorsPerCluster)
            lVolume.TotalSectors = BitConverter.ToInt64(lBuffer, 40)
            lVolume.MftCluster = BitConverter.ToInt64(lBuffer, 48)
            lVolume.MftMirrorCluster = BitConverter.ToInt64(lBuffer, 56)
            lVolume.SerialNumber = BitConverter.ToUInt32(lBuffer, 72)
            Dim lClusterValue As Integer = lBuffer(13)
            ' This replaces the raw byte that ReadCommonHeader stored. Values up to 128 are a
            ' direct count, and larger ones encode a power of two as 256 minus the byte. Example:
            ' 0xF6 (246) gives 1 << 10 = 1024 sectors per cluster.
            If lClusterValue <= 128 Then
                lVolume.SectorsPerCluster = lClusterValue
            Else
                lVolume.SectorsPerCluster = 1 << (0 - (lClusterValue - 256))
            End If
            Return True
        End Function

        ''' <summary>
        ''' The signature is looked for at three fixed positions: 0, 6144 and 49152 bytes. All later
        ''' offsets are relative to the position that matched.
        ''' </summary>
        Private Shared Function TryReadExFat(lTarget As Disk, lBuffer As Byte()) As Boolean
            Dim lBase As Integer = 0
            If Encoding.ASCII.GetString(lBuffer, lBase + 3, 8).Trim() <> Global.Resources.GetString(-162011421) Then
                lBase = 6144
                If Encoding.ASCII.GetString(lBuffer, lBase + 3, 8).Trim() <> Global.Resources.GetString(-162011421) Then
                    lBase = 49152
                    If Encoding.ASCII.GetString(lBuffer, lBase + 3, 8).Trim() <> Global.Resources.GetString(-162011421) Then
                        Return False
                    End If
                End If
            End If
            Dim lVolume As New FatVolume()
            lVolume.FatBits = 32
            lVolume.FileSystemName = Global.Resources.GetString(-162036161)
            lTarget.FileSystem = lVolume
            ' Bytes per sector and sectors per cluster are stored as shift counts: a shift of 9
            ' gives 512 bytes and a shift of 3 gives 8 sectors. Both are set before FatOffset and
            ' DataStart, which are sector numbers read at base+80 and base+88 multiplied by the
            ' sector size.
            lVolume.BytesPerSector = 1 << lBuffer(lBase + 108)
            lVolume.TotalSectors = BitConverter.ToInt64(lBuffer, lBase + 72)
            lVolume.FatOffset = CLng(BitConverter.ToUInt32(lBuffer, lBase + 80)) * lVolume.BytesPerSector
            lVolume.SectorsPerCluster = 1 << lBuffer(lBase + 109)
            ' As in ReadFatLayout, two cluster sizes are subtracted because cluster numbering
            ' starts at 2.
            lVolume.DataStart = CLng(BitConverter.ToUInt32(lBuffer, lBase + 88)) * lVolume.BytesPerSector - 2L * lVolume.ClusterSize
            lVolume.RootDirectoryCluster = BitConverter.ToUInt32(lBuffer, lBase + 96)
            lVolume.SerialNumber = BitConverter.ToUInt32(lBuffer, lBase + 100)
            Return True
        End Function

        ''' <summary>
        ''' Reads a DiskLayouts.BootRecord structure from the buffer at byte 1024 and accepts it
        ''' only if IsValid returns True. The volume id, label and block count are then copied into
        ''' a DataHeader.
        ''' </summary>
        Private Shared Function TryReadBootRecord(lTarget As Disk, lBuffer As Byte()) As Boolean
            Dim lRecord As New DiskLayouts.BootRecord()
            DiskReader.ReadStruct(Of DiskLayouts.BootRecord)(lBuffer, 1024L, lRecord)
            If Not lRecord.IsValid() Then
                Return False
            End If
            Dim lHeader As New DataHeader()
            lHeader.VolumeId = lRecord.VolumeId()
            lHeader.Label = lRecord.Label()
            lHeader.BlockCount = lRecord.BlockCount()
            lTarget.FileSystem = lHeader
            Return True
        End Function

        ''' <summary>
        ''' Checks a 4-byte signature at the start of the buffer, then a second one at twice the
        ''' big-endian 16-bit value in bytes 102–103. Example: bytes 01 00 give 256, so the second
        ''' signature is looked for at offset 512.
        ''' </summary>
        Private Shared Function TryReadContainer(lTarget As Disk, lBuffer As Byte()) As Boolean
            Try
                If Encoding.ASCII.GetString(lBuffer, 0, 4) <> Global.Resources.GetString(-162011409) Then
                    Return False
                End If
                Dim lTableSize As Long = CUShort((CInt(lBuffer(102)) << 8) Or lBuffer(103))
                Dim lOffset As Long = 2L * lTableSize
                If Encoding.ASCII.GetString(lBuffer, CInt(lOffset), 4) <> Global.Resources.GetString(-162011404) Then
                    Return False
                End If
                lTarget.FileSystem = New ContainerInfo()
                Return True
            Catch ex As Exception
                ' Every exception gives False. For example, bytes FF FF give offset 131,070, and
                ' reading 4 bytes there runs past the 131,072-byte buffer, so GetString throws.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the disk tree to the log between two identical separator lines. Each device gets
        ''' one line with a checked or unchecked marker and its DisplayRaidCues. Each of its
        ''' partitions then gets a line that adds the file system description when there is one.
        ''' </summary>
        Friend Shared Sub LogDiskTree(useParts As Boolean)
            Logger.Write(Global.Resources.GetString(-162094832))
            Dim lDevice As Disk
            Dim lPartIdx, lDeviceIdx As Integer
            Dim lRaidCues As String
            Dim lpartition As Disk
            ' IIf evaluates both of its arguments, so both catalog lists are read whatever
            ' useParts is; only the chosen list is walked.
            Dim lDeviceList As ObservableCollection(Of Disk) = CType(IIf(useParts, Catalog.PartitionList, Catalog.Disks), ObservableCollection(Of Disk))
            For lDeviceIdx = 0 To lDeviceList.Count - 1
                Dim partinfodev As String
                lDevice = lDeviceList(lDeviceIdx)
                lRaidCues = CStr(IIf(lDevice.IsChecked, Global.Resources.GetString(-162094798), Global.Resources.GetString(-162094792)))
                Logger.Write(Global.Resources.GetString(-162094778), lRaidCues, lDevice.DisplayRaidCues, lDevice)
                For lPartIdx = 0 To lDevice.Partitions.Count - 1
                    lpartition = lDevice.Partitions(lPartIdx)
                    partinfodev = String.Empty
                    If lpartition.FileSystem IsNot Nothing Then
                        partinfodev = String.Format(Global.Resources.GetString(-162094764), lpartition.FileSystem.Description)
                    End If
                    lRaidCues = CStr(IIf(lpartition.IsChecked, Global.Resources.GetString(-162094798), Global.Resources.GetString(-162094792)))
                    Logger.Write(Global.Resources.GetString(-162094752), lRaidCues, lDevice.Partitions(lPartIdx).DisplayRaidCues, partinfodev, lDevice.Partitions(lPartIdx))
                Next
            Next
            Logger.Write(Global.Resources.GetString(-162094832))
        End Sub
    End Class
End Namespace
