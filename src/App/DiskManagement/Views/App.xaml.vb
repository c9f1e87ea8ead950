' Startup initializes telemetry and loads configuration, then shows a splash screen only when
' AppSettings has no value for a looked-up key.
Imports System.Windows

Namespace App.DiskManagement.Views
Partial Public NotInheritable Class App2
    Inherits Application

    Friend _splashScreen As SplashScreen

    Private Sub Application_Startup(a As Object, e As StartupEventArgs) Handles Me.Startup
        Telemetry.Initialize()
        ConfigStore.Load()
        Dim eula As String = String.Empty
        If Not AppSettings.TryGetValue(StringLookup.GetString(750673853), eula) Then
            ' The splash object is kept in a Friend field so that it can be closed later.
            _splashScreen = New SplashScreen(StringLookup.GetString(750673842))
            ' Per WPF's SplashScreen.Show(autoClose, topMost), this splash stays on top and does
            ' not close by itself when the app finishes loading.
            _splashScreen.Show(False, True)
        End If
    End Sub

    <DebuggerHidden()>
    Friend Function GetAssemblyInfo() As ApplicationServices.AssemblyInfo
        Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
    End Function
End Class
End Namespace
