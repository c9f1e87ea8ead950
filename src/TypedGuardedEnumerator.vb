''' <summary>
''' Wraps a generic IEnumerator(Of T) on top of GuardedEnumerator and keeps its own typed reference
''' so that Current returns T. Current first checks disposal and calls __n32bdafbc0d93b7b88993eeab,
''' then returns Nothing once ReleaseEnumerator has dropped the reference. ReleaseResources releases
''' the enumerator only while the instance is not yet disposed, always calls the base, and then
''' marks the instance disposed.
''' </summary>
Friend NotInheritable Class TypedGuardedEnumerator(Of T)
	Inherits GuardedEnumerator
	Implements System.Collections.Generic.IEnumerator(Of T)

	Private infoRef As System.Collections.Generic.IEnumerator(Of T)
	Private disposed As Boolean
	Public Sub New(ByVal infoMsgs As ArgumentSet, ByVal reader As System.Collections.Generic.IEnumerator(Of T))
		MyBase.New(infoMsgs, reader)
		infoRef = reader
	End Sub

	Private ReadOnly Property Current() As T Implements System.Collections.Generic.IEnumerator(Of T).Current
		Get
			VerifyDisposed()
			__n32bdafbc0d93b7b88993eeab()
			If infoRef IsNot Nothing Then
				Return infoRef.Current
			End If
			Return Nothing
		End Get
	End Property

	Public Overrides Sub ReleaseEnumerator()
		If infoRef IsNot Nothing Then
			infoRef = Nothing
		End If
		MyBase.ReleaseEnumerator()
	End Sub

	Private Sub VerifyDisposed()
		If disposed Then Throw New ObjectDisposedException(GetType(TypedGuardedEnumerator(Of T)).Name)
	End Sub

	Protected Overrides Sub ReleaseResources(disposing As Boolean)
		Try
			If Not disposed Then
				ReleaseEnumerator()
			End If
		Finally
			MyBase.ReleaseResources(disposing)
			disposed = True
		End Try
	End Sub
End Class
