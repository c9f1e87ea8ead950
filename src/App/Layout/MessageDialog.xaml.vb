' Modal window that shows Message and reports OK as a true DialogResult and Cancel as false.
Imports System.Windows

Namespace App.Layout
    Partial Public NotInheritable Class MessageDialog
        Inherits Window

        Friend Property Message() As String = String.Empty

        Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.DialogResult = True
            Me.Close()
        End Sub

        Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.DialogResult = False
            Me.Close()
        End Sub

        Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Message is copied only once, at load, so it must be set before the window is shown,
            ' and later changes are not displayed.
            MessageBlock.Text = Message
        End Sub

    End Class
End Namespace
