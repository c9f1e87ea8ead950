' A user control that shows a progress bar and a percentage label and has a HideWhenDone
' dependency property. The nested ProgressUpdater holds a progress value, where 1000 means done,
' together with the panel it belongs to. Calling UpdateProgress copies the value to the bar and
' shows it divided by ten in the label. It also collapses the panel on reaching 1000 when
' HideWhenDone is set.
Imports System.Windows
Imports System.Windows.Controls

Namespace App.ChangeTracking
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public NotInheritable Class ProgressPanel
    Inherits UserControl
    Implements System.Windows.Markup.IComponentConnector

    Private barProgress As System.Windows.Controls.ProgressBar

    Private labelPercentage As System.Windows.Controls.Label

    Private contentLoaded As Boolean

    ''' <summary>
    ''' Registered with a default of False, so the panel stays visible at completion unless the
    ''' property is set.
    ''' </summary>
    Public Shared ReadOnly HideWhenDoneProperty As DependencyProperty =
        DependencyProperty.Register(Strings.aem(1409642458), GetType(Boolean), GetType(ProgressPanel),
                                    New FrameworkPropertyMetadata(False))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property HideWhenDone() As Boolean
        Get
            Return CBool(GetValue(HideWhenDoneProperty))
        End Get
        Set(value As Boolean)
            SetValue(HideWhenDoneProperty, value)
        End Set
    End Property

    Friend Function GetProgressBar() As System.Windows.Controls.ProgressBar
        Return Me.barProgress
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetProgressBar(ByVal value As System.Windows.Controls.ProgressBar)
        Me.barProgress = value
    End Sub

    Friend Function GetProgressLabel() As System.Windows.Controls.Label
        Return Me.labelPercentage
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetProgressLabel(ByVal value As System.Windows.Controls.Label)
        Me.labelPercentage = value
    End Sub

    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If Me.contentLoaded Then
            Return
        End If
        Me.contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri(Strings.aem(1409642479), System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Public Sub Connect(
            ByVal connectionId As Integer,
            ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.SetProgressBar(CType(target, System.Windows.Controls.ProgressBar))

        ElseIf (connectionId = 2) Then
            Me.SetProgressLabel(CType(target, System.Windows.Controls.Label))

        Else
            Me.contentLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Both fields must be set before UpdateProgress runs; a Nothing Owner fails on its first
    ''' access.
    ''' </summary>
    Friend NotInheritable Class ProgressUpdater
        Public Progress As Integer
        Public Owner As ProgressPanel

        Public Sub New()
        End Sub

        Friend Sub UpdateProgress()
            ' Work is done only when the value differs from the bar's current Value, so repeated
            ' calls with the same number leave the bar, the label and the visibility as they are.
            If Progress <> Owner.GetProgressBar().Value Then
                Owner.GetProgressBar().Value = Progress
                ' Uses integer division, so 555 shows as 55 and 1000 as 100.
                Owner.GetProgressLabel().Content = String.Format(Strings.aem(1409642446), Progress \ 10)
                ' Only exactly 1000 collapses the panel, and the check runs only when the value
                ' has changed.
                If Owner.HideWhenDone AndAlso Progress = 1000 Then
                    Owner.Visibility = System.Windows.Visibility.Collapsed
                End If
            End If
        End Sub
    End Class
End Class
End Namespace
