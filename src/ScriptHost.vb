' Supplies Dispatcher2 objects built around one shared cy instance. When that instance is first
' created, the resource stream is handed to csh together with the new Dispatcher2.
Imports System.Runtime.CompilerServices

Friend Module ScriptHost

    Private singleton As cy

    ''' <summary>
    ''' ThreadStatic, so each thread wraps and caches its own stream on first use.
    ''' </summary>
    <ThreadStatic()> Private salString As System.IO.Stream

    Public Function GetResourceName() As String
        Return StringResolver.Lookup(-2108083950)
    End Function

    Public Function GetResourceStream() As System.IO.Stream
        If salString Is Nothing Then salString = StreamDecryptor.WrapDecryptStream(GetType(ScriptHost).Assembly.GetManifestResourceStream("8f27857dfbb7481b8cc2acb74fbb3109"),
        New Byte(127) {}, GetResourceName())
        Return salString
    End Function

    Friend Sub Register(ByVal resources As Dispatcher2)
        ' Register calls GetDispatcher again. The lock is reentrant on the same thread and
        ' singleton is already set, so the inner call sees flag False and does not register again.
        GetDispatcher().csh(GetResourceStream(), "*1E:_T:VUE", New Object() {resources})
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function GetDispatcher() As Dispatcher2
        Dim flag As Boolean
        If singleton Is Nothing Then
            singleton = New cy
            flag = True
        End If

        Dim resources As New Dispatcher2(singleton)
        If flag Then Register(resources)
        Return resources
    End Function
End Module
