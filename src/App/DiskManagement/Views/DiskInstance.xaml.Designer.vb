Namespace App.DiskManagement.Views
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class DiskInstance
    Inherits DiskPageBase
    Implements Global.System.Windows.Markup.IComponentConnector, Global.System.Windows.Markup.IStyleConnector
    
    Friend WithEvents ItemGrid As System.Windows.Controls.DataGrid
    
    Private _contentLoaded As Boolean
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        
        If Not _contentLoaded Then
            _contentLoaded = true
            
            #ExternalSource("../../../../UI/DataFiles/Output/DiskInstance.xaml",1)
            System.Windows.Application.LoadComponent(Me, New System.Uri(StringLookup.GetString(750764606), System.UriKind.Relative))
            
            #End ExternalSource
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.ItemGrid = CType(target,System.Windows.Controls.DataGrid)
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IStyleConnector.Connect
        If (connectionId = 2) Then
            
            #ExternalSource("../../../../UI/DataFiles/Output/DiskInstance.xaml",130)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.DataGridCheckBoxChecked)
            
            #End ExternalSource
            
            #ExternalSource("../../../../UI/DataFiles/Output/DiskInstance.xaml",130)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Unchecked, New System.Windows.RoutedEventHandler(AddressOf Me.DataGridCheckBoxun)
            
            #End ExternalSource
        End If
        If (connectionId = 3) Then
            
            #ExternalSource("../../../../UI/DataFiles/Output/DiskInstance.xaml",131)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.DataGridCheckBoxchekcif)
            
            #End ExternalSource
            
            #ExternalSource("../../../../UI/DataFiles/Output/DiskInstance.xaml",131)
            AddHandler CType(target,System.Windows.Controls.CheckBox).Unchecked, New System.Windows.RoutedEventHandler(AddressOf Me.DataGridCheckBoxchekcifun)
            
            #End ExternalSource
        End If
    End Sub
End Class
End Namespace
