' Shows modal message boxes owned by DisplayHelpers._currentDevice and logs each one through
' TraceLog, including how long it stayed open. Both overloads run the same show-and-log steps,
' either directly or marshalled onto the application dispatcher.
Imports System.Windows

Friend NotInheritable Class Dialogs

	''' <summary> Display a MessageBox 
	''' </summary>
	Friend Shared Sub CreateMessage(ByVal Message As String, ByVal Caption As String, ByVal Icon As MessageBoxImage)
		Dim Display As System.Action =
		 Sub()
			 ' The clock starts before Show, so the logged ElapsedSeconds covers the whole time
			 ' the modal box was open.
			 Dim clock As New UptimeClock
			 System.Windows.MessageBox.Show(DisplayHelpers._currentDevice, Message, Caption, MessageBoxButton.OK, Icon)
			 TraceLog.LogMessage(StringResolver.Lookup(-2108036481), Caption, Message, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		 End Sub

		' With no dispatcher, the box is shown on the calling thread. Otherwise Dispatcher.Invoke
		' runs Display on the UI thread and blocks until it returns.
		If System.Windows.Application.Current.Dispatcher Is Nothing Then
			Dim clock As New UptimeClock
			System.Windows.MessageBox.Show(DisplayHelpers._currentDevice, Message, Caption, MessageBoxButton.OK, Icon, MessageBoxResult.OK)
			TraceLog.LogMessage(StringResolver.Lookup(-2108036481), Caption, Message, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Else
			System.Windows.Application.Current.Dispatcher.Invoke(Display)
		End If
	End Sub

	Friend Shared Function CreateMessage(ByVal Message As String, ByVal Caption As String, ByVal Icon As MessageBoxImage,
		ButtonType As MessageBoxButton, DefaultButton As MessageBoxResult) As MessageBoxResult

		Dim Result As MessageBoxResult

		' Display writes the captured local Result. Because Dispatcher.Invoke is synchronous,
		' Result is set before the Return below.
		Dim Display As System.Action =
		 Sub()
			 Dim clock As New UptimeClock
			 Result = System.Windows.MessageBox.Show(DisplayHelpers._currentDevice, Message, Caption, ButtonType, Icon, DefaultButton)
			 TraceLog.LogMessage(StringResolver.Lookup(-2108036567), Caption, Message, clock.ElapsedSeconds, Result, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		 End Sub

		If System.Windows.Application.Current.Dispatcher Is Nothing Then
			Dim clock As New UptimeClock
			Result = System.Windows.MessageBox.Show(DisplayHelpers._currentDevice, Message, Caption, ButtonType, Icon, DefaultButton)
			TraceLog.LogMessage(StringResolver.Lookup(-2108036567), Caption, Message, clock.ElapsedSeconds, Result, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Else
			System.Windows.Application.Current.Dispatcher.Invoke(Display)
		End If

		Return Result

	End Function
End Class
