' Runs a callback on a new thread and, if the thread has not finished within 300 ms, blocks in
' ShowDialog on a modal wait window. Run state lives in shared fields, and the Synchronized
' attribute together with a SyncLock on _syncRoot let only one run proceed at a time. UpdateStatus
' changes the window's text from any thread.
Imports System.Runtime.CompilerServices
Imports System.Threading

Friend NotInheritable Class ProgressRunner

    Friend Shared _activeCount As Integer
    Private Shared _workerThread As Thread
    Private Shared _workState As Object
    Private Shared _workCallback As WorkCallback
    Private Shared _waitWindow As Views.ThreadWaitWindow
    Friend Shared _isFinished As Boolean = False
    Private Shared _syncRoot As SizeFormatter.LockHandle = New SizeFormatter.LockHandle()
    Private Shared _lastStatusUpdate As DateTime = DateTime.UtcNow
    Private Shared _statusText As String = String.Empty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Any exception from the callback is logged with its message and stack trace and goes no
    ''' further, so the thread ends normally.
    ''' </summary>
    Private Shared Sub RunWorker(state As Object)
        Try
            _workCallback.Invoke(_workState)
        Catch ex As Exception
            TraceLog.LogMessage(StringResolver.Lookup(-2108063424), ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Sub RunWithProgress(callback As WorkCallback, state As Object, canCancel As Boolean, title As String)
        SyncLock _syncRoot
            Interlocked.Increment(_activeCount)
            _isFinished = False
            _statusText = StringResolver.Lookup(-2108063426)
            If Not String.IsNullOrEmpty(title) Then
                _statusText = title
            End If
            _workCallback = callback
            _workState = state
            _workerThread = New Thread(New ParameterizedThreadStart(AddressOf RunWorker))
            _workerThread.Start()
            If Not _workerThread.Join(300) Then
                _waitWindow = New Views.ThreadWaitWindow(_workerThread, canCancel)
                _waitWindow.Owner = System.Windows.Application.Current.MainWindow
                _waitWindow.StatusText.Text = _statusText
                _waitWindow.ShowDialog()
            End If
            _workerThread = Nothing
            _waitWindow = Nothing
            Interlocked.Decrement(_activeCount)
        End SyncLock
    End Sub

    Friend Shared Sub UpdateStatus(text As String)
        ' Changes that arrive less than a second after the last accepted one are dropped, not
        ' queued. With an accepted update at 10.0 s, one at 10.4 s is lost and one at 11.1 s is
        ' shown. The text goes through the application dispatcher because the window belongs to
        ' the UI thread.
        If Not (DateTime.UtcNow.Subtract(_lastStatusUpdate).TotalSeconds < 1.0) Then
            _lastStatusUpdate = DateTime.UtcNow
            _statusText = text
            If _waitWindow IsNot Nothing Then
                Dim dispatcher As System.Windows.Threading.Dispatcher = System.Windows.Application.Current.Dispatcher
                dispatcher.Invoke(CType(New Action(Sub() _waitWindow.StatusText.Text = _statusText), [Delegate]))
            End If
        End If
    End Sub

    Public Delegate Sub WorkCallback(state As Object)
End Class
