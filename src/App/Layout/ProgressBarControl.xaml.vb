' Shows progress on a 0–1000 scale that can be updated from any thread. It can also collapse
' itself once the work is complete.
Imports System.Windows

Namespace App.Layout
Public NotInheritable Class ProgressDialog

	Public Shared ReadOnly HideWhenDoneProperty As DependencyProperty = DependencyProperty.Register("nolb", GetType(Boolean), GetType(ProgressDialog), New FrameworkPropertyMetadata(False))

	Public Property HideWhenDone As Boolean
		Get
			Return GetValue(HideWhenDoneProperty)
		End Get
		Set(value As Boolean)
			SetValue(HideWhenDoneProperty, value)
		End Set
	End Property

	''' <summary>
	''' Converts val/max into thousandths. Example: 3 of 8 gives 375. The text receives v \ 10,
	''' which is 37 here. The controls are then updated on the UI thread.
	''' </summary>
	Friend Sub UpdateProgress(val As Long, max As Long, msg As String)
		Dim v As Integer
		Dim nv As Double
		If AppState.IsShuttingDown Then Exit Sub

		v = 0
		' A max of 0, or a val at or past max, counts as complete, which also avoids dividing by
		' zero.
		If val >= max Or max = 0 Then
			v = 1000
		Else
			nv = val / max * 1000
			v = AppState.Clamp(CInt(nv), 0, 1000)
		End If

		Dim info = String.Format("", v \ 10)

		If Not String.IsNullOrWhiteSpace(msg) Then
			info = info & "" & msg
		End If

		' Invoke blocks the calling thread until the UI thread has run the update.
		Application.Current.Dispatcher.Invoke(Sub()
												  ' The label and the visibility change only when the
												  ' bar value changes, so a new message sent with the
												  ' same value is not shown.
												  If v <> ProgressBar.Value Then
													  ProgressBar.Value = v
													  StatusLabel.Content = info
													  If HideWhenDone Then
														  If v = 1000 Then Me.Visibility = Visibility.Collapsed
													  End If
												  End If
											  End Sub)
	End Sub

End Class
End Namespace
