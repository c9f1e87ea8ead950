' Shows a file dialog and returns True only when its result equals True, so a Nothing result, a
' Nothing dialog or a second exception gives False. An initial directory that does not exist is
' cleared first, and any exception from the first attempt causes one retry with the directory
' cleared.
Imports Microsoft.Win32
Imports System.IO

Friend Module FileDialogHelper

    Friend Function ShowDialogSafely(dialog As FileDialog) As Boolean

        If dialog Is Nothing Then Return False

        Try
            If Not IO.Directory.Exists(dialog.InitialDirectory) Then dialog.InitialDirectory = String.Empty
            Return dialog.ShowDialog.Equals(True)
        Catch
            dialog.InitialDirectory = String.Empty
            Try
                Return dialog.ShowDialog.Equals(True)
            Catch
                Return False
            End Try
        End Try

    End Function

End Module
