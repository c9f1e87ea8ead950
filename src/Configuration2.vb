''' <summary>
''' Start-up settings, each a name with a text value: given on the command line as name=value (a
''' bare name is set with an empty value), else read from the environment variable of that name.
''' </summary>
Friend NotInheritable Class Configuration2
    Private Shared ReadOnly _arguments As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        For Each argument As String In Environment.GetCommandLineArgs().Skip(1)
            Dim separator As Integer = argument.IndexOf("="c)
            If separator < 0 Then
                _arguments(argument) = String.Empty
            Else
                _arguments(argument.Substring(0, separator)) = argument.Substring(separator + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' When the setting is not given, value keeps what the caller put in it.
    ''' </summary>
    Friend Shared Function TryGetValue(name As String, ByRef value As String) As Boolean
        Dim found As String = Nothing
        If Not _arguments.TryGetValue(name, found) Then found = Environment.GetEnvironmentVariable(name)
        If found Is Nothing Then Return False
        value = found
        Return True
    End Function

    Friend Shared Function IsSet(name As String) As Boolean
        Return TryGetValue(name, Nothing)
    End Function

    ''' <summary>
    ''' Logs each setting given on the command line.
    ''' </summary>
    Friend Shared Sub LogSettings()
        For Each setting As KeyValuePair(Of String, String) In _arguments
            TraceLog.LogMessage("{0}={1}", setting.Key, setting.Value)
        Next
    End Sub
End Class
