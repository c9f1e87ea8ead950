Namespace App.DiskManagement.Views
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class MenuElements
    Inherits RibbonMenuBase
    Implements Global.System.Windows.Markup.IComponentConnector
    
    Friend WithEvents RibbonGroup As Global.Fluent.RibbonGroupBox
    
    Friend WithEvents RunButton As Global.Fluent.Button
    
    Friend WithEvents CancelButton As Global.Fluent.Button
    
    Friend WithEvents FirstModeToggle As Global.Fluent.ToggleButton
    
    Friend WithEvents SecondModeToggle As Global.Fluent.ToggleButton
    
    Friend WithEvents ThirdModeToggle As Global.Fluent.ToggleButton
    
    Friend WithEvents EditButton As Global.Fluent.Button
    
    Friend WithEvents ResetButton As Global.Fluent.Button
    
    Private _contentLoaded As Boolean
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        
        If Not _contentLoaded Then
            _contentLoaded = true
            
            #ExternalSource("../../../../UI/MainWindow/Components/MenuElements.xaml",1)
            System.Windows.Application.LoadComponent(Me, New System.Uri(StringLookup.GetString(750737859), System.UriKind.Relative))
            
            #End ExternalSource
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function CreateHandler(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.[Delegate].CreateDelegate(delegateType, Me, handler)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.RibbonGroup = CType(target,Global.Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 2) Then
            Me.RunButton = CType(target,Global.Fluent.Button)
            
            #ExternalSource("../../../../UI/MainWindow/Components/MenuElements.xaml",67)
            AddHandler Me.RunButton.Click, Sub(sender As Object, args As System.Windows.RoutedEventArgs) _RibbonWorkspace.GetHexViewer().CopySelectionToClipboard()
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 3) Then
            Me.CancelButton = CType(target,Global.Fluent.Button)
            
            #ExternalSource("../../../../UI/MainWindow/Components/MenuElements.xaml",68)
            AddHandler Me.CancelButton.Click, AddressOf Me.CancelButton_Click 
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 4) Then
            Me.FirstModeToggle = CType(target,Global.Fluent.ToggleButton)
            
            #ExternalSource("../../../../UI/MainWindow/Components/MenuElements.xaml",73)
            AddHandler Me.FirstModeToggle.Click, Sub(sender As Object, args As System.Windows.RoutedEventArgs) _RibbonWorkspace.GetHexViewer().SetDisplayMode(HexViewer.DisplayMode.Hex)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 5) Then
            Me.SecondModeToggle = CType(target,Global.Fluent.ToggleButton)
            
            #ExternalSource("../../../../UI/MainWindow/Components/MenuElements.xaml",74)
            AddHandler Me.SecondModeToggle.Click, Sub(sender As Object, args As System.Windows.RoutedEventArgs) _RibbonWorkspace.GetHexViewer().SetDisplayMode(HexViewer.DisplayMode.Text)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 6) Then
            Me.ThirdModeToggle = CType(target,Global.Fluent.ToggleButton)
            
            #ExternalSource("../../../../UI/MainWindow/Components/MenuElements.xaml",75)
            AddHandler Me.ThirdModeToggle.Click, AddressOf Me.ThirdModeToggle_Click 
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 7) Then
            Me.EditButton = CType(target,Global.Fluent.Button)
            
            #ExternalSource("../../../../UI/MainWindow/Components/MenuElements.xaml",76)
            AddHandler Me.EditButton.Click, AddressOf Me.LoadSingleImage 
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 8) Then
            Me.ResetButton = CType(target,Global.Fluent.Button)
            
            #ExternalSource("../../../../UI/MainWindow/Components/MenuElements.xaml",79)
            AddHandler Me.ResetButton.Click, Sub(sender As Object, args As System.Windows.RoutedEventArgs) _RibbonWorkspace.GetHexViewer().ShowSearchPanel()
            
            #End ExternalSource
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
End Namespace
