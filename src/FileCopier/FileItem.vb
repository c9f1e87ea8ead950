' Holds a file's size and creation and modification times as raw values behind Friend accessors,
' and exposes them to bindings as read-only formatted strings. Check-state changes go through
' ApplyIsChecked. It raises a property-changed notification only when the value really changes,
' and only when notifications are not suspended or this item has opted in through
' SetNotifyOnCheck. The validation state starts as NotTested and selects a brush that is built
' once per state and then shared through ValidationPalette.BrushCache.
Imports System.Windows.Media

Namespace FileCopier
Public Class FileItem
    Inherits CheckableItem
    Private sizeBytes As Long
    ''' <summary>
    ''' Both tick fields are in DateTime tick units and become dates only in DisplayCTime and
    ''' DisplayMTime.
    ''' </summary>
    Private creationTicks As Long
    Private modifiedTicks As Long
    Private currentValidation As ValidationPalette.ValidationState

    Public Sub New()
        SetValidationState(ValidationPalette.ValidationState.NotTested)
    End Sub

    Friend Function GetSizeBytes() As Long
        Return sizeBytes
    End Function
    Friend Sub SetSizeBytes(value As Long)
        sizeBytes = value
    End Sub

    Friend Function GetCreationTicks() As Long
        Return creationTicks
    End Function
    Friend Sub SetCreationTicks(value As Long)
        creationTicks = value
    End Sub

    Friend Function GetModifiedTicks() As Long
        Return modifiedTicks
    End Function
    Friend Sub SetModifiedTicks(value As Long)
        modifiedTicks = value
    End Sub

    Public Property DisplaySize As String
        Get
            Return SizeFormatter.FormatSize(GetSizeBytes())
        End Get
        Set(value As String)
            ' Any write throws; the text is always derived from sizeBytes through SizeFormatter.
            Throw New InvalidOperationException()
        End Set
    End Property

    Public Property DisplayCTime As String
        Get
            ' Uses the same resource-defined format string as DisplayMTime; a tick count of 0
            ' renders DateTime.MinValue.
            Return New DateTime(GetCreationTicks()).ToString(ResourceStrings.GetString(-368208065))
        End Get
        Set(value As String)
            Throw New InvalidOperationException()
        End Set
    End Property

    Public Property DisplayMTime As String
        Get
            Return New DateTime(GetModifiedTicks()).ToString(ResourceStrings.GetString(-368208065))
        End Get
        Set(value As String)
            Throw New InvalidOperationException()
        End Set
    End Property

    Public Overrides Property IsChecked As Boolean?
        Get
            Return MyBase.IsChecked
        End Get
        Set(value As Boolean?)
            ' Skips ApplyIsChecked when the new value equals the current one, so setting null over
            ' null or repeating a value raises nothing.
            If Not value.Equals(IsChecked) Then
                ApplyIsChecked(value)
            End If
        End Set
    End Property

    Friend Overrides Sub ApplyIsChecked(value As Boolean?)
        ' Only True or False is accepted here; a null value fails the trace assert and value.Value
        ' then throws.
        Diagnostics.Trace.Assert(value.HasValue)
        ' Keeps the old value so the comparison below can tell whether a notification is needed.
        previousIsChecked = IsChecked
        checkedValue = value.Value
        Dim item As CheckableItem = Me
        ' Notifies when no suspension is active (SuspendDepth zero or below) or when this item has
        ' opted in through SetNotifyOnCheck.
        If CheckableItem.SuspendDepth <= 0 OrElse item.notifyOnCheck Then
            If Not item.previousIsChecked.Equals(item.IsChecked) Then
                item.RaisePropertyChanged(ResourceStrings.GetString(-368199755))
            End If
        End If
    End Sub

    Friend Sub SetNotifyOnCheck(value As Boolean)
        notifyOnCheck = value
    End Sub

    Friend Function GetValidationState() As ValidationPalette.ValidationState
        Return currentValidation
    End Function
    Friend Sub SetValidationState(value As ValidationPalette.ValidationState)
        currentValidation = value
    End Sub

    ''' <summary>
    ''' Color of validation
    ''' </summary>
    Public Property ValidationColorBrush As Brush
        Get
            Dim state = GetValidationState()
            ' The state's byte value indexes both BrushCache and ValidationPalette.Colors, so a
            ' state's brush is created lazily on first read and reused afterwards.
            Dim cachedBrush As Brush = ValidationPalette.BrushCache(CType(state, Byte))
            If cachedBrush Is Nothing Then
                cachedBrush = New SolidColorBrush(ValidationPalette.Colors(CType(state, Byte)))
                ValidationPalette.BrushCache(CType(state, Byte)) = cachedBrush
            End If
            Return cachedBrush
        End Get
        Set(value As Brush)
            Throw New InvalidOperationException
        End Set
    End Property
End Class
End Namespace
