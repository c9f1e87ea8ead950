' Code-behind for a dialog in which each button forwards to the ExportService passed to the
' constructor. Each call passes the hqp results of SourceSelector and, where needed,
' TargetSelector, along with the states of the hidden-files and subfolder check boxes.
' ResetSelector re-seeds a selector by calling hru(True) and giving it a new MemoryStream. The ?.
' calls make every action a no-op when the service is Nothing.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Namespace App.Browser
Partial Public NotInheritable Class ExportDialog
    Private ReadOnly service As ExportService

    Public Sub New(ByVal service As ExportService, Optional data As Byte() = Nothing)
        InitializeComponent()
        Me.service = service
        ' Only the source selector is seeded with the optional constructor bytes; the target
        ' always starts from the default single byte.
        ResetSelector(SourceSelector, data)
        ResetSelector(TargetSelector, Nothing)
    End Sub

    Private Sub ResetSourceButton_Click(sender As Object, e As RoutedEventArgs)
        ResetSelector(SourceSelector, Nothing)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub ListButton_Click(sender As Object, e As RoutedEventArgs)
        service?.htu(SourceSelector.hqp(), IncludeSubfolders.IsChecked)
    End Sub

    Private Sub ZipButton_Click(sender As Object, e As RoutedEventArgs)
        service?.htr(SourceSelector.hqp(), 0L, IncludeSubfolders.IsChecked)
    End Sub

    Private Sub SaveStreamButton_Click(sender As Object, e As RoutedEventArgs)
        service?.hts(SourceSelector.hqp(), IncludeSubfolders.IsChecked)
    End Sub

    Private Sub CopyFilesButton_Click(sender As Object, e As RoutedEventArgs)
        service?.htx(SourceSelector.hqp(), TargetSelector.hqp(), IncludeHiddenFiles.IsChecked, IncludeSubfolders.IsChecked)
    End Sub

    Private Sub ExportAllButton_Click(sender As Object, e As RoutedEventArgs)
        service?.hty(SourceSelector.hqp(), TargetSelector.hqp(), IncludeHiddenFiles.IsChecked, IncludeSubfolders.IsChecked)
    End Sub

    Private Sub MoveFilesButton_Click(sender As Object, e As RoutedEventArgs)
        service?.htz(SourceSelector.hqp(), TargetSelector.hqp(), IncludeHiddenFiles.IsChecked, IncludeSubfolders.IsChecked)
    End Sub

    ''' <summary>
    ''' Re-seeds the selector with its own current hqp result, so it gets a fresh stream holding the
    ''' same bytes.
    ''' </summary>
    Private Sub TargetSelector_Changed(sender As Object, e As EventArgs)
        ResetSelector(TargetSelector, TargetSelector.hqp())
    End Sub

    Private Sub SourceSelector_Changed(sender As Object, e As EventArgs)
        ResetSelector(SourceSelector, SourceSelector.hqp())
    End Sub

    Private Sub ShowMenuButton_Click(sender As Object, e As RoutedEventArgs)
        MenuPopup.IsOpen = True
    End Sub

    ''' <summary>
    ''' Any menu item closes the popup opened by ShowMenuButton.
    ''' </summary>
    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
        MenuPopup.IsOpen = False
    End Sub

    Private Sub ResetSelector(selector As ExportService, data() As Byte)
        selector.hru(True)
        ' The initial capacity of 1 grows as bytes are written.
        Dim stream = New MemoryStream(1)
        ' Null or empty data still yields a one-byte stream holding 0; data {5, 6} yields a
        ' two-byte stream holding those bytes.
        If data IsNot Nothing AndAlso data.Length <> 0 Then
            For Each value As Byte In data
                stream.WriteByte(value)
            Next
        Else
            stream.WriteByte(CByte(0))
        End If
        selector.Stream = stream
    End Sub
End Class
End Namespace
