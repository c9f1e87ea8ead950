' Shows storage devices in a filtered grid and keeps that list current. ScanDisks runs on a worker
' thread. It drops unreadable devices, probes 256 numbered device paths in parallel while
' UpdateSlot reports progress, and then hands the results to the UI thread, which adds them to
' PendingPages and re-enables the main buttons. FlushState and LoadDiskList write and read a
' framed binary record of chosen devices through BinaryIo's shared buffer and streams, with
' integers stored lowest byte first. LoadDiskList then maps the saved indices back to list
' positions by signature. OnRefresh sets the info and details buttons from the current check
' state.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Data

Namespace Views
Public NotInheritable Class DiskScanWindow
    Inherits DiskSelectionViewModel

#Region " storage "

    ''' <summary>
    ''' Written before every frame and checked on read. Together with the sequence number, it lets
    ''' ReadFrameHeader reject a stream whose frames are out of step with the writer.
    ''' </summary>
    Private Const FrameMagic As UInteger = &HABCDEF00UI

    ''' <summary>
    ''' Private and never assigned in this class, so GetCommand always returns None.
    ''' </summary>
    Private _command As RemoteControlBase.Command = RemoteControlBase.Command.None
    ''' <summary>
    ''' Object locked by UpdateSlot, so slot updates coming from parallel probe threads are handled
    ''' one at a time.
    ''' </summary>
    Private _slotLock As SizeFormatter.LockHandle = New SizeFormatter.LockHandle

    Private _scanCount As Integer = 0
    Private _maxDevices As Integer = 256
    ''' <summary>
    ''' Holds one entry per probed slot, 0 through 255. Each parallel probe writes only its own
    ''' index, and an entry that is not Nothing after probing is a device to add to the list.
    ''' </summary>
    Private _devices(255) As StorageDevice2

    ''' <summary>
    ''' The thread body casts its start argument to the set of disks and partitions to keep and runs
    ''' ScanDisks, so it must be started with Start(set). A Thread object can be started only once.
    ''' </summary>
    Friend _workerThread As New System.Threading.Thread(
    Sub(state As Object)
        ScanDisks(DirectCast(state, HashSet(Of StorageDevice2)))
    End Sub)
    Friend _workerGeneration As Integer

    ''' <summary>
    ''' Progress state for each slot. UpdateSlot reads all 256 entries, so ScanDisks creates every
    ''' entry before any probe starts.
    ''' </summary>
    Private _slots(255) As SlotState

#End Region

    ''' <summary>
    ''' Binds the grid to a filtered view over PendingPages, so items added to or removed from that
    ''' collection show up in the grid, with OnFilter deciding which rows are visible.
    ''' </summary>
    Public Sub New()
        MyBase.New(True)

        InitializeComponent()

        SetDataGrid(DiskGrid)

        _diskViewSource.Source = PageGroups.PendingPages
        AddHandler _diskViewSource.Filter, AddressOf OnFilter

        DiskGrid.ItemsSource = _diskViewSource.View

        HookLayoutUpdated()
    End Sub

    ''' <summary>
    ''' Serializes the devices chosen by BinaryIo.GetDeviceIndices. It writes a framed count, then
    ''' one framed record per device holding the index, the signature, a format-detected flag and,
    ''' only when that flag is true, the device id. LoadDiskList reads the same layout in the same
    ''' order, so any change here must be mirrored there.
    ''' </summary>
    Friend Overrides Sub FlushState()
        Dim indices As List(Of Integer) = BinaryIo.GetDeviceIndices()

        For i As Integer = 0 To indices.Count - 1
            TraceLog.WriteToFile(StringResolver.Lookup(-2108139737), i, indices(i), PageGroups.PendingPages(indices(i)).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        ' The count gets its own frame, so the stream holds count + 1 frames. For example, 3
        ' devices use sequence numbers n through n + 3.
        WriteFrameHeader()
        WriteInt32(indices.Count)

        For i As Integer = 0 To indices.Count - 1

            WriteFrameHeader()

            Dim device As StorageDevice2 = PageGroups.PendingPages(indices(i))
            TraceLog.WriteToFile(StringResolver.Lookup(-2108139767), indices(i), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            WriteInt32(indices(i))

            WriteByteArray(device.Signature)

            WriteBoolean(device.IsFormatDetected())

            ' The id is written only when the flag is true, and the reader uses the flag to know
            ' whether a string follows.
            If device.IsFormatDetected() Then
                WriteString(device._deviceId)
            End If
            TraceLog.WriteToFile(StringResolver.Lookup(-2108139577), indices(i), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Reads the records written by FlushState into parallel lists, then resolves each saved index
    ''' to a position in PendingPages in three passes. First it matches by signature among listed
    ''' devices. Next it reopens by saved path, accepting the device only if its signature still
    ''' matches. Last it logs the indices that stayed unmapped.
    ''' </summary>
    Friend Sub LoadDiskList()
        ReadFrameHeader()

        ' A count of zero or less skips every loop below.
        Dim count As Integer = ReadInt32()

        Dim indices As New List(Of Integer)
        Dim signatures As New List(Of Byte())
        Dim paths As New List(Of String)

        For i As Integer = 0 To count - 1

            ReadFrameHeader()

            indices.Add(ReadInt32())
            signatures.Add(ReadByteArray())

            If ReadBoolean() Then
                paths.Add(ReadString())
            Else
                ' An empty string marks a record without a path, which the reopen pass skips.
                paths.Add(String.Empty)
            End If
        Next

        ' A frame or boolean mismatch throws before this point, so DeviceMap changes only after
        ' the whole stream has been read. Every listed device is compared without stopping at the
        ' first hit, so when several share a signature, the one at the highest position wins.
        For i As Integer = 0 To count - 1
            For t As Integer = 0 To PageGroups.PendingPages.Count - 1
                If SizeFormatter.ByteArraysEqual(signatures(i), PageGroups.PendingPages(t).Signature) Then
                    BinaryIo.DeviceMap(indices(i)) = t
                    TraceLog.LogMessage(StringResolver.Lookup(-2108139588), indices(i), t, PageGroups.PendingPages(t).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Next
        Next
        For i As Integer = 0 To count - 1
            ' Only indices with no signature match and with a saved path are reopened.
            If Not BinaryIo.DeviceMap.ContainsKey(indices(i)) AndAlso paths(i) <> String.Empty Then
                Dim drive As StorageDevice2 = FillPattern.OpenDevice(paths(i))
                ' A file that cannot be opened (moved or deleted) stays unmapped.
                If drive IsNot Nothing AndAlso SizeFormatter.ByteArraysEqual(signatures(i), drive.Signature) Then
                    Tracer.WriteEvent(drive)
                    drive.PartitionsView = New CollectionViewSource With {.Source = drive.Partitions}
                    AddHandler drive.PartitionsView.Filter, AddressOf OnFilter
                    ' The position is taken before Add, so it is exactly the index the new device
                    ' lands at.
                    Dim newIndex As Integer = PageGroups.PendingPages.Count
                    PageGroups.PendingPages.Add(drive)
                    TraceLog.LogMessage(StringResolver.Lookup(-2108139925), indices(i), newIndex, PageGroups.PendingPages(newIndex).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    BinaryIo.DeviceMap(indices(i)) = newIndex
                End If
            End If
        Next
        ' Reached only for records with no signature match whose path was empty, could not be
        ' opened, or now holds a different signature.
        For i As Integer = 0 To count - 1
            If Not BinaryIo.DeviceMap.ContainsKey(indices(i)) Then
                TraceLog.LogMessage(StringResolver.Lookup(-2108139974), indices(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the value lowest byte first through the shared scratch buffer, so FrameMagic goes out
    ''' as 00 EF CD AB.
    ''' </summary>
    Private Shared Sub WriteUInt32(value As UInteger)
        Dim buffer As Byte() = BinaryIo.Buffer
        buffer(0) = CByte(value And 255UI)
        buffer(1) = CByte((value >> 8) And 255UI)
        buffer(2) = CByte((value >> 16) And 255UI)
        buffer(3) = CByte((value >> 24) And 255UI)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub

    ''' <summary>
    ''' Uses the same lowest-byte-first layout. The arithmetic shift plus the mask keeps negative
    ''' values intact: for example, -1 becomes FF FF FF FF, which ReadInt32 reassembles with
    ''' BitConverter.
    ''' </summary>
    Friend Shared Sub WriteInt32(value As Integer)
        Dim buffer As Byte() = BinaryIo.Buffer
        buffer(0) = CByte(value And 255)
        buffer(1) = CByte((value >> 8) And 255)
        buffer(2) = CByte((value >> 16) And 255)
        buffer(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub

    ''' <summary>
    ''' The sequence wraps from 65535 to 0, and ReadFrameHeader advances its counter the same way,
    ''' so writer and reader must start from the same BinaryIo.Sequence value.
    ''' </summary>
    Private Shared Sub WriteFrameHeader()
        WriteUInt32(FrameMagic)
        WriteInt32(BinaryIo.Sequence)
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
    End Sub

    ''' <summary>
    ''' The length prefix tells Nothing (-1) apart from empty (0), so ReadByteArray returns the same
    ''' kind of value that was written.
    ''' </summary>
    Private Shared Sub WriteByteArray(bytes As Byte())
        If bytes Is Nothing Then
            WriteInt32(-1)
        ElseIf bytes.Length = 0 Then
            WriteInt32(0)
        Else
            WriteInt32(bytes.Length)
            BinaryIo.Output.Write(bytes, 0, bytes.Length)
        End If
    End Sub

    ''' <summary>
    ''' A single byte, 0 or 1. ReadBoolean rejects any other value.
    ''' </summary>
    Private Shared Sub WriteBoolean(value As Boolean)
        If value Then
            BinaryIo.Buffer(0) = 1
        Else
            BinaryIo.Buffer(0) = 0
        End If
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
    End Sub

    ''' <summary>
    ''' Writes UTF-8 bytes behind a length prefix. Nothing round-trips as Nothing, and an empty
    ''' string round-trips as an empty string.
    ''' </summary>
    Friend Shared Sub WriteString(text As String)
        If text Is Nothing Then
            WriteByteArray(Nothing)
        Else
            WriteByteArray(System.Text.Encoding.UTF8.GetBytes(text))
        End If
    End Sub

    Friend Shared Function ReadInt32() As Integer
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Return BitConverter.ToInt32(BinaryIo.Buffer, 0)
    End Function

    ''' <summary>
    ''' Consumes the magic value and the sequence number, and throws if either differs from what the
    ''' writer produced at this point. The counter advances only when the header is accepted.
    ''' </summary>
    Private Shared Sub ReadFrameHeader()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim magic As UInteger = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
        Dim frame As Integer = ReadInt32()
        If magic <> FrameMagic Or frame <> BinaryIo.Sequence Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108130956))
        End If
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
    End Sub

    Private Shared Function ReadByteArray() As Byte()
        Dim length As Integer = ReadInt32()
        ' Any negative length, not only -1, reads as Nothing.
        If length < 0 Then
            Return Nothing
        ElseIf length = 0 Then
            Return New Byte() {}
        Else
            Dim bytes As Byte() = New Byte(length - 1) {}
            BinaryIo.ReadExact(bytes, 0, length)
            Return bytes
        End If
    End Function

    Private Shared Function ReadBoolean() As Boolean
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
        If BinaryIo.Buffer(0) = 0 Then
            Return False
        ElseIf BinaryIo.Buffer(0) = 1 Then
            Return True
        Else
            Throw New InvalidOperationException(StringResolver.Lookup(-2108160375))
        End If
    End Function

    Friend Shared Function ReadString() As String
        Dim bytes As Byte() = ReadByteArray()
        If bytes Is Nothing Then
            Return Nothing
        Else
            Return System.Text.Encoding.UTF8.GetString(bytes)
        End If
    End Function

    Friend Overrides Function GetCommand() As RemoteControlBase.Command
        Return _command
    End Function

    ''' <summary>
    ''' Returns the live collection rather than a copy, so callers see later additions and removals.
    ''' </summary>
    Public Overrides Function GetDisks() As IEnumerable(Of StorageDevice2)
        Return PageGroups.PendingPages
    End Function

    Public Overrides Function GetRibbonTab() As RibbonPartitionTab
        Return _viewHost
    End Function

    Friend Function GetParentWindow() As ProgressView
        Return ParentWindow
    End Function


    ''' <summary>
    ''' Enables the info button when exactly one disk and no partition is checked and that disk has
    ''' SMART data. It enables the details button when that disk is also NVMe and has NVMe data. The
    ''' Finally block applies both states and their disable reasons on every exit, including the
    ''' early Returns.
    ''' </summary>
    Friend Overrides Sub OnRefresh()

        Dim canScan As Boolean
        Dim disableReason As String
        Dim drive As StorageDevice2
        Dim enableControls As Boolean = False
        ' Until these are overwritten, both buttons stay disabled with the default reason, which
        ' is what the two selection checks leave in place when they return.
        canScan = False
        disableReason = StringResolver.Lookup(-2108139808)
        Dim scanReason As String = StringResolver.Lookup(-2108139808)
        Dim flag As Boolean

        Try
            'Exactly one disk and no partition must be checked to enable the buttons
            If _checkedPartitions.Count > 0 Then Return
            If _checkedDisks.Count <> 1 Then Return

            drive = ResolveDisk()
            Dim d As Integer = _checkedDisks.Count + _checkedPartitions.Count
            enableControls = drive.SmartData.Count > 0

            ' The reason is refined by bus type: RAID and file-backed virtual disks get their own
            ' text, and any other bus gets the generic one.
            If enableControls = False Then
                disableReason = StringResolver.Lookup(-2108139827)
                Select Case drive.GetBusType()
                    Case NativeMethods3.BusType.BusTypeRAID
                        disableReason = StringResolver.Lookup(-2108143248)
                    Case NativeMethods3.BusType.BusTypeFileBackedVirtual
                        disableReason = StringResolver.Lookup(-2108139902)
                End Select
            End If

            canScan = True
            ' Returning here keeps the info button state already computed, because the Finally
            ' block still runs.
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

            ' The current IsEnabled value goes through DiskSelectionViewModel.SetFlag together
            ' with the computed result, and whatever flag holds afterwards is written back.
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
    ''' Checks every listed disk. Partitions are not set here.
    ''' </summary>
    Private Sub SelectAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For i As Integer = 0 To PageGroups.PendingPages.Count - 1
            PageGroups.PendingPages(i).IsChecked = True
        Next
    End Sub

    ''' <summary>
    ''' Records one slot's state and message, recounts all 256 slots under the lock, and reports the
    ''' finished slots (completed plus skipped) out of 256 to the parent window on the UI thread.
    ''' </summary>
    Private Sub UpdateSlot(index As Integer, message As String, state As SlotState.SlotStatus)

        SyncLock _slotLock
            _slots(index)._state = state
            _slots(index)._message = message

            Dim completedCount As Integer = 0
            Dim errorCount As Integer = 0
            Dim status As String = String.Empty

            For i As Integer = 0 To 255
                Select Case _slots(i)._state
                    Case SlotState.SlotStatus.Completed
                        completedCount += 1
                    Case SlotState.SlotStatus.Skipped
                        errorCount += 1
                    Case SlotState.SlotStatus.Working
                        ' If several slots are working, the message of the highest-numbered one is
                        ' kept.
                        status = _slots(i)._message
                End Select
            Next

            ' The message survives only when exactly 255 slots are finished, that is, when one is
            ' still working. For example, 200 finished shows no text, and 256 finished also shows
            ' none.
            If errorCount + completedCount <> 255 Then
                status = String.Empty
            End If

            Try
                ' Invoke blocks this probe thread, which still holds the lock, until the UI thread
                ' has updated the progress. The null checks skip the update when there is no
                ' application or dispatcher, and any exception from the update is discarded.
                System.Windows.Application.Current?.Dispatcher?.Invoke(Sub()
                                                                           ParentWindow.SetProgress(errorCount + completedCount, 256L, status)
                                                                       End Sub)
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It removes unreadable devices that are not in diskSet, probes
    ''' slots 0 to 255 in parallel unless a configuration setting is present, then adds the new
    ''' devices on the UI thread and re-enables the main buttons.
    ''' </summary>
    Friend Sub ScanDisks(diskSet As HashSet(Of StorageDevice2))

        'Clear array
        For i As Integer = 0 To _devices.Length - 1
            _devices(i) = Nothing
        Next

        Dim indexesToRemove As New List(Of Integer)
        ' A device is kept if it or any of its partitions is in diskSet, or if CanRead returns
        ' True. Only the rest are queued for removal.
        Parallel.For(0, PageGroups.PendingPages.Count, Sub(i As Integer)
                                                           Dim drive As StorageDevice2 = PageGroups.PendingPages(i)
                                                           If diskSet.Contains(drive) Then Exit Sub

                                                           For d As Integer = 0 To drive.Partitions.Count - 1
                                                               If diskSet.Contains(drive.Partitions(d)) Then
                                                                   Return
                                                               End If
                                                           Next
                                                           If drive.CanRead() Then Exit Sub

                                                           ' Parallel iterations share this list, so each Add
                                                           ' takes the lock.
                                                           SyncLock indexesToRemove
                                                               indexesToRemove.Add(i)
                                                           End SyncLock

                                                       End Sub)

        indexesToRemove.Sort(ComparerCache.IntComparer)
        ' PendingPages feeds the grid's view, so it is changed on the dispatcher thread. Invoke
        ' waits for the removals to finish, so the count below already reflects them.
        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                 For i As Integer = 0 To indexesToRemove.Count - 1
                                                                     PageGroups.PendingPages.RemoveAt(indexesToRemove(i))
                                                                 Next
                                                             End Sub)
        ' False when every device was removed or none were listed, which later triggers the
        ' first-scan refresh and log entry.
        Dim hasPriorScan As Boolean = PageGroups.PendingPages.Count > 0

        ' When the setting is present, no probing happens. _devices was cleared above, so the UI
        ' step adds nothing but still enables the buttons.
        If Configuration2.IsSet(StringResolver.Lookup(-2108143148)) = False Then

            ParentWindow.SetProgress(0L, 256L, StringResolver.Lookup(-2108143197))

            For i As Integer = 0 To 255
                _slots(i) = New SlotState()
            Next

            DeviceCache.Reset()

            Parallel.For(0, 256, Sub(slot As Integer)
                                     Dim device As StorageDevice2
                                     Dim alreadyListed As Boolean = False
                                     Try
                                         Dim devicePath As String = String.Format(StringResolver.Lookup(-2108046625), slot)
                                         For i As Integer = 0 To PageGroups.PendingPages.Count - 1
                                             ' A slot whose path matches a listed device's id is
                                             ' marked as already listed and is not probed again.
                                             If PageGroups.PendingPages(i)._deviceId = devicePath Then
                                                 alreadyListed = True
                                             End If
                                         Next

                                         If Not alreadyListed Then
                                             ' Each iteration writes only _devices(slot), so the
                                             ' array needs no lock.
                                             _devices(slot) = New RemovableVolume()
                                             UpdateSlot(slot, String.Format(StringResolver.Lookup(-2108143419), slot), SlotState.SlotStatus.Working)
                                             _devices(slot).AttachChild(devicePath, StorageDevice2.AccessMode.None, StorageDevice2.AccessMode2.None, 0L, Nothing)
                                             device = _devices(slot)
                                             ' NVMe devices get their log read into NvmeData and
                                             ' SmartLog. Devices on other buses get SMART data
                                             ' read instead, which OnRefresh later tests for.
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
                                         ' Failures whose message ends with one particular
                                         ' resource text are not logged. Every failure clears the
                                         ' slot, so that device is not added.
                                         If Not ex.Message.EndsWith(StringResolver.Lookup(-2108142810)) Then
                                             TraceLog.LogMessage(StringResolver.Lookup(-2108142794), slot, ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                         End If
                                         _devices(slot) = Nothing
                                     End Try

                                     ' A failed probe still counts as Completed. Only
                                     ' already-listed slots count as Skipped.
                                     If alreadyListed Then
                                         UpdateSlot(slot, String.Empty, SlotState.SlotStatus.Skipped)
                                         Return
                                     End If
                                     UpdateSlot(slot, String.Empty, SlotState.SlotStatus.Completed)
                                 End Sub)

            ' With tracing enabled, the method returns right after probing, so the devices found
            ' are not added and the buttons are not re-enabled.
            If Helpers.TraceEnabled Then Return
        End If

        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                 ' Devices are added in slot order, each with its own
                                                                 ' partition view filtered by OnFilter, as
                                                                 ' LoadDiskList does.
                                                                 For i As Integer = 0 To _devices.Length - 1
                                                                     Dim newDrive As StorageDevice2 = _devices(i)
                                                                     If newDrive IsNot Nothing Then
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

                                                                 ' Runs only after a scan that started with an empty
                                                                 ' list.
                                                                 If Not hasPriorScan Then
                                                                     DisplayHelpers._currentDevice.Refresh()
                                                                     TraceLog.LogMessage(StringResolver.Lookup(-2108147113), Helpers.NextRandomLong(2147483647L).ToString(StringResolver.Lookup(-2108079866)), Levels.GetLevel(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                                 End If
                                                             End Sub)

    End Sub

    ''' <summary>
    ''' Writes the opened or pending disk list to the log between two identical marker lines. Each
    ''' disk gets one line with its checked text, and each of its partitions gets one line with its
    ''' checked text and, when a boot sector was detected, its formatted name.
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

    ''' <summary>
    ''' Mutable record for one slot, read and written under _slotLock. A new instance starts as
    ''' Working with an empty message.
    ''' </summary>
    Private NotInheritable Class SlotState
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
