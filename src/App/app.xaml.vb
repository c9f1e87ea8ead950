' At startup, shows a splash screen and, when no debugger is attached, installs
' unhandled-exception logging and a trace listener.
Imports System.Windows

Namespace App
Partial Public NotInheritable Class StartupApplication

    Friend Splash As SplashScreen

    Private Sub app_onBaseformLoad(sender As Object, e As StartupEventArgs) Handles Me.Startup

        Splash = New SplashScreen(StringTable.GetString(-162026147))
        ' With auto-close off, the splash stays until it is closed through the Splash field.
        Splash.Show(False, True)

        If Not Diagnostics.Debugger.IsAttached Then

            'used for exception treatment
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Logger.HandleUnhandledException

            ' Inserted at index 0 so this listener comes before any existing trace listeners.
            Trace.Listeners.Insert(0, New Logger.LogTraceListener())

        End If

    End Sub

End Class

End Namespace
