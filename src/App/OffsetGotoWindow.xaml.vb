' Dialog that closes with a true result when OK is clicked.
Namespace App
Friend NotInheritable Class ValueInputDialog

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, e As Windows.RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
End Namespace
