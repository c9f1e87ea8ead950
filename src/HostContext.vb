' Drives a scan over several drives at once. Each drive is read in 128 MiB chunks through a pair
' of pinned buffers per drive. Each chunk goes to one scanner per drive and stage type, or to
' instance 0 alone for stage types whose first instance reports CanRead. A worker thread runs a
' first pass over whole drives and, when RecordProcessed has noted an offset, a verify pass up to
' that offset; it then orders the resulting folder trees. ScanChunks walks the stage trees and
' batches archive entries so MediaFileChecker validates them in bulk, with UI notifications
' afterwards. WriteStateSnapshot and ReadStateSnapshot save and restore the scan position and
' every stage's header through BinaryIo, in one fixed order framed by sequenced markers.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports Views

#Disable Warning IDE1006 ' Naming Styles
Partial Public NotInheritable Class HostContext : Inherits ScanTask
#Enable Warning IDE1006 ' Naming Styles

#Region "initialization"

  ''' <summary>
  ''' Last index of the eleven-slot stage tables (Stages, _currentQueues, _nextQueues); the per-type
  ''' loops run from FAT up to this value.
  ''' </summary>
  Private Const LastFileSystemType As TimeConversion.FileSystemType = CType(10, TimeConversion.FileSystemType)

  ''' <summary>
  ''' Holds the devices passed to the constructor, in the same order; a drive's position here is its
  ''' index into every other per-drive array and into the per-drive stage tables.
  ''' </summary>
  Friend Drives() As StorageDevice2
  ''' <summary>
  ''' Per-drive AgTable stages; the same objects also fill slot 10 of Stages.
  ''' </summary>
  Friend RawStages() As AgTable
  Private _label As String

  ''' <summary>
  ''' Highest value passed to RecordProcessed, a multiple of 128 MiB; when nonzero, the verify pass
  ''' reads each drive only up to this offset.
  ''' </summary>
  Friend ProcessedBytes As Long
  Friend SeenPaths As New HashSet(Of String)
  ''' <summary>
  ''' Set just before the second ScanPass and persisted in snapshots as a single 0 or 1 byte.
  ''' </summary>
  Friend IsVerifying As Boolean = False
  ''' <summary>
  ''' Start offset of the next chunk to queue; ScanPass resets it to 0 and each AdvanceChunk adds
  ''' 128 MiB, so it can pass a drive's size while the last chunks drain.
  ''' </summary>
  Friend ScannedBytes As Long = 0&
  ''' <summary>
  ''' Eleven slots indexed by stage type, each holding one instance per drive, except slot 9, which
  ''' holds a single BlockMerger over all drives.
  ''' </summary>
  Public Stages(10)() As StorageDevice
  ''' <summary>
  ''' Runs a full pass, then a verify pass only when something was recorded, then the final report
  ''' and tree sort, then garbage collection and pool clearing; the Finally drops the reference even
  ''' when a step throws, and a Thread object can be started only once.
  ''' </summary>
  Friend _workerThread As New Thread(
    Sub()
      Try
        ScanPass(False)
        If ProcessedBytes > 0 Then
          IsVerifying = True
          ScanPass(True)
        End If
        RunScan(TimeConversion.ScanStatus.ScanDone)
        RaiseStateChanged()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        BufferPool.ClearPool()
      Finally
        _workerThread = Nothing
      End Try
    End Sub)
  Private ReadOnly _signal As New AutoResetEvent(False)
  ''' <summary>
  ''' Per-drive double buffers: _readStates receives the queued read for the next chunk while
  ''' _writeStates holds the chunk being dispatched, and AdvanceChunk swaps them on each call.
  ''' </summary>
  Friend _readStates() As TimeConversion.PinnedScanBuffer
  Friend _writeStates() As TimeConversion.PinnedScanBuffer
  ''' <summary>
  ''' Per stage type, one buffer list per stage instance: one list when the first instance CanRead,
  ''' else one per drive; AdvanceChunk swaps the current and next sets, and the next lists must be
  ''' empty when it is entered.
  ''' </summary>
  Friend _currentQueues(10)() As List(Of TimeConversion.ScanBuffer)
  Friend _nextQueues(10)() As List(Of TimeConversion.ScanBuffer)
  ''' <summary>
  ''' Per drive, True only when a read was queued in the current AdvanceChunk call, so
  ''' FlushPendingWrites runs just for those drives.
  ''' </summary>
  Friend _needsFlush() As Boolean
  ''' <summary>
  ''' Per-drive flag handed to QueueRead; AdvanceChunk treats False as a read that has not completed
  ''' and reads that range again sector by sector.
  ''' </summary>
  Private _readFlags() As StorageDevice2.BoolFlag

  Private _capacity As Long = 128

  ''' <summary>
  ''' Entry batches waiting for FlushPendingBatches; the initial capacity matches the 50000-entry
  ''' flush threshold in EnqueueFolder.
  ''' </summary>
  Private _pendingBatches As New List(Of PendingBatch)(50000)
  ''' <summary>
  ''' Running size and count of the queued entries since the last flush; both are reset in
  ''' FlushPendingBatches' Finally.
  ''' </summary>
  Private _pendingBytes As Long
  Private _pendingCount As Integer

  ''' <summary>
  ''' Builds the per-drive buffers and flags and one scanner per drive for each stage type. kernels
  ''' must have an element for every device index; stages 0 to 2 receive it cast to the type they
  ''' take, or Nothing when it is another type.
  ''' </summary>
  Public Sub New(ByVal owner As ExtractWindow,
                 ByVal devices() As StorageDevice2,
                 ByVal kernels() As KernelItem)
    MyBase.New(owner)
    ' The label starts empty until a snapshot sets it.
    Me.SetLabel(String.Empty)

    Dim by As Integer
    Dim driveCount As Integer = devices.Length

    ReDim Drives(driveCount - 1)
    ReDim _readStates(driveCount - 1)
    ReDim _writeStates(driveCount - 1)
    ReDim _readFlags(driveCount - 1)

    ReDim _needsFlush(driveCount - 1)

    ReDim RawStages(driveCount - 1)

    ' Slot 9 gets one element because a single BlockMerger serves all drives; every other slot
    ' gets one element per drive.
    Stages(10) = New StorageDevice(driveCount - 1) {}
    Stages(0) = New StorageDevice(driveCount - 1) {}
    Stages(1) = New StorageDevice(driveCount - 1) {}
    Stages(2) = New StorageDevice(driveCount - 1) {}
    Stages(3) = New StorageDevice(driveCount - 1) {}
    Stages(4) = New StorageDevice(driveCount - 1) {}
    Stages(5) = New StorageDevice(driveCount - 1) {}
    Stages(6) = New StorageDevice(driveCount - 1) {}
    Stages(8) = New StorageDevice(driveCount - 1) {}
    Stages(9) = New StorageDevice(0) {}
    Stages(7) = New StorageDevice(driveCount - 1) {}

    For by = 0 To driveCount - 1
      Drives(by) = devices(by)
      _writeStates(by) = New TimeConversion.PinnedScanBuffer(by, devices(by))
      _readStates(by) = New TimeConversion.PinnedScanBuffer(by, devices(by))
      _readFlags(by) = New StorageDevice2.BoolFlag

      RawStages(by) = New AgTable(Me, devices(by), by)
      Stages(10)(by) = RawStages(by)
      Stages(0)(by) = New FatVolume(Me, devices(by), by, TryCast(CObj(kernels(by)), TextureInfo))
      Stages(1)(by) = New ExFatEntryIndexer(Me, devices(by), by, TryCast(CObj(kernels(by)), TextureInfo))
      Stages(2)(by) = New BlockTreeReader(Me, devices(by), by, TryCast(CObj(kernels(by)), ByteBuffer2))
      Stages(3)(by) = New RefsScanner(Me, devices(by), by)
      Stages(4)(by) = New ApfsScanner(Me, devices(by), by)
      Stages(5)(by) = New Stage5Scanner(Me, devices(by), by)
      Stages(6)(by) = New Stage6Scanner(Me, devices(by), by)
      Stages(8)(by) = New Stage8Scanner(Me, devices(by), by)
      Stages(7)(by) = New XfsVolume(Me, devices(by), by)
    Next
    ' BlockMerger receives the whole Drives array rather than one drive.
    Stages(9)(0) = New BlockMerger(Me, Drives)

    ' Registers OnStageIdle on every stage instance and names each root; the drive's display name
    ' is added only when there are several drives and the stage is per-drive, so the shared
    ' BlockMerger root keeps its plain name.
    For x As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To CType(Stages.Length - 1, TimeConversion.FileSystemType)
      For by = 0 To Stages(x).Length - 1
        Stages(x)(by).AddIdleListener(AddressOf OnStageIdle)

        Dim z As String = String.Empty
        If driveCount > 1 AndAlso Me.Stages(x).Length > 1 Then
          z = String.Format(StringResolver.Lookup(-2108064580), Helpers.SanitizeFileName(Me.Drives(by).DisplayName))
        End If

        Stages(x)(by).GetRoot().SetName(String.Concat(Stages(x)(by).GetName(), z))
      Next
    Next

    For x As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To LastFileSystemType
      ' A stage type whose first instance CanRead gets one queue list and later receives the
      ' chunks of all drives; other types get one list per drive, the same split AdvanceChunk
      ' asserts when it dispatches.
      Dim threadCount As Integer = If(Stages(x)(0).CanRead(), 1, driveCount)

      _currentQueues(x) = New List(Of TimeConversion.ScanBuffer)(threadCount - 1) {}
      _nextQueues(x) = New List(Of TimeConversion.ScanBuffer)(threadCount - 1) {}

      For t As Integer = 0 To threadCount - 1
        _currentQueues(x)(t) = New List(Of TimeConversion.ScanBuffer)
        _nextQueues(x)(t) = New List(Of TimeConversion.ScanBuffer)
      Next
    Next

  End Sub

#End Region

#Region "save/load"

  ''' <summary>
  ''' Leading word of each snapshot marker, written before a 16-bit sequence number.
  ''' </summary>
  Private Const StateMarker As Integer = &HABCD0000

  ''' <summary>
  ''' Requires both queue sets to be empty, since buffers in flight are not saved. Writes the label,
  ''' ProcessedBytes, SeenPaths, the verify flag, ScannedBytes and a marker, then each stage's
  ''' header between two markers; ReadStateSnapshot must read the same fields in the same order.
  ''' </summary>
  Friend Sub WriteStateSnapshot()
    For ty As Integer = 0 To 10
      For threadindex As Integer = 0 To _currentQueues(ty).Length - 1
        Trace.Assert(_currentQueues(ty)(threadindex).Count = 0, StringResolver.Lookup(-2108064633))
        Trace.Assert(_nextQueues(ty)(threadindex).Count = 0, StringResolver.Lookup(-2108064630))
      Next
    Next

    WriteString(Me.GetLabel())
    WriteInt64(Me.ProcessedBytes)

    Trace.Assert(SeenPaths IsNot Nothing, StringResolver.Lookup(-2108130992))
    WriteInt32(SeenPaths.Count)
    For Each seenPath As String In SeenPaths
      WriteString(seenPath)
    Next

    ' Only 0 and 1 are written here, the only bytes ReadBoolean accepts.
    BinaryIo.Buffer(0) = If(IsVerifying, CByte(1), CByte(0))
    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
    WriteInt64(Me.ScannedBytes)
    WriteMarker()

    ' Headers follow slot order and then instance order, both fixed by the constructor, so the
    ' reading HostContext needs the same drive count for the headers and markers to line up.
    For threadnr As Integer = 0 To Stages.Length - 1
      If Stages(threadnr) Is Nothing Then Continue For
      For detectornr As Integer = 0 To Stages(threadnr).Length - 1
        WriteMarker()
        Stages(threadnr)(detectornr).WriteHeader()
        WriteMarker()
      Next
    Next

  End Sub

  ''' <summary>
  ''' Mirrors WriteStateSnapshot field for field; a wrong marker, a wrong sequence or a verify byte
  ''' other than 0 or 1 throws InvalidOperationException. SeenPaths is cleared before it is
  ''' refilled, and once all headers are loaded the task is flagged ready and the host node is
  ''' reset.
  ''' </summary>
  Friend Sub ReadStateSnapshot()
    Me.SetLabel(ReadString())
    Me.ProcessedBytes = ReadInt64()

    Dim y As Integer
    Dim z As Integer = ReadInt32()
    Me.SeenPaths.Clear()
    For y = 0 To z - 1
      Me.SeenPaths.Add(ReadString())
    Next y

    Me.IsVerifying = ReadBoolean()
    Me.ScannedBytes = ReadInt64()
    ReadMarker()

    For y = 0 To Stages.Length - 1
      If Stages(y) Is Nothing Then Continue For
      For z = 0 To Stages(y).Length - 1
        ReadMarker()
        Stages(y)(z).ReadHeader()
        ReadMarker()
      Next
    Next

    Me.IsReady = True
    Me.GetHostReference().ResetState()
  End Sub

  Friend Function GetLabel() As String
    Return Me._label
  End Function
  Friend Sub SetLabel(ByVal a As String)
    Me._label = a
  End Sub

  ''' <summary>
  ''' Little-endian, lowest byte first: 258 is written as 02 01 00 00.
  ''' </summary>
  Private Shared Sub WriteInt32(ByVal value As Integer)
    BinaryIo.Buffer(0) = CByte(value And 255)
    BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
    BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
    BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
  End Sub

  ''' <summary>
  ''' Same little-endian layout over eight bytes.
  ''' </summary>
  Private Shared Sub WriteInt64(ByVal value As Long)
    BinaryIo.Buffer(0) = CByte(value And 255L)
    BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
    BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
    BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
    BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
    BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
    BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
    BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
  End Sub

  ''' <summary>
  ''' Length-prefixed UTF-8: Nothing becomes length -1 with no bytes and an empty string becomes
  ''' length 0, so ReadString can restore the two apart.
  ''' </summary>
  Private Shared Sub WriteString(ByVal value As String)
    If value Is Nothing Then
      WriteInt32(-1)
      Exit Sub
    End If
    Dim data As Byte() = Encoding.UTF8.GetBytes(value)
    If data.Length = 0 Then
      WriteInt32(0)
    Else
      WriteInt32(data.Length)
      BinaryIo.Output.Write(data, 0, data.Length)
    End If
  End Sub

  ''' <summary>
  ''' A marker is the constant plus a 16-bit sequence number that wraps from 65535 to 0. Reading
  ''' must start from the same BinaryIo.Sequence as writing did.
  ''' </summary>
  Private Shared Sub WriteMarker()
    WriteInt32(StateMarker)
    WriteInt32(BinaryIo.Sequence)
    BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
  End Sub

  ''' <summary>
  ''' BitConverter decodes in the host's byte order, which matches WriteInt32's little-endian layout
  ''' on little-endian hosts.
  ''' </summary>
  Private Shared Function ReadInt32() As Integer
    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
    Return BitConverter.ToInt32(BinaryIo.Buffer, 0)
  End Function

  Private Shared Function ReadInt64() As Long
    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
    Return BitConverter.ToInt64(BinaryIo.Buffer, 0)
  End Function

  ''' <summary>
  ''' Inverse of WriteString: a negative length gives Nothing, zero gives an empty string, and any
  ''' other length reads exactly that many bytes and decodes them as UTF-8.
  ''' </summary>
  Private Shared Function ReadString() As String
    Dim length As Integer = ReadInt32()
    Dim data As Byte()
    If length < 0 Then
      data = Nothing
    ElseIf length = 0 Then
      data = New Byte() {}
    Else
      data = New Byte(length - 1) {}
      BinaryIo.ReadExact(data, 0, length)
    End If
    If data Is Nothing Then Return Nothing
    Return Encoding.UTF8.GetString(data)
  End Function

  Private Shared Function ReadBoolean() As Boolean
    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
    If BinaryIo.Buffer(0) = 0 Then Return False
    If BinaryIo.Buffer(0) = 1 Then Return True
    Throw New InvalidOperationException(StringResolver.Lookup(-2108160375))
  End Function

  ''' <summary>
  ''' Reads the constant and the sequence number; the shared sequence advances only after both
  ''' match, which keeps it in step with WriteMarker.
  ''' </summary>
  Private Shared Sub ReadMarker()
    Dim marker As Integer = ReadInt32()
    Dim sequence As Integer = ReadInt32()
    ' Or evaluates both comparisons, and a mismatch in either one throws.
    If Not (marker = StateMarker) Or Not (sequence = BinaryIo.Sequence) Then
      Throw New InvalidOperationException(StringResolver.Lookup(-2108130956))
    End If
    BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
  End Sub

#End Region

#Region "scan algoritm"

  ''' <summary>
  ''' Runs on any stage's idle event. Attaches each stage root whose GetBusyCount is nonzero to the
  ''' host's Subdirs at most once, holding the host node's lock so calls from several stages at once
  ''' cannot add a root twice.
  ''' </summary>
  Private Sub OnStageIdle()
    For x As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To LastFileSystemType
      For threadnr As Integer = 0 To Stages(x).Length - 1
        Dim y As StorageDevice = Stages(x)(threadnr)
        Trace.Assert(y.GetRoot() IsNot Nothing)
        If y.GetBusyCount() <> 0 Then
          SyncLock GetHostReference()
            ' Continue For inside SyncLock releases the lock before moving to the next instance.
            If GetHostReference().Subdirs.Contains(y.GetRoot()) Then Continue For
            GetHostReference().Subdirs.Add(y.GetRoot())
            y.GetRoot().SetParent(Me.GetHostReference())
          End SyncLock
        End If
      Next
    Next
  End Sub

  ''' <summary>
  ''' Calls RemoveDuplicates on every stage root with True only when the stage CanWrite or a is True
  ''' and the setting reads as enabled. It then sorts the host's subfolders by name, resets the host
  ''' and logs the elapsed time.
  ''' </summary>
  Protected Overrides Sub SetVerbose(ByVal a As Boolean)
    Dim y As TimeConversion.FileSystemType

    Dim aa As New UptimeClock
    For y = TimeConversion.FileSystemType.FAT To LastFileSystemType
      For threadnr As Integer = 0 To Stages(y).Length - 1
        Dim Z As StorageDevice = Stages(y)(threadnr)
        Trace.Assert(Z.GetRoot() IsNot Nothing)

        Dim c As Boolean = Z.CanWrite() Or a

        Dim sectionName As String = StringResolver.Lookup(-2108064611)
        Dim keyName As String = StringResolver.Lookup(-2108063901)
        Dim defaultValue As String = StringResolver.Lookup(-2108067366)
        Dim settingValue As String = Nothing
        SyncLock SettingsCache.SyncRoot
          Dim section As Dictionary(Of String, String) = Nothing
          ' Falls back to the default when either the section or the key is missing; the lookup
          ' happens under the cache's lock.
          If Not SettingsCache.Sections.TryGetValue(sectionName, section) OrElse Not section.TryGetValue(keyName, settingValue) Then
            settingValue = defaultValue
          End If
        End SyncLock
        ' The enabled value is the same resolved string as the default, so a missing setting
        ' counts as enabled.
        Dim isEnabled As Boolean = settingValue = StringResolver.Lookup(-2108067366)

        Z.GetRoot().RemoveDuplicates(c And isEnabled)
      Next
    Next

    FolderNode.SortByName(Of FolderNode)(GetHostReference().Subdirs)
    GetHostReference().ResetState()

    TraceLog.WriteToFile(StringResolver.Lookup(-2108063877), aa.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' A scan without its page (the tests under Mono, where the WPF page cannot load) reports to
  ''' nobody; the page's call stands apart and is not inlined, so such a scan never compiles it.
  ''' </summary>
  Friend Sub ReportProgress(ByVal name$, ByVal detail$, ByVal fraction#)
    If Descriptor IsNot Nothing Then ReportToPage(name, detail, fraction)
  End Sub

  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Sub ReportToPage(ByVal name$, ByVal detail$, ByVal fraction#)
    Descriptor.ReportFileProgress(name, detail, fraction)
  End Sub

  ''' <summary>
  ''' Calls ReportStatus on every stage instance in slot order and logs the time each one takes. It
  ''' then runs SetVerbose(True) and orders the host's subfolders by the second value
  ''' AccumulateStats returns, largest first.
  ''' </summary>
  Friend Sub RunScan(ByVal a As TimeConversion.ScanStatus)
    Dim scanClock As New UptimeClock

    For x As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To LastFileSystemType
      For i = 0 To Stages(x).Length - 1
        ReportProgress(Stages(x)(i).GetName(), String.Empty, -1)

        TraceLog.WriteToFile(StringResolver.Lookup(-2108063956), Stages(x)(i).GetName(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim ae As New UptimeClock
        Stages(x)(i).ReportStatus(a)
        TraceLog.LogMessage(StringResolver.Lookup(-2108063756), Stages(x)(i).GetName(), ae.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      Next

    Next

    TraceLog.WriteToFile(StringResolver.Lookup(-2108063791), scanClock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    SetVerbose(True)

    ' Sort keys are gathered in parallel into arrays indexed like Subdirs, and each iteration
    ' writes only its own index.
    Dim items(GetHostReference().Subdirs.Count - 1) As FolderNode
    Dim keys(GetHostReference().Subdirs.Count - 1) As Long
    Parallel.For(0, GetHostReference().Subdirs.Count, Sub(index As Integer)
                                                         items(index) = GetHostReference().Subdirs(index)
                                                         Dim statA As Long, sortKey As Long, statC As Long, statD As Long, statE As Long
                                                         items(index).AccumulateStats(statA, sortKey, statC, statD, statE)
                                                         keys(index) = sortKey
                                                       End Sub)

    'sort trees
    Array.Sort(keys, items)
    ' Array.Sort leaves the keys ascending, so reversing gives descending order: keys 5, 20, 1 end
    ' with the items ordered 20, 5, 1.
    Array.Reverse(items)
    GetHostReference().Subdirs.Clear()
    GetHostReference().Subdirs.AddRange(items)

  End Sub


  ''' <summary>
  ''' Synchronized locks the instance, so concurrent callers run one at a time. Zero sizes are
  ''' ignored, and e must have its low 27 bits clear (134217727 is 2^27 - 1), so it is a multiple of
  ''' 128 MiB. ProcessedBytes only grows, so a smaller later value leaves it unchanged.
  ''' </summary>
  <MethodImpl(MethodImplOptions.Synchronized)>
  Friend Sub RecordProcessed(ByVal a$, ByVal e&)
    If e = 0 Then Exit Sub

    Trace.Assert((e And 134217727L) = 0)
    SyncLock SeenPaths
      SeenPaths.Add(a)
    End SyncLock

    ' On the first nonzero call ProcessedBytes is still 0; Invoke blocks this thread until the UI
    ' thread has made the detail controls visible.
    If ProcessedBytes = 0 Then
      System.Windows.Application.Current.Dispatcher.Invoke(
        Sub()
          Descriptor.GetDetailProgress().Visibility = System.Windows.Visibility.Visible
          Descriptor.GetDetailLabel().Visibility = System.Windows.Visibility.Visible
        End Sub)
    End If
    ProcessedBytes = Math.Max(ProcessedBytes, e)
  End Sub

  ''' <summary>
  ''' Starts the worker thread; a Thread object cannot be started a second time.
  ''' </summary>
  Friend Overrides Sub Initialize()
    _workerThread.Start()
  End Sub


  ''' <summary>
  ''' technically not changing any observed values, thus doesn't have to be called inside lock
  ''' </summary>
  Friend Function ComputeRatio() As Double
    Dim data As Long
    Dim work As Long
    ' Long.MaxValue as the limit measures whole drives.
    MeasureProgress(data, work, Long.MaxValue)
    If work = 0 Then
      Return 0
    Else
      Return data / work
    End If
  End Function

  ''' <summary>
  ''' Sums, across drives, each drive's size capped at limit as work and the part of it below
  ''' ScannedBytes as data. With drives of 300 and 100 MiB, ScannedBytes at 128 MiB and no limit,
  ''' data is 128 + 100 = 228 MiB and work is 400 MiB.
  ''' </summary>
  Friend Sub MeasureProgress(ByRef data&, ByRef work&, ByVal limit&)
    data = 0
    work = 0
    For by As Integer = 0 To Me.Drives.Length - 1
      Dim driveSize As Long = Math.Min(Me.Drives(by).GetSize(), limit)
      data += Math.Min(Me.ScannedBytes, driveSize)
      work += driveSize
    Next by
  End Sub

  ''' <summary>
  ''' Measures against ProcessedBytes, the range the verify pass covers.
  ''' </summary>
  Friend Function ComputeTotalRatio() As Double
    Dim data As Long
    Dim work As Long
    MeasureProgress(data, work, Me.ProcessedBytes)
    Return data / work
  End Function

  ''' <summary>
  ''' Runs the same sequence as the delegate built for _workerThread: full pass, verify pass when
  ''' ProcessedBytes is nonzero, final report, garbage collection and pool cleanup, then clearing
  ''' _workerThread.
  ''' </summary>
  Friend Sub RunWorker()
    Try
      ScanPass(False)
      If ProcessedBytes > 0 Then
        IsVerifying = True
        ScanPass(True)
      End If
      RunScan(TimeConversion.ScanStatus.ScanDone)
      RaiseStateChanged()
      GC.Collect()
      GC.WaitForPendingFinalizers()
      GC.Collect()
      BufferPool.ClearPool()
    Finally
      _workerThread = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Calls AdvanceChunk until it reports nothing left and updates the tracker after each chunk.
  ''' When StopOnError is set, it idles the allowed stages, refreshes results through
  ''' SetVerbose(False) and raises ProgressChanged. It then polls every 50 ms until StopOnError
  ''' clears and Worker is Nothing, raises Completed and carries on. A cancel returns at any check;
  ''' the Finally still notifies the tracker, but the statistics dump and buffer release after it
  ''' are skipped.
  ''' </summary>
  Friend Sub ScanPass(ByVal scanProtectedBlocks As Boolean)
    ' The verify pass has nothing to cover when no offset was recorded.
    If scanProtectedBlocks AndAlso ProcessedBytes = 0 Then Exit Sub
    ScannedBytes = 0
    Dim c As New UptimeClock

    Dim editSession As New ProgressLog.ProgressTracker(If(scanProtectedBlocks, StringResolver.Lookup(-2108064156), StringResolver.Lookup(-2108063871)), New List(Of StorageDevice2)(Me.Drives))
    Try
      While AdvanceChunk(scanProtectedBlocks)

        If Me.IsCancelled Then Exit Sub

        Dim data As Long
        Dim work As Long
        Me.MeasureProgress(data, work, If(scanProtectedBlocks, Me.ProcessedBytes, Long.MaxValue))
        Dim divisor As Long = work
        ' A zero total becomes 1, so the fraction is 0 rather than NaN. It is clamped to [0, 1]
        ' because ScannedBytes passes the drive size near the end.
        If divisor = 0 Then divisor = 1
        Dim fraction As Double = data / divisor
        If fraction <= 0 Then
          fraction = 0
        ElseIf fraction >= 1 Then
          fraction = 1
        End If
        editSession.UpdateProgress(fraction, String.Empty)
        If Me.StopOnError Then

          Dim pk As New UptimeClock

          For threadType As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To LastFileSystemType
            ' Only stage types whose first instance IsAllowed are idled, and then every instance
            ' of that type is.
            If Me.Stages(threadType)(0).IsAllowed() Then
              For threadnr As Integer = 0 To Me.Stages(threadType).Length - 1
                Me.Stages(threadType)(threadnr).SetIdle(True)
              Next
            End If
          Next
          TraceLog.WriteToFile(StringResolver.Lookup(-2108064134), pk.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

          Me.SetVerbose(False)

          Me.RaiseProgressChanged()

          While Me.StopOnError
            If Me.IsCancelled Then Exit Sub
            Thread.Sleep(50)
          End While

          ' After the pause flag clears, it also waits for Worker to be released before signalling
          ' completion.
          While Me.Worker IsNot Nothing
            If Me.IsCancelled Then Exit Sub
            Thread.Sleep(50)
          End While

          If Me.IsCancelled Then Exit Sub
          Me.RaiseCompleted()

        End If

      End While
    Finally
      editSession.Notify()
    End Try
    StorageDevice2.DumpCallStats()
    BufferBase.ReleaseBuffers()
    TraceLog.WriteToFile(StringResolver.Lookup(-2108064250), If(scanProtectedBlocks, StringResolver.Lookup(-2108064007), StringResolver.Lookup(-2108064010)), c.ElapsedMinutes, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' Moves the pipeline one step: it completes and swaps the per-drive buffers, hands the chunk
  ''' read on the last call to the stages, queues the next reads and waits for the stages to finish
  ''' their previous buffers. A chunk is dispatched one call after its read is queued, so True is
  ''' returned while any read or write state still holds bytes, any current queue has buffers, or
  ''' ScannedBytes is below a drive's end. When a is True, that end is capped at ProcessedBytes.
  ''' </summary>
  Private Function AdvanceChunk(ByVal a As Boolean) As Boolean
    Dim q As Long = If(a, Me.ProcessedBytes, Long.MaxValue)

    For ty As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To LastFileSystemType
      For threadnr As Integer = 0 To _nextQueues(ty).Length - 1
        Trace.Assert(_nextQueues(ty)(threadnr).Count = 0, StringResolver.Lookup(-2108064050))
      Next
    Next

    Parallel.For(0, Me._readStates.Length, Sub(ByVal diskNr As Integer)

                                             Dim s = _readStates(diskNr)
                                             Dim t = _readFlags(diskNr)
                                             ' A read still pending (flag False) on a live,
                                             ' non-empty state is done here one 512-byte sector at
                                             ' a time into the same buffer offsets; 144 MiB takes
                                             ' 294912 such reads.
                                             If Not s.IsDone AndAlso Not t.Value AndAlso s.BytesRead > 0 Then

                                               TraceLog.WriteToFile(StringResolver.Lookup(-2108064098), s.LastOffset, s.BytesRead, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                               For j As Long = s.LastOffset To s.LastOffset + s.BytesRead - 1 Step 512
                                                 Me.Drives(diskNr).TryReadCached(j, s.Buffer, 512, CInt(j - s.LastOffset), 0)
                                               Next j
                                             End If

                                             t.Value = True
                                             ' After the swap, the write state holds the chunk
                                             ' just read and the read state is free to be refilled
                                             ' below.
                                             Dim swapped = _readStates(diskNr)
                                             _readStates(diskNr) = _writeStates(diskNr)
                                             _writeStates(diskNr) = swapped

                                             ' Bytes past BytesRead are zeroed, so a short final
                                             ' read carries no stale data from an earlier chunk in
                                             ' its tail.
                                             If Me._writeStates(diskNr).BytesRead < Me._writeStates(diskNr).Buffer.Length Then
                                               Array.Clear(Me._writeStates(diskNr).Buffer, CInt(Me._writeStates(diskNr).BytesRead), CInt(Me._writeStates(diskNr).Buffer.Length - Me._writeStates(diskNr).BytesRead))
                                             End If
                                           End Sub)

    ' After this swap, _nextQueues holds the buffers queued during the last call; each stage with
    ' any is restarted through Reset on the thread pool and waited for at the end of this call.
    Dim queues = Me._currentQueues
    Me._currentQueues = Me._nextQueues
    Me._nextQueues = queues

    For ty As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To LastFileSystemType
      For threadnr As Integer = 0 To _nextQueues(ty).Length - 1
        If _nextQueues(ty)(threadnr).Count > 0 Then
          Dim e As StorageDevice = Stages(ty)(threadnr)
          ThreadPool.QueueUserWorkItem(Sub(state) e.Reset())
        End If
      Next
    Next

    ' Sets up each drive's next read from ScannedBytes. BytesWritten is capped at 128 MiB, the
    ' chunk, and BytesRead at 144 MiB, so 16 MiB past the chunk is also read. For a 200 MiB drive
    ' at ScannedBytes 128 MiB both become 72 MiB; past the end both are forced to 0 and no read is
    ' queued.
    For y = 0 To Me.Drives.Length - 1
      Dim s = _readStates(y)
      s.LastOffset = Me.ScannedBytes
      s.BytesRead = Math.Min(Me.Drives(y).GetSize(), q) - Me.ScannedBytes
      s.BytesWritten = Math.Min(Me.Drives(y).GetSize(), q) - Me.ScannedBytes
      If s.BytesRead > 150994944 Then s.BytesRead = 150994944
      If s.BytesWritten > 134217728 Then s.BytesWritten = 134217728
      If s.BytesWritten < 0 Then s.BytesWritten = 0 : s.BytesRead = 0
      Me._needsFlush(y) = False
      If s.BytesRead <= 0 Then Continue For
      ' Unreadable ranges are marked done, so neither the fallback read nor the dispatch touches
      ' them.
      If Me.Drives(y).IsRangeUnreadable(s.LastOffset, s.BytesRead) Then
        Me._needsFlush(y) = False
        s.IsDone = True
        Continue For
      End If
      Me._needsFlush(y) = True
      s.IsDone = False
      Me.Drives(y).QueueRead(s.LastOffset, s.BytesRead, s.Buffer, 0, Me._readFlags(y))
    Next

    ' Advances by the chunk size however much each drive actually read.
    Me.ScannedBytes += 134217728
    ' Runs all eleven stage types in parallel, but only those flagged in
    ' TimeConversion._seenFlags. Each write state not marked done goes to instance 0 for CanRead
    ' stages and to the drive's own instance otherwise, through Dispatch in the verify pass and
    ' Submit in the first pass.
    Parallel.For(0, 11, Sub(ByVal phaseType As Integer)
                          Dim stage As TimeConversion.FileSystemType = CType(phaseType, TimeConversion.FileSystemType)
                          If TimeConversion._seenFlags(phaseType) Then
                            If Me.Stages(phaseType)(0).CanRead() Then
                              Trace.Assert(Me.Stages(phaseType).Length = 1)
                              Parallel.For(0, Me._writeStates.Length, Sub(ByVal diskNr As Integer)
                                                                        If Not Me._writeStates(diskNr).IsDone Then
                                                                          If a Then
                                                                            Me.Stages(stage)(0).Dispatch(Me._writeStates(diskNr))
                                                                          Else
                                                                            Me.Stages(stage)(0).Submit(Me._writeStates(diskNr))
                                                                          End If
                                                                        End If
                                                                      End Sub)
                            Else
                              Trace.Assert(Me.Stages(phaseType).Length = Me._writeStates.Length)
                              Parallel.For(0, Me._writeStates.Length, Sub(ByVal diskNr As Integer)
                                                                        If Not Me._writeStates(diskNr).IsDone Then
                                                                          If a Then
                                                                            Me.Stages(stage)(diskNr).Dispatch(Me._writeStates(diskNr))
                                                                          Else
                                                                            Me.Stages(stage)(diskNr).Submit(Me._writeStates(diskNr))
                                                                          End If
                                                                        End If
                                                                      End Sub)
                            End If
                          End If
                        End Sub)

    ' Flushes only the drives that had a read queued in this call.
    Parallel.For(0, Me.Drives.Length, Sub(ByVal diskNr As Integer)
                                        If Me._needsFlush(diskNr) Then
                                          Me.Drives(diskNr).FlushPendingWrites()
                                        End If
                                      End Sub)

    ' Waits for each stage restarted above to signal ReadyEvent before its previous buffers go
    ' back to the pool.
    For ty As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To LastFileSystemType
      For z As Integer = 0 To _nextQueues(ty).Length - 1
        If _nextQueues(ty)(z).Count > 0 Then
          Stages(ty)(z).ReadyEvent.WaitOne()

          TimeConversion.ScanBuffer.Pool.ReturnRange(Me._nextQueues(ty)(z))
        End If
      Next 'z
    Next

    Dim b As Boolean = False
    For dno As Integer = 0 To Me.Drives.Length - 1
      If Me.ScannedBytes < Math.Min(Me.Drives(dno).GetSize(), q) Then b = True
      If _writeStates(dno).BytesWritten > 0 Then b = True
      If _readStates(dno).BytesWritten > 0 Then b = True
      For ty As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To LastFileSystemType
        For z As Integer = 0 To _nextQueues(ty).Length - 1
          ' The bounds come from _nextQueues while _currentQueues is indexed; the constructor
          ' gives both sets equal lengths for every type.
          If Me._currentQueues(ty)(z).Count > 0 Then b = True
        Next
      Next
    Next
    Return b
  End Function

  Protected Overrides Function GetCapacity() As Long
    Return _capacity
  End Function

  ''' <summary>
  ''' Walks every stage root through ApplyCheckState, queuing archive entries for checking (only
  ''' checked nodes when attachAll is True). It clears each stage's IsReady, then flushes whatever
  ''' batches are still below the flush thresholds.
  ''' </summary>
  Friend Overrides Sub ScanChunks(ByVal attachAll As Boolean)
    For threadType As Integer = 0 To Stages.Length - 1
      For threadnr As Integer = 0 To Stages(threadType).Length - 1
        Me.ApplyCheckState(Stages(threadType)(threadnr), Stages(threadType)(threadnr).GetRoot(), attachAll)
        Stages(threadType)(threadnr).IsReady = False
      Next 'threadnr
    Next 'ty

    Me.FlushPendingBatches()
  End Sub

  ''' <summary>
  ''' Hands each stage root and its IsReady flag to ScanChunkSet and then clears the flag, so a
  ''' ready state is reported once.
  ''' </summary>
  Friend Overrides Sub CollectStats(ByVal a As ScanTask.ScanStatistics)
    For threadType As Integer = 0 To Stages.Length - 1
      For threadnr As Integer = 0 To Stages(threadType).Length - 1
        Me.ScanChunkSet(Stages(threadType)(threadnr).GetRoot(), Stages(threadType)(threadnr).IsReady, a)
        Stages(threadType)(threadnr).IsReady = False
      Next 'threadnr
    Next 'ty
  End Sub

  ''' <summary>
  ''' Handles all queued batches in phases: BeginRead and then PrepareRead in parallel per batch,
  ''' the check one entry at a time with progress counts, EndRead in parallel, and one UI-thread
  ''' pass raising property changes. The Finally resets the totals and returns the batches to the
  ''' pool even after an early exit, so batches pending at a stop or retry are returned unchecked.
  ''' </summary>
  Private Sub FlushPendingBatches()
    Try
      If Me.StopRequested Then Exit Sub
      If Me.RetryPending Then Exit Sub

      Parallel.For(0, _pendingBatches.Count, Sub(a As Integer)
                                               With _pendingBatches(a)
                                                 Dim b = .Source
                                                 For cx As Integer = 0 To .Indices.Count - 1
                                                   Dim s As Integer = .Indices(cx)
                                                   Trace.Assert(b.GetTag() IsNot Nothing)
                                                   b.BeginRead(b.GetTag(), s)
                                                 Next
                                               End With
                                             End Sub)

      Parallel.For(0, _pendingBatches.Count, Sub(a As Integer)
                                               With _pendingBatches(a)
                                                 Dim b = .Source
                                                 For cx As Integer = 0 To .Indices.Count - 1
                                                   Dim s As Integer = .Indices(cx)
                                                   b.PrepareRead(b.GetTag(), s)
                                                 Next
                                               End With
                                             End Sub)

      ' Checking runs one entry at a time. StopRequested ends the batch loop, and inside a batch
      ' it leaves after storing the current entry's result but before counting it.
      For a = 0 To _pendingBatches.Count - 1
        If Me.StopRequested Then Exit For
        With _pendingBatches(a)
          Dim b As ArchiveFolder = .Source
          For cx As Integer = 0 To .Indices.Count - 1
            Dim s = .Indices(cx)
            b.GetEntry(s).SetValidationState(MediaFileChecker.CheckItem(b, CType(b.GetTag(), StorageDevice), s))

            If Me.StopRequested Then Exit For
            ' Bad, Good and MissingBtrfsChunk count as scanned, and only Good also counts as good;
            ' any other result counts only as processed.
            Select Case b.GetEntry(s).GetValidationState()
              Case MediaFileChecker.CheckResult.Bad
                Me.Progress.ScannedBlocks += 1
              Case MediaFileChecker.CheckResult.Good
                Me.Progress.ScannedBlocks += 1
                Me.Progress.GoodBlocks += 1
              Case MediaFileChecker.CheckResult.MissingBtrfsChunk
                Me.Progress.ScannedBlocks += 1
            End Select
            Me.Progress.ProcessedBlocks += 1
          Next
        End With
      Next

      ' EndRead covers the same batches and indices as BeginRead, even when a stop cut the
      ' checking short.
      Parallel.For(0, _pendingBatches.Count, Sub(a As Integer)
                                               With _pendingBatches(a)
                                                 Dim b = .Source
                                                 For cx As Integer = 0 To .Indices.Count - 1
                                                   Dim s As Integer = .Indices(cx)
                                                   Trace.Assert(b.GetTag() IsNot Nothing)
                                                   b.EndRead(b.GetTag(), s)
                                                 Next
                                               End With
                                             End Sub)


      ' Invoke blocks until the UI thread is done, and it notifies every entry of each source
      ' folder, not just the checked indices.
      System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                             For cx As Integer = 0 To _pendingBatches.Count - 1
                                                               With _pendingBatches(cx).Source
                                                                 For dx As Integer = 0 To .GetEntryCount() - 1
                                                                   .GetEntry(dx).RaisePropertyChanged(StringResolver.Lookup(-2108064551))
                                                                 Next
                                                                 .RaisePropertyChanged(StringResolver.Lookup(-2108064551))

                                                               End With
                                                             Next
                                                           End Sub)
    Finally
      Me._pendingBytes = 0
      Me._pendingCount = 0
      PendingBatch.Pool.ReturnRange(_pendingBatches)
    End Try
  End Sub

  'skip this leaf if all extensions differ from known extensions
  Private Sub EnqueueFolder(ByVal a As ArchiveFolder)
    ' Decides whether a's entries need checking: ForceCheck folders always, names whose first
    ' character equals the resolved string never, and otherwise only when the upper-cased
    ' extension without its dot is in SupportedExtensions, so clip.mp4 is looked up as MP4.
    Dim x As Boolean = False
    Dim extension As String = Nothing
    Try
      If a.ForceCheck() Then
        x = True
      ElseIf a.GetName().Substring(0, 1) = StringResolver.Lookup(-2108081369) Then
        x = False
      Else
        extension = Path.GetExtension(a.GetName()).TrimStart("."c).ToUpperInvariant()
        x = MediaFileChecker.SupportedExtensions.Contains(extension)
      End If
    Catch ex As ArgumentException
      x = False
    End Try

    ' Unsupported folders mark each entry still at state 0 as UnknownExtension, count it as
    ' processed through Interlocked and refresh the UI at once, without queuing anything.
    If Not x Then
      For i = 0 To a.GetEntryCount() - 1
        If a.GetEntry(i).GetValidationState() = 0 Then
          a.GetEntry(i).SetValidationState(MediaFileChecker.CheckResult.UnknownExtension)
          Interlocked.Increment(Me.Progress.ProcessedBlocks)
        End If
      Next

      System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                             For i = 0 To a.GetEntryCount() - 1
                                                               a.GetEntry(i).RaisePropertyChanged(StringResolver.Lookup(-2108064551))
                                                             Next
                                                             a.RaisePropertyChanged(StringResolver.Lookup(-2108064551))
                                                           End Sub)

      Exit Sub
    End If

    ' A supported folder gets at most one pooled batch per call, rented on its first entry still
    ' at state 0, holding the indices of all such entries.
    Dim z As PendingBatch = Nothing
    For i = 0 To a.GetEntryCount() - 1
      Dim s = a.GetEntry(i)
      If s.GetValidationState() = 0 Then
        If z Is Nothing Then
          z = PendingBatch.Pool.Rent()
          z.Source = a
          _pendingBatches.Add(z)
        End If
        Me._pendingCount += 1
        Me._pendingBytes += s.GetSize()
        z.Indices.Add(i)
      End If
    Next i


    ' Flushes once more than 256 GiB (274877906944 is 2^38) or more than 50000 entries are
    ' pending.
    If Me._pendingBytes > 274877906944L Or _pendingCount > 50000 Then
      FlushPendingBatches()
    End If
  End Sub

  ''' <summary>
  ''' Works depth-first: all subfolders are visited before b's own files, and each file goes to
  ''' EnqueueFolder; with attachAll, unchecked subfolders and files are skipped. StopRequested,
  ''' logged with the folder name, and RetryPending end the walk at the next check.
  ''' </summary>
  Protected Sub ApplyCheckState(ByVal a As StorageDevice, ByVal b As FolderNode, ByVal attachAll As Boolean)
    If Me.StopRequested Then Exit Sub
    If Me.RetryPending Then Exit Sub

    For i As Integer = 0 To b.Subdirs.Count - 1
      If Me.StopRequested Then
        TraceLog.WriteToFile(StringResolver.Lookup(-2108064046), b.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Exit Sub
      End If
      If Me.RetryPending Then Exit Sub

      Dim c = b.Subdirs(i)
      If attachAll AndAlso c.IsChecked = False Then
        Continue For
      End If
      ApplyCheckState(a, c, attachAll)
    Next

    If Me.StopRequested Then
      TraceLog.WriteToFile(StringResolver.Lookup(-2108064068), b.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      Exit Sub
    End If

    For i As Integer = 0 To b.Files.Count - 1
      If Me.RetryPending Then Exit For
      If attachAll AndAlso b.Files(i).IsChecked = False Then
        Continue For
      End If
      Me.EnqueueFolder(b.Files(i))
    Next
  End Sub

  ''' <summary>
  ''' A pooled list of entry indices within one source folder; Reset clears both fields, so a rented
  ''' batch starts empty.
  ''' </summary>
  Private NotInheritable Class PendingBatch : Implements IResettable, CacheItem
    Friend Source As ArchiveFolder
    Friend Indices As New List(Of Integer)
    Friend Shared Pool As New ObjectPool(Of PendingBatch)(StringResolver.Lookup(-2108064553))

    Private Sub Clear() Implements IResettable.Reset
      Me.Source = Nothing
      Indices.Clear()
    End Sub
    Private Sub Release() Implements IResettable.RefreshFromPool
    End Sub

    ''' <summary>
    ''' Size estimate of 40 bytes plus 4 per Indices capacity slot: a capacity of 16 gives 104.
    ''' </summary>
    Private Function GetEstimatedSize() As Long Implements CacheItem.GetByteSize
      Return 40 + 4 * Indices.Capacity
    End Function
  End Class

#End Region

End Class
