Option Strict Off
Option Explicit On

Namespace App.DiskManagement.Views

Partial Public NotInheritable Class App2

    Private _contentLoaded As Boolean

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent()
        
        If Not _contentLoaded Then
            _contentLoaded = true
            
            Me.StartupUri = New System.Uri(StringLookup.GetString(750673811), System.UriKind.Relative)
            
            Dim resourceLocater As System.Uri = New System.Uri(StringLookup.GetString(750673871), System.UriKind.Relative)
            
            #ExternalSource("../App.xaml",1)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
            
            #End ExternalSource
        End If
    End Sub
    
    <Global.System.STAThreadAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Shared Sub Main()
        Dim appInstance As App2 = New App2
        appInstance.InitializeComponent
        appInstance.Run
    End Sub
End Class
End Namespace
