Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Namespace App
Partial Public NotInheritable Class OptionsWindow

    Inherits ConfigWindowBase
    Friend Connector As RibbonActionPage = New RibbonActionPage(Me)

    Public Sub New()
        InitializeComponent()
        VersionLabel.Content = String.Format(Strings2.GetString(-1211218012), BuildInfo.ProgramTitleShort())
        Dim buildRevDate As DateTime = BuildInfo.RetrieveLinkerTimestamp()

        Dim revisionYear = buildRevDate.Year

        If revisionYear <= 2022 Then
            CopyrightLabel.Content = Strings2.GetString(-1211186224)
        Else
            CopyrightLabel.Content = String.Format(Strings2.GetString(-1211186247), revisionYear)
        End If

        '=========================================================================================================

        Flag0CheckBox.IsChecked = CBool(RegistryCache.ReadReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211230965), True))
        Flag1CheckBox.IsChecked = CBool(RegistryCache.ReadReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211234517), True))
        Flag2CheckBox.IsChecked = CBool(RegistryCache.ReadReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211228753), True))
        Flag3CheckBox.IsChecked = CBool(RegistryCache.ReadReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211232983), True))
        Flag4CheckBox.IsChecked = CBool(RegistryCache.ReadReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211184006), True))
        SaveOptions()

        '=========================================================================================================

        EncodingComboBox.Items.Clear()
        Dim defaultCodePage As Integer = Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage
        ' A code page saved earlier is preselected instead of the OEM one.
        defaultCodePage = CInt(RegistryCache.ReadReg(Strings2.GetString(-1211230965), Strings2.GetString(-1211230735), defaultCodePage))

        Dim encodingList As New List(Of Integer)
        For Each machineCodePage In Encoding.GetEncodings
            encodingList.Add(machineCodePage.CodePage)
        Next
        encodingList.Sort()

        Dim selectedIndexTemp As Integer = 0

        For Idx As Integer = 0 To encodingList.Count - 1
            Dim currentEncoding As Encoding = Encoding.GetEncoding(encodingList(Idx))
            If currentEncoding.CodePage = defaultCodePage Then selectedIndexTemp = EncodingComboBox.Items.Count
            EncodingComboBox.Items.Add(currentEncoding.CodePage.ToString & Strings2.GetString(-1211206786) & currentEncoding.EncodingName)
        Next

        EncodingComboBox.SelectedIndex = selectedIndexTemp

        '=========================================================================================================

        SelectionComboBox.SelectedIndex = CInt(RegistryCache.ReadReg(Strings2.GetString(-1211228753), Strings2.GetString(-1211215058), 0))

        '=========================================================================================================

        Option1CheckBox.IsChecked = CBool(RegistryCache.ReadReg(Strings2.GetString(-1211204911), Strings2.GetString(-1211204924), True))
        Option2CheckBox.IsChecked = CBool(RegistryCache.ReadReg(Strings2.GetString(-1211204911), Strings2.GetString(-1211190908), True))
        Option3CheckBox.IsChecked = CBool(RegistryCache.ReadReg(Strings2.GetString(-1211204911), Strings2.GetString(-1211190705), True))

    End Sub
    Public Overrides Sub OnStartup()
    End Sub

    Public Overrides Function IsReady() As Boolean
        Return True
    End Function

    Private Sub SaveOptions()

        PreferenceFlags.Flags(0) = Flag0CheckBox.IsChecked.Value
        PreferenceFlags.Flags(1) = Flag1CheckBox.IsChecked.Value
        PreferenceFlags.Flags(2) = Flag2CheckBox.IsChecked.Value
        PreferenceFlags.Flags(3) = Flag3CheckBox.IsChecked.Value
        PreferenceFlags.Flags(4) = Flag4CheckBox.IsChecked.Value

        RegistryCache.WriteReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211230965), Flag0CheckBox.IsChecked.Value)
        RegistryCache.WriteReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211234517), Flag1CheckBox.IsChecked.Value)
        RegistryCache.WriteReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211228753), Flag2CheckBox.IsChecked.Value)
        RegistryCache.WriteReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211232983), Flag3CheckBox.IsChecked.Value)
        RegistryCache.WriteReg(Strings2.GetString(-1211186294), Strings2.GetString(-1211184006), Flag4CheckBox.IsChecked.Value)

    End Sub

    Public Overrides ReadOnly Property RibbonConnector As ConnectorBase
        Get
            Return Connector
        End Get
    End Property

    Private Sub BTN_deletelogsClick(sender As Object, e As RoutedEventArgs)

        Dim logkey As String = Strings2.GetString(-1211223761)

        Dim logKeyEntry As RegistryKey = RegistryCache.GetSubKey(logkey)
        Dim deletevalues As String() = logKeyEntry.GetValueNames()
        For Each valueName As String In deletevalues
            logKeyEntry.DeleteValue(valueName)
        Next

        MessageBox.Show(Strings2.GetString(-1211184032), String.Empty, MessageBoxButton.OK, MessageBoxImage.Asterisk)

    End Sub

    Private Sub Hyperlink_RequestNavigate(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        AppState.fs_Link(e.Uri.ToString, Nothing)
    End Sub

    Private Sub Combo_Language_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim selected As String = CStr(EncodingComboBox.SelectedItem)

        If selected.Trim() <> String.Empty Then
            Dim separatorPos As Integer = selected.IndexOf(Strings2.GetString(-1211222619))
            selected = selected.Substring(0, separatorPos - 1).Trim()
            RegistryCache.GetSubKey(Strings2.GetString(-1211230965)).SetValue(Strings2.GetString(-1211230735), CInt(selected))
        End If

    End Sub

    Private Sub ComboBox2_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim k As Integer = SelectionComboBox.SelectedIndex

        RegistryCache.GetSubKey(Strings2.GetString(-1211228753)).SetValue(Strings2.GetString(-1211215058), k)

    End Sub

    Private Sub ChBox_save_col_Click(sender As Object, e As RoutedEventArgs)

        Dim t As Boolean = Option1CheckBox.IsChecked.Value

        RegistryCache.GetSubKey(Strings2.GetString(-1211204911)).SetValue(Strings2.GetString(-1211204924), t)

    End Sub

    Private Sub ChBox_createdir_Click(sender As Object, e As RoutedEventArgs)

        Dim t As Boolean = Option2CheckBox.IsChecked.Value

        RegistryCache.GetSubKey(Strings2.GetString(-1211204911)).SetValue(Strings2.GetString(-1211190908), t)

    End Sub

    Private Sub ChBox_openfile_Click(sender As Object, e As RoutedEventArgs)

        Dim t As Boolean = Option3CheckBox.IsChecked.Value

        RegistryCache.GetSubKey(Strings2.GetString(-1211204911)).SetValue(Strings2.GetString(-1211190705), t)

    End Sub

    Private Sub SaveOpts(sender As Object, e As RoutedEventArgs)
        SaveOptions()
    End Sub
End Class
End Namespace
