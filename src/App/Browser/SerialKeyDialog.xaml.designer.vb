Imports Microsoft.Win32

Namespace App.Browser
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public NotInheritable Class OptionsDialog
    Inherits ConfigPage
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents VersionLabel As System.Windows.Controls.Label

    Friend WithEvents YearLabel As System.Windows.Controls.Label

    Friend WithEvents NoticeLabel As System.Windows.Controls.Label

    Friend WithEvents ClearSettingsButton As System.Windows.Controls.Button

    Friend WithEvents EncodingComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents IgnoredList As System.Windows.Controls.ListBox

    Friend WithEvents IndexComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents SkippedList As System.Windows.Controls.ListBox

    Private contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If contentLoaded Then
            Return
        End If
        contentLoaded = True
        Dim resourceLocator As System.Uri
        resourceLocator = New System.Uri("/a;component/dialogs/serialkeydialog.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocator)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function CreateHandler(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.VersionLabel = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 2) Then
            Me.YearLabel = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 3) Then
            AddHandler CType(target, System.Windows.Documents.Hyperlink).RequestNavigate, New System.Windows.Navigation.RequestNavigateEventHandler(Sub(sender, e) HelpLauncher.cgq(e.Uri.ToString(), Nothing))
            Return
        End If
        If (connectionId = 4) Then
            Me.NoticeLabel = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 5) Then
            Me.ClearSettingsButton = CType(target, System.Windows.Controls.Button)
            AddHandler Me.ClearSettingsButton.Click, New System.Windows.RoutedEventHandler(Sub(sender, e)
                                                                                              Dim keyPath As String = "Software\tortanix\RecoveryWorksheets"
                                                                                              Dim key As RegistryKey
                                                                                              SyncLock RegistryCache.gkn
                                                                                                  If String.IsNullOrEmpty(keyPath) Then
                                                                                                      key = RegistryCache.gkm
                                                                                                  Else
                                                                                                      Dim cached As RegistryKey = Nothing
                                                                                                      If RegistryCache.gkn.TryGetValue(keyPath.ToUpperInvariant(), cached) Then
                                                                                                          key = cached
                                                                                                      Else
                                                                                                          cached = RegistryCache.gkm.CreateSubKey(keyPath)
                                                                                                          RegistryCache.gkn.Add(keyPath.ToUpperInvariant(), cached)
                                                                                                          key = cached
                                                                                                      End If
                                                                                                  End If
                                                                                              End SyncLock
                                                                                              For Each valueName As String In key.GetValueNames()
                                                                                                  key.DeleteValue(valueName)
                                                                                              Next
                                                                                              System.Windows.MessageBox.Show("Done.", String.Empty, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk)
                                                                                          End Sub)
            Return
        End If
        If (connectionId = 6) Then
            Me.EncodingComboBox = CType(target, System.Windows.Controls.ComboBox)
            AddHandler Me.EncodingComboBox.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.EncodingComboBox_SelectionChanged)
            Return
        End If
        If (connectionId = 7) Then
            Me.IgnoredList = CType(target, System.Windows.Controls.ListBox)
            Return
        End If
        If (connectionId = 8) Then
            Me.IndexComboBox = CType(target, System.Windows.Controls.ComboBox)
            AddHandler Me.IndexComboBox.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.IndexComboBox_SelectionChanged)
            Return
        End If
        If (connectionId = 9) Then
            Me.SkippedList = CType(target, System.Windows.Controls.ListBox)
            Return
        End If
        Me.contentLoaded = True
    End Sub
End Class
End Namespace
