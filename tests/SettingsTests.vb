Imports System.Reflection

Public Class SettingsTests
    ' The page's own store helpers, reached by name: the page is a WPF control, which the tests
    ' cannot name under Mono.
    Private Shared ReadOnly Page As Type = Type.GetType("App.DiskManagement.Views.SettingsWindow, CymeTra", True)

    Private Shared Function ReadBool(section As String, key As String, defaultValue As Boolean) As Boolean
        Return CBool(Page.GetMethod("ReadBool", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {section, key, defaultValue}))
    End Function

    Private Shared Sub WriteBool(section As String, key As String, value As Boolean)
        Page.GetMethod("WriteBool", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {section, key, value})
    End Sub

    ' The section and key under which the settings page keeps its FAT check box (the stage it
    ' marks in TimeConversion._seenFlags at start).
    Private Shared ReadOnly StageSection As String = StringLookup.GetString(750739608)
    Private Shared ReadOnly FatKey As String = StringLookup.GetString(750665453)

    ''' <summary>
    ''' SettingsCache reads the registry once, on first use, so the page's next start is a new
    ''' domain.
    ''' </summary>
    Private Shared Function ReadAtNextStart(section As String) As Boolean
        Dim domain = AppDomain.CreateDomain("Settings", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.SetData("section", section)
            domain.DoCallBack(AddressOf ReadFatFlag)
            Return CBool(domain.GetData("value"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub ReadFatFlag()
        Dim section = CStr(AppDomain.CurrentDomain.GetData("section"))
        AppDomain.CurrentDomain.SetData("value", ReadBool(section, FatKey, True))
    End Sub

    <Fact>
    Public Sub UntickedStageStaysUntickedAtTheNextStart()
        Try
            WriteBool(StageSection, FatKey, False)
            ' The main window flushes the settings when it closes.
            SettingsCache.Flush()
            Assert.False(ReadAtNextStart(StageSection))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\CymeTra", False)
        End Try
    End Sub

    <Fact>
    Public Sub ResetSectionReadsItsDefaultsAtTheNextStart()
        Dim section = StringLookup.GetString(750654475)
        Try
            WriteBool(section, FatKey, False)
            SettingsCache.Flush()
            ' The page's reset button.
            SettingsCache.Reset(section)
            Assert.True(ReadBool(section, FatKey, True))
            SettingsCache.Flush()
            Assert.True(ReadAtNextStart(section))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\CymeTra", False)
        End Try
    End Sub
End Class
