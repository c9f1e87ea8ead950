' A settings window that loads checkbox states, a text-encoding choice and an index choice from
' registry values when it is built, and writes each change back as the user edits the controls. A
' master checkbox gates two sub-options: when it is off, both are cleared and disabled.
' UpdateMenuOptions copies the master and five option checkboxes into OptionStates.gth slots and
' saves all six, so every click on those boxes goes through it. Other options, the encoding and
' the index are saved directly by their own handlers.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Text
Imports Microsoft.Win32

Namespace App.Preferences
Partial Public NotInheritable Class SettingsWindow
    Inherits BenchmarkWindowBase

    ''' <summary>
    ''' Built with this window as its argument and handed out through GetConnectionHelper.
    ''' </summary>
    Friend _connectionHelper As New ConnectionHelper(Me)

    Public Sub New()
        InitializeComponent()
        ' InitializeComponent must run first, because the named controls used below do not exist
        ' before it.
        VersionLabel.Content = String.Format((ResourceStrings.bmz(-2022196180)), BuildInfo.bot())
        ' Get the year from the build date
        Dim temp As DateTime = BuildInfo.bou()
        Dim tempyear As Integer = temp.Year
        ' A build year up to the threshold gets a fixed label, and a later year is filled into a
        ' format string. For example, a build in 2023 takes the second branch and shows 2023 in
        ' the text.
        If tempyear <= 2022 Then
            YearLabel.Content = ResourceStrings.bmz(-2022235819)
        Else
            YearLabel.Content = String.Format(ResourceStrings.bmz(-2022235778), tempyear)
        End If

        ' The master flag defaults to True when no value is stored. When it is stored as False,
        ' both sub-option values are forced to False and their boxes disabled, so the reads below
        ' load them unchecked.
        If CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022215274)), True)) = False Then
            RegistryAccess.SetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022184035)), False)
            RegistryAccess.SetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022180243)), False)
            SubOptionOneCheckBox.IsEnabled = False
            SubOptionTwoCheckBox.IsEnabled = False
        End If
        SubOptionOneCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022184035)), True))
        SubOptionTwoCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022180243)), True))
        OptionThreeCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022185992)), True))
        OptionFourCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022182801)), True))
        OptionFiveCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022235973)), True))
        MasterCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022236021)), (ResourceStrings.bmz(-2022215274)), True))

        ' Runs after all six checkboxes are loaded, so the OptionStates slots and registry values
        ' match what the window shows.
        UpdateMenuOptions()
        EncodingComboBox.Items.Clear()
        Dim selected As Integer = 0
        ' The saved code page, else the current culture's OEM one, picks the preselected entry. If
        ' no listed encoding matches, the first entry is used.
        Dim codepage As Integer = System.Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage
        codepage = CInt(RegistryAccess.GetValue(ResourceStrings.bmz(-2022184035), ResourceStrings.bmz(-2022184057), codepage))
        ' Code pages are collected and sorted so the list appears in ascending numeric order, not
        ' the order GetEncodings returns.
        Dim cps As New List(Of Integer)
        For Each enc As EncodingInfo In Encoding.GetEncodings
            cps.Add(enc.CodePage)
        Next
        cps.Sort()

        For idx = 0 To cps.Count - 1
            Dim enc As Encoding = Encoding.GetEncoding(cps(idx))
            ' Items.Count is read before the Add, so it equals the index the matching entry is
            ' about to get. If the saved page sorts fourth, Count is 3 and selected becomes 3.
            If enc.CodePage = codepage Then selected = EncodingComboBox.Items.Count
            ' Each entry is the code page number, a separator and the encoding name.
            ' EncodingComboBox_SelectionChanged parses the number back out of this text.
            EncodingComboBox.Items.Add(enc.CodePage.ToString() & ResourceStrings.bmz(-2022211073) & enc.EncodingName)
        Next

        EncodingComboBox.SelectedIndex = selected

        IndexComboBox.SelectedIndex = CInt(RegistryAccess.GetValue((ResourceStrings.bmz(-2022185992)), (ResourceStrings.bmz(-2022202407)), 0))
        OptionSixCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022209697)), (ResourceStrings.bmz(-2022209718)), True))
        OptionSevenCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022209697)), (ResourceStrings.bmz(-2022196792)), True))
        OptionEightCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022209697)), (ResourceStrings.bmz(-2022226388)), True))
        OptionNineCheckBox.IsChecked = CBool(RegistryAccess.GetValue((ResourceStrings.bmz(-2022209697)), (ResourceStrings.bmz(-2022213229)), True))
    End Sub


    Public Overrides Sub HandleLoad()
        ' Not in use
    End Sub

    ''' <summary>
    ''' Returns True in every case. Each change is written as the control changes, so nothing is
    ''' pending when the window closes.
    ''' </summary>
    Public Overrides Function CanClose() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' The master box is read first because it decides whether the sub-options may stay checked.
    ''' Slot 5 holds the master, and slots 0 to 4 hold the five options. The sub-option values are
    ''' saved after they may have been cleared, so an off master also stores False for both.
    ''' </summary>
    Private Sub UpdateMenuOptions()
        ' Save changes and update any with checkboxes that are not checked and disabled
        OptionStates.gth(5) = CBool(MasterCheckBox.IsChecked)
        If OptionStates.gth(5) = False Then
            SubOptionOneCheckBox.IsChecked = False
            SubOptionTwoCheckBox.IsChecked = False
        End If
        SubOptionOneCheckBox.IsEnabled = OptionStates.gth(5)
        SubOptionTwoCheckBox.IsEnabled = OptionStates.gth(5)

        OptionStates.gth(0) = CBool(SubOptionOneCheckBox.IsChecked)
        OptionStates.gth(1) = CBool(SubOptionTwoCheckBox.IsChecked)
        OptionStates.gth(2) = CBool(OptionThreeCheckBox.IsChecked)
        OptionStates.gth(3) = CBool(OptionFourCheckBox.IsChecked)
        OptionStates.gth(4) = CBool(OptionFiveCheckBox.IsChecked)

        RegistryAccess.SetValue(ResourceStrings.bmz(-2022236021), ResourceStrings.bmz(-2022184035), CBool(SubOptionOneCheckBox.IsChecked))
        RegistryAccess.SetValue(ResourceStrings.bmz(-2022236021), ResourceStrings.bmz(-2022180243), CBool(SubOptionTwoCheckBox.IsChecked))
        RegistryAccess.SetValue(ResourceStrings.bmz(-2022236021), ResourceStrings.bmz(-2022185992), CBool(OptionThreeCheckBox.IsChecked))
        RegistryAccess.SetValue(ResourceStrings.bmz(-2022236021), ResourceStrings.bmz(-2022182801), CBool(OptionFourCheckBox.IsChecked))
        RegistryAccess.SetValue(ResourceStrings.bmz(-2022236021), ResourceStrings.bmz(-2022235973), CBool(OptionFiveCheckBox.IsChecked))
        RegistryAccess.SetValue(ResourceStrings.bmz(-2022236021), ResourceStrings.bmz(-2022215274), CBool(MasterCheckBox.IsChecked))
    End Sub

    Public Overrides ReadOnly Property GetConnectionHelper As ComponentHelperBase
        Get
            Return _connectionHelper
        End Get
    End Property

    ''' <summary>
    ''' Deletes every value under the subkey but leaves the key itself in place, then confirms with
    ''' an information box.
    ''' </summary>
    Private Sub ClearRecenttermsList_Click(sender As Object, e As RoutedEventArgs)
        Dim settingsKey As RegistryKey = RegistryAccess.GetSubKey(ResourceStrings.bmz(-2022192023))

        For Each name As String In settingsKey.GetValueNames()
            settingsKey.DeleteValue(name)
        Next

        System.Windows.MessageBox.Show(ResourceStrings.bmz(-2022235995), String.Empty, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
    End Sub


    Private Sub EncodingComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim encodingText As String = CStr(EncodingComboBox.SelectedItem)
        If encodingText.Trim <> String.Empty Then
            ' Finds the separator so that only the leading code page number is kept.
            Dim index As Integer = encodingText.IndexOf(ResourceStrings.bmz(-2022192207))
            ' Keeps the characters before the character just ahead of the separator, then trims
            ' them. If the separator is at index 4, characters 0 to 2 remain. CInt then turns that
            ' text into the code page that is stored.
            encodingText = encodingText.Substring(0, index - 1).Trim
            Dim settingsKey As RegistryKey = RegistryAccess.GetSubKey(ResourceStrings.bmz(-2022184035))
            settingsKey.SetValue(ResourceStrings.bmz(-2022184057), CInt(encodingText))
        End If
    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        ProcessLauncher.fxt(e.Uri.ToString(), Nothing)
    End Sub

    ''' <summary>
    ''' Saves the index as a number, which the constructor reads back with 0 as its default.
    ''' </summary>
    Private Sub IndexComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim settingsKey As RegistryKey = RegistryAccess.GetSubKey(ResourceStrings.bmz(-2022185992))
        settingsKey.SetValue(ResourceStrings.bmz(-2022202407), IndexComboBox.SelectedIndex)
    End Sub

    ''' <summary>
    ''' These option handlers write their own value on each click and do not touch OptionStates,
    ''' unlike the boxes that go through CheckBox_Click.
    ''' </summary>
    Private Sub OptionSevenCheckBox_Click(sender As Object, e As RoutedEventArgs)
        Dim settingsKey As RegistryKey = RegistryAccess.GetSubKey(ResourceStrings.bmz(-2022209697))
        settingsKey.SetValue(ResourceStrings.bmz(-2022196792), CBool(OptionSevenCheckBox.IsChecked))
    End Sub

    Private Sub OptionSixCheckBox_Click(sender As Object, e As RoutedEventArgs)
        Dim settingsKey As RegistryKey = RegistryAccess.GetSubKey(ResourceStrings.bmz(-2022209697))
        settingsKey.SetValue(ResourceStrings.bmz(-2022209718), CBool(OptionSixCheckBox.IsChecked))
    End Sub

    ''' <summary>
    ''' Shared click handler for the master and the five options, so every click re-applies the
    ''' gating and saves all six values together.
    ''' </summary>
    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        UpdateMenuOptions()
    End Sub

    Private Sub OptionEightCheckBox_Click(sender As Object, e As RoutedEventArgs)
        Dim settingsKey As RegistryKey = RegistryAccess.GetSubKey(ResourceStrings.bmz(-2022209697))
        settingsKey.SetValue(ResourceStrings.bmz(-2022226388), CBool(OptionEightCheckBox.IsChecked))
    End Sub

    Private Sub OptionNineCheckBox_Click(sender As Object, e As RoutedEventArgs)
        Dim settingsKey As RegistryKey = RegistryAccess.GetSubKey(ResourceStrings.bmz(-2022209697))
        settingsKey.SetValue(ResourceStrings.bmz(-2022213229), CBool(OptionNineCheckBox.IsChecked))
    End Sub

End Class
End Namespace
