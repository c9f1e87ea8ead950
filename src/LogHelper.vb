''' <summary>
''' Passes a log message, wrapped in a one-element argument array, to the script host dispatcher
''' together with the host's resource stream.
''' </summary>
Friend NotInheritable Class LogHelper
    Friend Shared SeenNames As New HashSet(Of String)()
    Friend Shared Logger As New SizeFormatter.LockHandle()

    Friend Shared Sub Log(message As String)
        Dim args As Object() = New Object(0) {}
        args(0) = message
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "D4$`YT:VU:", args)
    End Sub
End Class
