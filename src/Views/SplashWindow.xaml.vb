' Waits on another thread while showing a status window. Once the content is rendered, a 500 ms
' DispatcherTimer polls that thread and closes the window when it has stopped. The confirm button
' sets the shared ProgressRunner._isFinished flag, and Unloaded stops the timer and detaches its
' handler.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace Views
Partial Public NotInheritable Class ThreadWaitWindow
	Inherits System.Windows.Window

#Region "Fields"

	Private _splashThread As Thread
	Private _timer As New DispatcherTimer()
	''' <summary>
	''' Kept in a field so that RemoveHandler at unload gets the same delegate that AddHandler
	''' attached.
	''' </summary>
	Private _tickHandler As EventHandler = AddressOf Timer_Tick

#End Region 'Fields

#Region "Constructors"

	Public Sub New(splashThread As Thread, neverHideHelpText As Boolean)
		Me.InitializeComponent()
		Me.StatusText.Text = StringResolver.Lookup(-2108063426)
		Me.ConfirmButton.IsEnabled = neverHideHelpText
		Me._splashThread = splashThread
	End Sub

#End Region 'Constructors

#Region "Methods"

	Private Sub Timer_Tick()
		' http://msdn.microsoft.com/en-us/library/system.threading.threadstate%28v=vs.110%29.aspx
		Select Case Me._splashThread.ThreadState
			' Only Stopped ends the wait; any other state keeps polling.
			Case System.Threading.ThreadState.Stopped
				Me._timer.Stop()
				Me.Close()
		End Select
	End Sub

	Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
		Me._timer.Interval = New TimeSpan(days:=0, hours:=0, minutes:=0, seconds:=0, milliseconds:=500)
		AddHandler Me._timer.Tick, Me._tickHandler
		Me._timer.Start()
	End Sub

	Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs)
		' The button is disabled after one click, so this window sets the flag only once.
		ProgressRunner._isFinished = True
		Me.ConfirmButton.IsEnabled = False
	End Sub

	''' <summary>
	''' Clean up the code now that we're done to avoid a possible (albeit low
	''' odds) memory leak.
	''' </summary>
	Private Sub Window_Unloaded(sender As Object, e As RoutedEventArgs)
		Me._timer.Stop()
		RemoveHandler Me._timer.Tick, Me._tickHandler
		Me._timer = Nothing
	End Sub

#End Region 'Methods

End Class
End Namespace
