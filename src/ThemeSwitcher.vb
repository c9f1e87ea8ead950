' Applies a light or dark WPF theme to the running application and remembers the choice. The
' setting is stored as an integer in the shared SettingsCache. ApplyStoredTheme reads it, resolves
' Vom_System against a per-user registry value and passes the result to ApplyTheme. ApplyTheme
' swaps the merged resource dictionary tracked in shared state, sets the base color, records the
' theme and raises ThemeChanged for subscribers. GetResourceColor reads brush colors from the
' applied resources as System.Drawing colors.
Imports ControlzEx.Theming
Imports Microsoft.Win32

Friend NotInheritable Class ThemeSwitcher

    Friend Shared Function GetCurrentTheme() As ThemeKind
        Return _currentTheme
    End Function

    Friend Shared Sub AddThemeChanged(ByVal a As ThemeSwitcher.ThemeChangedHandler)
        AddHandler ThemeChanged, a
    End Sub

    Friend Shared Sub RemoveThemeChanged(ByVal a As ThemeSwitcher.ThemeChangedHandler)
        RemoveHandler ThemeChanged, a
    End Sub

    Friend Shared Sub ApplyStoredTheme()
        ApplyTheme(ResolveTheme(LoadThemeSetting()))
    End Sub

    ''' <summary>
    ''' When there is no current application object, nothing changes and no event fires.
    ''' </summary>
    Friend Shared Sub ApplyTheme(ByVal a As ThemeKind)
        Dim resolved As ThemeKind = ResolveTheme(a)

        Dim dictionaryPath As String
        Dim baseColor As String
        If resolved = ThemeKind.Dunkel Then
            dictionaryPath = StringResolver.Lookup(-2108116404)
            baseColor = StringResolver.Lookup(-2108116469)
        Else
            dictionaryPath = StringResolver.Lookup(-2108116088)
            baseColor = StringResolver.Lookup(-2108116473)
        End If

        Dim app As Views.ShellApp = DirectCast(System.Windows.Application.Current, Views.ShellApp)
        If app IsNot Nothing Then
            ' The dictionary is replaced only when the path changes, so applying the same theme
            ' again keeps a single copy merged. The old dictionary is found by comparing its
            ' Source text with the last stored path.
            If dictionaryPath <> _currentDictionary Then
                If _currentDictionary IsNot Nothing Then
                    Dim oldDictionary As System.Windows.ResourceDictionary = Nothing
                    For Each mergedDict As System.Windows.ResourceDictionary In app.Resources.MergedDictionaries
                        If mergedDict.Source IsNot Nothing AndAlso mergedDict.Source.ToString() = _currentDictionary Then
                            oldDictionary = mergedDict
                            Exit For
                        End If
                    Next
                    If oldDictionary IsNot Nothing Then app.Resources.MergedDictionaries.Remove(oldDictionary)
                End If
                Dim newDictionary = New System.Windows.ResourceDictionary With {.Source = New Uri(dictionaryPath, UriKind.Relative)}
                app.Resources.MergedDictionaries.Add(newDictionary)
                _currentDictionary = dictionaryPath
            End If

            ' A failure to set the base color is swallowed, so the theme is still recorded and
            ' ThemeChanged still fires.
            Try
                ThemeManager.Current.ChangeThemeBaseColor(app, baseColor)
            Catch
            End Try

            _currentTheme = resolved

            RaiseEvent ThemeChanged()
        End If
    End Sub

    Friend Shared Sub SaveThemeSetting(ByVal a As ThemeKind)
        Dim section As String = StringResolver.Lookup(-2108064611)
        Dim key As String = StringResolver.Lookup(-2108116450)
        Dim value As String = CInt(a).ToString()

        ' Writes under the cache's lock, creating the section on first use and overwriting any
        ' earlier value for the key.
        SyncLock SettingsCache.SyncRoot
            Dim entries As Dictionary(Of String, String) = Nothing
            If Not SettingsCache.Sections.TryGetValue(section, entries) Then
                entries = New Dictionary(Of String, String)()
                SettingsCache.Sections.Add(section, entries)
            End If
            entries(key) = value
        End SyncLock
    End Sub

    Friend Shared Function LoadThemeSetting() As ThemeKind
        Dim section As String = StringResolver.Lookup(-2108064611)
        Dim key As String = StringResolver.Lookup(-2108116450)
        Dim defaultValue As Integer = 0
        Dim defaultText As String = defaultValue.ToString()
        Dim stored As String = Nothing

        SyncLock SettingsCache.SyncRoot
            Dim entries As Dictionary(Of String, String) = Nothing
            Dim text As String = Nothing
            ' A missing section or key acts like a stored 0, and so does text that fails to parse.
            If Not SettingsCache.Sections.TryGetValue(section, entries) Then
                stored = defaultText
            ElseIf Not entries.TryGetValue(key, text) Then
                stored = defaultText
            Else
                stored = text
            End If
        End SyncLock

        Dim parsed As Integer
        Dim value As Integer
        If Integer.TryParse(stored, parsed) Then
            value = parsed
        Else
            value = defaultValue
        End If

        ' Values other than the Dunkel and Hell codes, including unknown numbers, map to
        ' Vom_System.
        Select Case value
            Case CInt(ThemeKind.Dunkel)
                Return ThemeKind.Dunkel
            Case CInt(ThemeKind.Hell)
                Return ThemeKind.Hell
            Case Else
                Return ThemeKind.Vom_System
        End Select
    End Function

    ''' <summary>
    ''' Turns Vom_System into a concrete theme and never returns Vom_System, so resolving twice, as
    ''' ApplyStoredTheme and ApplyTheme do, gives the same result.
    ''' </summary>
    Private Shared Function ResolveTheme(ByVal a As ThemeKind) As ThemeKind
        If a = ThemeKind.Vom_System Then
            Return If(SystemUsesLightTheme(), ThemeKind.Hell, ThemeKind.Dunkel)
        End If

        Return a
    End Function

    ''' <summary>
    ''' A non-zero integer registry value means light. A missing key or value, a non-integer value,
    ''' or any exception also gives light.
    ''' </summary>
    Private Shared Function SystemUsesLightTheme() As Boolean
        Try
            Using personalizeKey = Registry.CurrentUser.OpenSubKey(StringResolver.Lookup(-2108116242))
                If personalizeKey IsNot Nothing Then
                    Dim value = personalizeKey.GetValue(StringResolver.Lookup(-2108116311))
                    If value IsNot Nothing AndAlso TypeOf value Is Integer Then Return CInt(value) <> 0
                End If
            End Using
        Catch
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns fallback e, after logging key a, when there is no application, the key is not found,
    ''' or the resource is not a SolidColorBrush. Otherwise the brush color is copied channel by
    ''' channel, alpha included.
    ''' </summary>
    Friend Shared Function GetResourceColor(ByVal a As String, ByVal e As System.Drawing.Color) As System.Drawing.Color
        Dim app As Views.ShellApp = DirectCast(System.Windows.Application.Current, Views.ShellApp)
        If app IsNot Nothing Then
            Dim resource As Object = app.TryFindResource(a)

            If TypeOf resource Is System.Windows.Media.SolidColorBrush Then
                Dim brush = DirectCast(resource, System.Windows.Media.SolidColorBrush)
                Return System.Drawing.Color.FromArgb(brush.Color.A, brush.Color.R, brush.Color.G, brush.Color.B)
            End If
        End If

        TraceLog.WriteToFile(StringResolver.Lookup(-2108116351), a, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Return e
    End Function

    Friend Delegate Sub ThemeChangedHandler()

    ''' <summary>
    ''' Path of the dictionary this class merged last. It is Nothing until the first ApplyTheme, so
    ''' that first call removes nothing.
    ''' </summary>
    Private Shared _currentDictionary As String = Nothing
    Private Shared _currentTheme As ThemeKind
    Private Shared Event ThemeChanged As ThemeChangedHandler

End Class
