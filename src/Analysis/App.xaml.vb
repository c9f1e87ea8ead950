Imports System.Windows

Namespace Analysis
Partial Public Class PuzzleApp
    ' Make it easy to get a reference to the splash screen object.
    Friend Splash As SplashScreen

    Private Sub WPFApp_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        ' Shown with autoClose False and topMost True, so it stays on top until something calls
        ' Splash.Close.
        Splash = New SplashScreen("Splashscreen.jpg") : Splash.Show(False, True)
        Log.ftj()

    End Sub

    <DebuggerHidden()>
    Friend Function GetAssemblyInfo() As ApplicationServices.AssemblyInfo
        Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
    End Function

End Class


End Namespace
