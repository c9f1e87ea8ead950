Public NotInheritable Class Tracer
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passes the device as the only argument to the script host member.
    ''' </summary>
    Friend Shared Sub WriteEvent(device As StorageDevice2)
        Dim args As Object() = New Object(0) {}
        args(0) = device
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "&t55UT:VV.", args)
    End Sub
End Class
