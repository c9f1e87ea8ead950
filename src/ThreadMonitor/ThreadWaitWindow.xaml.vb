' Keeps a window open while a given thread runs, polling its state every 500 ms with a dispatcher
' timer started after first render, closing once the thread stops and detaching the timer on
' unload.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace ThreadMonitor
Public NotInheritable Class ThreadWaitWindow
    Dim monitoredThread As Thread

    Public Sub New(thread As Thread, allowAcknowledge As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        StatusText.Text = Resources.hkw(-1202498966)
        AcknowledgeButton.IsEnabled = allowAcknowledge
        monitoredThread = thread
    End Sub

    Private Sub CheckThreadState()
        Dim state = monitoredThread.ThreadState

        ' ThreadState is a bit field, so Stopped is tested by masking rather than by equality.
        If ((state And System.Threading.ThreadState.Stopped) = System.Threading.ThreadState.Stopped) Then
            checkTimer.Stop()
            Close()
        End If
    End Sub

    Private Sub Window_Unloaded(sender As Object, e As RoutedEventArgs)
        checkTimer.Stop()
        ' Detaching the shared handler before dropping the timer keeps further ticks from reaching
        ' CheckThreadState after unload.
        RemoveHandler checkTimer.Tick, checkTimerTickHandler
        checkTimer = Nothing
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        checkTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        AddHandler checkTimer.Tick, checkTimerTickHandler
        checkTimer.Start()
    End Sub

    Private Sub AcknowledgeButton_Click(sender As Object, e As RoutedEventArgs)
        ty.hev = True
        ' Disabling the button means each window acknowledges only once.
        AcknowledgeButton.IsEnabled = False
    End Sub

    Private checkTimer As New DispatcherTimer
    Private checkTimerTickHandler As New EventHandler(Sub(sender, args) CheckThreadState())
End Class
End Namespace
