''' <summary>
''' Tells the user that a long run, such as imaging a disk, has finished.
''' </summary>
Friend NotInheritable Class ScanSession

    Friend Shared Sub NotifyFinished()
        System.Media.SystemSounds.Asterisk.Play()
    End Sub

End Class
