Namespace Views
''' <summary>
''' Interaction logic for UserControl47.xaml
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
  Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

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
