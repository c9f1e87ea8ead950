Public Class StartTests
    <Fact>
    Public Sub LoggedMessageReachesTheLogFile()
        Dim logPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Environment.SetEnvironmentVariable(StringResolver.Lookup(-2108061579), logPath)
        ' TraceLog opens its file once, on first use, so it is used in a domain of its own.
        Dim domain = AppDomain.CreateDomain("TraceLog", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf LogGreeting)
        Finally
            AppDomain.Unload(domain)
        End Try

        Assert.Contains("hello world", File.ReadAllText(logPath))
    End Sub

    Private Shared Sub LogGreeting()
        TraceLog.LogMessage("hello {0}", "world")
    End Sub
End Class
