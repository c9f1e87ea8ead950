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
            If Not CanSave(Me.owner.Host().GetHostReference()) Then
                Dialogs.CreateMessage("Saving these files needs a higher licence level.", "File Extraction", MessageBoxImage.Hand)
                Return
            End If
            Me.RootPath = root
            Me.Cancelled = False
            Me.TotalFiles = 0 : Me.TotalBytes = 0 : Me.DoneFiles = 0 : Me.DoneBytes = 0
            Me.owner.ProgressGrid.Visibility = Visibility.Collapsed
            Me.owner.OptionsGrid.Visibility = Visibility.Visible
            Me.owner.Controls.MoreMenuButton.IsEnabled = False
            Me.Worker = New Thread(AddressOf run)
            Me.Worker.Start()
        End Sub

        ''' <summary>
        ''' True when the licence level reaches the access level of every file that the scope takes,
        ''' the same test that enables the tree's Save and Copy commands.
        ''' </summary>
        Friend Function CanSave(ByVal folder As FolderNode) As Boolean
            For Each subdir As FolderNode In folder.Subdirs
                If Not CanSave(subdir) Then Return False
            Next
            For Each group As ArchiveFolder In folder.Files
                If Me.Scope = ExtractScope.CheckedOnly AndAlso group.IsChecked.Equals(False) Then Continue For
                If CInt(AccessChecks.GetCurrentLevel()) < CInt(group.GetAccessLevel()) Then Return False
            Next
            Return True
        End Function
    End Class
End Class
End Namespace
