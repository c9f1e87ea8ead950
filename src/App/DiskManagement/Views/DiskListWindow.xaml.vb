Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data

Namespace App.DiskManagement.Views
Partial Public NotInheritable Class DiskListWindow
    Inherits DiskPageBase

    ''' <summary>
    ''' Marker that opens the list header and every disk record. RestoreDiskList compares each
    ''' marker it reads against this value and throws if they differ.
    ''' </summary>
    Private Const BlockMarker As UInteger = &HABCDEF00UI

    ''' <summary>
    ''' Starts as Physical and is returned by CurrentScope. Nothing in this class assigns it again.
    ''' </summary>
    Private _scope As FormBase.DisplayMode = FormBase.DisplayMode.Physical
    ''' <summary>
    ''' Shared by every parallel probe worker through ReportSlot, so a slot update and the progress
    ''' count taken after it happen as one step.
    ''' </summary>
    Private _syncLock As New Alignment.LockHandle()
    ''' <summary>
    ''' Holds one entry for each probe index from 0 to 255. ScanDisks clears it at the start, and a
    ''' slot stays Nothing when its path was already registered or its probe threw.
    ''' </summary>
    Private _devices As DeviceNode() = New DeviceNode(255) {}
    ''' <summary>
    ''' The thread's start argument must be a HashSet(Of DeviceNode), because the lambda casts it
    ''' before passing it to ScanDisks as the set of disks to keep. A Thread object can be started
    ''' only once.
    ''' </summary>
    Friend _scanThread As Thread = New Thread(Sub(state As Object) ScanDisks(DirectCast(state, HashSet(Of DeviceNode))))
    Friend _scanProgress As Integer
    ''' <summary>
    ''' Holds the progress status of each of the 256 probe slots. ScanDisks recreates every entry
    ''' before a probe pass, so all slots begin as Working.
    ''' </summary>
    Private _slots As SlotState() = New SlotState(255) {}

    Public Sub New()
        MyBase.New(True)
        InitializeComponent()
        ' The grid must be registered before its ItemsSource is bound to the filtered view below.
        RegisterGrid(DiskGrid)
        ' DisksView wraps the shared registry collection, and FilterItem decides which disks the
        ' grid shows. Adding to or removing from DiskRegistry.Disks updates the grid through this
        ' view.
        DisksView.Source = DiskRegistry.Disks
        AddHandler DisksView.Filter, AddressOf FilterItem
        DiskGrid.ItemsSource = DisksView.View
        InitializePage()
    End Sub

    Friend Overrides Sub PerformBackup()
        ' Each value is an index into DiskRegistry.Disks. The same index is written into the
        ' stream, so a reader can map old indices to new ones.
        Dim diskIndices As List(Of Integer) = BinaryStore.GetDiskIndices()
        Dim disk As DeviceNode
        Dim value As Integer
        Dim signature As Byte()
        Dim path As String
        Dim pathBytes As Byte()

        ' Logs every disk that will be saved before any bytes are written.
        For index As Integer = 0 To diskIndices.Count - 1
            Telemetry.Verbose(StringLookup.GetText(750725382), index, diskIndices(index), DiskRegistry.Disks(diskIndices(index)).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        ' Block marker and sequence number
        BinaryStore.DataBuffer(0) = CByte(BlockMarker And 255UI)
        ' The four bytes are written least significant first, so the marker &HABCDEF00 lands in
        ' the stream as 00, EF, CD, AB. Every 32-bit value in this method uses the same
        ' shift-and-mask layout.
        BinaryStore.DataBuffer(1) = CByte((BlockMarker >> 8) And 255UI)
        BinaryStore.DataBuffer(2) = CByte((BlockMarker >> 16) And 255UI)
        BinaryStore.DataBuffer(3) = CByte((BlockMarker >> 24) And 255UI)
        BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
        ' The sequence counter follows the marker. It is masked to 16 bits after each use, so
        ' 65535 wraps to 0, and the reader keeps the same counter to detect blocks that are
        ' missing or out of order.
        value = BinaryStore.BlockCounter
        BinaryStore.DataBuffer(0) = CByte(value And 255)
        BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
        BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
        BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
        BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
        BinaryStore.BlockCounter = (BinaryStore.BlockCounter + 1) And 65535

        ' Number of disks
        value = diskIndices.Count
        BinaryStore.DataBuffer(0) = CByte(value And 255)
        BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
        BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
        BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
        BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)

        ' Each record is laid out as marker, counter, saved disk index, signature length and
        ' bytes, a one-byte image flag, and then the path length and bytes only when the flag is
        ' 1.
        For entry As Integer = 0 To diskIndices.Count - 1
            BinaryStore.DataBuffer(0) = CByte(BlockMarker And 255UI)
            BinaryStore.DataBuffer(1) = CByte((BlockMarker >> 8) And 255UI)
            BinaryStore.DataBuffer(2) = CByte((BlockMarker >> 16) And 255UI)
            BinaryStore.DataBuffer(3) = CByte((BlockMarker >> 24) And 255UI)
            BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
            value = BinaryStore.BlockCounter
            BinaryStore.DataBuffer(0) = CByte(value And 255)
            BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
            BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
            BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
            BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
            BinaryStore.BlockCounter = (BinaryStore.BlockCounter + 1) And 65535

            disk = DiskRegistry.Disks(diskIndices(entry))
            Telemetry.Verbose(StringLookup.GetText(750725500), diskIndices(entry), disk.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            value = diskIndices(entry)
            BinaryStore.DataBuffer(0) = CByte(value And 255)
            BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
            BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
            BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
            BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)

            ' The signature length encodes three states: -1 for Nothing, 0 for an empty array, or
            ' the real length followed by the bytes. The reader rebuilds Nothing and empty as
            ' distinct values.
            signature = disk.Signature
            If signature Is Nothing Then
                value = -1
                BinaryStore.DataBuffer(0) = CByte(value And 255)
                BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
                BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
                BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
                BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
            ElseIf signature.Length = 0 Then
                value = 0
                BinaryStore.DataBuffer(0) = CByte(value And 255)
                BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
                BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
                BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
                BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
            Else
                value = signature.Length
                BinaryStore.DataBuffer(0) = CByte(value And 255)
                BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
                BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
                BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
                BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
                BinaryStore.Output.Write(signature, 0, signature.Length)
            End If

            ' The flag byte is strictly 0 or 1. RestoreDiskList rejects any other value.
            If disk.IsImageFile Then
                BinaryStore.DataBuffer(0) = 1
            Else
                BinaryStore.DataBuffer(0) = 0
            End If
            BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 1)

            ' Only image-file disks store a path, because physical disks are found again by
            ' signature alone. The path is stored as UTF-8 bytes with the same -1/0/length prefix
            ' as the signature, so a 5-character ASCII path writes length 5 and then 5 bytes.
            If disk.IsImageFile Then
                path = disk.DevicePath
                If path Is Nothing Then
                    value = -1
                    BinaryStore.DataBuffer(0) = CByte(value And 255)
                    BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
                    BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
                    BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
                    BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
                Else
                    pathBytes = Encoding.UTF8.GetBytes(path)
                    If pathBytes.Length = 0 Then
                        value = 0
                        BinaryStore.DataBuffer(0) = CByte(value And 255)
                        BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
                        BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
                        BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
                        BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
                    Else
                        value = pathBytes.Length
                        BinaryStore.DataBuffer(0) = CByte(value And 255)
                        BinaryStore.DataBuffer(1) = CByte((value >> 8) And 255)
                        BinaryStore.DataBuffer(2) = CByte((value >> 16) And 255)
                        BinaryStore.DataBuffer(3) = CByte((value >> 24) And 255)
                        BinaryStore.Output.Write(BinaryStore.DataBuffer, 0, 4)
                        BinaryStore.Output.Write(pathBytes, 0, pathBytes.Length)
                    End If
                End If
            End If

            Telemetry.Verbose(StringLookup.GetText(750725798), diskIndices(entry), disk.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Reads the layout written by PerformBackup and fills BinaryStore.DiskIndexMap, which maps
    ''' saved disk indices to current DiskRegistry.Disks indices. The reads must happen in the same
    ''' order as the writes, since each block's counter has to match BinaryStore.BlockCounter.
    ''' </summary>
    Friend Shared Sub RestoreDiskList()
        Dim readMarker As UInteger
        Dim readCounter As Integer

        BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 4)
        ' BitConverter uses the platform byte order, which matches the writer's
        ' least-significant-first layout on little-endian machines.
        readMarker = BitConverter.ToUInt32(BinaryStore.DataBuffer, 0)
        BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 4)
        readCounter = BitConverter.ToInt32(BinaryStore.DataBuffer, 0)
        ' A wrong marker or counter means the stream is out of step, so reading stops with an
        ' exception rather than misreading the bytes that follow.
        If readMarker <> BlockMarker Or readCounter <> BinaryStore.BlockCounter Then
            Throw New InvalidOperationException(StringLookup.GetText(750746585))
        End If
        ' Advances the counter exactly as the writer did, so the next block's counter is expected
        ' to be one higher, wrapping at 16 bits.
        BinaryStore.BlockCounter = (BinaryStore.BlockCounter + 1) And 65535

        BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 4)
        ' The count is trusted as read. A zero count skips all loops and leaves the map unchanged.
        Dim count As Integer = BitConverter.ToInt32(BinaryStore.DataBuffer, 0)
        Dim indexList As New List(Of Integer)
        Dim signatureList As New List(Of Byte())
        Dim pathList As New List(Of String)

        ' These three lists are filled in parallel, so position N in each list describes the same
        ' saved disk.
        For entry As Integer = 0 To count - 1
            BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 4)
            readMarker = BitConverter.ToUInt32(BinaryStore.DataBuffer, 0)
            BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 4)
            readCounter = BitConverter.ToInt32(BinaryStore.DataBuffer, 0)
            If readMarker <> BlockMarker Or readCounter <> BinaryStore.BlockCounter Then
                Throw New InvalidOperationException(StringLookup.GetText(750746585))
            End If
            BinaryStore.BlockCounter = (BinaryStore.BlockCounter + 1) And 65535

            BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 4)
            indexList.Add(BitConverter.ToInt32(BinaryStore.DataBuffer, 0))

            BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 4)
            Dim signatureLength As Integer = BitConverter.ToInt32(BinaryStore.DataBuffer, 0)
            Dim signature As Byte()
            ' Any negative length is treated as a null signature, and zero gives an empty array.
            ' This mirrors the -1/0/length encoding in PerformBackup.
            If signatureLength < 0 Then
                signature = Nothing
            ElseIf signatureLength = 0 Then
                signature = New Byte() {}
            Else
                signature = New Byte(signatureLength - 1) {}
                BinaryStore.ReadBlock(signature, 0, signatureLength)
            End If
            signatureList.Add(signature)

            Dim isImage As Boolean = False
            BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 1)
            If BinaryStore.DataBuffer(0) = 0 Then
                isImage = False
            ElseIf BinaryStore.DataBuffer(0) = 1 Then
                isImage = True
            Else
                Throw New InvalidOperationException(StringLookup.GetText(750746620))
            End If

            ' Image records carry a path, which is decoded from UTF-8. Non-image records get
            ' String.Empty, which keeps them out of the reopen pass below.
            If isImage Then
                BinaryStore.ReadBlock(BinaryStore.DataBuffer, 0, 4)
                Dim pathLength As Integer = BitConverter.ToInt32(BinaryStore.DataBuffer, 0)
                Dim pathBytes As Byte()
                If pathLength < 0 Then
                    pathBytes = Nothing
                ElseIf pathLength = 0 Then
                    pathBytes = New Byte() {}
                Else
                    pathBytes = New Byte(pathLength - 1) {}
                    BinaryStore.ReadBlock(pathBytes, 0, pathLength)
                End If
                If pathBytes Is Nothing Then
                    pathList.Add(Nothing)
                Else
                    pathList.Add(Encoding.UTF8.GetString(pathBytes))
                End If
            Else
                pathList.Add(String.Empty)
            End If
        Next

        ' Match the saved disks against the present disks by signature
        For entry As Integer = 0 To count - 1
            ' Every present disk is compared with every saved entry. If several present disks have
            ' equal signatures, the map keeps the last matching index.
            For diskIndex As Integer = 0 To DiskRegistry.Disks.Count - 1
                If Alignment.ArraysEqual(signatureList(entry), DiskRegistry.Disks(diskIndex).Signature) Then
                    BinaryStore.DiskIndexMap(indexList(entry)) = diskIndex
                    Telemetry.Write(StringLookup.GetText(750725777), indexList(entry), diskIndex, DiskRegistry.Disks(diskIndex).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Next
        Next

        ' Reopen the remaining image files and check their signatures
        For entry As Integer = 0 To count - 1
            ' VB string comparison treats Nothing as equal to String.Empty, so an image record
            ' saved with a null path is also skipped here. Only saved disks left unmatched by
            ' signature are reopened.
            If Not BinaryStore.DiskIndexMap.ContainsKey(indexList(entry)) AndAlso pathList(entry) <> String.Empty Then
                Dim device As DeviceNode = DiskFactory.Open(pathList(entry))
                ' A reopened image is added to the registry and mapped only when its signature
                ' still equals the saved one. Otherwise the opened device is not registered.
                If Alignment.ArraysEqual(signatureList(entry), device.Signature) Then
                    ' The new disk's index is the registry count before Add, because Add appends
                    ' at the end.
                    Dim newIndex As Integer = DiskRegistry.Disks.Count
                    DiskRegistry.Disks.Add(device)
                    Telemetry.Write(StringLookup.GetText(750725850), indexList(entry), newIndex, DiskRegistry.Disks(newIndex).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    BinaryStore.DiskIndexMap(indexList(entry)) = newIndex
                End If
            End If
        Next

        ' Logs every saved index that neither signature matching nor reopening could map.
        For entry As Integer = 0 To count - 1
            If Not BinaryStore.DiskIndexMap.ContainsKey(indexList(entry)) Then
                Telemetry.Write(StringLookup.GetText(750725739), indexList(entry), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Next
    End Sub

    Friend Overrides ReadOnly Property CurrentScope As FormBase.DisplayMode
        Get
            Return _scope
        End Get
    End Property

    Public Overrides ReadOnly Property Disks As IEnumerable(Of DeviceNode)
        Get
            Return DiskRegistry.Disks
        End Get
    End Property

    Public Overrides ReadOnly Property CurrentToolbar As DiskToolbar
        Get
            Return Toolbar
        End Get
    End Property

    ''' <summary>
    ''' Works out whether the SMART and NVMe toolbar buttons are enabled and why they are disabled.
    ''' Every early Return still runs the Finally block, so the buttons always get the latest
    ''' values.
    ''' </summary>
    Friend Overrides Sub UpdateControlStates()
        Dim nvmeEnabled As Boolean
        Dim smartReason As String
        Dim disk As DeviceNode
        Dim smartEnabled As Boolean = False
        ' Both buttons start disabled with the same generic reason. They keep these values when a
        ' partition is selected or when the number of selected disks is not exactly one.
        nvmeEnabled = False
        smartReason = StringLookup.GetText(750725701)
        Dim nvmeReason As String = StringLookup.GetText(750725701)
        Try
            If SelectedPartitions.Count > 0 Then
                Return
            End If
            If SelectedDisks.Count <> 1 Then
                Return
            End If
            disk = GetSelectedDisk()

            ' SMART is enabled only if the disk has SMART entries. Without them, the reason is
            ' refined for RAID and file-backed virtual buses.
            smartEnabled = disk.SmartData.Count > 0
            If Not smartEnabled Then
                smartReason = StringLookup.GetText(750726048)
                Select Case disk.BusType
                    Case NativeMethods.BusType.BusTypeRAID
                        smartReason = StringLookup.GetText(750726101)
                    Case NativeMethods.BusType.BusTypeFileBackedVirtual
                        smartReason = StringLookup.GetText(750726115)
                End Select
            End If

            nvmeEnabled = True
            ' A non-NVMe disk disables the NVMe button and returns, so the empty-data check below
            ' applies only to NVMe disks.
            If disk.BusType <> NativeMethods.BusType.BusTypeNvme Then
                nvmeEnabled = False
                nvmeReason = StringLookup.GetText(750725913)
                Return
            End If
            If disk.NvmeData.Count = 0 Then
                nvmeEnabled = False
                nvmeReason = StringLookup.GetText(750726007)
            End If
        Finally
            SetEnabled(Toolbar.SmartButton.IsEnabled, smartEnabled)
            SetEnabled(Toolbar.NvmeButton.IsEnabled, nvmeEnabled)
            Toolbar.SmartScreenTip.DisableReason = smartReason
            Toolbar.NvmeScreenTip.DisableReason = nvmeReason
        End Try
    End Sub

    ''' <summary>
    ''' Marks every registered disk as checked. Partitions are not changed.
    ''' </summary>
    Private Sub SelectAllMenuItem_Click(sender As Object, e As RoutedEventArgs)
        For index As Integer = 0 To DiskRegistry.Disks.Count - 1
            DiskRegistry.Disks(index).IsChecked = True
        Next
    End Sub

    ''' <summary>
    ''' Records one probe slot's status and message, then recomputes overall progress from all 256
    ''' slots while holding _syncLock. Parallel workers therefore see a consistent count.
    ''' </summary>
    Private Sub ReportSlot(index As Integer, message As String, status As SlotState.SlotStatus)
        SyncLock _syncLock
            _slots(index)._status = status
            _slots(index)._message = message
            Dim readyCount As Integer = 0
            Dim skippedCount As Integer = 0
            Dim currentMessage As String = String.Empty
            ' Counts finished slots and takes the message of the last slot, in index order, that
            ' is still Working. That message becomes the progress suffix.
            For slot As Integer = 0 To 255
                Select Case _slots(slot)._status
                    Case SlotState.SlotStatus.Ready
                        readyCount += 1
                    Case SlotState.SlotStatus.Skipped
                        skippedCount += 1
                    Case SlotState.SlotStatus.Working
                        currentMessage = _slots(slot)._message
                End Select
            Next
            If skippedCount + readyCount <> 255 Then
                currentMessage = String.Empty
            End If
            Try
                ' The progress update is marshalled to the UI thread. Any exception from this
                ' update is caught and discarded, so the probe worker continues.
                Application.Current?.Dispatcher?.Invoke(
                    Sub()
                        Dim host As ProgressOperation = ProgressHost
                        Dim done As Long = skippedCount + readyCount
                        Dim total As Long = 256L
                        Dim suffix As String = currentMessage
                        Dim state As New ProgressOperation.ProgressState()
                        state.Owner = host
                        If Not Common.IsExiting Then
                            state.Permille = 0
                            ' Progress is finished slots out of 256 in permille. For example, 128
                            ' finished slots give 128 / 256 × 1000 = 500, and the text shows 500 \
                            ' 10 = 50.
                            If done >= total Or total = 0L Then
                                state.Permille = 1000
                            Else
                                Dim ratio As Double = done / total * 1000.0
                                Dim permille As Integer = CInt(ratio)
                                If permille > 1000 Then
                                    permille = 1000
                                ElseIf permille < 0 Then
                                    permille = 0
                                End If
                                state.Permille = permille
                            End If
                            state.Text = String.Format(StringLookup.GetText(750732936), state.Permille \ 10)
                            If Not String.IsNullOrWhiteSpace(suffix) Then
                                state.Text = state.Text & StringLookup.GetText(750712673) & suffix
                            End If
                            Application.Current.Dispatcher.Invoke(New Action(AddressOf state.Apply))
                        End If
                    End Sub)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes registered disks that are not in knownDisks, then optionally probes 256 numbered
    ''' device paths in parallel, and finally adds the found devices to the registry on the UI
    ''' thread. Registry changes go through the dispatcher because the grid is bound to the
    ''' collection.
    ''' </summary>
    Friend Sub ScanDisks(knownDisks As HashSet(Of DeviceNode))
        For i As Integer = 0 To _devices.Length - 1
            _devices(i) = Nothing
        Next
        Dim newDisks As New List(Of Integer)
        ' A disk is kept if it or any of its partitions is in knownDisks. Disks that are not kept
        ' and not user-added are queued for removal, while user-added ones always remain.
        Parallel.For(0, DiskRegistry.Disks.Count,
            Sub(index As Integer)
                Dim disk As DeviceNode = DiskRegistry.Disks(index)
                If knownDisks.Contains(disk) Then
                    Return
                End If
                For p As Integer = 0 To disk.Partitions.Count - 1
                    If knownDisks.Contains(disk.Partitions(p)) Then
                        Return
                    End If
                Next
                If Not disk.IsUserAdded() Then
                    ' Parallel.For runs this body on several threads, so the shared list needs the
                    ' lock.
                    SyncLock newDisks
                        newDisks.Add(index)
                    End SyncLock
                End If
            End Sub)
        ' The indices are sorted before removal because each RemoveAt shifts the positions of
        ' later entries. The comparer therefore controls which disks the remaining indices refer
        ' to.
        newDisks.Sort(DiskOrderComparer.Instance)
        Application.Current.Dispatcher.Invoke(
            Sub()
                For i As Integer = 0 To newDisks.Count - 1
                    DiskRegistry.Disks.RemoveAt(newDisks(i))
                Next
            End Sub)
        ' This value reflects the registry after removal and before any newly probed device is
        ' added.
        Dim hasDisks As Boolean = DiskRegistry.Disks.Count > 0

        ' The whole probe pass runs only when this setting is false. Otherwise the code goes
        ' straight to the UI step, and since _devices was cleared at the start, no new devices are
        ' added.
        If Not AppSettings.GetBoolean(StringLookup.GetText(750728377)) Then
            Dim host As ProgressOperation = ProgressHost
            ' Shows an initial 0-of-256 state, which is 0 permille, together with a fixed suffix
            ' before any worker starts.
            Dim done As Long = 0L
            Dim total As Long = 256L
            Dim suffix As String = StringLookup.GetText(750728322)
            Dim state As New ProgressOperation.ProgressState()
            state.Owner = host
            If Not Common.IsExiting Then
                state.Permille = 0
                If done >= total Or total = 0L Then
                    state.Permille = 1000
                Else
                    Dim ratio As Double = done / total * 1000.0
                    Dim permille As Integer = CInt(ratio)
                    If permille > 1000 Then
                        permille = 1000
                    ElseIf permille < 0 Then
                        permille = 0
                    End If
                    state.Permille = permille
                End If
                state.Text = String.Format(StringLookup.GetText(750732936), state.Permille \ 10)
                If Not String.IsNullOrWhiteSpace(suffix) Then
                    state.Text = state.Text & StringLookup.GetText(750712673) & suffix
                End If
                Application.Current.Dispatcher.Invoke(New Action(AddressOf state.Apply))
            End If

            ' Each pass starts with every slot set to Working, so progress counts only slots
            ' finished in this pass.
            For slot As Integer = 0 To 255
                _slots(slot) = New SlotState()
            Next
            DiskCacheService.Reset()
            Parallel.For(0, 256,
                Sub(index As Integer)
                    Dim device As DeviceNode
                    Dim found As Boolean = False
                    Try
                        ' Each index is formatted into a device path. A path that is already
                        ' registered is marked found and is not probed again.
                        Dim path As String = String.Format(StringLookup.GetText(750698471), index)
                        For i As Integer = 0 To DiskRegistry.Disks.Count - 1
                            If DiskRegistry.Disks(i).DevicePath = path Then
                                found = True
                            End If
                        Next
                        If Not found Then
                            _devices(index) = New HardwareDevice()
                            ReportSlot(index, String.Format(StringLookup.GetText(750728616), index), SlotState.SlotStatus.Working)
                            ' The device is bound to its path first. Its bus type and display name
                            ' are then used to choose between an NVMe read and a SMART read.
                            _devices(index).RecordEvent(path, DeviceNode.DeviceEvent.None, DeviceNode.DeviceEventKind.None, 0L, Nothing)
                            device = _devices(index)
                            If device.BusType = NativeMethods.BusType.BusTypeNvme Then
                                ReportSlot(index, String.Format(StringLookup.GetText(750728625), device.DisplayName), SlotState.SlotStatus.Working)
                                NvmeReporter.Read(DirectCast(device, HardwareDevice), _devices(index).NvmeData, _devices(index).SmartLog)
                            Else
                                ReportSlot(index, String.Format(StringLookup.GetText(750728684), device.DisplayName), SlotState.SlotStatus.Working)
                                SmartReporter.Read(DirectCast(device, DeviceBase), _devices(index).SmartData, Nothing)
                            End If
                            ReportSlot(index, String.Format(StringLookup.GetText(750728653), _devices(index).DisplayName), SlotState.SlotStatus.Working)
                            DiskCacheService.Load(_devices(index))
                            ReportSlot(index, String.Format(StringLookup.GetText(750728487), _devices(index).DisplayName), SlotState.SlotStatus.Working)
                            DiskFilterService.Apply(_devices(index))
                        End If
                    Catch ex As Exception
                        If Not ex.Message.EndsWith(StringLookup.GetText(750728455)) Then
                            Telemetry.Write(StringLookup.GetText(750728471), index, ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                        _devices(index) = Nothing
                    End Try
                    ' Found paths are reported as Skipped and every other slot as Ready, including
                    ' slots whose probe threw. In every case each slot moves out of Working.
                    If found Then
                        ReportSlot(index, String.Empty, SlotState.SlotStatus.Skipped)
                        Return
                    End If
                    ReportSlot(index, String.Empty, SlotState.SlotStatus.Ready)
                End Sub)
            ' Leaves without touching the registry when the application is shutting down.
            If Common.IsExiting Then
                Return
            End If
        End If

        Application.Current.Dispatcher.Invoke(
            Sub()
                ' Devices are added in slot order. Each gets its own filtered partitions view
                ' using the same FilterItem as the disk grid.
                For i As Integer = 0 To _devices.Length - 1
                    Dim device As DeviceNode = _devices(i)
                    If device IsNot Nothing Then
                        device.PartitionsView = New CollectionViewSource() With {.Source = device.Partitions}
                        AddHandler device.PartitionsView.Filter, AddressOf FilterItem
                        DiskRegistry.Disks.Add(device)
                    End If
                Next
                Toolbar.RefreshButton.IsEnabled = True
                Toolbar.OpenImageButton.IsEnabled = True
                Toolbar.SelectButton.IsEnabled = True
                RefreshView()
                LogDiskSelection(False)
                ' The no-disks notice and its log entry depend on hasDisks, which was taken before
                ' the probe results were added.
                If Not hasDisks Then
                    AppHost.Shell.ShowNoDisksNotice()
                    Telemetry.Write(StringLookup.GetText(750732911), Common.GetElapsed(2147483647L).ToString(StringLookup.GetText(750664909)), MachineInfo.Describe(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Writes the check state of every disk and its partitions to the log, between two identical
    ''' marker lines. When useRaidDisks is True, it lists DiskRegistry.RaidDisks instead of
    ''' DiskRegistry.Disks.
    ''' </summary>
    Friend Shared Sub LogDiskSelection(useRaidDisks As Boolean)
        Telemetry.Write(StringLookup.GetText(750728418), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim disk As DeviceNode
        Dim partitionIndex As Integer
        Dim diskIndex As Integer
        Dim checkMark As String
        Dim partition As DeviceNode
        Dim diskList As ObservableCollection(Of DeviceNode) = If(useRaidDisks, DiskRegistry.RaidDisks, DiskRegistry.Disks)
        Dim fileSystemText As String
        For diskIndex = 0 To diskList.Count - 1
            disk = diskList(diskIndex)
            checkMark = If(disk.IsChecked, StringLookup.GetText(750728410), StringLookup.GetText(750728388))
            Telemetry.Write(StringLookup.GetText(750728400), checkMark, disk.DisplayRaidCues, disk, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For partitionIndex = 0 To disk.Partitions.Count - 1
                partition = disk.Partitions(partitionIndex)
                fileSystemText = String.Empty
                ' A partition without a file system logs an empty file-system text.
                If partition.FileSystem IsNot Nothing Then
                    fileSystemText = String.Format(StringLookup.GetText(750728254), partition.FileSystem.Description)
                End If
                checkMark = If(partition.IsChecked, StringLookup.GetText(750728410), StringLookup.GetText(750728388))
                Telemetry.Write(StringLookup.GetText(750728242), checkMark, disk.Partitions(partitionIndex).DisplayRaidCues, fileSystemText, disk.Partitions(partitionIndex), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
        Next
        Telemetry.Write(StringLookup.GetText(750728418), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Holds the progress state of one probe slot, shared between ReportSlot and the workers in
    ''' ScanDisks. A new instance starts as Working with an empty message.
    ''' </summary>
    Private NotInheritable Class SlotState
        Friend _status As SlotStatus = SlotStatus.Working
        Friend _message As String = String.Empty

        Friend Enum SlotStatus
            Working = 0
            Ready = 1
            Skipped = 2
        End Enum
    End Class

End Class
End Namespace
