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

    <Fact>
    Public Sub StoredThemeSurvivesARestart()
        ThemeSwitcher.SaveThemeSetting(ThemeKind.Dunkel)
        SettingsCache.Flush()
        ' SettingsCache reads the registry once, on first use, so the reading is done in a new domain.
        Dim domain = AppDomain.CreateDomain("Settings", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf ReadTheme)
            Assert.Equal(ThemeKind.Dunkel, domain.GetData("theme"))
        Finally
            AppDomain.Unload(domain)
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\CymeTra", False)
        End Try
    End Sub

    Private Shared Sub ReadTheme()
        AppDomain.CurrentDomain.SetData("theme", ThemeSwitcher.LoadThemeSetting())
    End Sub
End Class
