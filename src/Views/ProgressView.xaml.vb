Namespace Views
''' <summary>
''' Interaction logic for ProgressView.xaml
''' </summary>
Public NotInheritable Class ProgressView

  ''' <see href="https://msdn.microsoft.com/en-us/library/ms752914(v=vs.110).aspx"/>
  Public Shared ReadOnly HideWhenDoneProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("HideWhenDone", GetType(Boolean),
      GetType(ProgressView), New System.Windows.FrameworkPropertyMetadata(False))
  Public Property HideWhenDone As Boolean ' Property wrapper
    Get
      Return CBool(GetValue(HideWhenDoneProperty))
    End Get
    Set(ByVal value As Boolean)
      SetValue(HideWhenDoneProperty, value)
    End Set
  End Property
  ''' <summary>
  ''' The caption shown beside the bar.
  ''' </summary>
  Public Shared ReadOnly LabelProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("Label", GetType(String),
      GetType(ProgressView), New System.Windows.FrameworkPropertyMetadata(String.Empty))
  Public Property Label As String
    Get
      Return CStr(GetValue(LabelProperty))
    End Get
    Set(ByVal value As String)
      SetValue(LabelProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' The tooltip shown while the view is disabled.
  ''' </summary>
  Public Shared ReadOnly DisableReasonProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("DisableReason", GetType(String),
      GetType(ProgressView), New System.Windows.FrameworkPropertyMetadata(String.Empty))
  Public Property DisableReason As String
    Get
      Return CStr(GetValue(DisableReasonProperty))
    End Get
    Set(ByVal value As String)
      SetValue(DisableReasonProperty, value)
    End Set
  End Property

  Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  ''' <summary>
  ''' Shows done of total, in tenths of a percent clamped to 0..1000; done >= total, or a total of
  ''' 0, counts as complete. status, when given, follows the percentage.
  ''' </summary>
  Friend Sub SetProgress(ByVal done As Long, ByVal total As Long, ByVal status As String)
    Dim updater As New ProgressUpdater With {._owner = Me}
    If done >= total Or total = 0 Then
      updater._percent = 1000
    Else
      updater._percent = Math.Max(0, Math.Min(1000, CInt(CDbl(done) / total * 1000)))
    End If
    updater._status = String.Format(StringResolver.Lookup(-2108146690), updater._percent \ 10)
    If Not String.IsNullOrWhiteSpace(status) Then
      updater._status += StringResolver.Lookup(-2108060379) + status
    End If
    Dispatcher.Invoke(New Action(AddressOf updater.Apply))
  End Sub

  Friend NotInheritable Class ProgressUpdater

    Public _percent As Integer
    Public _status As String
    Public _owner As ProgressView

    ''' <summary>
    ''' Touches WPF controls, so it must run on the owner's UI thread.
    ''' </summary>
    Friend Sub Apply()
      ' Maximum is 1000, so _percent is in tenths of a percent (500 = half). A status change with
      ' an unchanged value is not shown.
      If _percent <> _owner.ProgressIndicator.Value Then
        _owner.ProgressIndicator.Value = _percent
        _owner.StatusLabel.Content = _status
        ' The panel collapses only when the value reaches exactly 1000.
        If _owner.HideWhenDone AndAlso _percent = 1000 Then
          _owner.Visibility = System.Windows.Visibility.Collapsed
        End If
      End If
    End Sub
  End Class

End Class
End Namespace
