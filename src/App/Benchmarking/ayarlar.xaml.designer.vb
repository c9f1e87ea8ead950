Namespace App.Benchmarking
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public NotInheritable Class RibbonPageView
    Inherits CommandPanel
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents MainGroup As Fluent.RibbonGroupBox
    Friend WithEvents CloseButton As Fluent.Button
    Friend WithEvents ToggleButton As Fluent.ToggleButton
    Friend WithEvents PrimaryTip As Fluent.ScreenTip
    Friend WithEvents ConfirmButton As Fluent.Button
    Friend WithEvents SecondaryTip As Fluent.ScreenTip
    Friend WithEvents SettingsGroup As Fluent.RibbonGroupBox
    Friend WithEvents FirstCombo As Fluent.ComboBox
    Friend WithEvents SecondCombo As Fluent.ComboBox
    Friend WithEvents ThirdCombo As Fluent.ComboBox
    Friend WithEvents FourthCombo As Fluent.ComboBox
    Friend WithEvents FifthCombo As Fluent.ComboBox
    Friend WithEvents ModeGroup As Fluent.RibbonGroupBox
    Friend WithEvents OptionOne As Fluent.RadioButton
    Friend WithEvents OptionTwo As Fluent.RadioButton
    Friend WithEvents OptionThree As Fluent.RadioButton
    Friend WithEvents ValueBox As Fluent.TextBox
    Friend WithEvents LabelBox As Fluent.TextBox
    Friend WithEvents ActionGroup As Fluent.RibbonGroupBox
    Friend WithEvents RunButton As Fluent.Button

    Private _contentLoaded As Boolean

    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/CymeTra;component/ayarlar/ayarlar.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Friend Function CreateHandler(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.MainGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 2) Then
            Me.CloseButton = CType(target, Fluent.Button)
            AddHandler Me.CloseButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.CloseButton_Click)
            Return
        End If
        If (connectionId = 3) Then
            Me.ToggleButton = CType(target, Fluent.ToggleButton)
            AddHandler Me.ToggleButton.Checked, New System.Windows.RoutedEventHandler(AddressOf Me.FillPattern_Toggled)
            AddHandler Me.ToggleButton.Unchecked, New System.Windows.RoutedEventHandler(AddressOf Me.FillPattern_Toggled)
            Return
        End If
        If (connectionId = 4) Then
            Me.PrimaryTip = CType(target, Fluent.ScreenTip)
            Return
        End If
        If (connectionId = 5) Then
            Me.ConfirmButton = CType(target, Fluent.Button)
            AddHandler Me.ConfirmButton.Click, New System.Windows.RoutedEventHandler(
                Sub(clickSender As Object, clickArgs As System.Windows.RoutedEventArgs)
                    If System.Windows.Forms.MessageBox.Show(Strings.bko(1622432023) + System.Environment.NewLine + Strings.bko(1622432068), Strings.bko(1622432180), System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                        Logger.esc(Strings.bko(1622432135), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Me.diskWindow._stopRequested = True
                    End If
                End Sub)
            Return
        End If
        If (connectionId = 6) Then
            Me.SecondaryTip = CType(target, Fluent.ScreenTip)
            Return
        End If
        If (connectionId = 7) Then
            Me.SettingsGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 8) Then
            Me.FirstCombo = CType(target, Fluent.ComboBox)
            AddHandler Me.FirstCombo.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.ChunkSize_SelectionChanged)
            Return
        End If
        If (connectionId = 9) Then
            Me.SecondCombo = CType(target, Fluent.ComboBox)
            AddHandler Me.SecondCombo.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.RetryDelay_SelectionChanged)
            Return
        End If
        If (connectionId = 10) Then
            Me.ThirdCombo = CType(target, Fluent.ComboBox)
            AddHandler Me.ThirdCombo.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.ChunkSize_SelectionChanged)
            Return
        End If
        If (connectionId = 11) Then
            Me.FourthCombo = CType(target, Fluent.ComboBox)
            AddHandler Me.FourthCombo.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.RetryDelay_SelectionChanged)
            Return
        End If
        If (connectionId = 12) Then
            Me.FifthCombo = CType(target, Fluent.ComboBox)
            AddHandler Me.FifthCombo.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.RetryDelay_SelectionChanged)
            Return
        End If
        If (connectionId = 13) Then
            Me.ModeGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.OptionOne = CType(target, Fluent.RadioButton)
            Return
        End If
        If (connectionId = 15) Then
            Me.OptionTwo = CType(target, Fluent.RadioButton)
            Return
        End If
        If (connectionId = 16) Then
            Me.OptionThree = CType(target, Fluent.RadioButton)
            Return
        End If
        If (connectionId = 17) Then
            Me.ValueBox = CType(target, Fluent.TextBox)
            Return
        End If
        If (connectionId = 18) Then
            Me.LabelBox = CType(target, Fluent.TextBox)
            Return
        End If
        If (connectionId = 19) Then
            Me.ActionGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 20) Then
            Me.RunButton = CType(target, Fluent.Button)
            AddHandler Me.RunButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RunButton_Click)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
End Namespace
