' Stand-in for the hidden-code host behind ScriptHost (ScriptHost.vb): the classes cy, Dispatcher2
' and StreamDecryptor, and the encrypted embedded resource they read, are not in the sources.
' This stand-in decodes nothing and runs nothing: every call returns the default of what is asked.

Friend NotInheritable Class cy
End Class

Friend NotInheritable Class Dispatcher2
    Public Sub New(host As cy)
    End Sub

    ' Runs a hidden method body that returns nothing: here, nothing is run.
    Public Sub csh(code As System.IO.Stream, id As String, args As Object())
    End Sub

    ' Runs a hidden method body that returns a value: here, nothing is run and Nothing is returned.
    Public Function cgf(code As System.IO.Stream, id As String, args As Object()) As Object
        Return Nothing
    End Function
End Class

Friend NotInheritable Class StreamDecryptor
    ' The encrypted resource is not embedded, so there is nothing to wrap: the stream given is returned as it is.
    Public Shared Function WrapDecryptStream(source As System.IO.Stream, buffer As Byte(), name As String) As System.IO.Stream
        Return source
    End Function
End Class
