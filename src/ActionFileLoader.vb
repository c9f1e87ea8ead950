' Parses a line-based action script, whose path comes from a setting, into a shared list of
' ReportEntry actions. It also provides helpers that act on the main window: they click buttons,
' select items, poll buttons and labels, and edit the in-memory settings. Load calls ReadScript,
' which fills _actions and sets _actionsLoaded; these Friend fields are how other code reaches the
' result. The control helpers resolve elements through FindNamed, which walks the WPF logical
' tree, so they only see controls that are in that tree at the moment of the call.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows

Public NotInheritable Class ActionFileLoader
    Friend Shared _configPath As String = Nothing
    Friend Shared _actions As New List(Of ReportEntry)()
    Private Shared _baseFolder As String
    Friend Shared _actionsLoaded As Boolean
    Friend Shared _loadFailed As Boolean = False

    ''' <summary>
    ''' Reads the action script that the settings name, if any, for the main window to run. A line
    ''' that names no known action is reported and the error passed on.
    ''' </summary>
    Friend Shared Sub Load()
        Try
            ' Refresh runs whenever a script path was configured, even if the script yields no
            ' actions, because ReadScript returns True once the path exists.
            If ReadScript() Then DisplayHelpers._currentDevice.Refresh()
        Catch ex As ValidationException
            ' The user sees the message before the exception is rethrown, so the caller still
            ' receives the failure.
            Dialogs.CreateMessage(ex.Message, StringResolver.Lookup(-2108086407), MessageBoxImage.Hand)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when the setting holds no script path; otherwise it parses the whole file
    ''' and returns True, even with zero actions. File errors propagate unchanged, and an unknown
    ''' command raises ValidationException after the earlier lines' entries are already in _actions.
    ''' </summary>
    Friend Shared Function ReadScript() As Boolean
            Dim action As ReportEntry
            Dim command As String
            Dim parts As String()
            Dim lineIndex, entryIndex As Integer
            Dim line As String
            Dim scriptPath As String = String.Empty
            If Not Configuration2.TryGetValue(StringResolver.Lookup(-2108087690), scriptPath) Then
                Return False
            End If
            Dim scriptFile As New FileInfo(scriptPath)
            ' Relative paths in the fifth field are later resolved against this folder, taken from
            ' the script's own directory.
            _baseFolder = Helpers.ResolveString(scriptFile.DirectoryName)
            Dim buildFile As String = _baseFolder & StringResolver.Lookup(-2108087562)
            Dim buildNumber As Integer = AppInfo.GetBuildNumber()
            ' The build number file is written beside the script before the script is read, so it
            ' exists even if parsing later fails.
            File.WriteAllText(buildFile, buildNumber.ToString())
            Dim lines As String() = File.ReadAllLines(scriptPath, Encoding.UTF8)
            For lineIndex = 0 To lines.Length - 1
                line = lines(lineIndex).Trim()
                ' Blank lines are skipped, as are lines whose first character, after trimming,
                ' equals the marker string; only one character is compared.
                If line.Length <> 0 AndAlso line.Substring(0, 1) <> StringResolver.Lookup(-2108087610) Then
                    action = New ReportEntry()
                    ' Fields are separated by '|'. The command is upper-cased before it is
                    ' compared, so command names match in any case.
                    parts = line.Split(New Char() {"|"c})
                    command = parts(0).ToUpperInvariant()
                    Select Case command
                        Case StringResolver.Lookup(-2108087602)
                            action.Context = ExecutionContext.Delay
                        ' Two command names lead to the same click action.
                        Case StringResolver.Lookup(-2108087598), StringResolver.Lookup(-2108087648)
                            action.Context = ExecutionContext.ClickButton
                        Case StringResolver.Lookup(-2108087629)
                            action.Context = ExecutionContext.Dropdown
                        Case StringResolver.Lookup(-2108087678)
                            action.Context = ExecutionContext.SelectCombobox
                        Case StringResolver.Lookup(-2108087651)
                            action.Context = ExecutionContext.Disk
                        Case StringResolver.Lookup(-2108086944)
                            action.Context = ExecutionContext.Raid
                        Case StringResolver.Lookup(-2108086933)
                            action.Context = ExecutionContext.DiskPartition
                        Case StringResolver.Lookup(-2108086976)
                            action.Context = ExecutionContext.RaidPartition
                        Case StringResolver.Lookup(-2108086947)
                            action.Context = ExecutionContext.ClearDiskSelection
                        Case StringResolver.Lookup(-2108086992)
                            action.Context = ExecutionContext.ClearRaidSelection
                        Case StringResolver.Lookup(-2108087029)
                            action.Context = ExecutionContext.AwaitButton
                        Case StringResolver.Lookup(-2108086810)
                            action.Context = ExecutionContext.AwaitLabel
                        Case StringResolver.Lookup(-2108086800)
                            action.Context = ExecutionContext.ConfigReset
                        Case StringResolver.Lookup(-2108086845)
                            action.Context = ExecutionContext.ConfigSetBoolTrue
                        Case StringResolver.Lookup(-2108086874)
                            action.Context = ExecutionContext.ConfigSetBoolFalse
                        Case StringResolver.Lookup(-2108086854)
                            action.Context = ExecutionContext.CloseApp
                        Case StringResolver.Lookup(-2108086899)
                            action.Context = ExecutionContext.IgnoreBtrfsChunks
                        Case StringResolver.Lookup(-2108087193)
                            action.Context = ExecutionContext.TestSetBool
                        Case StringResolver.Lookup(-2108087181)
                            action.Context = ExecutionContext.AddTextPassword
                        Case StringResolver.Lookup(-2108087211)
                            action.Context = ExecutionContext.AddHexPassword
                        Case StringResolver.Lookup(-2108087250)
                            action.Context = ExecutionContext.AddFilePassword
                        Case Else
                            ' lineIndex is zero-based, so a bad command on the third line of the
                            ' file is reported as 2, together with the command field as written.
                            Throw New ValidationException(String.Format(StringResolver.Lookup(-2108087296), lineIndex, parts(0)))
                    End Select
                    ' For every action except adding a text password, fields 1 to 3 are trimmed
                    ' and upper-cased; FindNamed's case-insensitive match tolerates this. Missing
                    ' fields leave the ReportEntry defaults.
                    If action.Context <> ExecutionContext.AddTextPassword Then
                        If parts.Length > 1 Then
                            action.Title = parts(1).Trim().ToUpperInvariant()
                        End If
                        If parts.Length > 2 Then
                            action.Source = parts(2).Trim().ToUpperInvariant()
                        End If
                        If parts.Length > 3 Then
                            action.Summary = parts(3).Trim().ToUpperInvariant()
                        End If
                        If parts.Length > 4 Then
                            ' Only the fifth field keeps its case, and only it goes through
                            ' placeholder substitution and base-folder prefixing.
                            action.Detail = parts(4).Trim()
                            If action.Detail.Contains(StringResolver.Lookup(-2108087042)) Then
                                Dim replacement As String = String.Empty
                                ' The replacement value is expected in the settings; Trace.Assert
                                ' signals when the lookup fails.
                                Trace.Assert(Configuration2.TryGetValue(StringResolver.Lookup(-2108087096), replacement))
                                ' After the second Replace, every occurrence of the second pattern
                                ' has become the first marker tested on the next line, so such a
                                ' detail is never prefixed.
                                action.Detail = action.Detail.Replace(StringResolver.Lookup(-2108087042), replacement).Replace(StringResolver.Lookup(-2108087080), StringResolver.Lookup(-2108087135))
                            End If
                            ' A detail containing neither marker is treated as relative and gets
                            ' the base folder prepended as is, with no separator added here.
                            If Not (action.Detail.Contains(StringResolver.Lookup(-2108087135)) Or action.Detail.Contains(StringResolver.Lookup(-2108087127))) Then
                                action.Detail = _baseFolder & action.Detail
                            End If
                        End If
                    Else
                        ' Text-password fields are only trimmed and keep their case; any field
                        ' past the fourth is ignored, so no base folder is applied.
                        If parts.Length > 1 Then
                            action.Title = parts(1).Trim()
                        End If
                        If parts.Length > 2 Then
                            action.Source = parts(2).Trim()
                        End If
                        If parts.Length > 3 Then
                            action.Summary = parts(3).Trim()
                        End If
                    End If
                    ' Entries are appended to the shared list, which this method never clears, so
                    ' reading a script twice keeps both sets.
                    _actions.Add(action)
                End If
            Next
            TraceLog.WriteToFile(StringResolver.Lookup(-2108087119), _actions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For entryIndex = 0 To _actions.Count - 1
                TraceLog.WriteToFile(StringResolver.Lookup(-2108086430), entryIndex, _actions(entryIndex), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
            ' The loaded flag turns on only with at least one action, and nothing here turns it
            ' off.
            If _actions.Count > 0 Then
                _actionsLoaded = True
            End If
            Return True
    End Function

    ''' <summary>
    ''' Searches the logical tree depth-first for elements of type T. A match is recorded once and
    ''' its own children are not searched, so a T nested inside another T is not found. Other
    ''' dependency objects are descended into, and quick-access toolbar subtrees are skipped whole.
    ''' </summary>
    Private Shared Sub CollectLogicalChildren(Of T)(parent As DependencyObject, depth As Integer, results As List(Of T))
        If Not TypeOf parent Is Fluent.QuickAccessToolBar Then
            Try
                ' An AmbiguousMatchException ends the walk of this parent only; matches already
                ' collected stay in results.
                For Each child As Object In LogicalTreeHelper.GetChildren(parent)
                    If TypeOf child Is T Then
                        If Not results.Contains(CType(child, T)) Then
                            results.Add(CType(child, T))
                        End If
                    ElseIf TypeOf child Is DependencyObject Then
                        CollectLogicalChildren(Of T)(CType(child, DependencyObject), depth + 1, results)
                    End If
                Next
            Catch ex As AmbiguousMatchException
            End Try
        End If
    End Sub

    Private Shared Function FindLogicalChildren(Of T)(source As Object) As List(Of T)
        Dim results As New List(Of T)()
        ' The source must be a DependencyObject or the cast throws; only its descendants are
        ' tested, never the source itself.
        CollectLogicalChildren(Of T)(CType(source, DependencyObject), 0, results)
        Return results
    End Function

    ''' <summary>
    ''' The first element of type T named name, ignoring case as the script's arguments are upper
    ''' case, in the main window or in one of its pages; Nothing while there is none.
    ''' </summary>
    Private Shared Function FindNamed(Of T As FrameworkElement)(name As String) As T
        ' Roots are searched in order: the main window first, then each tab page's content in tab
        ' order. Each root's full list is built before its elements are tested, and roots after
        ' the first match are not searched.
        Dim roots As New List(Of Object) From {DisplayHelpers._currentDevice}
        For Each entry As TabEntry In DisplayHelpers._currentDevice.PageTabs.Items
            roots.Add(entry.Content)
        Next
        Return roots.SelectMany(Function(root) FindLogicalChildren(Of T)(root)).FirstOrDefault(Function(element) String.Equals(element.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Shared Sub SelectDropdown(first As String, second As String, third As String)
        ' Packs the three values in order and hands them, with the resource stream and an empty
        ' string, to the dispatcher's csh call; the disk, RAID and partition helpers below follow
        ' the same pattern with their own arguments.
        Dim args As Object() = New Object(2) {}
        args(0) = first
        args(1) = second
        args(2) = third
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "", args)
    End Sub

    Friend Shared Sub ClickButton(name As String)
        ' Raises the Click routed event directly, so Click handlers run but the button's own
        ' OnClick is bypassed.
        FindNamed(Of Controls.Primitives.ButtonBase)(name).RaiseEvent(New RoutedEventArgs(Controls.Primitives.ButtonBase.ClickEvent))
    End Sub

    ''' <summary>
    ''' Selects the combo box item of that name in its combo box.
    ''' </summary>
    Friend Shared Sub SelectCombobox(name As String)
        FindNamed(Of Controls.ComboBoxItem)(name).IsSelected = True
    End Sub

    Friend Shared Sub SelectDisk(value As Integer)
        Dim args As Object() = New Object(0) {}
        ' A single boxed integer is the only argument.
        args(0) = value
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "", args)
    End Sub

    Friend Shared Sub SelectRaid(value As Integer)
        Dim args As Object() = New Object(0) {}
        args(0) = value
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "", args)
    End Sub

    Friend Shared Sub SelectDiskPartition(first As Integer, second As Integer)
        Dim args As Object() = New Object(1) {}
        ' The two integers are passed in the order given.
        args(0) = first
        args(1) = second
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "", args)
    End Sub

    Friend Shared Sub SelectRaidPartition(first As Integer, second As Integer)
        Dim args As Object() = New Object(1) {}
        args(0) = first
        args(1) = second
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "", args)
    End Sub

    Friend Shared Sub ClearDiskSelection()
        ' Nothing is passed as the argument array, so csh receives no arguments.
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "", Nothing)
    End Sub

    Friend Shared Sub ClearRaidSelection()
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "", Nothing)
    End Sub

    ''' <summary>
    ''' True once the button of that name is there and enabled, or disabled, as asked.
    ''' </summary>
    Friend Shared Function AwaitButton(name As String, enabled As Boolean) As Boolean
        Dim button = FindNamed(Of Controls.Primitives.ButtonBase)(name)
        ' Returns False rather than throwing while no button has that name, so the state can be
        ' checked repeatedly.
        Return button IsNot Nothing AndAlso button.IsEnabled = enabled
    End Function

    ''' <summary>
    ''' True once the label of that name is there and shown.
    ''' </summary>
    Friend Shared Function AwaitLabel(name As String) As Boolean
        Dim label = FindNamed(Of Controls.Label)(name)
        ' IsVisible is also False while any ancestor is hidden or the label is not in a displayed
        ' window.
        Return label IsNot Nothing AndAlso label.IsVisible
    End Function

    ''' <summary>
    ''' Drops every setting, so each reads its default.
    ''' </summary>
    Friend Shared Sub ResetConfig()
        SyncLock SettingsCache.SyncRoot
            ' Clearing under the lock keeps readers that hold SyncRoot from seeing a half-cleared
            ' cache.
            SettingsCache.Sections.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores the flag as Boolean.ToString text, "True" or "False". The section is created on first
    ''' use, and any earlier value for the key is overwritten, all under the settings lock.
    ''' </summary>
    Friend Shared Sub SetConfigBool(sectionName As String, key As String, value As Boolean)
        SyncLock SettingsCache.SyncRoot
            Dim section As Dictionary(Of String, String) = Nothing
            If Not SettingsCache.Sections.TryGetValue(sectionName, section) Then
                section = New Dictionary(Of String, String)()
                SettingsCache.Sections.Add(sectionName, section)
            End If
            section(key) = value.ToString()
        End SyncLock
    End Sub
End Class
