Imports System.Threading
Imports System.Windows

Namespace Views
Partial Public NotInheritable Class ExtractWindow

    ''' <summary>
    ''' What the tree's context menu saves: one version as it is, or every version of an archive
    ''' selection one after another.
    ''' </summary>
    Friend Enum SaveKind
        RawFile
        Archive
    End Enum

    Partial Friend NotInheritable Class ExtractJob

        ''' <summary>
        ''' Which versions the job writes: all of them, only the checked ones, or the first of each file.
        ''' </summary>
        Friend Enum ExtractScope
            All
            CheckedOnly
            FirstOnly
        End Enum

        ''' <summary>
        ''' What happens when the target folder already holds a name: Ask and Rename both take the
        ''' next free name ("name [1]"), Skip leaves the file out.
        ''' </summary>
        Friend Enum ConflictChoice
            Ask
            Rename
            Skip
        End Enum

        ''' <summary>
        ''' The ribbon's extract buttons: asks for the target folder, then extracts with the button's scope.
        ''' </summary>
        Friend Sub NotifyScopeChanged(ByVal scope As ExtractScope)
            Dim dialog As New System.Windows.Forms.FolderBrowserDialog()
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            Start(scope, dialog.SelectedPath)
        End Sub

        ''' <summary>
        ''' Shows the extraction progress in place of the tree and runs the job on its own thread.
        ''' </summary>
        Friend Sub Start(ByVal scope As ExtractScope, ByVal root As String)
            Me.Scope = scope
            Me.RootPath = root
            Me.Cancelled = False
            Me.TotalFiles = 0 : Me.TotalBytes = 0 : Me.DoneFiles = 0 : Me.DoneBytes = 0
            Me.owner.ProgressGrid.Visibility = Visibility.Collapsed
            Me.owner.OptionsGrid.Visibility = Visibility.Visible
            Me.owner.Controls.MoreMenuButton.IsEnabled = False
            Me.Worker = New Thread(AddressOf run)
            Me.Worker.Start()
        End Sub
    End Class
End Class
End Namespace
