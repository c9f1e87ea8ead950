' Base class for a readable storage device or volume: subclasses supply TryReadAt and the size,
' and this class pads out-of-range reads with a fill pattern and keeps a per-device cache of
' recently read blocks. The cache block size is chosen again every 300 seconds from four simulated
' cache sizes, scored on the reads actually seen. Reads can also be queued with QueueRead and
' served together by FlushPendingWrites, which sorts them by offset and merges neighbours into
' single reads of at most 1 MiB. When a read fails on a device that has read well before, a rescue
' sequence runs an external program, rechecks the other pending devices and asks the user before
' giving up. The class also writes and restores a device header (kind byte, MD5 signature, view
' group), scans the first and last 256 KiB for RAID and metadata markers to display, and exposes
' WPF-bound properties that raise PropertyChanged.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Partial Public MustInherit Class StorageDevice2
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Set to True when the user declines the rescue dialog. After that, the rescue loop in
    ''' ReadFromSourceStorageRawProfiler is skipped for every later failed read on this device.
    ''' </summary>
    Friend StopRequested As Boolean = False
    ''' <summary>
    ''' Offset of a recent successful read, probed first by CanRead. -1 means none is known, and the
    ''' rescue sequence runs only while it is above zero.
    ''' </summary>
    Friend LastGoodOffset As Long = -1
    ''' <summary>
    ''' Scratch target for CanRead probe reads. Only whether the 512-byte read succeeds matters, not
    ''' the bytes.
    ''' </summary>
    Private lastGoodOffsetBytes(511) As Byte
    ''' <summary>
    ''' Guards readStats, the read counters, cachedReads and UnmatchingSamples. TryReadCached holds
    ''' it across the cached device read, so cached reads of one device run one at a time.
    ''' </summary>
    Private ReadProgressReportLock As New SizeFormatter.LockHandle
    Private readStatSubSizeCallCount As Long
    Private readStatCallCount As Long
    Private readStatSubSizeNotFoundCallCount As Long
    ''' <summary>
    ''' Four simulated caches with 64, 128, 256 and 512 KiB blocks. Every TryReadCached call is
    ''' recorded in each of them, and the best score picks ReportedDataBlockSize.
    ''' </summary>
    Private readStats As New List(Of BlockSizeTracker)({New BlockSizeTracker(Me, 64 * 1024), New BlockSizeTracker(Me, 128 * 1024), New BlockSizeTracker(Me, 256 * 1024), New BlockSizeTracker(Me, 512 * 1024)})
    Private lastPatternChangePrint As Date = Date.UtcNow
    ''' <summary>
    ''' Timing samples keyed by request length, collected only for uncached reads of at most 512
    ''' KiB.
    ''' </summary>
    Private UnmatchingSamples As Dictionary(Of Long, RunningStats) = New Dictionary(Of Long, RunningStats)
    ''' <summary>
    ''' Size of every CachedBlock allocated, and the longest request TryReadCached serves through
    ''' the cache. It starts at 64 KiB and changes only in RaiseAndReset.
    ''' </summary>
    Private ReportedDataBlockSize As Long = 64 * 1024
    ''' <summary>
    ''' Most recently used block first, at most 512 blocks; when full, the last block is recycled.
    ''' </summary>
    Private cachedReads As New List(Of CachedBlock)(512)
    Private lastCrashMessage As String = Nothing
    Friend _timeoutMs As Integer = 60000
    Friend _pollIntervalMs As Integer = 1000
    Friend _alignment As Long = 512
    Private _isRecognized As Boolean = False
    Friend _diskName As String = Nothing
    Private _filesystemTypeName As String = String.Empty
    Friend _readBuffers As New SizeFormatter.LockHandle
    Protected _blockSize As Long = 512
    Protected _physicalBlockSize As Long = 512
    Protected _signatureCache() As Byte = Nothing
    Private _busType As NativeMethods3.BusType
    Friend _deviceId As String
    ''' <summary>
    ''' Requests added by QueueRead and served by FlushPendingWrites; the list object is also the
    ''' lock both methods take.
    ''' </summary>
    Private ReadOnly slotsPending As New List(Of PendingWrite)
    Private Const spanSlotSize As Long = 1024 * 1024
    ''' <summary>
    ''' Holds the bytes of the last multi-request span read by FlushPendingWrites, covering
    ''' spanBufferStartOffset up to spanBufferStartOffset plus spanBufferLength. The length goes
    ''' back to 0 when that span read fails.
    ''' </summary>
    Private ReadOnly spanBuffer(spanSlotSize - 1) As Byte
    Private spanBufferStartOffset As Long
    Private spanBufferLength As Long
    Private pendingWriteCount As Long
    Private slotsNotUsed As Long
    Private slotsUsed As Long
    Private pendingBytes As Long
    Private readBytes As Long
    Private slotsUpdates As Long
    Friend _maxElapsedMs As Double = 0
    Friend _totalElapsed As TimeSpan
    Friend _operationCount As Long
    Friend _bytesTransferred As Long
    Friend _slowOperations As Long = 0
    Friend _queuedBytesPeak As Long = 0
    Protected _elapsedBase As Long = 0
    Friend _slowCount As Long
    Private _statsLock As New SizeFormatter.LockHandle
    Friend _detectedBootSector As KernelItem = Nothing
    Private _isChecked As Boolean

    Friend MustOverride Function GetDetectionKey() As String

    Friend MustOverride Function IsFormatDetected() As Boolean

    Public MustOverride Property DisplayName() As String
    Public MustOverride Property DisplayModel() As String

    Protected MustOverride Function TryReadAt(offset As Int64, buffer() As Byte, length As Int64, index As Integer, count As Integer) As Boolean

    Friend MustOverride Function TryReadRaw(offset As Int64, buffer() As Byte, length As Int64, index As Integer, count As Integer) As Boolean

    Protected MustOverride Function GetThisOrSourceDriveCompactPath() As String

    Friend MustOverride Sub AttachChild(dpath As String, replaceUnredableSectors As AccessMode, options As AccessMode2, maxLength As Int64, dbSource As StorageDevice2)

    Friend MustOverride Function GetSize() As Int64

    Friend MustOverride Function GetWindowSize() As Int64

    Friend MustOverride Sub Initialize()

    Friend MustOverride Function GetDiskKind() As DiskKind

    Friend MustOverride Function IsReady() As Boolean

    Friend MustOverride Sub Refresh()

    Friend MustOverride Function IsDamaged() As Boolean

    Friend MustOverride Sub CollectOwners(e As HashSet(Of StorageDevice2))

    ''' <summary>
    ''' Call counts keyed by value plus collapsed stack, filled by CountCall and emptied by
    ''' DumpCallStats. The dictionary is also the lock for both.
    ''' </summary>
    Private Shared ProgressReports As New Dictionary(Of String, Int64)
    Private Shared EndOfLine() As Char = New Char() {Chr(13), Chr(10)}
    ''' <summary>
    ''' Maps raw stack-trace text to its collapsed form. It grows by one entry per distinct trace
    ''' and is not cleared in this class.
    ''' </summary>
    Private Shared SignatureToMultilineMap As New Dictionary(Of String, String)
    Friend Shared _currentStatus As String = Nothing
    ''' <summary>
    ''' Shared by all devices, so the 300-second re-evaluation in TryReadCached runs for one device
    ''' at a time.
    ''' </summary>
    Private Shared globallockobject As New SizeFormatter.LockHandle
    Private Shared ReadOnly ProfilerBlockSizes() As Long = New Long() {0, 1024, 64 * 1024, 128 * 1024, 256 * 1024, 1 * 1024 * 1024, 16 * 1024 * 1024, 256 * 1024 * 1024, 128 * 1024 * 1024, 256 * 1024 * 1024, 1 * 1024 * 1024 * 1024, 2L * 1024 * 1024 * 1024, 4L * 1024 * 1024 * 1024, 8L * 1024 * 1024 * 1024, 100L * 1024 * 1024 * 1024, 1024L * 1024 * 1024 * 128}

    ''' <summary>
    ''' SetBusType is overridable, so a derived override runs here before the derived constructor
    ''' body.
    ''' </summary>
    Protected Sub New()
        SetBusType(NativeMethods3.BusType.BusTypeUnknown)
    End Sub

    ''' <summary>
    ''' Trims every line of a stack trace and folds each run of identical consecutive lines into one
    ''' line marked with a prefix; the repeat count itself is not kept. Results are cached by the
    ''' full trace text. For lines A, B, B, B, C the result is A, then the prefix joined to B, then
    ''' C, joined with Environment.NewLine.
    ''' </summary>
    Protected Shared Function CollapseStackTrace(stackTrace As String) As String
        Dim collapsed As String = Nothing
        If SignatureToMultilineMap.TryGetValue(stackTrace, collapsed) Then
            Return collapsed
        End If
        Dim lines = stackTrace.Split(EndOfLine, StringSplitOptions.RemoveEmptyEntries)
        For i = 0 To lines.Length - 1
            lines(i) = lines(i).Trim()
        Next
        Dim result As New List(Of String)
        Dim nextIndex = 1
        ' Needs at least one non-empty line, since the first line is taken without a check.
        Dim current = lines(0)
        Do
            Dim repeats = 0
            While nextIndex < lines.Length AndAlso lines(nextIndex) = current
                repeats += 1
                nextIndex += 1
            End While
            If repeats > 0 Then
                current = StringResolver.Lookup(-2108138573) & current
            End If
            result.Add(current)
            If nextIndex >= lines.Length Then Exit Do
            current = lines(nextIndex)
            nextIndex += 1
        Loop
        collapsed = String.Join(Environment.NewLine, result.ToArray())
        SignatureToMultilineMap.Add(stackTrace, collapsed)
        Return collapsed
    End Function

    ''' <summary>
    ''' Counts one call for this value and the current call stack. Because the stack is part of the
    ''' key, the same value reached from two different callers is counted separately.
    ''' </summary>
    Protected Shared Sub CountCall(value As Long)
        SyncLock ProgressReports
            Dim key = String.Format(StringResolver.Lookup(-2108138611), value, Environment.NewLine, CollapseStackTrace(Environment.StackTrace))
            Dim count As Long = 0
            ProgressReports.TryGetValue(key, count)
            ProgressReports(key) = count + 1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes a header, the total call count, and then every key with at least 1000 calls in
    ''' descending order with its share of the total. All counts are cleared afterwards, and an
    ''' exception is only logged.
    ''' </summary>
    Friend Shared Sub DumpCallStats()
        Try
            SyncLock ProgressReports
                Dim keys As New List(Of String)
                Dim counts As New List(Of Long)
                Dim total As Long = 0
                For Each kv In ProgressReports
                    ' The total includes keys under 1000 calls, so the logged shares are fractions
                    ' of all counted calls and need not sum to 1.
                    total += kv.Value
                    If kv.Value >= 1000 Then
                        keys.Add(kv.Key)
                        counts.Add(kv.Value)
                    End If
                Next
                Dim stacks = keys.ToArray()
                Dim hits = counts.ToArray()
                ' Sorts the counts ascending while carrying the stacks along as paired items, then
                ' reverses both arrays so the largest count comes first and pairs stay aligned.
                Array.Sort(hits, stacks)
                Array.Reverse(hits)
                Array.Reverse(stacks)
                If stacks.Length > 1 Then
                    Dim lines(stacks.Length - 1) As List(Of String)
                    For i = 0 To stacks.Length - 1
                        lines(i) = New List(Of String)(stacks(i).Split(EndOfLine, StringSplitOptions.RemoveEmptyEntries))
                    Next
                    ' common ends at the first line index where neighbouring stacks differ or one
                    ' runs out. Lines from index 1 are then removed common - 1 times, so every stack
                    ' keeps its first line.
                    Dim common = 1
                    Do
                        Dim same = True
                        For j = 1 To lines.Length - 1
                            If lines(j).Count <= common OrElse lines(j - 1).Count <= common Then
                                Exit Do
                            End If
                            If lines(j)(common) <> lines(j - 1)(common) Then
                                same = False
                            End If
                        Next
                        If Not same Then Exit Do
                        common += 1
                    Loop
                    For k = 1 To common - 1
                        For i = 0 To lines.Length - 1
                            lines(i).RemoveAt(1)
                        Next
                    Next
                    For i = 0 To lines.Length - 1
                        stacks(i) = String.Join(Environment.NewLine, lines(i).ToArray())
                    Next
                End If
                TraceLog.WriteToFile(StringResolver.Lookup(-2108138597), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108138918), total, total \ 1000, total / 1000000.0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                For i = 0 To hits.Length - 1
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108139002), hits(i), CDbl(hits(i)) / CDbl(total), stacks(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next
                ProgressReports.Clear()
            End SyncLock
        Catch ex As Exception
            TraceLog.LogMessage(StringResolver.Lookup(-2108138763), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Fills length bytes from index with the fill pattern, or with zeros when the pattern is
    ''' empty. The pattern restarts at its first byte on every call, so it is not aligned to device
    ''' offsets. For example, a 3-byte pattern p0 p1 p2 with index 10 and length 5 gives p0 p1 p2 p0
    ''' p1 at bytes 10 to 14.
    ''' </summary>
    Private Shared Sub FillUnreadable(buffer() As Byte, index As Long, length As Long)
        If FillPattern.Pattern.Length = 0 Then
            NativeCrypto.Zerofill(buffer, CInt(index), CInt(length))
        Else
            Dim patternIndex = 0
            For position = index To index + length - 1
                buffer(CInt(position)) = FillPattern.Pattern(patternIndex)
                patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads through TryReadAt after padding the parts of the range that lie before 0 or past
    ''' GetSize with the fill pattern. On success it may update LastGoodOffset. On failure it may
    ''' run the rescue sequence, and it still returns False whatever the rescue achieves.
    ''' </summary>
    Private Function ReadFromSourceStorageRawProfiler(offset As Int64, buffer() As Byte, length As Int64, index As Integer, count As Integer) As Boolean
        Dim result = True
        ' Example: offset -100 and length 1000 fill 100 bytes, move index forward by 100, and
        ' continue with offset 0 and length 900. The result is already False, so the device read
        ' that follows cannot make it True.
        If offset < 0 Then
            result = False
            Dim neglen = Math.Min(-offset, length)
            FillUnreadable(buffer, index, neglen)
            index = CInt(index + neglen)
            offset += neglen
            length -= neglen
        End If
        ' The whole remaining request is filled first, then the length is cut to what the device
        ' holds. With size 1000, offset 900 and length 300, 300 bytes are filled, then 100 are
        ' read over them. An offset past the end makes the length negative, so the method returns
        ' False without reading.
        If offset + length > Me.GetSize() Then
            FillUnreadable(buffer, index, length)
            length = Me.GetSize() - offset
            result = length >= 0
        End If
        If length <= 0 Then Return result
        result = result And TryReadAt(offset, buffer, length, index, count)
        If result Then
            ' Only offsets strictly inside the device and more than 16 KiB before its end are
            ' remembered, so probes avoid offset 0 and the tail.
            If offset < Me.GetSize() - 16384 AndAlso offset > 0 Then
                LastGoodOffset = offset
            End If

            Return True
        Else
            ' The rescue sequence runs only on a device that has read successfully before. Each
            ' pass first probes with CanRead and leaves with False as soon as the device answers
            ' again.
            If LastGoodOffset > 0 Then
                Dim rescueAttempted = True
                While Not StopRequested
                    If CanRead() Then
                        Return False
                    End If
                    TraceLog.LogMessage(StringResolver.Lookup(-2108138799), DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    ' RunDataRescueStep1 and the first RunRescueStep2 run only on the first pass;
                    ' later passes go straight to the dialog.
                    If rescueAttempted Then
                        rescueAttempted = False
                        RunDataRescueStep1()
                        If RunRescueStep2() AndAlso CanRead() Then
                            TraceLog.LogMessage(StringResolver.Lookup(-2108138874), DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Return False
                        End If
                        TraceLog.LogMessage(StringResolver.Lookup(-2108138124), DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                    ' An accepted dialog re-runs the device check and retries the probe, looping
                    ' back to the dialog while the device stays unreadable. A declined dialog sets
                    ' StopRequested, which ends this loop and skips rescue for every later
                    ' failure.
                    If RunRescueStep3() Then
                        RunRescueStep2()
                        If Not CanRead() Then
                            Continue While
                        End If
                        TraceLog.LogMessage(StringResolver.Lookup(-2108138202), DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return False
                    End If
                    TraceLog.LogMessage(StringResolver.Lookup(-2108138214), DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    StopRequested = True
                End While
            End If
            Return result
        End If
    End Function

    ''' <summary>
    ''' The base version throws. RunRescueStep2 calls it on every unreadable device it finds, so any
    ''' device reached there needs an override.
    ''' </summary>
    Friend Overridable Function ReadRawUnreadableCheckEveryLevel() As Boolean
        Throw New InvalidOperationException(StringResolver.Lookup(-2108138045))
    End Function

    ''' <summary>
    ''' The base version throws. RunRescueStep2 calls it with the identifiers of devices known to be
    ''' readable.
    ''' </summary>
    Friend Overridable Function CanDetachWith(availableSerials As HashSet(Of String)) As Boolean
        Throw New InvalidOperationException(StringResolver.Lookup(-2108138045))
    End Function

    ''' <summary>
    ''' Looks a value up in SettingsCache under its SyncRoot lock. A missing section or a missing
    ''' key both give defaultValue.
    ''' </summary>
    Private Shared Function ReadSetting(section As String, key As String, defaultValue As String) As String
        SyncLock SettingsCache.SyncRoot
            Dim values As Dictionary(Of String, String) = Nothing
            If Not SettingsCache.Sections.TryGetValue(section, values) Then
                Return defaultValue
            End If
            Dim value As String = Nothing
            If Not values.TryGetValue(key, value) Then
                Return defaultValue
            End If
            Return value
        End SyncLock
    End Function

    ''' <summary>
    ''' A missing setting or one that does not parse as an Integer gives defaultValue.
    ''' </summary>
    Private Shared Function ReadIntegerSetting(section As String, key As String, defaultValue As Integer) As Integer
        Dim parsed As Integer
        If Integer.TryParse(ReadSetting(section, key, defaultValue.ToString()), parsed) Then
            Return parsed
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Starts an external program for the configured target and waits up to the configured timeout,
    ''' killing it if it has not exited. It returns without doing anything unless the enable setting
    ''' matches the expected value and the target is not blank. Any exception is only logged, and
    ''' _currentStatus is cleared in every case.
    ''' </summary>
    Private Sub RunDataRescueStep1()
        Try
            Dim extended = False
            Dim enabledDefault As String
            If extended Then
                enabledDefault = StringResolver.Lookup(-2108067366)
            Else
                enabledDefault = StringResolver.Lookup(-2108067374)
            End If
            If ReadSetting(StringResolver.Lookup(-2108159287), StringResolver.Lookup(-2108159328), enabledDefault) <> StringResolver.Lookup(-2108067366) Then Return
            Dim target = ReadSetting(StringResolver.Lookup(-2108159287), StringResolver.Lookup(-2108046427), String.Empty)
            If String.IsNullOrWhiteSpace(target) Then Return
            ' The timeout is in milliseconds, 5000 by default. With -1, WaitForExit waits without
            ' a limit and the status shows a separate text instead of seconds. For example, 5000
            ' is shown as 5 seconds.
            Dim rescueTimeout = ReadIntegerSetting(StringResolver.Lookup(-2108159287), StringResolver.Lookup(-2108138112), 5000)
            ' The procedure is stored as an integer. 0 runs the program hidden, 2 selects a
            ' different program, and any other value uses a normal window.
            Dim rescueProcedure = CType(ReadIntegerSetting(StringResolver.Lookup(-2108159287), StringResolver.Lookup(-2108138090), 0), UnusedAreaRescueProcedure)
            Dim rescueProgram = StringResolver.Lookup(-2108138087)
            If rescueProcedure = UnusedAreaRescueProcedure.RestartCopyEm Then
                rescueProgram = StringResolver.Lookup(-2108138398)
            End If
            Dim ps As New ProcessStartInfo(StringResolver.Lookup(-2108138389), String.Format(StringResolver.Lookup(-2108138375), rescueProgram, target))
            Dim timeoutSeconds = String.Format(StringResolver.Lookup(-2108138423), rescueTimeout / 1000)
            If rescueTimeout = -1 Then timeoutSeconds = StringResolver.Lookup(-2108138458)
            _currentStatus = String.Format(StringResolver.Lookup(-2108138433), DisplayName, target, timeoutSeconds)

            ps.WindowStyle = If(rescueProcedure = UnusedAreaRescueProcedure.RestartHidden, ProcessWindowStyle.Hidden, ProcessWindowStyle.Normal)
            Using proc = System.Diagnostics.Process.Start(ps)
                If Not proc.WaitForExit(rescueTimeout) Then
                    TraceLog.LogMessage(StringResolver.Lookup(-2108138268), rescueTimeout, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    proc.Kill()
                End If
            End Using
        Catch ex As Exception
            TraceLog.WriteToFile(StringResolver.Lookup(-2108138293), ex.Message, _deviceId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Finally
            _currentStatus = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a 512-byte read succeeds, first at LastGoodOffset and then at up to six
    ''' random offsets. A random offset that reads becomes the new LastGoodOffset.
    ''' </summary>
    Friend Function CanRead() As Boolean
        If LastGoodOffset >= 0 AndAlso TryReadAt(LastGoodOffset, lastGoodOffsetBytes, lastGoodOffsetBytes.Length, 0, 0) Then Return True
        For dblTries As Integer = 0 To 5
            Dim rndGoodOffset = Helpers.NextRandomLongInRange(0, Me.GetSize())
            rndGoodOffset = SizeFormatter.AlignDown(rndGoodOffset, _alignment)
            ' The random offset is rounded down to _alignment and then to 512. For example,
            ' 1,000,777 with an alignment of 4096 becomes 999,424, already a multiple of 512.
            rndGoodOffset = SizeFormatter.AlignDown(rndGoodOffset, 512)
            If TryReadAt(rndGoodOffset, lastGoodOffsetBytes, lastGoodOffsetBytes.Length, 0, 0) Then
                LastGoodOffset = rndGoodOffset
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sorts the devices in PageGroups.PendingPages into those that read (kept by _deviceId) and
    ''' those that do not, with this device always in the second group. Each unreadable device then
    ''' gets two recovery checks. The method returns True only when every device in the second group
    ''' reads again.
    ''' </summary>
    Private Function RunRescueStep2() As Boolean
        Dim othersSig As New HashSet(Of String)
        Dim otherPhysicals As New List(Of StorageDevice2)

        For Each device In PageGroups.PendingPages
            If device.Equals(Me) OrElse Not device.CanRead() Then
                otherPhysicals.Add(device)
            Else
                othersSig.Add(device._deviceId)
            End If
        Next
        TraceLog.WriteToFile(StringResolver.Lookup(-2108138358), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        For Each sig In othersSig
            TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), sig, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next
        TraceLog.WriteToFile(StringResolver.Lookup(-2108137649), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        For Each physical In otherPhysicals
            TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), physical._deviceId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        ' With no unreadable devices, including when this device is not in PendingPages, the
        ' method succeeds without touching _currentStatus.
        If otherPhysicals.Count = 0 Then Return True

        _currentStatus = String.Format(StringResolver.Lookup(-2108137724), otherPhysicals.Count)
        Try
            Dim failedPhysicals = New List(Of StorageDevice2)
            For Each physical In otherPhysicals
                ' A device counts as recovered only when its own check passes and a probe read
                ' then succeeds. Recovered devices are moved to the readable set before the next
                ' check, which receives that set.
                If physical.ReadRawUnreadableCheckEveryLevel() AndAlso physical.CanRead() Then
                    TraceLog.LogMessage(StringResolver.Lookup(-2108137704), physical._deviceId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    failedPhysicals.Add(physical)
                End If
            Next
            For Each physical In failedPhysicals
                otherPhysicals.Remove(physical)
                othersSig.Add(physical._deviceId)
            Next
            failedPhysicals.Clear()
            For Each physical In otherPhysicals
                If physical.CanDetachWith(othersSig) AndAlso physical.CanRead() Then
                    TraceLog.LogMessage(StringResolver.Lookup(-2108137522), physical._deviceId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    failedPhysicals.Add(physical)
                End If
            Next
            For Each physical In failedPhysicals
                otherPhysicals.Remove(physical)
                othersSig.Add(physical._deviceId)
            Next

            If otherPhysicals.Count = 0 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108137549), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                TraceLog.WriteToFile(StringResolver.Lookup(-2108137888), otherPhysicals.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Finally
            _currentStatus = String.Empty
        End Try
        Return otherPhysicals.Count = 0
    End Function

    ''' <summary>
    ''' Starts BufferPool.ClearPool on the thread pool, then shows a modal dialog on the WPF UI
    ''' thread. Dispatcher.Invoke blocks this thread until the dialog closes. The method returns
    ''' True only when ShowDialog returned True.
    ''' </summary>
    Private Function RunRescueStep3() As Boolean
        Dim dialogResult = False
        System.Threading.ThreadPool.QueueUserWorkItem(Sub() BufferPool.ClearPool())
        System.Windows.Application.Current.Dispatcher.Invoke(
            Sub()
                Dim dialog As New Views.TextInputDialog()
                dialog.Text = String.Format(StringResolver.Lookup(-2108138552), Me.DisplayName)
                dialog.Owner = System.Windows.Application.Current.MainWindow
                dialogResult = dialog.ShowDialog().Equals(True)
            End Sub)
        Return dialogResult
    End Function

    ''' <summary>
    ''' Together with WriteOutputHandle, FlushItems, IsItemDone and ReturnItem, this forms a
    ''' queued-read protocol: rent an item, queue a read carrying its flag, flush, check the flag,
    ''' and return the item.
    ''' </summary>
    Friend Overridable Function RentItem() As PooledItem
        Return PooledFlagItem._pool.Rent()
    End Function

    Friend Overridable Sub WriteOutputHandle(handle As PooledItem, offset As Long, length As Long, buffer() As Byte, index As Long)
        Dim item = DirectCast(handle, PooledFlagItem)
        ' The item's flag is handed to QueueRead, and FlushPendingWrites sets it to the outcome of
        ' the read that serves this request.
        QueueRead(offset, length, buffer, index, item._flags)
    End Sub

    Friend Overridable Sub FlushItems(handle As PooledItem)
        FlushPendingWrites()
    End Sub

    ''' <summary>
    ''' Reads False until FlushPendingWrites has served the request. After that it is False only
    ''' when the serving read failed.
    ''' </summary>
    Friend Overridable Function IsItemDone(handle As PooledItem) As Boolean
        Return DirectCast(handle, PooledFlagItem)._flags.Value
    End Function

    Friend Overridable Sub ReturnItem(handle As PooledItem)
        Dim item = DirectCast(handle, PooledFlagItem)
        PooledFlagItem._pool.Return(item)
    End Sub

    Public Overridable Property ViewGroup() As String = String.Empty

    ''' <summary>
    ''' Writes a 4-byte little-endian length, −1 for Nothing and 0 for empty, followed by the bytes.
    ''' ReadLengthPrefixed maps these back to Nothing, an empty array, or the data. Both use
    ''' BinaryIo.Buffer as scratch.
    ''' </summary>
    Private Shared Sub WriteLengthPrefixed(data() As Byte)
        Dim length As Integer
        If data Is Nothing Then
            length = -1
        Else
            length = data.Length
        End If
        BinaryIo.Buffer(0) = CByte(length And 255)
        BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
        BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
        BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        If length > 0 Then
            BinaryIo.Output.Write(data, 0, data.Length)
        End If
    End Sub

    ''' <summary>
    ''' Reverses WriteLengthPrefixed: a negative length gives Nothing, zero gives an empty array,
    ''' and otherwise exactly that many bytes are read.
    ''' </summary>
    Private Shared Function ReadLengthPrefixed() As Byte()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim length = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        If length < 0 Then Return Nothing
        If length = 0 Then Return New Byte() {}
        Dim data(length - 1) As Byte
        BinaryIo.ReadExact(data, 0, length)
        Return data
    End Function

    ''' <summary>
    ''' ReadDisk reads the same fields in the same order: the kind byte, the signature, then the
    ''' UTF-8 view group, so the order must stay in step on both sides.
    ''' </summary>
    Friend Overridable Sub WriteHeader()
        '1) kind
        Dim ntype = CByte(GetDiskKind())
        BinaryIo.Buffer(0) = ntype
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
        '2) signature
        WriteLengthPrefixed(Signature)
        '3) viewgroup
        Dim group = ViewGroup
        If group Is Nothing Then
            WriteLengthPrefixed(Nothing)
        Else
            WriteLengthPrefixed(System.Text.Encoding.UTF8.GetBytes(group))
        End If
    End Sub

    Friend Overridable Sub LoadID()
    End Sub

    ''' <summary>
    ''' Rebuilds a device from a header written by WriteHeader. Image and physical kinds are looked
    ''' up among PageGroups.PendingPages and returned at once, skipping the signature check and the
    ''' ViewGroup assignment. Other kinds are constructed and loaded with LoadID.
    ''' </summary>
    Friend Shared Function ReadDisk() As StorageDevice2
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
        Dim uType = CType(BinaryIo.Buffer(0), DiskKind)
        Dim storedSignature = ReadLengthPrefixed()
        Dim groupBytes = ReadLengthPrefixed()
        Dim group As String
        If groupBytes Is Nothing Then
            group = Nothing
        Else
            group = System.Text.Encoding.UTF8.GetString(groupBytes)
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108137898), uType, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim ret As StorageDevice2
        Select Case uType
            Case DiskKind.PhysicalDisk, DiskKind.VmdkKdmv, DiskKind.VmdkCowd, DiskKind.Vhd, DiskKind.Vhdx, DiskKind.RawImage, DiskKind.IndexedImage
                ' For these kinds, a further 4-byte index follows the three header fields;
                ' BinaryIo.DeviceMap turns it into a position in PendingPages.
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
                Dim lt = BitConverter.ToInt32(BinaryIo.Buffer, 0)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108137952), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return PageGroups.PendingPages(BinaryIo.DeviceMap(lt))
            Case DiskKind.MissingDisk
                Dim missing = New DiskSegment(1024)
                missing.LoadID()
                ret = missing
            Case DiskKind.SimplePartition
                Dim partition = New CombinedPartition
                partition.LoadID()
                ret = partition
            Case DiskKind.Raid0
                Dim raid0 = New Raid0Volume
                DirectCast(raid0, RaidArray).LoadID()
                ret = raid0
            Case DiskKind.Raid1
                Dim raid1 = New CompositeBlock
                raid1.LoadID()
                ret = raid1
            Case DiskKind.Raid5
                Dim raid5 = New Raid5Array
                DirectCast(raid5, Layouts).LoadID()
                ret = raid5
            Case DiskKind.Raid6
                Dim raid6 = New Raid6Volume
                raid6.LoadID()
                ret = raid6
            Case DiskKind.RaidSpan
                Dim span = New SpannedVolume
                span.LoadID()
                ret = span
            Case DiskKind.CustomRaid
                Dim custom = New StripedVolume
                custom.LoadID()
                ret = custom
            Case DiskKind.BtrfsMapper
                Dim btrfs = New BlockMerger.MergeResult
                btrfs.LoadID()
                ret = btrfs
            Case DiskKind.DmThin
                Dim thin = New ThinVolume
                thin.LoadID()
                ret = thin
            Case DiskKind.DmSnap
                Dim snap = New PageMap
                snap.LoadID()
                ret = snap
            Case DiskKind.SynologyCached
                Dim cached = New PartitionTableWriter
                cached.LoadID()
                ret = cached
            Case Else
                TraceLog.LogMessage(StringResolver.Lookup(-2108137971), uType, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Throw New NotImplementedException(String.Format(StringResolver.Lookup(-2108137741), uType))
        End Select

        ' A rebuilt device whose computed signature differs from the stored one is replaced by the
        ' same 1024-byte DiskSegment placeholder used for a missing disk; the mismatch is logged
        ' with both signatures.
        If Not SizeFormatter.ByteArraysEqual(ret.Signature, storedSignature) Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108137772), uType, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108137800), BitConverter.ToString(storedSignature), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108137845), BitConverter.ToString(ret.Signature), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ret = New DiskSegment(1024)
        End If
        ret.ViewGroup = group
        TraceLog.WriteToFile(StringResolver.Lookup(-2108141210), uType, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Return ret
    End Function

    Friend Sub OnBeforeStats()
    End Sub

    ''' <summary>
    ''' Clears every block-size tracker under the statistics lock. TryReadCached calls it after each
    ''' re-evaluation, so each period is scored on its own reads.
    ''' </summary>
    Friend Sub FlushStatistics()
        SyncLock ReadProgressReportLock
            For i = 0 To readStats.Count - 1
                readStats(i).Reset()
            Next
        End SyncLock
    End Sub

    Private Sub ProgressReporting_PurgeOldData()
    End Sub

    ''' <summary>
    ''' Picks the tracker with the highest score as the new cache block size. Ties keep the earlier,
    ''' smaller size because the comparison is strict. The sub-size hit ratios are logged and the
    ''' counters reset either way.
    ''' </summary>
    Private Sub RaiseAndReset()
        Dim largestSize = ReportedDataBlockSize
        Dim largestSizeReportingProbability As Double = Double.MinValue
        For Each l In readStats
            Dim level_p = l.GetScore()
            If level_p > largestSizeReportingProbability Then
                largestSizeReportingProbability = level_p
                largestSize = l._blockSize
            End If
        Next
        If ReportedDataBlockSize = largestSize Then
            If readStatCallCount > 0 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108141187), Me, SizeFormatter.FormatSize(ReportedDataBlockSize), readStatSubSizeCallCount / readStatCallCount, readStatSubSizeNotFoundCallCount / readStatCallCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
            readStatSubSizeCallCount = 0
            readStatSubSizeNotFoundCallCount = 0
            readStatCallCount = 0
            Exit Sub
        End If
        If readStatCallCount > 0 Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108141299), Me, SizeFormatter.FormatSize(ReportedDataBlockSize), SizeFormatter.FormatSize(largestSize), readStatSubSizeCallCount / readStatCallCount, readStatSubSizeNotFoundCallCount / readStatCallCount, Nothing, Nothing, Nothing, Nothing, Nothing)
        Else
            TraceLog.WriteToFile(StringResolver.Lookup(-2108141145), Me, SizeFormatter.FormatSize(ReportedDataBlockSize), SizeFormatter.FormatSize(largestSize), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        readStatSubSizeCallCount = 0
        readStatSubSizeNotFoundCallCount = 0
        readStatCallCount = 0
        ReportedDataBlockSize = largestSize
        ' Cached blocks have the old size, and recycled tail blocks would keep it, so the cache is
        ' emptied to make new blocks use the new size.
        cachedReads.Clear()
    End Sub

    ''' <summary>
    ''' Serves reads no longer than ReportedDataBlockSize from an LRU list of blocks, each read
    ''' starting at the missed request's own offset. Longer reads go straight to the device outside
    ''' the lock and are timed. Each call is also fed to all block-size trackers, which trigger a
    ''' re-evaluation every 300 seconds.
    ''' </summary>
    Friend Function TryReadCached(offset As Long, buffer As Byte(), length As Long, index As Integer, flags As Integer) As Boolean
        SyncLock ReadProgressReportLock
            For i = 0 To readStats.Count - 1
                readStats(i).Record(offset, length)
            Next
            SyncLock globallockobject
                Dim msAge = Date.UtcNow.Subtract(lastPatternChangePrint)
                If msAge.TotalSeconds >= 300 Then
                    RaiseAndReset()
                    ProgressReporting_PurgeOldData()
                    OnBeforeStats()
                    FlushStatistics()
                    lastPatternChangePrint = Date.UtcNow
                End If
            End SyncLock
            readStatCallCount += 1
            If length <= ReportedDataBlockSize Then
                For i = 0 To cachedReads.Count - 1
                    Dim an = cachedReads(i)
                    ' A hit needs the whole request inside one block. Example with 64 KiB blocks:
                    ' a miss at 10,000 loads 65,536 bytes from 10,000, so a later 8 KiB read at
                    ' 60,000, ending at 68,192, is a hit copied from position 50,000 in the block.
                    If offset >= an._windowStart AndAlso offset + length <= an._windowStart + an._data.Length Then
                        Dim look = offset - an._windowStart
                        Array.Copy(an._data, look, buffer, index, length)
                        If i <> 0 Then
                            cachedReads.RemoveAt(i)
                            cachedReads.Insert(0, an)
                        End If
                        readStatSubSizeCallCount += 1
                        Return True
                    End If
                Next

                Dim i2 As CachedBlock
                ' When the list holds 512 blocks, the least recently used block is reused for the
                ' new read.
                If cachedReads.Count >= 512 Then
                    i2 = cachedReads(cachedReads.Count - 1)
                    cachedReads.RemoveAt(cachedReads.Count - 1)
                Else
                    i2 = New CachedBlock(ReportedDataBlockSize)
                End If

                ' A failed block read falls back to reading only the requested range. The block
                ' taken for it is not put back into the list.
                If Not ReadFromSourceStorageRawProfiler(offset, i2._data, i2._data.Length, 0, flags) Then
                    Return ReadFromSourceStorageRawProfiler(offset, buffer, length, index, flags)
                End If

                i2._windowStart = offset
                Array.Copy(i2._data, 0, buffer, index, length)
                cachedReads.Insert(0, i2)
                Return True
            End If
            ' Counts requests longer than the cache block size, which RaiseAndReset logs as a
            ' share of all calls.
            readStatSubSizeNotFoundCallCount += 1
        End SyncLock
        Dim watch As New Stopwatch()
        watch.Start()
        Try
            Return ReadFromSourceStorageRawProfiler(offset, buffer, length, index, flags)
        Finally
            ' The sample is recorded in Finally, so it is taken even when the read throws.
            If length <= 524288 Then
                Dim elapsedMs = watch.Elapsed.TotalMilliseconds
                SyncLock ReadProgressReportLock
                    Dim stats As RunningStats = Nothing
                    If Not UnmatchingSamples.TryGetValue(length, stats) Then
                        stats = New RunningStats()
                        UnmatchingSamples.Add(length, stats)
                    End If
                    stats._count += 1
                    stats._sum += elapsedMs
                    stats._sumOfSquares += elapsedMs * elapsedMs
                End SyncLock
            End If
        End Try
    End Function

    ''' <summary>
    ''' Backing store for DisplayRaidCues. Nothing means not yet scanned, and setting it raises two
    ''' PropertyChanged notifications.
    ''' </summary>
    Private Property RescueInfo As String
        Get
            Return lastCrashMessage
        End Get
        Set(value As String)
            lastCrashMessage = value
            RaisePropertyChanged(StringResolver.Lookup(-2108141159))
            RaisePropertyChanged(StringResolver.Lookup(-2108141449))
        End Set
    End Property

    ''' <summary>
    ''' Pins the array and marshals the bytes at offset into the existing class instance target. The
    ''' assert requires that the structure's marshalled size fits before the end of the array.
    ''' </summary>
    Private Shared Sub ReadStructure(Of T As Class)(data() As Byte, offset As Long, target As T)
        Trace.Assert(data.Length >= offset + Marshal.SizeOf(target))
        Dim handle = GCHandle.Alloc(data, GCHandleType.Pinned)
        Dim address = handle.AddrOfPinnedObject()
        Marshal.PtrToStructure(New IntPtr(address.ToInt64() + offset), target)
        handle.Free()
    End Sub

    ''' <summary>
    ''' Matches an 8-byte ASCII tag, then a FixedRecord whose Code repeats the tag and whose
    ''' FirstWordSwapped is 2. A match is reported on the first member of a CombinedPartition, or
    ''' else on this device. Any exception, such as a range past the array, is swallowed.
    ''' </summary>
    Private Sub CheckFixedRecordAt(dataBlock() As Byte, offset As Long)
        Try
            Dim look = System.Text.Encoding.ASCII.GetString(dataBlock, CInt(offset), 8)
            If look <> StringResolver.Lookup(-2108058760) Then Return
            Dim h As New FixedRecord
            ReadStructure(dataBlock, offset, h)
            If h.Code <> StringResolver.Lookup(-2108058760) OrElse h.FirstWordSwapped <> 2 Then Return
            If TypeOf Me Is CombinedPartition Then
                DirectCast(Me, CombinedPartition).Members(0).RescueInfo = StringResolver.Lookup(-2108141355)
            Else
                Me.RescueInfo = StringResolver.Lookup(-2108141355)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only a first byte of &amp;HFC or &amp;HA9 leads on. The same bytes are then marshalled as
    ''' both header types, and when both are valid the VolumeHeader label is the one kept.
    ''' </summary>
    Private Sub CheckRaidHeaderAt(dataBlock() As Byte, offset As Long)
        Try
            If dataBlock(CInt(offset)) <> &HFC AndAlso dataBlock(CInt(offset)) <> &HA9 Then Return
            Dim candidate As New FileEntryHeader
            Dim header As New VolumeHeader
            ReadStructure(dataBlock, offset, candidate)
            ReadStructure(dataBlock, offset, header)
            Dim ok1 = candidate.IsValid
            If ok1 Then Me.RescueInfo = String.Format(StringResolver.Lookup(-2108141319), candidate.Label)
            If header.IsValid Then Me.RescueInfo = String.Format(StringResolver.Lookup(-2108141319), header.Label)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Compares the 8-byte values at offset and at offset plus 24 with two fixed constants. There
    ''' is no exception handling, so callers pass offsets at least 32 bytes before the end.
    ''' </summary>
    Private Sub CheckMetadataSignatureAt(dataBlock() As Byte, offset As Long)
        Dim qh = BitConverter.ToUInt64(dataBlock, CInt(offset))
        Dim qh2 = BitConverter.ToUInt64(dataBlock, CInt(offset + 24))
        If qh = 4994016225798537548UL AndAlso qh2 = 3544385821581596236UL Then Me.RescueInfo = StringResolver.Lookup(-2108141402)
    End Sub

    ''' <summary>
    ''' When the signature equals the first constant its bytes are reversed before the comparison;
    ''' any other value is compared as read.
    ''' </summary>
    Private Shared Function IsPackedRecordMagic(record As PackedRecord) As Boolean
        Dim magic = record.Signature
        Dim value As UInteger
        If record.Signature = 299766238UI Then
            Dim raw = BitConverter.GetBytes(magic)
            value = BitConverter.ToUInt32(New Byte() {raw(3), raw(2), raw(1), raw(0)}, 0)
        Else
            value = magic
        End If
        Return value = 3725712913UI
    End Function

    ''' <summary>
    ''' Scanned once: the first 256 KiB are checked for the marker types, then, if none matched, the
    ''' last 256 KiB. The result, or an empty string, stays in RescueInfo, so later reads return it
    ''' without reading the device again.
    ''' </summary>
    Public Property DisplayRaidCues As String
        Get
            If RescueInfo Is Nothing Then
                Try
                    Dim dataBlock(1024 * 256 - 1) As Byte
                    Me.TryReadCached(0, dataBlock, dataBlock.Length, 0, 0)
                    Dim quickScanMark = dataBlock.Length - 4096
                    ' Positions 0 to 258,048 in steps of 512, which is 505 probes; the last 4 KiB
                    ' of the block is not probed here.
                    For i = 0 To quickScanMark Step 512
                        CheckFixedRecordAt(dataBlock, i)
                    Next

                    CheckRaidHeaderAt(dataBlock, 0)
                    CheckRaidHeaderAt(dataBlock, 4096)

                    CheckMetadataSignatureAt(dataBlock, 512)
                    CheckMetadataSignatureAt(dataBlock, 4096)

                    If Me.RescueInfo IsNot Nothing Then Exit Try

                    ' On a device smaller than 256 KiB this offset is negative, and the part
                    ' before zero is filled with the fill pattern by the read path.
                    Me.TryReadCached(Me.GetSize() - dataBlock.Length, dataBlock, dataBlock.Length, 0, 0)
                    quickScanMark = dataBlock.Length - 4096
                    For i = 0 To quickScanMark Step 512
                        CheckRaidHeaderAt(dataBlock, i)
                    Next
                    CheckFixedRecordAt(dataBlock, dataBlock.Length - 512)
                    CheckFixedRecordAt(dataBlock, dataBlock.Length - 4096)

                    If Not TypeOf Me Is Views.PartitionGroup Then
                        Dim record As New PackedRecord
                        ' Probes the 64 sectors at the end of the last 256 KiB, from 512 bytes
                        ' before the end back to 32 KiB before it.
                        For pass = 1 To 64
                            Dim look = dataBlock.Length - pass * 512
                            ReadStructure(dataBlock, look, record)
                            If IsPackedRecordMagic(record) Then
                                RescueInfo = StringResolver.Lookup(-2108141496)
                                Exit Try
                            End If
                        Next
                    End If

                    Dim s As String = String.Empty
                    If PartitionTableWriter.HasCacheMetadata(Me, s) Then Me.RescueInfo = String.Format(StringResolver.Lookup(-2108141479), s)
                Catch ex As Exception
                    TraceLog.LogMessage(StringResolver.Lookup(-2108141512), ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End Try
            End If
            ' An empty string marks the scan as done with no finding. RaidCuesVisibility treats it
            ' as Collapsed.
            If Me.RescueInfo Is Nothing Then Me.RescueInfo = String.Empty
            Return RescueInfo
        End Get
        Set(value As String)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Property RaidCuesVisibility As System.Windows.Visibility
        Get
            If Me.DisplayRaidCues = String.Empty Then Return System.Windows.Visibility.Collapsed
            Return System.Windows.Visibility.Visible
        End Get
        Set(value As System.Windows.Visibility)
            Throw New NotSupportedException()
        End Set
    End Property

    Friend Overridable Function IsRecognizedFlag() As Boolean
        Return _isRecognized
    End Function

    ''' <summary>
    ''' True when any partition, searched recursively, reports true, or when DisplayName contains
    ''' the marker text.
    ''' </summary>
    Friend Overridable Function HasUnreadablePartition() As Boolean
        Dim i As Integer
        For i = 0 To Me.Partitions.Count - 1
            If Me.Partitions(i).HasUnreadablePartition() Then Return True
        Next
        Return Me.DisplayName.Contains(StringResolver.Lookup(-2108141392))
    End Function

    Public Property FilesystemTypeName() As String
        Get
            Return _filesystemTypeName
        End Get
        Set(value As String)
            _filesystemTypeName = value
        End Set
    End Property

    Friend Overridable ReadOnly Property IsMounted As Boolean
        Get
            Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "&t55UT:VT]", New Object() {Me}), Boolean)
        End Get
    End Property

    Friend Overridable Sub UpdateSize(value As Long)
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "baY#fT:VU@", New Object() {Me, value})
    End Sub

    Friend Overridable Function GetTotalSize() As Long
        Return GetSize()
    End Function

    Friend Overridable Sub ReleaseMembers()
    End Sub

    Friend Overridable Function TryAcquireMembers() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Serves the reads queued on this device.
    ''' </summary>
    Friend Overridable Sub Synchronize()
        FlushPendingWrites()
    End Sub

    Friend Overridable Function GetSectorSize() As Long
        Return 512
    End Function

    ''' <summary>
    ''' Only validates the range; no device read happens here. The range is in range when it lies
    ''' within [0, size). Out of range, the whole request is filled only for devRoot.
    ''' </summary>
    Private Shared Function ReadData_NotSectorAligned(offset As Int64, buffer() As Byte, length As Int64, index As Long, isRoot As AccessMode, size As Int64) As Boolean
        Trace.Assert(buffer IsNot Nothing, StringResolver.Lookup(-2108060422))
        Trace.Assert(index >= 0, StringResolver.Lookup(-2108141435))
        Trace.Assert(index + length <= buffer.Length, StringResolver.Lookup(-2108141426))
        ' A zero-length request succeeds before the offset is checked, so even a negative offset
        ' passes when length is 0.
        If length = 0 Then Return True
        Trace.Assert(length > 0, StringResolver.Lookup(-2108141417))
        Dim outOfRange = False
        If offset < 0 Then
            outOfRange = True
        End If
        ' Example with size 1000: offset 900 and length 200 end at 1100, so the request is out of
        ' range and returns False, filling all 200 bytes only for devRoot.
        If offset + length > size Then
            outOfRange = True
        End If
        If outOfRange Then
            If isRoot = AccessMode.devRoot Then
                FillUnreadable(buffer, index, length)
            End If
            Return False
        Else
            Return True
        End If
    End Function

    Public Property DisplaySize() As String
        Get
            Return SizeFormatter.FormatSize(GetSize())
        End Get
        Set(value As String)
            Throw New InvalidOperationException()
        End Set
    End Property

    ''' <summary>
    ''' Same range check as TryReadFull, but bounded by GetWindowSize instead of GetSize.
    ''' </summary>
    Friend Function TryReadWindow(offset As Int64, buffer() As Byte, length As Int64, index As Integer, useBase As AccessMode) As Boolean
        Return ReadData_NotSectorAligned(offset, buffer, length, index, useBase, Me.GetWindowSize())
    End Function

    Friend Function TryReadFull(offset As Int64, buffer() As Byte, length As Int64, index As Integer, isRoot As AccessMode) As Boolean
        Return ReadData_NotSectorAligned(offset, buffer, length, index, isRoot, Me.GetSize())
    End Function

    ''' <summary>
    ''' Integer division drops a trailing partial sector: a size of 1001 bytes gives 1.
    ''' </summary>
    Friend Function GetSectorCount() As Long
        Return Me.GetSize() \ 512
    End Function

    Protected Sub ShowInListView(listView As System.Windows.Forms.ListView, addgroup As Integer, modelAndSize_Text As String, iodevInfo1_Text As String, spare_Text As String)
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "hOBq#T:VU8", New Object() {Me, listView, addgroup, modelAndSize_Text, iodevInfo1_Text, spare_Text})
    End Sub

    Friend Overridable Sub PopulateListView(listView As System.Windows.Forms.ListView)
        ShowInListView(listView, 0, StringResolver.Lookup(-2108141416), GetThisOrSourceDriveCompactPath(), String.Empty)
    End Sub

    Friend Function GetLogicalBlockSize() As Long
        Return _blockSize
    End Function

    Friend Function GetPhysicalBlockSize() As Long
        Return _physicalBlockSize
    End Function

    Friend Sub SetRange(offset As Long, hash As StreamingHashBase)
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "XIGWFT:VU5", New Object() {Me, offset, hash})
    End Sub

    ''' <summary>
    ''' Identifies the device across sessions: a hash of its detection key and its first 4 KiB,
    ''' kept until a write clears it.
    ''' </summary>
    Public ReadOnly Property Signature() As Byte()
        Get
            ' The 4096 bytes go through TryReadCached and its result is not checked; unread parts
            ' still feed the MD5 hash. The 16-byte hash is what WriteHeader stores and what
            ' ReadDisk compares.
            If _signatureCache Is Nothing Then
                Dim head(4095) As Byte
                TryReadCached(0, head, head.Length, 0, 0)
                Dim key = System.Text.Encoding.UTF8.GetBytes(GetDetectionKey())
                Using hash = System.Security.Cryptography.MD5.Create()
                    hash.TransformBlock(key, 0, key.Length, Nothing, 0)
                    hash.TransformFinalBlock(head, 0, head.Length)
                    _signatureCache = hash.Hash
                End Using
            End If
            Return _signatureCache
        End Get
    End Property

    Default Friend ReadOnly Property MatchesSignature(candidate As Byte()) As Boolean
        Get
            Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "URR[=T:VUP", New Object() {Me, candidate}), Boolean)
        End Get
    End Property

    Friend Function GetDescription() As String
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "*1N@`T:VUE", New Object() {Me}), String)
    End Function

    Friend Overridable Function GetBusType() As NativeMethods3.BusType
        Return _busType
    End Function

    Friend Overridable Sub SetBusType(value As NativeMethods3.BusType)
        _busType = value
    End Sub

    Public Overridable Property Serial As String
        Get
            Return String.Empty
        End Get
        Set(value As String)
            Throw New InvalidOperationException()
        End Set
    End Property

    Friend Overridable Function IsRangeUnreadable(offset As Long, length As Long) As Boolean
        Return False
    End Function

    Public Property BusTypeString() As String
        Get
            Return GetBusTypeName(CByte(GetBusType()))
        End Get
        Set(value As String)
            Throw New InvalidOperationException()
        End Set
    End Property

    Protected Shared Function GetBusTypeName(id As Byte) As String
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "fpS7qT:VV;", New Object() {id}), String)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

    Private Function ReadSpanEnd() As Int64
        Return spanBufferStartOffset + spanBufferLength
    End Function

    Friend Sub QueueRead(offset As Long, length As Long, buffer() As Byte, index As Long)
        QueueRead(offset, length, buffer, index, Nothing)
    End Sub

    ''' <summary>
    ''' Only the reference to buffer is stored, so the caller must keep the buffer and its range
    ''' untouched until the flag is set by FlushPendingWrites. A Nothing flag means no completion
    ''' signal.
    ''' </summary>
    Friend Sub QueueRead(offset As Long, length As Long, buffer() As Byte, index As Long, flag As BoolFlag)
        Dim pending = PendingWrite._pendingPool.Rent()
        pending.SlotOffset = offset
        pending.SlotSize = length
        pending.data = buffer
        pending.USlotOffset = index
        pending.writeStack = flag
        SyncLock slotsPending
            slotsPending.Add(pending)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Serves all queued requests in offset order. Requests lying wholly inside the span kept from
    ''' the previous flush are copied from it. The rest are read directly, or in runs of neighbours
    ''' merged into one read of at most 1 MiB. Each request's flag is set to the outcome of the read
    ''' that served it.
    ''' </summary>
    Friend Sub FlushPendingWrites()
        SyncLock slotsPending
            If slotsPending.Count = 0 Then
                Return
            End If
            For i = 0 To slotsPending.Count - 1
                pendingBytes += slotsPending(i).SlotSize
            Next
            slotsUpdates += 1
            pendingWriteCount += slotsPending.Count
            slotsPending.Sort()

            Dim served = 0
            While served < slotsPending.Count
                ' Requests served from the kept span are removed, so the pass advances only on a
                ' miss. Their flag is set True, because spanBuffer keeps only spans that read
                ' successfully.
                If slotsPending(served).SlotOffset < spanBufferStartOffset Or slotsPending(served).GetEndOffset() > ReadSpanEnd() Then
                    served += 1
                Else
                    slotsUsed += 1
                    Array.Copy(spanBuffer, slotsPending(served).SlotOffset - spanBufferStartOffset, slotsPending(served).data, slotsPending(served).USlotOffset, slotsPending(served).SlotSize)
                    If slotsPending(served).writeStack IsNot Nothing Then
                        slotsPending(served).writeStack.Value = True
                    End If
                    slotsPending.RemoveAt(served)
                End If
            End While

            Dim current = 0
            While current < slotsPending.Count
                ' When tracing is enabled, the method returns here with the unserved requests
                ' still queued.
                If Helpers.TraceEnabled Then
                    Return
                End If
                slotsNotUsed += 1
                Dim slot = slotsPending(current)
                ' A request of 1 MiB or more cannot fit spanBuffer and is read on its own.
                If slot.SlotSize >= spanSlotSize Then
                    Dim slotOk = TryReadCached(slot.SlotOffset, slot.data, slot.SlotSize, CInt(slot.USlotOffset), 0)
                    readBytes += slot.SlotSize
                    If slot.writeStack IsNot Nothing Then
                        slot.writeStack.Value = slotOk
                    End If
                    current += 1
                Else
                    slot = Nothing
                    Dim last = current
                    Dim startOffset = slotsPending(current).SlotOffset
                    Dim limit = startOffset + spanSlotSize
                    Dim endOffset = slotsPending(current).GetEndOffset()
                    ' A neighbour joins when it ends within 1 MiB of the run start and starts no
                    ' later than the previous end plus the previous size. Example: 4 KiB requests
                    ' at 0 and 4096 plus 8 KiB at 20,480 give one run [0, 8192), because 20,480 is
                    ' past 8192 + 4096 = 12,288.
                    While last + 1 < slotsPending.Count AndAlso slotsPending(last + 1).GetEndOffset() <= limit AndAlso slotsPending(last + 1).SlotOffset <= slotsPending(last).GetEndOffset() + slotsPending(last).SlotSize
                        endOffset = Math.Max(slotsPending(last + 1).GetEndOffset(), endOffset)
                        last += 1
                    End While
                    If last = current Then
                        Dim onlySlot = slotsPending(current)
                        Dim singleOk = TryReadCached(onlySlot.SlotOffset, onlySlot.data, onlySlot.SlotSize, CInt(onlySlot.USlotOffset), 0)
                        readBytes += onlySlot.SlotSize
                        If onlySlot.writeStack IsNot Nothing Then
                            onlySlot.writeStack.Value = singleOk
                        End If
                        onlySlot = Nothing
                    Else
                        Dim spanLength = endOffset - startOffset
                        Trace.Assert(spanLength <= spanSlotSize)
                        ' The merged span is read into spanBuffer and then copied to every request
                        ' in the run. The run's gaps are read too, and all requests share one
                        ' success flag.
                        Dim spanOk = TryReadCached(startOffset, spanBuffer, spanLength, 0, 0)
                        readBytes += spanLength
                        spanBufferStartOffset = startOffset
                        spanBufferLength = spanLength
                        For k = current To last
                            Dim item = slotsPending(k)
                            Array.Copy(spanBuffer, item.SlotOffset - startOffset, item.data, item.USlotOffset, item.SlotSize)
                            If item.writeStack IsNot Nothing Then
                                item.writeStack.Value = spanOk
                            End If
                            item = Nothing
                        Next
                        If Not spanOk Then
                            spanBufferStartOffset = 0
                            spanBufferLength = 0
                        End If
                    End If
                    current = last + 1
                End If
            End While
            ' Hands the PendingWrite objects back to their pool once all are served.
            PendingWrite._pendingPool.ReturnRange(slotsPending)
        End SyncLock
    End Sub

    Friend Sub NotifyStarted()
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "E132^T:VTN", New Object() {Me})
    End Sub

    Friend Sub NotifyStopped()
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "-CU?iT:VTt", New Object() {Me})
    End Sub

    ''' <summary>
    ''' Sums the counters without taking _statsLock, so values updated by other threads at that
    ''' moment may be missed.
    ''' </summary>
    Friend Shared Function SumBytesTransferred(devices As IList(Of StorageDevice2)) As Long
        Dim total As Long = 0
        For i = 0 To devices.Count - 1
            total += devices(i)._bytesTransferred
        Next
        Return total
    End Function

    Friend Shared Function SumElapsed(devices As IList(Of StorageDevice2)) As TimeSpan
        Dim ticks As Long = 0
        For i = 0 To devices.Count - 1
            ticks += devices(i)._totalElapsed.Ticks
        Next
        Return New TimeSpan(ticks)
    End Function

    ''' <summary>
    ''' Adds one timed operation under _statsLock, tracking the total, the maximum, and operations
    ''' over 750 ms as slow.
    ''' </summary>
    Protected Sub RecordElapsed(elapsed As TimeSpan)
        SyncLock _statsLock
            _totalElapsed = _totalElapsed.Add(elapsed)
            Dim elapsedMs = elapsed.TotalMilliseconds
            If elapsedMs > _maxElapsedMs Then
                _maxElapsedMs = elapsedMs
            End If
            If elapsedMs > 750 Then
                _slowCount += 1
            End If
            _operationCount += 1
        End SyncLock
    End Sub

    Public Property DisplayMountPointName As String = String.Empty

    Public Property DisplayDetectedBootSector As String
        Get
            If _detectedBootSector Is Nothing Then Return String.Empty
            Return String.Format(StringResolver.Lookup(-2108141038), _detectedBootSector.GetName())
        End Get
        Set(value As String)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Property FilesystemTypeForFilter() As String
        Get
            Return If(_detectedBootSector Is Nothing, StringResolver.Lookup(-2108065165), _detectedBootSector.GetName())
        End Get
        Set(value As String)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Property Partitions As System.Collections.ObjectModel.ObservableCollection(Of Views.PartitionGroup) = New System.Collections.ObjectModel.ObservableCollection(Of Views.PartitionGroup)()
    Public Property PartitionsView As System.Windows.Data.CollectionViewSource

    Public Property Self As Object
        Get
            Return Me
        End Get
        Set(value As Object)
            Throw New InvalidOperationException()
        End Set
    End Property

    Public Property SerialVisibility As System.Windows.Visibility
        Get
            If String.IsNullOrWhiteSpace(Serial) Then Return System.Windows.Visibility.Hidden
            Return System.Windows.Visibility.Visible
        End Get
        Set(value As System.Windows.Visibility)
            Throw New InvalidOperationException()
        End Set
    End Property

    Public Property SmartData As System.Collections.ObjectModel.ObservableCollection(Of SmartAttribute) = New System.Collections.ObjectModel.ObservableCollection(Of SmartAttribute)()
    Public Property NvmeData As System.Collections.ObjectModel.ObservableCollection(Of Views.ExportStatistic) = New System.Collections.ObjectModel.ObservableCollection(Of Views.ExportStatistic)()
    Public Property SmartLog As System.Collections.ObjectModel.ObservableCollection(Of Views.SmartLogEntry) = New System.Collections.ObjectModel.ObservableCollection(Of Views.SmartLogEntry)()

    ''' <summary>
    ''' Any attribute below a nonzero threshold returns ErrorBrush at once. Otherwise a nonzero raw
    ''' value for ID 5, 197 or 198 gives CriticalBrush, and anything else gives DefaultBrush.
    ''' </summary>
    Public Property SmartFailureColor As System.Windows.Media.Brush
        Get
            Dim oldValue As System.Windows.Media.Brush = DisplayHelpers.DefaultBrush
            For Each smartItem In SmartData
                If smartItem.Threshold > 0 AndAlso smartItem.Value < smartItem.Threshold Then
                    Return DisplayHelpers.ErrorBrush
                End If
                Select Case smartItem.ID
                    Case 5
                        If smartItem.RawValue > 0 Then
                            oldValue = DisplayHelpers.CriticalBrush
                        End If
                    Case 197
                        If smartItem.RawValue > 0 Then
                            oldValue = DisplayHelpers.CriticalBrush
                        End If
                    Case 198
                        If smartItem.RawValue > 0 Then
                            oldValue = DisplayHelpers.CriticalBrush
                        End If
                End Select
            Next
            Return oldValue
        End Get
        Set(value As System.Windows.Media.Brush)
            Throw New InvalidOperationException()
        End Set
    End Property

    Public Property SmartFailureVisibility As System.Windows.Visibility
        Get
            If SmartData.Count = 0 Then Return System.Windows.Visibility.Collapsed
            ' Compares by reference, so it relies on SmartFailureColor returning the shared
            ' DefaultBrush instance itself when nothing is flagged.
            If SmartFailureColor Is DisplayHelpers.DefaultBrush Then Return System.Windows.Visibility.Collapsed
            Return System.Windows.Visibility.Visible
        End Get
        Set(value As System.Windows.Visibility)
            Throw New InvalidOperationException()
        End Set
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property IsChecked() As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            ' The event fires only on an actual change, so setting the same value twice raises
            ' nothing.
            If _isChecked <> value Then
                _isChecked = value
                RaisePropertyChanged(StringResolver.Lookup(-2108078363))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pooled item carrying the completion flag used by the queued-read protocol. The flag is
    ''' cleared in ResetState, so a rented item starts as not done.
    ''' </summary>
    Friend NotInheritable Class PooledFlagItem
        Inherits PooledItem

        Friend _flags As New BoolFlag() With {.Value = False}

        Friend Shared _pool As New ObjectPool(Of PooledFlagItem)(StringResolver.Lookup(-2108139376))

        Protected Overrides Sub ResetState()
            _flags.Value = False
        End Sub

        Protected Overrides Sub OnRelease()
        End Sub

        Protected Overrides Function GetPoolSize() As Long
            Return 64
        End Function
    End Class

    ''' <summary>
    ''' Routes the IResettable and CacheItem interface members to protected overridable methods, so
    ''' each pooled type implements only those.
    ''' </summary>
    Friend MustInherit Class PooledItem
        Implements IResettable, CacheItem

        Protected MustOverride Sub ResetState()

        Protected MustOverride Sub OnRelease()

        Protected MustOverride Function GetPoolSize() As Long

        Protected Sub New()
        End Sub

        Private Sub IResettable_ResetState() Implements IResettable.Reset
            ResetState()
        End Sub

        Private Sub IResettable_OnRelease() Implements IResettable.RefreshFromPool
            OnRelease()
        End Sub

        Private Function CacheItem_GetPoolSize() As Long Implements CacheItem.GetByteSize
            Return GetPoolSize()
        End Function
    End Class

    ''' <summary>
    ''' Fits a weighted straight line by least squares, solving the 2 by 2 normal equations.
    ''' </summary>
    Private NotInheritable Class LinearSolver

        Private Shared Function ResolveCoordinateMatrix2(coordinateMatrix As Double(,), resultVector As Double()) As Double()
            Dim determinant As Double = coordinateMatrix(0, 0) * coordinateMatrix(1, 1) - coordinateMatrix(0, 1) * coordinateMatrix(1, 0)
            ' A near-zero determinant, for example when all X values are equal, has no unique line
            ' and throws.
            If Math.Abs(determinant) < 0.000000000001 Then
                Throw New InvalidOperationException(StringResolver.Lookup(-2108138652))
            End If
            ' Cramer's rule for solving linear equations
            Dim x As Double = resultVector(0) * coordinateMatrix(1, 1) - coordinateMatrix(0, 1) * resultVector(1)
            Dim y As Double = coordinateMatrix(0, 0) * resultVector(1) - resultVector(0) * coordinateMatrix(1, 0)

            Return {x / determinant, y / determinant}
        End Function

        ''' <summary>
        ''' Returns intercept then slope. Example: points (0, 1) and (1, 3) with weight 1 give sums
        ''' 2, 1, 4, 1 and 3 and determinant 1, so the intercept is 1 and the slope is 2. It needs
        ''' equal-length lists with at least two points.
        ''' </summary>
        Friend Shared Function FitWeightedLine(Xvals As List(Of Double), Yvals As List(Of Double), Weights As List(Of Double)) As Double()
            Trace.Assert(Xvals.Count = Yvals.Count AndAlso Xvals.Count = Weights.Count, StringResolver.Lookup(-2108138679))
            Trace.Assert(Xvals.Count >= 2, StringResolver.Lookup(-2108138689))
            Dim sum_Weight As Double = 0, sum_WeightXval As Double = 0, sum_Weightyval As Double = 0, sum_WeightXval2 As Double = 0, sum_WeightXvalyval As Double = 0

            Dim i As Integer

            For i = 0 To Xvals.Count - 1
                ' Weights must be non-negative; zero is allowed and drops the point from the sums.
                If Weights(i) < 0 Then Throw New ArgumentException(StringResolver.Lookup(-2108138516))
                sum_Weight += Weights(i)
                sum_WeightXval += Weights(i) * Xvals(i)
                sum_Weightyval += Weights(i) * Yvals(i)
                sum_WeightXval2 += Weights(i) * Xvals(i) * Xvals(i)
                sum_WeightXvalyval += Weights(i) * Xvals(i) * Yvals(i)
            Next

            Dim leastSquareCoordinateMatrix As Double(,) = New Double(,) {{sum_Weight, sum_WeightXval}, {sum_WeightXval, sum_WeightXval2}}
            Dim rmnbVector() As Double = {sum_Weightyval, sum_WeightXvalyval}

            Return ResolveCoordinateMatrix2(leastSquareCoordinateMatrix, rmnbVector)
        End Function

    End Class

    ''' <summary>
    ''' One queued read: device offset, byte count, and the target buffer and index, with an
    ''' optional completion flag. Instances come from _pendingPool and are returned by
    ''' FlushPendingWrites.
    ''' </summary>
    Friend NotInheritable Class PendingWrite
        Implements IComparable(Of PendingWrite), IResettable, CacheItem

        Friend SlotOffset As Long

        Friend SlotSize As Long

        Friend USlotOffset As Long

        Friend data() As Byte

        Friend writeStack As BoolFlag

        Friend Shared ReadOnly _pendingPool As New ObjectPool(Of PendingWrite)(StringResolver.Lookup(-2108139403))

        Friend Function GetEndOffset() As Long
            Return SlotOffset + SlotSize
        End Function

        ''' <summary>
        ''' Orders by device offset only, which is what FlushPendingWrites' sort and run merging
        ''' depend on.
        ''' </summary>
        Public Function CompareTo(other As PendingWrite) As Integer Implements IComparable(Of PendingWrite).CompareTo
            Return SlotOffset.CompareTo(other.SlotOffset)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108139400), SlotOffset, SlotSize, USlotOffset)
        End Function

        ''' <summary>
        ''' Drops the buffer and flag references so a pooled instance does not keep them alive.
        ''' </summary>
        Private Sub ResetState() Implements IResettable.Reset
            SlotOffset = 0
            SlotSize = 0
            USlotOffset = 0
            data = Nothing
            writeStack = Nothing
        End Sub

        Private Sub OnRelease() Implements IResettable.RefreshFromPool
        End Sub

        Private Function GetPoolSize() As Long Implements CacheItem.GetByteSize
            Return 64
        End Function

    End Class

    ''' <summary>
    ''' One cache block: its bytes were read starting at device offset _windowStart. The size comes
    ''' from ReportedDataBlockSize and must fit an Integer.
    ''' </summary>
    Private NotInheritable Class CachedBlock

        Friend _windowStart As Long

        Friend _data() As Byte

        Public Sub New(size As Long)
            _data = New Byte(CInt(size - 1)) {}
        End Sub

    End Class

    ''' <summary>
    ''' Running count, sum and sum of squares of timings, enough to derive the mean and variance
    ''' without keeping the samples.
    ''' </summary>
    Private NotInheritable Class RunningStats

        Friend _count As Long

        Friend _sum As Double

        Friend _sumOfSquares As Double

        Friend Function GetVariance() As Double
            If _count = 0 Then
                Return 0
            End If
            ' Population variance as the mean of the squares minus the square of the mean. Samples
            ' of 2 and 4 ms give 10 minus 9, which is 1.
            Dim avg = _sum / _count : Return (_sumOfSquares / _count - avg * avg)
        End Function

        Private Function GetStdDev() As Double
            Return Math.Sqrt(GetVariance())
        End Function

        Private Function GetStdErr() As Double
            If _count = 0 Then Return 0
            Return GetStdDev() / Math.Sqrt(CType(_count, Double))
        End Function

        ''' <summary>
        ''' Equals count divided by variance. It returns Double.MaxValue when the deviation is 0,
        ''' which includes a count of 0.
        ''' </summary>
        Friend Function GetPrecision() As Double
            If GetStdDev() = 0 Then Return Double.MaxValue
            Return 1 / (GetStdErr() * GetStdErr())
        End Function

    End Class

    ''' <summary>
    ''' Mutable Boolean holder shared between a queued request and its caller, so FlushPendingWrites
    ''' can report completion. The operators let it be used directly in Boolean expressions.
    ''' </summary>
    Friend NotInheritable Class BoolFlag
        Implements IResettable, CacheItem

        Friend Value As Boolean

        Friend Shared _pool As New ObjectPool(Of BoolFlag)(StringResolver.Lookup(-2108139351))

        Public Sub New()
        End Sub

        Friend Sub New(initial As Boolean)
            Value = initial
        End Sub

        Public Shared Widening Operator CType(flag As BoolFlag) As Boolean
            Return flag.Value
        End Operator

        Public Shared Operator Not(flag As BoolFlag) As Boolean
            Return Not flag.Value
        End Operator

        Public Shared Operator And(flag As BoolFlag, other As Boolean) As Boolean
            Return flag.Value And other
        End Operator

        Public Shared Operator And(other As Boolean, flag As BoolFlag) As Boolean
            Return other And flag.Value
        End Operator

        Public Overrides Function ToString() As String
            If Not Value Then
                Return StringResolver.Lookup(-2108139332)
            End If
            Return StringResolver.Lookup(-2108139390)
        End Function

        Public Sub ResetState() Implements IResettable.Reset
        End Sub

        ''' <summary>
        ''' The value is cleared in the RefreshFromPool hook; the Reset hook leaves it unchanged.
        ''' </summary>
        Public Sub OnRelease() Implements IResettable.RefreshFromPool
            Value = False
        End Sub

        Public Function GetPoolSize() As Long Implements CacheItem.GetByteSize
            Return 32
        End Function

    End Class

    ''' <summary>
    ''' Simulates an LRU cache of up to 512 windows of _blockSize bytes, counting bytes that would
    ''' be read and hits that reorder the list, so GetScore can compare block sizes.
    ''' </summary>
    Private NotInheritable Class BlockSizeTracker

        Private _owner As StorageDevice2
        Friend _blockSize As Long
        Private _requests As Long
        Private _reorders As Long
        Private _requestedBytes As Long
        Private _readBytes As Long
        Private _recentOffsets As List(Of Long)

        Public Sub New(owner As StorageDevice2, blockSize As Long)
            _recentOffsets = New List(Of Long)(512)
            _owner = owner
            _blockSize = blockSize
        End Sub

        ''' <summary>
        ''' Requests longer than the block bypass the cache and count their own length as read. A
        ''' miss adds a window starting at the request offset and counts one whole block as read.
        ''' </summary>
        Friend Sub Record(offset As Long, length As Long)
            _requests += 1
            _requestedBytes += length
            If length > _blockSize Then
                _readBytes += length
                Return
            End If
            Dim found = -1
            For i = 0 To _recentOffsets.Count - 1
                Dim start = _recentOffsets(i)
                Dim finish = start + _blockSize
                If offset >= start AndAlso offset + length <= finish Then
                    found = i
                    Exit For
                End If
            Next
            ' A hit on the front window changes nothing; only hits further back move to the front
            ' and count as reorders.
            If found >= 0 Then
                If found > 0 Then
                    Dim hit = _recentOffsets(found)
                    _recentOffsets.RemoveAt(found)
                    _recentOffsets.Insert(0, hit)
                    _reorders += 1
                    Return
                End If
            Else
                If _recentOffsets.Count >= 512 Then
                    _recentOffsets.RemoveAt(_recentOffsets.Count - 1)
                End If
                _recentOffsets.Insert(0, offset)
                _readBytes += _blockSize
            End If
        End Sub

        Friend Sub LogStats()
            Dim hitScore = _reorders * 20.0
            Dim byteScore = (_requestedBytes - _readBytes) * 0.0000095367431640625
            TraceLog.WriteToFile(StringResolver.Lookup(-2108139475), _owner, SizeFormatter.FormatSize(_blockSize), CDbl(_requests - _reorders) / CDbl(_requests), CDbl(_readBytes) / CDbl(_requestedBytes), hitScore, byteScore, hitScore + byteScore, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Each reorder is worth 20. Bytes requested minus bytes read are scaled so that 1 MiB is
        ''' worth 10, and the score is negative when whole-block reads exceed requests. Example: 100
        ''' missed 4 KiB reads at 64 KiB give 409,600 minus 6,553,600 bytes, about -58.6.
        ''' </summary>
        Friend Function GetScore() As Double
            Dim hitScore = _reorders * 20.0
            Dim byteScore = (_requestedBytes - _readBytes) * 0.0000095367431640625
            Return hitScore + byteScore
        End Function

        Friend Sub Reset()
            _requests = 0
            _reorders = 0
            _requestedBytes = 0
            _readBytes = 0
            _recentOffsets.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' How AttachChild opens a device, and whether an out-of-range read fills the buffer. Opening
    ''' for reading is 0, the only mode MappedFileSource accepts.
    ''' </summary>
    Friend Enum AccessMode
        None = 0
        Normal = 0
        Read = 0
        Write = 1
        ReadWriteOnly = 2
        VmdkExtent = 3
        devRoot = 4
    End Enum

    Friend Enum AccessMode2
        None = 0
    End Enum

    ''' <summary>
    ''' Read from settings as an integer by RunDataRescueStep1; only RestartHidden hides the window
    ''' and only RestartCopyEm changes the program.
    ''' </summary>
    Friend Enum UnusedAreaRescueProcedure
        RestartHidden = 0
        RestartNormal = 1
        RestartCopyEm = 2
    End Enum

    ''' <summary>
    ''' Written by WriteHeader as a single byte, so these values must stay fixed for saved headers
    ''' to load. ReadDisk handles only some kinds and throws NotImplementedException for the rest.
    ''' </summary>
    Friend Enum DiskKind As Byte
        PhysicalDisk = 0
        LogicalDisk = 1
        VmdkKdmv = 2
        VmdkCowd = 3
        MultifileVmdk = 4
        Vhd = 5
        Vhdx = 6
        RawImage = 7
        IndexedImage = 8
        E01 = 9
        SimplePartition = 10
        ReconstructedDisk = 11
        RaidSpan = 12
        Raid0 = 13
        Raid1 = 14
        Raid1E = 15
        Raid5 = 16
        Raid6 = 17
        CustomRaid = 18
        DmSnap = 19
        DmThin = 20
        SynologyCached = 21
        MissingDisk = 22
        Encrypted = 23
        BtrfsMapper = 24
        RefsMapper = 25
    End Enum

End Class
