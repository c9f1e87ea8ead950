' Builds a settings page that reads stored options from a shared, lock-guarded section/key cache
' into its controls and writes each change straight back to that cache. ReadString and WriteString
' are the only direct cache accessors, and the Bool, Int and Clamp helpers sit on top of them. The
' constructor fills the version and year labels and then calls LoadSettings. Click and selection
' handlers each persist one value. The tray icon box controls the startup and update boxes through
' UpdateFeatureFlags, which also mirrors the options into TimeConversion._seenFlags. ResetDefaults
' writes default values and then calls LoadSettings again so the controls show them.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation

Namespace App.DiskManagement.Views
    Public NotInheritable Class SettingsWindow
        Inherits RemoteControlBase

        ''' <summary>
        ''' Built with this page as its argument and handed out by GetRibbonTab as the page's ribbon
        ''' tab.
        ''' </summary>
        Friend Binder As New SettingsBinder(Me)
        ''' <summary>
        ''' Returned unchanged by GetCommand; nothing in this class assigns it after initialization.
        ''' </summary>
        Private _mode As Command = Command.None
        Private _caption As String = StringLookup.GetString(750764814)

        ''' <summary>
        ''' Raised only by ShowLinksCheck_Click, so subscribers hear about that one option and no
        ''' other.
        ''' </summary>
        Public Event Apply As ApplyHandler

        Public Sub New()
            ' Must run first, because the labels and boxes used below exist only after the markup
            ' is loaded.
            Me.InitializeComponent()
            Me.VersionLabel.Content = String.Format(StringLookup.GetString(750682745), AppInfo.GetBuildNumber())
            Dim year As Integer = AppInfo.GetBuildDate().Year
            ' Builds dated up to and including the cutoff year show a fixed looked-up string;
            ' later builds format their build year into a template.
            If year <= 2022 Then
                Me.YearLabel.Content = StringLookup.GetString(750764831)
            Else
                Me.YearLabel.Content = String.Format(StringLookup.GetString(750764918), year)
            End If
            ' Runs last, after the labels are set, so every control starts from the stored values.
            Me.LoadSettings()
        End Sub

        Friend Overrides Sub FlushState()
        End Sub

        Friend Shared Sub ResetStatics()
        End Sub

        Friend Overrides Function GetCommand() As Command
            Return _mode
        End Function

        Friend Overrides Function GetLabel() As String
            Return _caption
        End Function

        Public Overrides Function GetRibbonTab() As Global.Views.RibbonPartitionTab
            Return Binder
        End Function

        Public Overrides Sub Reset()
        End Sub

        Public Overrides Function TryStart() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Reports success without assigning message, so the caller's message string is left as it
        ''' was.
        ''' </summary>
        Public Overrides Function TryGetKey(ByRef message As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Holds SettingsCache.SyncRoot for both lookups so a concurrent WriteString cannot change
        ''' the section while it is read. A missing section and a missing key both return
        ''' defaultValue.
        ''' </summary>
        Private Shared Function ReadString(section As String, key As String, defaultValue As String) As String
            SyncLock SettingsCache.SyncRoot
                Dim values As Dictionary(Of String, String) = Nothing
                If Not SettingsCache.Sections.TryGetValue(section, values) Then
                    Return defaultValue
                End If
                Dim value As String = Nothing
                If Not values.TryGetValue(key, value) Then
                    Return defaultValue
                End If
                Return value
            End SyncLock
        End Function

        Private Shared Function ReadBool(section As String, key As String, defaultValue As Boolean) As Boolean
            ' The default is turned into the same marker string WriteBool stores, so a missing
            ' entry yields defaultValue after the comparison below. For example, default True with
            ' no entry gives the true marker, which compares equal and returns True.
            Dim fallback As String = If(defaultValue, StringLookup.GetString(750652433), StringLookup.GetString(750652441))
            ' Any stored text other than the true marker reads as False, including values that are
            ' not one of the two markers.
            Return ReadString(section, key, fallback) = StringLookup.GetString(750652433)
        End Function

        Private Shared Function ReadInt(section As String, key As String, defaultValue As Integer) As Integer
            Dim parsed As Integer
            ' The default goes in as text, so a missing entry parses back to defaultValue. A
            ' stored value that is not an integer, for example "abc", fails TryParse and also
            ' returns defaultValue.
            If Integer.TryParse(ReadString(section, key, defaultValue.ToString()), parsed) Then
                Return parsed
            End If
            Return defaultValue
        End Function

        Private Shared Sub WriteString(section As String, key As String, value As String)
            ' Uses the same lock as ReadString. A section is created on its first write, and the
            ' indexer then overwrites an existing key instead of adding a duplicate.
            SyncLock SettingsCache.SyncRoot
                Dim values As Dictionary(Of String, String) = Nothing
                If Not SettingsCache.Sections.TryGetValue(section, values) Then
                    values = New Dictionary(Of String, String)()
                    SettingsCache.Sections.Add(section, values)
                End If
                values(key) = value
            End SyncLock
        End Sub

        Private Shared Sub WriteBool(section As String, key As String, value As Boolean)
            WriteString(section, key, If(value, StringLookup.GetString(750652433), StringLookup.GetString(750652441)))
        End Sub

        Private Shared Sub WriteInt(section As String, key As String, value As Integer)
            WriteString(section, key, value.ToString())
        End Sub

        ''' <summary>
        ''' Returns the bound a value passes. For example, Clamp(7, 0, 3) gives 3, Clamp(-1, 0, 3)
        ''' gives 0 and Clamp(2, 0, 3) gives 2.
        ''' </summary>
        Private Shared Function Clamp(value As Integer, minimum As Integer, maximum As Integer) As Integer
            If value > maximum Then
                Return maximum
            ElseIf value < minimum Then
                Return minimum
            Else
                Return value
            End If
        End Function

        ''' <summary>
        ''' Copies every stored option into its control. Any entry that is missing falls back to the
        ''' default given in each call here.
        ''' </summary>
        Friend Sub LoadSettings()
            ' The stored theme value is used directly as the list index, so the order of
            ' LanguageBox items has to match the ThemeKind values.
            Me.LanguageBox.SelectedIndex = CInt(ThemeSwitcher.LoadThemeSetting())

            Me.AdvancedCheck.IsChecked = ReadBool(StringLookup.GetString(750649686), StringLookup.GetString(750767273), True)
            ' Called right after AdvancedCheck is set so the shared visibility resource matches
            ' the loaded value.
            Me.UpdateAdvancedVisibility()
            Me.AutoStartCheck.IsChecked = ReadBool(StringLookup.GetString(750649686), StringLookup.GetString(750650024), True)

            ' This reads the same section and key that fills TrayIconCheck below. When it is
            ' false, the startup and update entries are forced to false in the cache and their
            ' boxes are disabled before they are read.
            If Not ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750734212), True) Then
                WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750665453), False)
                WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750658888), False)
                Me.StartupCheck.IsEnabled = False
                Me.UpdateCheck.IsEnabled = False
            End If
            Me.StartupCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750665453), True)
            Me.UpdateCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750658888), True)
            Me.ProxyCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750699549), True)
            Me.LogCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750668575), True)
            Me.DebugCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750767283), True)
            Me.TelemetryCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750676069), True)
            Me.CacheCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750661561), True)
            Me.PreviewCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750664894), True)
            Me.NotifyCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750767237), True)
            Me.TrayIconCheck.IsChecked = ReadBool(StringLookup.GetString(750739608), StringLookup.GetString(750734212), True)

            ' Runs only after all the option boxes are loaded, because it reads them, applies the
            ' tray icon rule and writes every value back.
            Me.UpdateFeatureFlags()

            Dim folder As String = ReadString(StringLookup.GetString(750649686), StringLookup.GetString(750654060), Path.GetTempPath())
            ' A stored folder that no longer exists is replaced by the temp path for display only.
            ' The cache entry itself is not rewritten here.
            If Not Directory.Exists(folder) Then
                folder = Path.GetTempPath()
            End If
            Me.PathText.Text = folder

            ' Items are cleared first so that reloading after a reset does not duplicate them.
            ' Code pages are listed in ascending order. The saved code page, else the current
            ' culture's OEM one, is preselected, and index 0 is used if it is absent.
            With Me.EncodingBox
                .Items.Clear()
                Dim oemCodePage As Integer = CultureInfo.CurrentCulture.TextInfo.OEMCodePage
                Dim savedCodePage As Integer = ReadInt(StringLookup.GetString(750665453), StringLookup.GetString(750665443), oemCodePage)
                Dim codePages As List(Of Integer) = New List(Of Integer)
                For Each encodingInfo As EncodingInfo In Encoding.GetEncodings()
                    codePages.Add(encodingInfo.CodePage)
                Next
                codePages.Sort()
                Dim selected As Integer = 0
                For j As Integer = 0 To codePages.Count - 1
                    Dim currentEncoding As Encoding = Encoding.GetEncoding(codePages(j))
                    ' selected records the item count before the Add, which is the index the
                    ' matching entry is about to get.
                    If currentEncoding.CodePage = savedCodePage Then
                        selected = .Items.Count
                    End If
                    .Items.Add(currentEncoding.CodePage.ToString() & StringLookup.GetString(750712673) & currentEncoding.EncodingName)
                Next
                .SelectedIndex = selected
            End With

            ' The stored index is applied as it is, without clamping.
            Me.CodePageBox.SelectedIndex = ReadInt(StringLookup.GetString(750699549), StringLookup.GetString(750767259), 0)
            Me.LimitCheck.IsChecked = ReadBool(StringLookup.GetString(750676069), StringLookup.GetString(750676322), False)
            ' The detail option depends on the limit option. When the limit is off, the detail box
            ' is unchecked and disabled, and its stored value is reset to false.
            If Me.LimitCheck.IsChecked Then
                Me.LimitDetailCheck.IsEnabled = True
                Me.LimitDetailCheck.IsChecked = ReadBool(StringLookup.GetString(750676069), StringLookup.GetString(750676338), False)
            Else
                Me.LimitDetailCheck.IsChecked = False
                Me.LimitDetailCheck.IsEnabled = False
                WriteBool(StringLookup.GetString(750676069), StringLookup.GetString(750676338), False)
            End If

            Dim timeout As Integer = ReadInt(StringLookup.GetString(750716393), StringLookup.GetString(750767338), 2)
            ' A stored index outside 0 to 3 is pulled back into range. For example, 9 becomes 3
            ' and -2 becomes 0.
            Me.TimeoutBox.SelectedIndex = Clamp(timeout, 0, 3)

            Dim bufferSize As Integer = ReadInt(StringLookup.GetString(750716393), StringLookup.GetString(750767349), 1000)
            ' The last item is the fallback when no item's Tag equals the stored size. With an
            ' empty list this is -1, which leaves nothing selected.
            Dim index As Integer = Me.BufferSizeBox.Items.Count - 1
            For i As Integer = 0 To Me.BufferSizeBox.Items.Count - 1
                ' Items are matched by their integer Tag, not by position, so the stored value is
                ' the size itself rather than an index.
                If CInt(CType(Me.BufferSizeBox.Items(i), ComboBoxItem).Tag) = bufferSize Then
                    index = i
                    Exit For
                End If
            Next
            Me.BufferSizeBox.SelectedIndex = index

            Me.ShowHiddenCheck.IsChecked = ReadBool(StringLookup.GetString(750714705), StringLookup.GetString(750712998), True)
            Me.ShowSystemCheck.IsChecked = ReadBool(StringLookup.GetString(750714705), StringLookup.GetString(750713137), True)
            Me.ShowExtCheck.IsChecked = ReadBool(StringLookup.GetString(750714705), StringLookup.GetString(750731885), True)
            Me.ShowThumbCheck.IsChecked = ReadBool(StringLookup.GetString(750714705), StringLookup.GetString(750732198), True)

            Me.ShowLinksCheck.IsChecked = ReadBool(StringLookup.GetString(750745532), StringLookup.GetString(750745477), False)

            Dim status As String = ReadString(StringLookup.GetString(750745532), StringLookup.GetString(750698209), String.Empty)
            ' An empty or whitespace stored value is replaced by a looked-up default text for
            ' display. The cache keeps the blank value.
            If String.IsNullOrWhiteSpace(status) Then
                status = StringLookup.GetString(750767300)
            End If
            Me.StatusText.Text = status

            Dim zoom As Integer = ReadInt(StringLookup.GetString(750745532), StringLookup.GetString(750723301), 5000)
            ' If no Tag matches the stored zoom, the loop ends without assigning, and ZoomBox
            ' keeps whatever selection it already had.
            For j As Integer = 0 To Me.ZoomBox.Items.Count - 1
                If CInt(CType(Me.ZoomBox.Items(j), ComboBoxItem).Tag) = zoom Then
                    Me.ZoomBox.SelectedIndex = j
                    Exit For
                End If
            Next
            Me.ThemeBox.SelectedIndex = ReadInt(StringLookup.GetString(750745532), StringLookup.GetString(750723319), 0)
        End Sub

        ''' <summary>
        ''' Clears the cache through SettingsCache.Reset, puts the theme back to the system kind and
        ''' writes default values. LoadSettings at the end then moves those values into the
        ''' controls.
        ''' </summary>
        Friend Sub ResetDefaults()
            SettingsCache.Reset(StringLookup.GetString(750654475))
            Me.LanguageBox.SelectedIndex = 0
            ThemeSwitcher.SaveThemeSetting(ThemeKind.Vom_System)
            ThemeSwitcher.ApplyTheme(ThemeKind.Vom_System)

            ' Most defaults written here match the fallbacks LoadSettings uses when an entry is
            ' missing, so the reloaded page shows the same state either way.
            WriteBool(StringLookup.GetString(750649686), StringLookup.GetString(750767273), True)

            WriteBool(StringLookup.GetString(750649686), StringLookup.GetString(750650024), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750734212), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750665453), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750658888), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750699549), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750668575), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750767283), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750676069), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750661561), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750664894), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750767237), True)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750734212), True)

            WriteString(StringLookup.GetString(750649686), StringLookup.GetString(750654060), Path.GetTempPath())

            ' Chooses an index by comparing the sorted code pages with the current culture's OEM
            ' code page. LoadSettings at the end rebuilds the list and selects again.
            With Me.EncodingBox
                Dim oemCodePage As Integer = CultureInfo.CurrentCulture.TextInfo.OEMCodePage
                Dim codePages As List(Of Integer) = New List(Of Integer)
                For Each encodingInfo As EncodingInfo In Encoding.GetEncodings()
                    codePages.Add(encodingInfo.CodePage)
                Next
                codePages.Sort()
                Dim selected As Integer = 0
                For j As Integer = 0 To codePages.Count - 1
                    If Encoding.GetEncoding(codePages(j)).CodePage = oemCodePage Then
                        selected = .Items.Count
                    End If
                Next
                .SelectedIndex = selected
            End With

            WriteInt(StringLookup.GetString(750699549), StringLookup.GetString(750767259), 0)
            WriteBool(StringLookup.GetString(750676069), StringLookup.GetString(750676322), False)
            WriteBool(StringLookup.GetString(750676069), StringLookup.GetString(750676338), False)
            WriteInt(StringLookup.GetString(750716393), StringLookup.GetString(750767338), 2)
            WriteInt(StringLookup.GetString(750716393), StringLookup.GetString(750767349), 1000)

            WriteBool(StringLookup.GetString(750714705), StringLookup.GetString(750712998), True)
            WriteBool(StringLookup.GetString(750714705), StringLookup.GetString(750713137), True)
            WriteBool(StringLookup.GetString(750714705), StringLookup.GetString(750731885), True)
            WriteBool(StringLookup.GetString(750714705), StringLookup.GetString(750732198), True)

            WriteBool(StringLookup.GetString(750745532), StringLookup.GetString(750745477), False)
            WriteString(StringLookup.GetString(750745532), StringLookup.GetString(750698209), String.Empty)
            WriteInt(StringLookup.GetString(750745532), StringLookup.GetString(750723301), 5000)
            WriteInt(StringLookup.GetString(750745532), StringLookup.GetString(750723319), 0)

            ' Must come after all the writes so the controls and the tray icon rule reflect the
            ' new defaults.
            Me.LoadSettings()
        End Sub

        ''' <summary>
        ''' Treats TrayIconCheck as a gate: when it is off, the startup and update boxes are
        ''' unchecked and disabled, and when it is on, they are enabled again. Slot 10 is set first
        ''' because the later slot copies depend on the result.
        ''' </summary>
        Private Sub UpdateFeatureFlags()
            TimeConversion._seenFlags(10) = Me.TrayIconCheck.IsChecked.Value
            If Not TimeConversion._seenFlags(10) Then
                Me.StartupCheck.IsChecked = False
                Me.UpdateCheck.IsChecked = False
            End If

            Me.StartupCheck.IsEnabled = TimeConversion._seenFlags(10)
            Me.UpdateCheck.IsEnabled = TimeConversion._seenFlags(10)
            ' Each option box is copied into a fixed slot of the shared flag array. Slot 3 is set
            ' false every time, whatever the boxes show.
            TimeConversion._seenFlags(0) = Me.StartupCheck.IsChecked.Value
            TimeConversion._seenFlags(1) = Me.UpdateCheck.IsChecked.Value
            TimeConversion._seenFlags(2) = Me.ProxyCheck.IsChecked.Value
            TimeConversion._seenFlags(4) = Me.LogCheck.IsChecked.Value
            TimeConversion._seenFlags(5) = Me.DebugCheck.IsChecked.Value
            TimeConversion._seenFlags(9) = Me.TelemetryCheck.IsChecked.Value
            TimeConversion._seenFlags(6) = Me.CacheCheck.IsChecked.Value
            TimeConversion._seenFlags(8) = Me.PreviewCheck.IsChecked.Value
            TimeConversion._seenFlags(7) = Me.NotifyCheck.IsChecked.Value
            TimeConversion._seenFlags(3) = False

            ' Writing every option back lets a change made by the tray icon rule, such as a forced
            ' uncheck, reach the cache.
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750665453), Me.StartupCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750658888), Me.UpdateCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750699549), Me.ProxyCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750668575), Me.LogCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750767283), Me.DebugCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750676069), Me.TelemetryCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750661561), Me.CacheCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750664894), Me.PreviewCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750767237), Me.NotifyCheck.IsChecked.Value)
            WriteBool(StringLookup.GetString(750739608), StringLookup.GetString(750734212), Me.TrayIconCheck.IsChecked.Value)
        End Sub

        Private Sub HelpButton_Click(sender As Object, e As RoutedEventArgs)
            ' Calls the same cache reset as ResetDefaults and then shows an information message.
            ' Unlike ResetDefaults, it writes no defaults and does not reload the controls.
            SettingsCache.Reset(StringLookup.GetString(750654475))
            Dialogs.CreateMessage(StringLookup.GetString(750767166), String.Empty, MessageBoxImage.Information)
        End Sub

        Private Sub UpdateAdvancedVisibility()
            ' GetValueOrDefault treats an indeterminate box as unchecked. Elements that use this
            ' resource key dynamically show or collapse together.
            If Me.AdvancedCheck.IsChecked.GetValueOrDefault() Then
                DisplayHelpers._currentDevice.Resources(StringLookup.GetString(750767205)) = Visibility.Visible
            Else
                DisplayHelpers._currentDevice.Resources(StringLookup.GetString(750767205)) = Visibility.Collapsed
            End If
        End Sub

        Private Sub AutoStartCheck_Click(sender As Object, e As RoutedEventArgs)
            WriteBool(StringLookup.GetString(750649686), StringLookup.GetString(750650024), Me.AutoStartCheck.IsChecked.Value)
        End Sub

        Private Sub BrowseButton_Click(sender As Object, e As RoutedEventArgs)
            Dim picker As New FolderPicker()
            picker.SetTitle(StringLookup.GetString(750767179))
            ' A cancelled dialog changes nothing. A picked path is normalized and stored only if
            ' that directory exists, so the cache and PathText stay in step.
            If picker.ShowDialog(IntPtr.Zero, False) Then
                Dim folder As String = Common.NormalizePath(picker.GetSelectedPath())
                If Directory.Exists(folder) Then
                    WriteString(StringLookup.GetString(750649686), StringLookup.GetString(750654060), folder)
                    Me.PathText.Text = folder
                End If
            End If
        End Sub

        Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
            ' Logs the target address first and then opens it with the shared helper.
            TraceLog.LogMessage(StringLookup.GetString(750767530), e.Uri.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Common.OpenUrl(e.Uri.ToString(), Nothing)
        End Sub

        Private Sub CodePageBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            ' Stores the raw index, which LoadSettings later applies to CodePageBox unchanged.
            WriteInt(StringLookup.GetString(750699549), StringLookup.GetString(750767259), Me.CodePageBox.SelectedIndex)
        End Sub

        Private Sub LimitCheck_Click(sender As Object, e As RoutedEventArgs)
            ' The limit value is stored right away. The detail box is disabled and unchecked when
            ' the limit is off, but its stored value is only cleared the next time LoadSettings
            ' runs.
            WriteBool(StringLookup.GetString(750676069), StringLookup.GetString(750676322), Me.LimitCheck.IsChecked.Value)
            If Not Me.LimitCheck.IsChecked Then
                Me.LimitDetailCheck.IsChecked = False
                Me.LimitDetailCheck.IsEnabled = False
            Else
                Me.LimitDetailCheck.IsEnabled = True
            End If
        End Sub

        Private Sub ShowExtCheck_Click(sender As Object, e As RoutedEventArgs)
            WriteBool(StringLookup.GetString(750714705), StringLookup.GetString(750731885), Me.ShowExtCheck.IsChecked.Value)
        End Sub

        Private Sub Option_Click(sender As Object, e As RoutedEventArgs)
            ' Shared by the option boxes so one click re-runs the whole tray icon rule, flag copy
            ' and write-back.
            Me.UpdateFeatureFlags()
        End Sub

        Private Sub ShowLinksCheck_Click(sender As Object, e As RoutedEventArgs)
            WriteBool(StringLookup.GetString(750745532), StringLookup.GetString(750745477), Me.ShowLinksCheck.IsChecked.Value)
            ' Raised after the write so handlers that read the cache see the new value.
            RaiseEvent Apply()
        End Sub

        Private Sub OpenButton_Click(sender As Object, e As RoutedEventArgs)
            Dim openFileDialog As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog()
            openFileDialog.Title = StringLookup.GetString(750767494)
            ' With CheckFileExists set, only an existing file can be accepted. The chosen path is
            ' stored and shown in StatusText.
            openFileDialog.CheckFileExists = True
            openFileDialog.Multiselect = False
            If FileDialogHelper.ShowDialogSafely(openFileDialog) Then
                Dim fileName As String = openFileDialog.FileName
                WriteString(StringLookup.GetString(750745532), StringLookup.GetString(750698209), fileName)
                Me.StatusText.Text = fileName
            End If
        End Sub

        Private Sub ZoomBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            ' Stores the selected item's Tag value, which LoadSettings matches against item Tags
            ' when it loads the page.
            Dim zoom As Integer = CInt(CType(Me.ZoomBox.SelectedItem, ComboBoxItem).Tag)
            WriteInt(StringLookup.GetString(750745532), StringLookup.GetString(750723301), zoom)
        End Sub

        Private Sub ThemeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedIndex As Integer = Me.ThemeBox.SelectedIndex
            WriteInt(StringLookup.GetString(750745532), StringLookup.GetString(750723319), selectedIndex)
        End Sub

        Private Sub LanguageBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedIndex As Integer = Me.LanguageBox.SelectedIndex
            ' An index of -1, as when the selection is cleared, is ignored. Otherwise the index is
            ' cast to ThemeKind, saved and applied at once.
            If selectedIndex >= 0 Then
                Dim mode As Integer = selectedIndex
                ThemeSwitcher.SaveThemeSetting(CType(mode, ThemeKind))
                ThemeSwitcher.ApplyTheme(CType(mode, ThemeKind))
            End If
        End Sub

        Private Sub AdvancedCheck_Click(sender As Object, e As RoutedEventArgs)
            WriteBool(StringLookup.GetString(750649686), StringLookup.GetString(750767273), Me.AdvancedCheck.IsChecked.Value)
            Me.UpdateAdvancedVisibility()
        End Sub

        Private Sub EncodingBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            ' Each item text starts with the code page number followed by a separator. The text
            ' before the found marker, shortened by one character and trimmed, is converted back
            ' to that number and stored.
            Dim selectedText As String = CStr(Me.EncodingBox.SelectedItem)
            If Not String.IsNullOrWhiteSpace(selectedText) Then
                Dim position As Integer = selectedText.IndexOf(StringLookup.GetString(750674795))
                selectedText = selectedText.Substring(0, position - 1).Trim()
                WriteInt(StringLookup.GetString(750665453), StringLookup.GetString(750665443), CInt(selectedText))
            End If
        End Sub

        Private Sub LimitDetailCheck_Click(sender As Object, e As RoutedEventArgs)
            WriteBool(StringLookup.GetString(750676069), StringLookup.GetString(750676338), Me.LimitDetailCheck.IsChecked.Value)
        End Sub

        Private Sub TimeoutBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedIndex As Integer = Me.TimeoutBox.SelectedIndex
            ' Stores the index as is; LoadSettings clamps it to 0 to 3 when it reads it back.
            WriteInt(StringLookup.GetString(750716393), StringLookup.GetString(750767338), selectedIndex)
        End Sub

        Private Sub BufferSizeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedIndex As Integer = Me.BufferSizeBox.SelectedIndex
            ' Ignores -1 and stores the selected item's Tag, the size itself, which LoadSettings
            ' matches by Tag.
            If selectedIndex >= 0 Then
                Dim bufferSize As Integer = CInt(CType(Me.BufferSizeBox.Items(selectedIndex), ComboBoxItem).Tag)
                WriteInt(StringLookup.GetString(750716393), StringLookup.GetString(750767349), bufferSize)
            End If
        End Sub

        Private Sub ShowHiddenCheck_Click(sender As Object, e As RoutedEventArgs)
            WriteBool(StringLookup.GetString(750714705), StringLookup.GetString(750712998), Me.ShowHiddenCheck.IsChecked.Value)
        End Sub

        Private Sub ShowSystemCheck_Click(sender As Object, e As RoutedEventArgs)
            WriteBool(StringLookup.GetString(750714705), StringLookup.GetString(750713137), Me.ShowSystemCheck.IsChecked.Value)
        End Sub

        Private Sub ShowThumbCheck_Click(sender As Object, e As RoutedEventArgs)
            WriteBool(StringLookup.GetString(750714705), StringLookup.GetString(750732198), Me.ShowThumbCheck.IsChecked.Value)
        End Sub

        Public Delegate Sub ApplyHandler()
    End Class
End Namespace
