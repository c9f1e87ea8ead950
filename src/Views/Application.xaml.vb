' Starts the WPF application. The Startup handler registers trace handlers, applies the stored
' theme and opens the main window itself. It then shows a splash screen only when a configuration
' lookup fails.
Option Explicit On
Imports System.Management
Imports Microsoft.Win32
Imports System.Windows

Namespace Views
Public NotInheritable Class ShellApp
    Inherits System.Windows.Application
    Friend _splashScreen As SplashScreen

    Public Sub New()
        StartupUri = New Uri(StringResolver.Lookup(-2108087720), UriKind.Relative)
    End Sub

    Private Sub ShellApp_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        TraceLog.RegisterHandlers()
        ThemeSwitcher.ApplyStoredTheme()
        ' The main window is opened here, so the start address set in New is not followed.
        StartupUri = Nothing
        Call New MainWindow2().Show()
        Dim value As String = String.Empty
        If Configuration2.TryGetValue(StringResolver.Lookup(-2108087690), value) Then
            Return
        End If
        _splashScreen = New SplashScreen(StringResolver.Lookup(-2108087687))
        ' Show(False, True) means the splash neither closes itself nor drops behind other windows,
        ' so the _splashScreen field is how it can be closed later.
        _splashScreen.Show(False, True)
    End Sub
End Class
End Namespace
