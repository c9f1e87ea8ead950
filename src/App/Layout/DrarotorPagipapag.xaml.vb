' A checkable row of a TestResultGroup holding a size, creation and modification ticks, and a
' validation state. Read-only string and brush properties expose these for binding. A check change
' is stored, reported to the parent group with its old value unless DisableRecurse is nonzero, and
' then triggers validation.
Imports System.Windows.Media

Namespace App.Layout
Public Class TestResultItem
	Inherits CheckableItemBase


#Region " Header "
	Friend Parent As TestResultGroup

	Private _size As Long
	Private _ctime As Long
	Private _mtime As Long
	Protected _isCheckedValue As Boolean?

	''' <summary>
	''' A new item starts as not tested and takes its group's current check state.
	''' </summary>
	Public Sub New(ByVal item As TestResultGroup)
		SetValidationState(ValidationHelpers.ValidationState.NotTested)
		Me.Parent = item
		_isCheckedValue = item.IsChecked
	End Sub

	Friend Function GetSizeBytes() As Long
		Return _size
	End Function

	Friend Sub SetSizeBytes(value As Long)
		_size = value
	End Sub

	Friend Function GetCreatedTicks() As Long
		Return _ctime
	End Function

	Friend Sub SetCreatedTicks(value As Long)
		_ctime = value
	End Sub

	Friend Function GetModifiedTicks() As Long
		Return _mtime
	End Function

	Friend Sub SetModifiedTicks(value As Long)
		_mtime = value
	End Sub

	''' <summary>
	''' The setter throws, so bindings to this property must be one-way.
	''' </summary>
	Public Property DisplaySize As String
		Get
			Return SizeFormatter.FormatSize(GetSizeBytes())
		End Get
		Set(value As String)
			Throw New InvalidOperationException
		End Set
	End Property

	Public Property DisplayCTime As String
		Get
			' The stored value is read as Date ticks.
			Return New Date(GetCreatedTicks()).ToString("")
		End Get
		Set(value As String)
			Throw New InvalidOperationException
		End Set
	End Property

	Public Property DisplayMTime As String
		Get
			Return New Date(GetModifiedTicks()).ToString("")
		End Get
		Set(value As String)
			Throw New InvalidOperationException
		End Set
	End Property

	''' <summary>
	''' This assigns the field directly, so the parent is not notified and no validation runs.
	''' </summary>
	Friend Sub ResetChecked()
		_isCheckedValue = False
	End Sub

	''' <summary>
	''' Gets or sets a value indicating whether this <see cref="TestResultItem"/> is checked.
	''' </summary>
	Public Overrides Property IsChecked As Boolean?
		Get
			Return _isCheckedValue
		End Get
		Set(value As Boolean?)
			ApplyIsChecked(value)
		End Set
	End Property

	''' <summary>
	''' Null is rejected by the assertion, and a value equal to the current one does nothing.
	''' Passing the old value lets the group update its own state from the change.
	''' </summary>
	Friend Overrides Sub ApplyIsChecked(value As Boolean?)
		Trace.Assert(value.HasValue)
		If Not value.Equals(_isCheckedValue) Then
			Dim Val = _isCheckedValue
			_isCheckedValue = value
			If DisableRecurse = 0 Then
				CType(Parent, CheckGroup).NotifyCheckedChanged(Val, value)
			End If
			If IsValid() Then
				OnValidate(NameOf(IsChecked))
			End If
		End If
	End Sub

	''' <summary>
	''' Left empty because a leaf item has no children to react to.
	''' </summary>
	Friend Overrides Sub NotifyCheckedChanged(oldValue As Boolean?, newValue As Boolean?)
	End Sub

	Friend Sub SetCheckedState(value As Boolean)
		SetIsChecked(value)
	End Sub

#End Region

#Region " ValidationColorBrush"

	Private _validationState As ValidationHelpers.ValidationState

	Friend Function GetValidationState() As ValidationHelpers.ValidationState
		Return _validationState
	End Function

	Friend Sub SetValidationState(value As ValidationHelpers.ValidationState)
		_validationState = value
	End Sub

	''' <summary>
	''' The brush is looked up again from the current validation state on every read.
	''' </summary>
	Public Property ValidationColorBrush As Brush
		Get
			Return ValidationHelpers.GetValidationBrush(GetValidationState())
		End Get
		Set(value As Brush)
			Throw New InvalidOperationException
		End Set
	End Property
#End Region

End Class

End Namespace
