' Shows a notice that can stay hidden across runs. The hidden state is stored under the control's
' PersistentId in one section of the shared SettingsCache. On Loaded it reads that key, using a
' default when the section or key is absent, and collapses itself when the value equals the
' dismissal marker. Checking the checkbox writes that marker for the id and flushes the cache, so
' later loads start collapsed. All access to SettingsCache.Sections happens under SyncLock on
' SettingsCache.SyncRoot.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Views
Public NotInheritable Class PersistentNoticeView
	Inherits UserControl

#Region "Fields"

	''' <summary>
	''' Typed Object with an empty string as default, so any content can be set.
	''' </summary>
	Public Shared ReadOnly CustomMarkupProperty As DependencyProperty =
		DependencyProperty.Register(
			StringResolver.Lookup(-2108069627),
			GetType(Object),
			GetType(PersistentNoticeView),
			New FrameworkPropertyMetadata(String.Empty)
		)

	''' <summary>
	''' Identifies the dependency property.
	''' </summary>
	Public Shared ReadOnly PersistentIdProperty As DependencyProperty =
		DependencyProperty.Register(
			StringResolver.Lookup(-2108069616),
			GetType(String),
			GetType(PersistentNoticeView),
			New FrameworkPropertyMetadata(String.Empty)
		)

	Public Shared ReadOnly CanBePermanentlyHiddenProperty As DependencyProperty =
		DependencyProperty.Register(
			StringResolver.Lookup(-2108069405),
			GetType(Visibility),
			GetType(PersistentNoticeView),
			New FrameworkPropertyMetadata(Visibility.Visible)
		)

#End Region 'Fields

#Region "Methods"

	Public Sub New()
		InitializeComponent()
	End Sub

	Public Sub OnViewLoaded(sender As Object, e As EventArgs) Handles Me.Loaded
		Dim section As String = StringResolver.Lookup(-2108069440)
		' An unset PersistentId is the empty string, so all notices without an id read and write
		' the same key.
		Dim key As String = PersistentId
		Dim defaultValue As String = StringResolver.Lookup(-2108067374)
		Dim value As String = Nothing
		SyncLock SettingsCache.SyncRoot
			Dim sectionValues As Dictionary(Of String, String) = Nothing
			' OrElse skips the key lookup when the section is missing; either miss falls back to
			' the default.
			If Not SettingsCache.Sections.TryGetValue(section, sectionValues) OrElse
					Not sectionValues.TryGetValue(key, value) Then
				value = defaultValue
			End If
		End SyncLock
		' Only the exact marker string hides the notice; any other stored value leaves it visible.
		If value = StringResolver.Lookup(-2108067366) Then
			Me.Visibility = Visibility.Collapsed
		End If
	End Sub

	Public Property CustomMarkup As Object
		Get
			Return GetValue(CustomMarkupProperty)
		End Get

		Set
			SetValue(CustomMarkupProperty, Value)
		End Set
	End Property

	Public Property PersistentId As String
		Get
			Return CStr(GetValue(PersistentIdProperty))
		End Get

		Set
			SetValue(PersistentIdProperty, Value)
		End Set
	End Property

	Public Property CanBePermanentlyHidden As Visibility
		Get
			Return CType(GetValue(CanBePermanentlyHiddenProperty), Visibility)
		End Get

		Set
			SetValue(CanBePermanentlyHiddenProperty, Value)
		End Set
	End Property

	''' <summary>
	''' The dismissal is stored as soon as the box is checked; this handler does not collapse the
	''' notice itself.
	''' </summary>
	Private Sub CheckBox_Checked(sender As Object, e As RoutedEventArgs)
		RegisterHelpTextDismissed(Me.PersistentId)
	End Sub

	''' <summary>
	''' Keeps the notice hidden from now on: the setting that OnViewLoaded reads is stored.
	''' </summary>
	Private Shared Sub RegisterHelpTextDismissed(id As String)
		SyncLock SettingsCache.SyncRoot
			Dim sectionValues As Dictionary(Of String, String) = Nothing
			' The section is created on the first dismissal, so no prior setup is needed.
			If Not SettingsCache.Sections.TryGetValue(StringResolver.Lookup(-2108069440), sectionValues) Then
				sectionValues = New Dictionary(Of String, String)
				SettingsCache.Sections.Add(StringResolver.Lookup(-2108069440), sectionValues)
			End If
			' Indexer assignment adds or overwrites, so dismissing the same id twice leaves one
			' entry.
			sectionValues(id) = StringResolver.Lookup(-2108067366)
		End SyncLock
		SettingsCache.Flush()
	End Sub

	''' <summary>
	''' Hides only this instance; nothing is stored, so the notice returns on the next load.
	''' </summary>
	Private Sub XbtnCloseX_MouseUp(sender As Object, e As Input.MouseButtonEventArgs)
		Me.Visibility = Visibility.Collapsed
	End Sub

#End Region 'Methods

End Class
End Namespace
