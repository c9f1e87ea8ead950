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
            Environment.SetEnvironmentVariable(StringResolver.Lookup(-2108061579), Nothing)
        End Try

        Assert.Contains("hello world", File.ReadAllText(logPath))
    End Sub

    Private Shared Sub LogGreeting()
        TraceLog.LogMessage("hello {0}", "world")
    End Sub

    Private Shared Function WriteScript(ParamArray lines As String()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim script = Path.Combine(folder, "script.txt")
        File.WriteAllLines(script, lines)
        Environment.SetEnvironmentVariable(StringResolver.Lookup(-2108087690), script)
        ActionFileLoader._actions.Clear()
        Return folder
    End Function

    <Fact>
    Public Sub ScriptBecomesTheQueuedActions()
        Dim folder = WriteScript(StringResolver.Lookup(-2108087602) & "|3", "", StringResolver.Lookup(-2108087598) & "|okButton", StringResolver.Lookup(-2108087629) & "|Drop|Item|x|image.bin", StringResolver.Lookup(-2108087181) & "|Secret|Mixed|Case")
        Assert.True(ActionFileLoader.ReadScript())
        Dim actions = ActionFileLoader._actions
        Assert.Equal(New ExecutionContext() {ExecutionContext.Delay, ExecutionContext.ClickButton, ExecutionContext.Dropdown, ExecutionContext.AddTextPassword}, actions.Select(Function(action) action.Context).ToArray())
        Assert.Equal("3", actions(0).Title)
        Assert.Equal("OKBUTTON", actions(1).Title)
        Assert.Equal({"DROP", "ITEM", "X"}, {actions(2).Title, actions(2).Source, actions(2).Summary})
        Assert.Equal(Path.Combine(folder, "image.bin"), actions(2).Detail)
        Assert.Equal({"Secret", "Mixed", "Case"}, {actions(3).Title, actions(3).Source, actions(3).Summary})
    End Sub

    <Fact>
    Public Sub UnknownCommandIsRejected()
        WriteScript(StringResolver.Lookup(-2108087602) & "|1", "JUMP|now")
        Assert.Throws(Of ValidationException)(Function() ActionFileLoader.ReadScript())
    End Sub
End Class
