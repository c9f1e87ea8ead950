' Shows a splash screen at startup that stays up until closed through the Splash field. When no
' debugger is attached, it also registers jq.ddy for unhandled exceptions and adds a jq.jr trace
' listener.
Imports System.Windows

Namespace a
''' <summary>
''' Interaction logic for App.xaml
''' </summary>
Public NotInheritable Class App
    Inherits Application

    Friend Splash As SplashScreen

    Private Sub App_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        Splash = New SplashScreen("res/SplashScreen.png")
        ' With autoClose False the splash does not close itself, so other code must close it
        ' through Splash.
        Splash.Show(autoClose:=False, topMost:=True)

        If Not Debugger.IsAttached Then

            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf jq.ddy
            ' Inserting at index 0 puts this listener ahead of every listener already registered.
            Trace.Listeners.Insert(0, New jq.jr())

        End If

    End Sub

    <DebuggerHidden>
    Friend Function Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo

        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())

    End Function

End Class
End Namespace
