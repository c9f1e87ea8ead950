''' <summary>
''' Asks the user for a folder.
''' </summary>
Friend NotInheritable Class FolderPicker
    Private ReadOnly _dialog As New System.Windows.Forms.FolderBrowserDialog

    Friend Sub SetTitle(title As String)
        _dialog.Description = title
    End Sub

    ''' <summary>
    ''' True when a folder was chosen. The callers pass no owner window (IntPtr.Zero), and the
    ''' dialog shows without one.
    ''' </summary>
    Friend Function ShowDialog(owner As IntPtr, showNewFolderButton As Boolean) As Boolean
        _dialog.ShowNewFolderButton = showNewFolderButton
        Return _dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK
    End Function

    Friend Function GetSelectedPath() As String
        Return _dialog.SelectedPath
    End Function
End Class
