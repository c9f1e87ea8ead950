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

    ''' <summary>
    ''' Runs a test that stores settings, then puts back what the user had stored under the
    ''' program's key before it.
    ''' </summary>
    Private Shared Sub KeepingStoredSettings(test As Action)
        Const KeyPath As String = "Software\CymeTra"
        Dim saved As New Dictionary(Of String, Dictionary(Of String, Object))
        Using root = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyPath)
            For Each name In If(root?.GetSubKeyNames(), {})
                Using section = root.OpenSubKey(name)
                    saved(name) = section.GetValueNames().ToDictionary(Function(value) value, Function(value) section.GetValue(value))
                End Using
            Next
        End Using
        Try
            test()
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(KeyPath, False)
            For Each section In saved
                Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyPath & "\" & section.Key)
                    For Each value In section.Value
                        key.SetValue(value.Key, value.Value)
                    Next
                End Using
            Next
        End Try
    End Sub

    <Fact>
    Public Sub UntickedStageStaysUntickedAtTheNextStart()
        KeepingStoredSettings(
            Sub()
                WriteBool(StageSection, FatKey, False)
                ' The main window flushes the settings when it closes.
                SettingsCache.Flush()
                Assert.False(ReadAtNextStart(StageSection))
            End Sub)
    End Sub

    <Fact>
    Public Sub ResetSectionReadsItsDefaultsAtTheNextStart()
        Dim section = StringLookup.GetString(750654475)
        KeepingStoredSettings(
            Sub()
                WriteBool(section, FatKey, False)
                SettingsCache.Flush()
                ' The page's reset button.
                SettingsCache.Reset(section)
                Assert.True(ReadBool(section, FatKey, True))
                SettingsCache.Flush()
                Assert.True(ReadAtNextStart(section))
            End Sub)
    End Sub

    ' A script's ConfigReset drops every setting, and the flush at close stores none of them.
    <Fact>
    Public Sub ScriptResetReadsDefaultsAtTheNextStart()
        KeepingStoredSettings(
            Sub()
                WriteBool(StageSection, FatKey, False)
                SettingsCache.Flush()
                ActionFileLoader.ResetConfig()
                SettingsCache.Flush()
                Assert.True(ReadAtNextStart(StageSection))
            End Sub)
    End Sub
End Class
