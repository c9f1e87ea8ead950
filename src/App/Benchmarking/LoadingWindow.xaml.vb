' Runs a delegate on a background thread while this window stays open, then closes the window once
' that thread has stopped. The thread starts after the window first renders, and a dispatcher
' timer polls its state every half second. The delegate gets this window, so it can post throttled
' status text and read the cancel flag. A shared counter rises per window built and falls when one
' closes.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace App.Benchmarking
Partial Public NotInheritable Class LoadingWindow
    Inherits Window

    Private _workerThread As Thread
    Private _workState As Object

    Public Delegate Sub WorkHandler(ByVal owner As LoadingWindow, state As Object)

    Private _work As WorkHandler

    Private _pollTimer As New DispatcherTimer

    Friend Shared _openWindowCount As Integer
    ''' <summary>
    ''' Cancellation is cooperative: this flag is only set here, so work stops only if the delegate
    ''' checks it.
    ''' </summary>
    Friend _cancelRequested As Boolean = False

    Public Sub New(ByVal work As WorkHandler, state As Object, ByVal canCancel As Boolean)
        InitializeComponent()

        Interlocked.Increment(_openWindowCount)

        Me.StatusLabel.Content = Strings.bko(1622523882)
        Me.CancelButton.IsEnabled = canCancel

        Me._work = work
        Me._workState = state
    End Sub

    Private Sub CheckWorkerState()
        ' Runs on the UI thread via the timer tick, so Close is called from the window's own
        ' thread.
        Dim state As System.Threading.ThreadState = _workerThread.ThreadState

        If state = System.Threading.ThreadState.Stopped Then
            _pollTimer.Stop()
            Me.Close()
            Interlocked.Decrement(_openWindowCount)
        End If
    End Sub

    ''' <summary>
    ''' The thread is started with no argument, so the delegate gets its state from _workState
    ''' rather than from this parameter.
    ''' </summary>
    Private Sub RunWork(ByVal argument As Object)
        _work.Invoke(Me, _workState)
    End Sub

    Private Sub LoadingWindow_ContentRendered(ByVal sender As Object, e As EventArgs)
        _workerThread = New Thread(New ParameterizedThreadStart(AddressOf RunWork))
        _workerThread.Start()

        _pollTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        AddHandler _pollTimer.Tick, Sub(timerSender As Object, timerArgs As EventArgs)
                                        CheckWorkerState()
                                    End Sub
        _pollTimer.Start()
    End Sub

    Private _lastStatusUpdate As Date = Now

    Friend Sub UpdateStatus(ByVal statusText As String)
        ' The timestamp starts at construction, so text sent within 2 seconds is dropped: with
        ' calls at 0.5s, 1.9s and 2.1s, only the 2.1s text shows and restarts the interval.
        If Now.Subtract(_lastStatusUpdate).TotalSeconds >= 2 Then
            _lastStatusUpdate = Now

            Application.Current.Dispatcher.Invoke(Sub()
                                                      Me.StatusLabel.Content = statusText
                                                  End Sub)
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        ' Disabling the button stops repeat clicks, and nothing here interrupts the worker thread.
        Me._cancelRequested = True
        Me.CancelButton.IsEnabled = False
    End Sub
End Class
End Namespace
