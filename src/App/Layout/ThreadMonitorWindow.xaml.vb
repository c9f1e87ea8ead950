' Window that waits on a worker thread. After its content renders, it polls the thread every 500
' milliseconds and closes itself once the thread has stopped. The Stop button, enabled only when
' the caller allows it, sets the shared AppState2.CancelRequested flag and disables itself. The
' window still closes only when the thread actually ends.
Imports System.Threading

Namespace App.Layout
Partial Public NotInheritable Class ThreadMonitorWindow

    Private _workerThread As Thread
    Private _timer As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Kept in a field so Window_Unloaded can remove the same delegate instance that was added.
    ''' </summary>
    Private _tickHandler As EventHandler = Sub(ByVal sender As Object, ByVal e As EventArgs)
            CheckThread()
        End Sub

    Public Sub New(ByVal workerThread As Thread, ByVal canStop As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        StatusLabel.Content = Strings.GetText(1821447883)
        StopButton.IsEnabled = canStop

        ' Add any initialization after the InitializeComponent() call.
        _workerThread = workerThread

    End Sub

    Private Sub Window_ContentRendered(ByVal sender As Object, ByVal e As EventArgs)
        ' A DispatcherTimer ticks on the window's UI thread, so CheckThread can call Close
        ' directly.
        _timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        AddHandler _timer.Tick, _tickHandler
        _timer.Start()
    End Sub

    Private Sub CheckThread()
        Dim state As System.Threading.ThreadState = _workerThread.ThreadState
        ' Only the Stopped flag is tested, so a stopped background thread closes the window too.
        If (state And System.Threading.ThreadState.Stopped) = System.Threading.ThreadState.Stopped Then
            _timer.Stop()
            Me.Close()
        End If
    End Sub

    Private Sub StopButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        AppState2.CancelRequested = True
        StopButton.IsEnabled = False

    End Sub

    Private Sub Window_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        _timer.Stop()
        RemoveHandler _timer.Tick, _tickHandler
        _timer = Nothing
    End Sub
End Class
End Namespace
