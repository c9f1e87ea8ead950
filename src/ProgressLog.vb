''' <summary>
''' Forwards progress values and formatted log messages to the script host dispatcher, and tracks
''' long-running work through ProgressTracker. A tracker records its start time, process CPU time
''' and the summed byte and elapsed counters of its storage devices when it is built. Each
''' UpdateProgress call then clamps and reports the fraction. When the whole percent rises, it also
''' estimates total minutes and computes throughput, device busy share and CPU load since the
''' previous sample, then resets those baselines. All updates to one tracker run under that
''' tracker's lock, so concurrent callers cannot interleave reading and resetting the baselines.
''' </summary>
Friend Module ProgressLog

    Private ReadOnly _syncRoot As SizeFormatter.LockHandle = New SizeFormatter.LockHandle()
    Private _lastTaskName As String = String.Empty
    Private _lastValue As Double = -1.0

    ''' <summary>
    ''' Packs the format first, then its three arguments, into one array that goes to the
    ''' dispatcher's csh call together with a looked-up string; unused arguments travel as Nothing.
    ''' </summary>
    Friend Sub WriteLog(ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object)
        Dim args As Object() = {format, arg0, arg1, arg2}
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), StringResolver.Lookup(-2108067164), args)
    End Sub

    Friend Function ReadTag() As String
        ' DirectCast needs the returned object to already be a String; any other type throws
        ' InvalidCastException rather than being converted.
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "ELE5^T:VV$", Nothing), String)
    End Function

    Friend Function ReadValue() As Double
        ' As with ReadTag, the returned object must be a boxed Double, since DirectCast unboxes
        ' without converting from other numeric types.
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "&=JrRT:VV%", Nothing), Double)
    End Function

    Friend Sub ReportProgress(ByVal fraction As Double)
        Dim args As Object() = {fraction}
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), StringResolver.Lookup(-2108147650), args)
    End Sub

    ''' <summary>
    ''' Sends completed and total counts as two Long values rather than a precomputed fraction,
    ''' under a different looked-up string from the fraction overload.
    ''' </summary>
    Friend Sub ReportProgress(ByVal done As Long, ByVal total As Long)
        Dim args As Object() = {done, total}
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), StringResolver.Lookup(-2108147681), args)
    End Sub

    ''' <summary>
    ''' Tracks one named task over a set of storage devices; each instance owns its lock and sample
    ''' baselines, so separate trackers never affect each other's rates.
    ''' </summary>
    Friend NotInheritable Class ProgressTracker

        Private ReadOnly _taskName As String

        Private ReadOnly _startUtc As Date
        Private _lastPercent As Long
        Private _lastFraction As Double
        Private ReadOnly _lock As SizeFormatter.LockHandle
        Private _startCpu As TimeSpan
        Private _lastSampleTime As Date
        Private _lastBytes As Long
        Private _lastElapsed As TimeSpan
        Private _lastCpu As TimeSpan
        ''' <summary>
        ''' Holds the caller's list reference, not a copy; its counters are summed again at each
        ''' sample, so devices added or removed later change the next measured deltas.
        ''' </summary>
        Private _devices As List(Of StorageDevice2)

        ''' <summary>
        ''' Baselines are taken from the devices at construction, so the first logged rate covers
        ''' the time since the tracker was created.
        ''' </summary>
        Friend Sub New(ByVal taskName As String, ByVal devices As List(Of StorageDevice2))
            _startUtc = Date.UtcNow
            _lastPercent = 0
            _lastFraction = 0.0
            _lock = New SizeFormatter.LockHandle()
            _startCpu = Process.GetCurrentProcess().TotalProcessorTime
            _lastSampleTime = Date.Now
            _lastBytes = 0
            _lastElapsed = New TimeSpan(0)
            _lastCpu = Process.GetCurrentProcess().TotalProcessorTime
            _devices = Nothing
            _taskName = taskName
            With Me
                ._devices = devices
                ._lastBytes = StorageDevice2.SumBytesTransferred(devices)
                ._lastElapsed = StorageDevice2.SumElapsed(devices)
            End With
        End Sub

        ''' <summary>
        ''' Wraps the single device in a new one-element list so the same summing code serves both
        ''' shapes.
        ''' </summary>
        Friend Sub New(ByVal taskName As String, ByVal device As StorageDevice2)
            _startUtc = Date.UtcNow
            _lastPercent = 0
            _lastFraction = 0.0
            _lock = New SizeFormatter.LockHandle()
            _startCpu = Process.GetCurrentProcess().TotalProcessorTime
            _lastSampleTime = Date.Now
            _lastBytes = 0
            _lastElapsed = New TimeSpan(0)
            _lastCpu = Process.GetCurrentProcess().TotalProcessorTime
            _devices = Nothing
            _taskName = taskName
            With Me
                ._devices = New List(Of StorageDevice2)() From {device}
                ._lastBytes = StorageDevice2.SumBytesTransferred(._devices)
                ._lastElapsed = StorageDevice2.SumElapsed(._devices)
            End With
        End Sub

        ''' <summary>
        ''' Builds the task name with String.Format from up to three arguments; a placeholder beyond
        ''' {2} in taskName throws FormatException.
        ''' </summary>
        Friend Sub New(ByVal taskName As String, ByVal devices As List(Of StorageDevice2), ByVal arg0 As Object, Optional ByVal arg1 As Object = Nothing, Optional ByVal arg2 As Object = Nothing)
            _startUtc = Date.UtcNow
            _lastPercent = 0
            _lastFraction = 0.0
            _lock = New SizeFormatter.LockHandle()
            _startCpu = Process.GetCurrentProcess().TotalProcessorTime
            _lastSampleTime = Date.Now
            _lastBytes = 0
            _lastElapsed = New TimeSpan(0)
            _lastCpu = Process.GetCurrentProcess().TotalProcessorTime
            _devices = Nothing
            _taskName = String.Format(taskName, arg0, arg1, arg2)
            With Me
                ._devices = devices
                ._lastBytes = StorageDevice2.SumBytesTransferred(devices)
                ._lastElapsed = StorageDevice2.SumElapsed(devices)
            End With
        End Sub

        ''' <summary>
        ''' Clamps fraction into 0..1 first: for example -0.2 becomes 0 and 1.3 becomes 1.
        ''' </summary>
        Friend Sub UpdateProgress(ByVal fraction As Double, ByVal detail As String)
            Dim inputValue As Double = fraction
            Dim lowerLimit As Double = 0
            Dim percent As Integer
            Dim span As TimeSpan
            Dim secondsSinceSample As Double
            Dim estimatedTotalMinutes As Double
            Dim bytesPerSecond As Long
            Dim busyPercent As Integer
            Dim cpuLoad As Double
            Dim statsText As String
            Dim timestamp As Date
            Dim bytesDelta As Long
            Dim busySeconds As Double
            Dim cpuSeconds As Double
            Dim upperLimit As Double = 1.0
            Dim clampMin As Double = lowerLimit
            Dim clampValue As Double = inputValue
            Dim candidate As Double = 0.0
            Dim clamped As Double = 0.0
            candidate = clampValue
            If candidate <= clampMin Then
                clamped = clampMin
            ElseIf candidate >= upperLimit Then
                clamped = upperLimit
            Else
                clamped = candidate
            End If
            fraction = clamped
            SyncLock _lock
                ' Progress never moves backwards: a smaller fraction is dropped silently, while an
                ' equal one is reported and logged again.
                If fraction < _lastFraction Then Exit Sub
                _lastFraction = fraction
                ' Floor keeps whole percents, so 0.4567 gives 45; because the fraction is already
                ' clamped the result stays within 0..100.
                percent = CInt(Math.Floor(fraction * 100))
                If percent > 100 Then percent = 100
                ReportProgress(fraction)
                WriteLog(StringResolver.Lookup(-2108147476), _taskName, fraction, Nothing)
                ' The detailed line fires only when the whole percent rises and is still below
                ' 100, so reaching 100 percent never produces it.
                If percent > _lastPercent AndAlso percent < 100 Then
                    _lastPercent = percent
                    timestamp = Date.UtcNow
                    span = timestamp.Subtract(_startUtc)
                    ' Linear estimate of total run time from elapsed UTC time: 6 minutes elapsed
                    ' at 12 percent gives 6 / 12 * 100 = 50 minutes.
                    estimatedTotalMinutes = span.TotalMinutes / _lastPercent * 100
                    timestamp = Date.Now
                    span = timestamp.Subtract(_lastSampleTime)
                    secondsSinceSample = span.TotalSeconds
                    ' Samples shorter than one second are skipped, but _lastPercent has already
                    ' advanced, so that percent step writes no detailed line; the one-second floor
                    ' also keeps the divisions below away from zero.
                    If secondsSinceSample < 1 Then Exit Sub
                    bytesDelta = StorageDevice2.SumBytesTransferred(_devices) - _lastBytes
                    span = StorageDevice2.SumElapsed(_devices)
                    span = span.Subtract(_lastElapsed)
                    busySeconds = span.TotalSeconds
                    span = Process.GetCurrentProcess().TotalProcessorTime
                    span = span.Subtract(_lastCpu)
                    cpuSeconds = span.TotalSeconds
                    bytesPerSecond = 0
                    busyPercent = 0
                    cpuLoad = 0.0
                    ' If a conversion throws, for example CLng overflowing, the figures not yet
                    ' assigned keep their zero defaults and the line is still written.
                    Try
                        bytesPerSecond = CLng(bytesDelta / secondsSinceSample)
                        ' Busy share is busy seconds over wall seconds: 0.5 busy seconds in a
                        ' 2-second sample gives 25.
                        busyPercent = CInt(100 * busySeconds / secondsSinceSample)
                        ' CPU load is process CPU seconds per wall second, so a value above 1.0
                        ' means more than one core was busy on average.
                        cpuLoad = cpuSeconds / secondsSinceSample
                    Catch
                    End Try
                    statsText = String.Format(StringResolver.Lookup(-2108147458), SizeFormatter.FormatSize(bytesPerSecond), busyPercent, cpuLoad)
                    ' Baselines are reset only after the figures are computed, so the next sample
                    ' measures activity since this one.
                    _lastSampleTime = Date.Now
                    _lastBytes = StorageDevice2.SumBytesTransferred(_devices)
                    _lastElapsed = StorageDevice2.SumElapsed(_devices)
                    _lastCpu = Process.GetCurrentProcess().TotalProcessorTime
                    ' A Nothing detail compares equal to String.Empty in Visual Basic, so it takes
                    ' the shorter format without the detail argument.
                    If detail <> String.Empty Then
                        TraceLog.LogMessage(_taskName & StringResolver.Lookup(-2108147546), percent, estimatedTotalMinutes, detail, statsText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Else
                        TraceLog.LogMessage(_taskName & StringResolver.Lookup(-2108147557), percent, estimatedTotalMinutes, statsText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Passes this tracker itself as the only argument, with an empty string in place of a
        ''' looked-up one.
        ''' </summary>
        Friend Sub Notify()
            Dim args As Object() = {Me}
            ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), String.Empty, args)
        End Sub

    End Class

End Module
