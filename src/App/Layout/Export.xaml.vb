Imports System.Windows

Namespace App.Layout
''' <summary>
''' Interaction logic for Export.xaml
''' </summary>
Friend NotInheritable Partial Class ExportWindow
    Private Sub Ok_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Closes the modal window; ShowDialog then returns True.
        DialogResult = True
    End Sub
End Class
End Namespace
