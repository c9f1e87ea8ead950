' Serves as code-behind for a window whose loaded handler and button-click handlers each pass the
' window, the event sender and the event args, in that order, to the host's Invoke and leave all
' handling to the host. ViewModel is a public field that other code sets.
Imports System.Windows

Namespace App.Ribbon
Partial Public NotInheritable Class MainWindow3
    Public ViewModel As DriveRecord

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = sender
        args(2) = e
        AppServices.GetHost().Invoke(AppServices.GetContext(), "", args)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = sender
        args(2) = e
        AppServices.GetHost().Invoke(AppServices.GetContext(), "", args)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = sender
        args(2) = e
        AppServices.GetHost().Invoke(AppServices.GetContext(), "", args)
    End Sub
End Class
End Namespace
