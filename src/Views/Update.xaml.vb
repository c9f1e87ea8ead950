Imports System.Windows

Namespace Views
    Partial Public NotInheritable Class UnlockDialog

        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            txtLock.Text = Levels.GetLockCode()
        End Sub


        Private Sub btnUnlock_Click(sender As Object, e As RoutedEventArgs)
            ' Unlocking is handed to the script host, which receives this dialog, the button and
            ' the event args.
            ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), StringResolver.Lookup(-2108161243), New Object() {Me, sender, e})

        End Sub

        Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub

    End Class
End Namespace
