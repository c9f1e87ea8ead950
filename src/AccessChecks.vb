Imports System.Windows

''' <summary>
''' The licence state that the ribbon's status group shows, and the level that copying and saving
''' found files need. No key is made or read here: the level comes from Levels.GetLevel, and this
''' copy answers as unlicensed.
''' </summary>
Friend NotInheritable Class AccessChecks

    Friend Enum AccessLevel
        Unlicensed = 0
        Licensed = 1
    End Enum

    Private Shared Event Changed As EventHandler

    Friend Shared Sub AddChangedHandler(ByVal handler As EventHandler)
        AddHandler Changed, handler
    End Sub

    Friend Shared Function GetCurrentLevel() As AccessLevel
        Return CType(Levels.GetLevel(), AccessLevel)
    End Function

    Friend Shared ReadOnly Property StateCaption As String
        Get
            Return If(GetCurrentLevel() = AccessLevel.Unlicensed, "Unlicensed", "Licensed")
        End Get
    End Property

    ''' <summary>
    ''' No trial runs, so there is no remaining time to show.
    ''' </summary>
    Friend Shared Function GetRemainingText() As String
        Return String.Empty
    End Function

    Friend Shared Function GetRemainingVisibility() As Visibility
        Return Visibility.Collapsed
    End Function

    Friend Shared Function GetStatusVisibility() As Visibility
        Return Visibility.Visible
    End Function

    ''' <summary>
    ''' The link to the update page is shown while the copy is unlicensed.
    ''' </summary>
    Friend Shared Function GetInfoVisibility() As Visibility
        Return If(GetCurrentLevel() = AccessLevel.Unlicensed, Visibility.Visible, Visibility.Collapsed)
    End Function

    Friend Shared ReadOnly Property LinkVisibility As Visibility
        Get
            Return Visibility.Visible
        End Get
    End Property

    Friend Shared Function GetVersion() As String
        Return GetType(AccessChecks).Assembly.GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' Shows the unlock dialog with this machine's lock code, then tells the status group to show
    ''' the state again.
    ''' </summary>
    Friend Shared Sub Configure()
        Dim dialog As New Views.UnlockDialog()
        dialog.Owner = Application.Current.MainWindow
        dialog.ShowDialog()
        RaiseEvent Changed(Nothing, EventArgs.Empty)
    End Sub
End Class
