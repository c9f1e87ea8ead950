Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Data

Namespace Views
Public NotInheritable Class DiskScanWindow
    Inherits DiskSelectionViewModel

#Region " storage "

    Private _command As RemoteControlBase.Command = RemoteControlBase.Command.None
    Private _slotLock As SizeFormatter.LockHandle = New SizeFormatter.LockHandle

    Private _scanCount As Integer = 0
    Private _maxDevices As Integer = 256
    Private _devices(255) As StorageDevice2

    ''' <summary>
    ''' The thread's start argument must be a HashSet(Of StorageDevice2), or DirectCast throws
    ''' InvalidCastException before any scanning begins.
    ''' </summary>
    Friend _workerThread As New System.Threading.Thread(
    Sub(state As Object)
        ScanDisks(DirectCast(state, HashSet(Of StorageDevice2)))
    End Sub)
    Friend _workerGeneration As Integer

    ''' <summary>
    ''' There is one entry per device slot 0..255, matching _devices and the Parallel.For range in
    ''' ScanDisks.
    ''' </summary>
    Private _slots(255) As SlotState

#End Region

    Public Sub New()
        MyBase.New(True)

        InitializeComponent()

        SetDataGrid(DiskGrid)

        _diskViewSource.Source = PageGroups.PendingPages
        AddHandler _diskViewSource.Filter, AddressOf OnFilter

        ' The grid binds to the filtered view, not the collection itself, so OnFilter decides
        ' which disks show.
        DiskGrid.ItemsSource = _diskViewSource.View

        HookLayoutUpdated()
    End Sub

    Friend Overrides Sub FlushState()
        PageGroups.SaveDiskList()
    End Sub

    Friend Overrides Function GetCommand() As RemoteControlBase.Command
        Return _command
    End Function

    Public Overrides Function GetDisks() As IEnumerable(Of StorageDevice2)
        Return PageGroups.PendingPages
    End Function

    Public Overrides Function GetRibbonTab() As RibbonPartitionTab
        Return _viewHost
    End Function

    Friend Function GetParentWindow() As ProgressView
        Return ParentWindow
    End Function


    Friend Overrides Sub OnRefresh()

        Dim canScan As Boolean
        Dim disableReason As String
        Dim drive As StorageDevice2
        Dim enableControls As Boolean = False
        canScan = False
        disableReason = StringResolver.Lookup(-2108139808)
        Dim scanReason As String = StringResolver.Lookup(-2108139808)
        Dim flag As Boolean

        ' The Finally block also runs on every early Return. The buttons are then updated with
        ' enableControls and canScan still False and the default reasons.
        Try
            'Exactly one disk and no partition must be checked to enable the buttons
            If _checkedPartitions.Count > 0 Then Return
            If _checkedDisks.Count <> 1 Then Return

            drive = ResolveDisk()
            Dim d As Integer = _checkedDisks.Count + _checkedPartitions.Count
            ' The SMART button needs SMART data that has already been read. An empty list leaves
            ' it disabled, with a reason that depends on the bus type.
            enableControls = drive.SmartData.Count > 0

            If enableControls = False Then
                disableReason = StringResolver.Lookup(-2108139827)
                Select Case drive.GetBusType()
                    Case NativeMethods3.BusType.BusTypeRAID
                        disableReason = StringResolver.Lookup(-2108143248)
                    Case NativeMethods3.BusType.BusTypeFileBackedVirtual
                        disableReason = StringResolver.Lookup(-2108139902)
                End Select
            End If

            ' Scanning needs an NVMe bus and NVMe log data that is not empty. Each failed check
            ' replaces the tooltip reason.
            canScan = True
            If drive.GetBusType() <> NativeMethods3.BusType.BusTypeNvme Then
                canScan = False
                scanReason = StringResolver.Lookup(-2108143308)
                Return
            End If

            If drive.NvmeData.Count = 0 Then
                canScan = False
                scanReason = StringResolver.Lookup(-2108143338)
            End If

        Finally

            Dim obj As UIElement = CType(_viewHost.InfoButton, UIElement)
            flag = obj.IsEnabled
            DiskSelectionViewModel.SetFlag(flag, enableControls)
            obj.IsEnabled = flag

            Dim obj2 As UIElement = CType(_viewHost.DetailsButton, UIElement)
            flag = obj2.IsEnabled
            DiskSelectionViewModel.SetFlag(flag, canScan)
            obj2.IsEnabled = flag

            _viewHost.InfoScreenTip.DisableReason = disableReason
            _viewHost.DetailsScreenTip.DisableReason = scanReason

        End Try
    End Sub

    ''' <summary>
    ''' Checks disks only; partition check states are left unchanged.
    ''' </summary>
    Private Sub SelectAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For i As Integer = 0 To PageGroups.PendingPages.Count - 1
            PageGroups.PendingPages(i).IsChecked = True
        Next
    End Sub

    Private Sub UpdateSlot(index As Integer, message As String, state As SlotState.SlotStatus)

        ' Parallel slot workers call this at the same time. The lock keeps the tally consistent
        ' with the slot that was just updated.
        SyncLock _slotLock
            _slots(index)._state = state
            _slots(index)._message = message

            Dim completedCount As Integer = 0
            Dim errorCount As Integer = 0
            Dim status As String = String.Empty

            ' status ends up as the message of the highest-numbered slot still Working.
            For i As Integer = 0 To 255
                Select Case _slots(i)._state
                    Case SlotState.SlotStatus.Completed
                        completedCount += 1
                    Case SlotState.SlotStatus.Skipped
                        errorCount += 1
                    Case SlotState.SlotStatus.Working
                        status = _slots(i)._message
                End Select
            Next

            If errorCount + completedCount <> 255 Then
                status = String.Empty
            End If

            Try
                ' Invoke blocks this worker while it holds _slotLock, so code on the UI thread
                ' must not take _slotLock. Failures here are swallowed, and during shutdown
                ' Application.Current can be Nothing.
                System.Windows.Application.Current?.Dispatcher?.Invoke(Sub()
                                                                           ParentWindow.SetProgress(errorCount + completedCount, 256L, status)
                                                                       End Sub)
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub

    Friend Sub ScanDisks(diskSet As HashSet(Of StorageDevice2))

        'Clear array
        For i As Integer = 0 To _devices.Length - 1
            _devices(i) = Nothing
        Next

        Dim indexesToRemove As New List(Of Integer)
        ' Keeps a drive if it or one of its partitions is in diskSet, or if it can be read. Only
        ' the remaining drives are queued for removal.
        Parallel.For(0, PageGroups.PendingPages.Count, Sub(i As Integer)
                                                           Dim drive As StorageDevice2 = PageGroups.PendingPages(i)
                                                           If diskSet.Contains(drive) Then Exit Sub

                                                           For d As Integer = 0 To drive.Partitions.Count - 1
                                                               If diskSet.Contains(drive.Partitions(d)) Then
                                                                   Return
                                                               End If
                                                           Next
                                                           If drive.CanRead() Then Exit Sub

                                                           ' Parallel workers add to the shared list, so the
                                                           ' add is locked.
                                                           SyncLock indexesToRemove
                                                               indexesToRemove.Add(i)
                                                           End SyncLock

                                                       End Sub)

        ' Parallel workers add indices in no fixed order.
        indexesToRemove.Sort(ComparerCache.IntComparer)
        ' PendingPages backs the bound grid view, so it is changed on the UI thread.
        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                 For i As Integer = 0 To indexesToRemove.Count - 1
                                                                     PageGroups.PendingPages.RemoveAt(indexesToRemove(i))
                                                                 Next
                                                             End Sub)
        ' Computed after pruning, so it is False when no drive survived.
        Dim hasPriorScan As Boolean = PageGroups.PendingPages.Count > 0

        ' When this setting is present, probing is skipped, _devices stays empty and only the UI
        ' refresh below runs.
        If Configuration2.IsSet(StringResolver.Lookup(-2108143148)) = False Then

            ParentWindow.SetProgress(0L, 256L, StringResolver.Lookup(-2108143197))

            For i As Integer = 0 To 255
                _slots(i) = New SlotState()
            Next

            DeviceCache.Reset()

            ' Each worker writes only its own _devices(slot), so the array itself needs no lock.
            Parallel.For(0, 256, Sub(slot As Integer)
                                     Dim device As StorageDevice2
                                     Dim alreadyListed As Boolean = False
                                     Try
                                         Dim devicePath As String = String.Format(StringResolver.Lookup(-2108046625), slot)
                                         For i As Integer = 0 To PageGroups.PendingPages.Count - 1
                                             If PageGroups.PendingPages(i)._deviceId = devicePath Then
                                                 alreadyListed = True
                                             End If
                                         Next

                                         ' A path already in the list is counted as Skipped and is
                                         ' not opened again.
                                         If Not alreadyListed Then
                                             _devices(slot) = New RemovableVolume()
                                             UpdateSlot(slot, String.Format(StringResolver.Lookup(-2108143419), slot), SlotState.SlotStatus.Working)
                                             _devices(slot).AttachChild(devicePath, StorageDevice2.AccessMode.None, StorageDevice2.AccessMode2.None, 0L, Nothing)
                                             device = _devices(slot)
                                             If device.GetBusType() = NativeMethods3.BusType.BusTypeNvme Then
                                                 UpdateSlot(slot, String.Format(StringResolver.Lookup(-2108143396), device.DisplayName), SlotState.SlotStatus.Working)
                                                 DetailsBuilder.ReadNvmeLog(CType(device, RemovableVolume), _devices(slot).NvmeData, _devices(slot).SmartLog)
                                             Else
                                                 UpdateSlot(slot, String.Format(StringResolver.Lookup(-2108143431), device.DisplayName), SlotState.SlotStatus.Working)
                                                 SmartReader.ReadSmartData(CType(device, NativeBuffer3), _devices(slot).SmartData, Nothing)
                                             End If
                                             UpdateSlot(slot, String.Format(StringResolver.Lookup(-2108143464), _devices(slot).DisplayName), SlotState.SlotStatus.Working)
                                             DeviceCache.Register(_devices(slot))
                                             UpdateSlot(slot, String.Format(StringResolver.Lookup(-2108142778), _devices(slot).DisplayName), SlotState.SlotStatus.Working)
                                             Tracer.WriteEvent(_devices(slot))
                                         End If
                                     Catch ex As Exception
                                         ' Failures whose message ends with this text are not
                                         ' logged. The slot is still cleared and counted as
                                         ' Completed.
                                         If Not ex.Message.EndsWith(StringResolver.Lookup(-2108142810)) Then
                                             TraceLog.LogMessage(StringResolver.Lookup(-2108142794), slot, ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                         End If
                                         ' Clearing the slot keeps a partly read device out of the
                                         ' list built below.
                                         _devices(slot) = Nothing
                                     End Try

                                     If alreadyListed Then
                                         UpdateSlot(slot, String.Empty, SlotState.SlotStatus.Skipped)
                                         Return
                                     End If
                                     UpdateSlot(slot, String.Empty, SlotState.SlotStatus.Completed)
                                 End Sub)

            ' When tracing is enabled, the newly probed devices are never added to the list.
            If Helpers.TraceEnabled Then Return
        End If

        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                 For i As Integer = 0 To _devices.Length - 1
                                                                     Dim newDrive As StorageDevice2 = _devices(i)
                                                                     If newDrive IsNot Nothing Then
                                                                         ' Each new drive gets its own filtered partition
                                                                         ' view. The row details grid binds to
                                                                         ' PartitionsView.View, and OnFilter is shared with
                                                                         ' the disk list.
                                                                         newDrive.PartitionsView = New CollectionViewSource With {.Source = newDrive.Partitions}
                                                                         AddHandler newDrive.PartitionsView.Filter, AddressOf OnFilter

                                                                         PageGroups.PendingPages.Add(newDrive)
                                                                     End If
                                                                 Next

                                                                 CType(_viewHost.StartButton, UIElement).IsEnabled = True
                                                                 CType(_viewHost.AddImageButton, UIElement).IsEnabled = True
                                                                 CType(_viewHost.ResetButton, UIElement).IsEnabled = True

                                                                 ReloadDisks()
                                                                 LogDiskTree(False)

                                                                 ' Runs only when the list was empty after pruning.
                                                                 If Not hasPriorScan Then
                                                                     DisplayHelpers._currentDevice.Refresh()
                                                                     TraceLog.LogMessage(StringResolver.Lookup(-2108147113), Helpers.NextRandomLong(2147483647L).ToString(StringResolver.Lookup(-2108079866)), Levels.GetLevel(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                                 End If
                                                             End Sub)

    End Sub

    ''' <summary>
    ''' opened selects OpenedPages; otherwise PendingPages is logged. The same marker line is
    ''' written before and after the tree.
    ''' </summary>
    Friend Shared Sub LogDiskTree(ByVal opened As Boolean)

        TraceLog.LogMessage(StringResolver.Lookup(-2108143229), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim driveList As ObservableCollection(Of StorageDevice2)

        If opened Then
            driveList = PageGroups.OpenedPages
        Else
            driveList = PageGroups.PendingPages
        End If

        For d As Integer = 0 To driveList.Count - 1
            Dim drive As StorageDevice2 = driveList(d)
            Dim checkText As String

            checkText = StringResolver.Lookup(-2108143509)
            If drive.IsChecked = False Then checkText = StringResolver.Lookup(-2108143519)

            TraceLog.LogMessage(StringResolver.Lookup(-2108143491), checkText, drive.DisplayRaidCues, drive, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            For i As Integer = 0 To drive.Partitions.Count - 1
                Dim partition As StorageDevice2 = drive.Partitions(i)
                Dim formatDescription As String = String.Empty
                ' Only partitions with a detected boot sector get a format name. Others log an
                ' empty string.
                If partition._detectedBootSector IsNot Nothing Then
                    formatDescription = String.Format(StringResolver.Lookup(-2108143537), partition._detectedBootSector.GetName())
                End If
                checkText = StringResolver.Lookup(-2108143509)
                If partition.IsChecked = False Then checkText = StringResolver.Lookup(-2108143519)

                TraceLog.LogMessage(StringResolver.Lookup(-2108143533), checkText, drive.Partitions(i).DisplayRaidCues, formatDescription, drive.Partitions(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
        Next

        TraceLog.LogMessage(StringResolver.Lookup(-2108143229), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

    Private NotInheritable Class SlotState
        ''' <summary>
        ''' New slots start as Working, so UpdateSlot counts them as unfinished until they report.
        ''' </summary>
        Friend _state As SlotStatus = SlotStatus.Working
        Friend _message As String = String.Empty

        Friend Enum SlotStatus As Integer
            Working = 0
            Completed = 1
            Skipped = 2
        End Enum
    End Class

End Class
End Namespace
