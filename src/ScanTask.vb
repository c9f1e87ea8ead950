' Base for a background scan. StartWorker runs RunWorker on a new thread, which loops over the
' subclass's ScanChunks passes and refreshes progress through CollectStats until every block is
' processed, tracing is enabled, or a stop is requested. ScanChunkSet tallies entry validation
' states across a folder tree into one shared ScanStatistics using atomic adds. Events are raised
' through the WPF application dispatcher. Worker also serves as the running flag: RunWorker clears
' it on exit, and StopWorker waits for that.
Imports System.Threading

Public MustInherit Class ScanTask

    '' Data.
    Friend Descriptor As Views.ExtractWindow
    Private m_workerId As Guid = Guid.NewGuid                   '' Internally identifies this task.
    Private m_hostReference As Views.FolderNode
    Friend IsCommitted As Boolean                               '' Marked true when the entire work is completed.
    Friend Progress As ScanStatistics
    Public IsReady As Boolean
    Public StopOnError As Boolean
    Public IsCancelled As Boolean
    Friend Worker As Thread
    ''' <summary>
    ''' RunWorker checks this only between passes, so a stop takes effect after the current
    ''' ScanChunks call returns.
    ''' </summary>
    Friend StopRequested As Boolean
    ''' <summary>
    ''' RunWorker clears this at the start of a run and after each retry pause. When it is True
    ''' after ScanChunks(True), the loop sleeps five seconds instead of running the second pass.
    ''' </summary>
    Friend RetryPending As Boolean
    ''' <summary>
    ''' Set while the page's results panel is shown; FinishAppend clears it when the panel is hidden.
    ''' </summary>
    Friend AppendMode As Boolean

    Public Event StateChanged As StateChangedHandler
    Public Event ProgressChanged As ProgressChangedHandler
    Public Event Completed As CompletedHandler

    Friend MustOverride Sub Initialize()
    Protected MustOverride Sub SetVerbose(enabled As Boolean)
    Protected MustOverride Function GetCapacity() As Long
    Friend MustOverride Sub CollectStats(stats As ScanStatistics)
    Friend MustOverride Sub ScanChunks(retry As Boolean)

    Public Sub New(descriptor As Views.ExtractWindow)
        ' The folder node is built with this task before the other fields below are set.
        SetHostReference(New Views.FolderNode(Me))
        Me.Progress = New ScanStatistics
        Me.IsReady = False
        Me.IsCancelled = False
        Me.RetryPending = False
        Me.Descriptor = descriptor
    End Sub

    Friend Function GetInstanceId() As Guid
        Return m_workerId
    End Function

    Public Function GetHostReference() As Views.FolderNode
        Return m_hostReference
    End Function

    Public Sub SetHostReference(value As Views.FolderNode)
        m_hostReference = value
    End Sub

    Protected Sub RaiseStateChanged()
        ' RunWorker commits only when this is True, so a state change must be raised at least once
        ' during a run for it to be committed.
        IsReady = True
        ' Dispatcher.Invoke blocks the calling thread until the handlers have run on the
        ' dispatcher's thread. With no handlers attached, RaiseEvent does nothing.
        System.Windows.Application.Current.Dispatcher.Invoke(New Action(Sub() RaiseEvent StateChanged()))
    End Sub

    Public Sub AddStateChanged(handler As StateChangedHandler)
        AddHandler Me.StateChanged, handler
    End Sub

    Public Sub RemoveStateChanged(handler As StateChangedHandler)
        RemoveHandler Me.StateChanged, handler
    End Sub

    Protected Sub RaiseProgressChanged()
        System.Windows.Application.Current.Dispatcher.Invoke(New Action(Sub() RaiseEvent ProgressChanged()))
    End Sub

    Public Sub AddProgressChanged(handler As ProgressChangedHandler)
        AddHandler Me.ProgressChanged, handler
    End Sub

    Public Sub RemoveProgressChanged(handler As ProgressChangedHandler)
        RemoveHandler Me.ProgressChanged, handler
    End Sub

    Protected Sub RaiseCompleted()
        System.Windows.Application.Current.Dispatcher.Invoke(New Action(Sub() RaiseEvent Completed()))
    End Sub

    Public Sub AddCompleted(handler As CompletedHandler)
        AddHandler Me.Completed, handler
    End Sub

    Public Sub RemoveCompleted(handler As CompletedHandler)
        RemoveHandler Me.Completed, handler
    End Sub

    Friend Sub StartWorker()
        StopRequested = False
        ' A committed task never starts again. The assert requires that no earlier worker is still
        ' recorded.
        If Not IsCommitted Then
            Trace.Assert(Worker Is Nothing, StringResolver.Lookup(-2108050280))
            Worker = New Thread(New ThreadStart(AddressOf RunWorker))
            Worker.Start()
        End If
    End Sub

    Friend Sub FinishAppend()
        AppendMode = False
    End Sub

    Friend Sub StopWorker()
        If Worker Is Nothing Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108049559), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If
        StopRequested = True
        TraceLog.WriteToFile(StringResolver.Lookup(-2108049631), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Polls every 100 ms, with no time limit, until RunWorker sets Worker to Nothing on its
        ' way out.
        While Worker IsNot Nothing
            Thread.Sleep(100)
        End While
    End Sub

    ''--------------------------------------------------
    '' Runs all the chunks related to a folder and its subfolders.
    ''--------------------------------------------------
    Friend Sub ScanChunkSet(folder As Views.FolderNode, reset As Boolean, stats As ScanStatistics)
        '' Run subfolders in parallel.
        If folder.Subdirs.Count > 0 Then
            ' Parallel.For returns only after every subfolder call has finished. All calls add
            ' into the same stats object, which is why the totals below use Interlocked.
            Parallel.For(0, folder.Subdirs.Count, Sub(i) ScanChunkSet(folder.Subdirs(i), reset, stats))
        End If

        '' Run all files.
        Dim totalBlocks As Integer = 0
        ' Counts are kept in locals and added to the shared totals once per folder, not once per
        ' entry.
        Dim goodBlocks As Integer = 0
        Dim scannedBlocks As Integer = 0
        Dim processedBlocks As Integer = 0

        For i As Integer = 0 To folder.Files.Count - 1
            totalBlocks += folder.Files(i).GetEntryCount()
            With folder.Files(i)
                For s As Integer = 0 To .GetEntryCount() - 1
                    '' To reset all results prior to heavy processing.
                    If reset AndAlso .GetEntry(s).GetValidationState() <> MediaFileChecker.CheckResult.MissingBtrfsChunk Then .GetEntry(s).SetValidationState(MediaFileChecker.CheckResult.NotTested)
                    ' With reset, every entry except MissingBtrfsChunk becomes NotTested first.
                    ' For example, Good, Bad, UnknownExtension and NotTested give total 4, good 1,
                    ' scanned 2 and processed 3.
                    Select Case .GetEntry(s).GetValidationState()
                        ' NotTested adds only to the total, so it shows up as remaining work.
                        Case MediaFileChecker.CheckResult.NotTested
                        Case MediaFileChecker.CheckResult.Good
                            goodBlocks += 1
                            scannedBlocks += 1
                            processedBlocks += 1
                        Case MediaFileChecker.CheckResult.Bad, MediaFileChecker.CheckResult.MissingBtrfsChunk
                            scannedBlocks += 1
                            processedBlocks += 1
                        Case MediaFileChecker.CheckResult.UnknownExtension
                            processedBlocks += 1
                        Case Else
                            ' Any other validation state is treated as an error and aborts the
                            ' tally.
                            Throw New Helpers.EngineException()
                    End Select
                Next
            End With
        Next
        Interlocked.Add(stats.TotalBlocks, totalBlocks)
        Interlocked.Add(stats.GoodBlocks, goodBlocks)
        Interlocked.Add(stats.ScannedBlocks, scannedBlocks)
        Interlocked.Add(stats.ProcessedBlocks, processedBlocks)
    End Sub

    Private Sub UpdateProgress()
        ' CollectStats fills a fresh object starting from zero, and Progress is then replaced as a
        ' whole, so readers never see half-filled totals.
        Dim stats As New ScanStatistics
        Dim clock As New UptimeClock
        TraceLog.WriteToFile(StringResolver.Lookup(-2108049634), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        CollectStats(stats)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108049468), stats.TotalBlocks, stats.ProcessedBlocks, stats.GoodBlocks, stats.ScannedBlocks, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing)
        Progress = stats
    End Sub

    '' Main procedure.
    Private Sub RunWorker()
        RetryPending = False
        Dim clock As New UptimeClock
        UpdateProgress()
        ' The loop runs while processed is below total. For example, 10 total and 7 processed
        ' continues, and a total of 0 never enters the loop.
        While Progress.TotalBlocks > Progress.ProcessedBlocks And Not Helpers.TraceEnabled And Not StopRequested
            TraceLog.WriteToFile(StringResolver.Lookup(-2108049815), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Each round runs a True pass first. Only if no retry was requested does it run the
            ' False pass and refresh progress, so Progress changes only after a False pass.
            ScanChunks(True)
            If RetryPending Then
                Thread.Sleep(5000)
                RetryPending = False
                TraceLog.WriteToFile(StringResolver.Lookup(-2108049834), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                ScanChunks(False)
                UpdateProgress()
            End If
        End While
        TraceLog.LogMessage(StringResolver.Lookup(-2108049861), clock.ElapsedMinutes, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108049689), Progress.TotalBlocks, Progress.ProcessedBlocks, Progress.GoodBlocks, Progress.ScannedBlocks, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' A run that was stopped, or that never raised StateChanged, leaves IsCommitted False, so
        ' a later StartWorker can run it again.
        If IsReady AndAlso Not StopRequested Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108049737), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            IsCommitted = True
            NameRegistry.Register(StringResolver.Lookup(-2108049772))
            MediaFileChecker.LogStatusOne()
            StorageDevice2.DumpCallStats()
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108053142), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Cleared last, which releases StopWorker's wait and lets the assert in StartWorker pass
        ' on the next start.
        Worker = Nothing
    End Sub

    Friend NotInheritable Class ScanStatistics
        Friend TotalBlocks As Integer
        Friend ProcessedBlocks As Integer
        Friend ScannedBlocks As Integer
        Friend GoodBlocks As Integer

        Friend Function GetBadCount() As Integer
            ' Scanned counts Bad and MissingBtrfsChunk entries along with Good ones, so scanned 2
            ' and good 1 gives 1 bad.
            Return ScannedBlocks - GoodBlocks
        End Function

        Friend Function GetRemaining() As Integer
            ' Covers NotTested entries, so it is zero only when every entry has a result.
            Return TotalBlocks - ProcessedBlocks
        End Function
    End Class

    Public Delegate Sub StateChangedHandler()
    Public Delegate Sub ProgressChangedHandler()
    Public Delegate Sub CompletedHandler()
End Class
