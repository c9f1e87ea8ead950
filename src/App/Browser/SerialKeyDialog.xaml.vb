' An options page that shows build information and lets the user pick a text code page and an
' index, both saved to the registry. Every registry access looks up the same settings key path in
' RegistryCache.gkn, upper-cased, while holding a lock on that dictionary. On first use the key is
' created under RegistryCache.gkm and cached, so later reads and writes reuse the same open key.
' Each selection is written as soon as it changes, which is why Apply does nothing and IsValid
' always returns true.
Imports System.Text
Imports System.Globalization
Imports System.Windows.Controls
Imports Microsoft.Win32

Namespace App.Browser
Partial Public NotInheritable Class OptionsDialog
    Inherits ConfigPage
    Friend HostBinding As New dje_zWQ5J8ASPRTUMAJPX3RN9N2RKLY4Q_ejd(Me)

    Public Sub New()
        InitializeComponent()
        VersionLabel.Content = String.Format("Build {0}", AppInfo.doy())
        Dim buildDate As DateTime = AppInfo.doz()
        ' The label depends only on the build year: years up to the cutoff show trial text, and
        ' later years show the year itself.
        If buildDate.Year <= 2022 Then
            YearLabel.Content = $"Trial version"
        Else
            YearLabel.Content = $"Valid until 31-Dec, {buildDate.Year}"
        End If
        With Me.EncodingComboBox
            .Items.Clear()
            ' The current culture's OEM code page is the default, used only when no saved
            ' CodepageSelected value exists.
            Dim codePage As Integer = CultureInfo.CurrentCulture.TextInfo.OEMCodePage
            Dim keyPath As String = "Software\tortanix\RecoveryWorksheets"
            Dim key As RegistryKey
            SyncLock RegistryCache.gkn
                ' keyPath is a fixed non-empty literal here, so the gkm root itself is never
                ' returned.
                If String.IsNullOrEmpty(keyPath) Then
                    key = RegistryCache.gkm
                Else
                    Dim cached As RegistryKey = Nothing
                    ' Upper-casing the key makes the cache lookup case-insensitive; the subkey is
                    ' created and stored only on a miss.
                    If RegistryCache.gkn.TryGetValue(keyPath.ToUpperInvariant(), cached) Then
                        key = cached
                    Else
                        cached = RegistryCache.gkm.CreateSubKey(keyPath)
                        RegistryCache.gkn.Add(keyPath.ToUpperInvariant(), cached)
                        key = cached
                    End If
                End If
            End SyncLock
            ' A previously saved CodepageSelected takes precedence over the OEM default.
            codePage = CInt(key.GetValue("CodepageSelected", codePage))
            ' Code pages are sorted so the list appears in numeric order, whatever order
            ' GetEncodings returns.
            Dim encodingCodePages As List(Of Integer) = New List(Of Integer)
            For Each info As EncodingInfo In Encoding.GetEncodings()
                encodingCodePages.Add(info.CodePage)
            Next
            encodingCodePages.Sort()
            Dim intDefaultIndex As Integer = 0

            For i As Integer = 0 To encodingCodePages.Count - 1
                Dim enc As Encoding = Encoding.GetEncoding(encodingCodePages(i))
                ' If the saved code page matches no entry, intDefaultIndex stays 0 and the first
                ' entry is selected.
                If enc.CodePage = codePage Then
                    intDefaultIndex = .Items.Count
                End If
                .Items.Add($"{enc.CodePage.ToString()} - {enc.EncodingName}")
            Next

            .SelectedIndex = intDefaultIndex
        End With
        With Me.IndexComboBox
            Dim keyPath As String = "Software\tortanix\RecoveryWorksheets"
            Dim key As RegistryKey
            SyncLock RegistryCache.gkn
                If String.IsNullOrEmpty(keyPath) Then
                    key = RegistryCache.gkm
                Else
                    Dim cached As RegistryKey = Nothing
                    If RegistryCache.gkn.TryGetValue(keyPath.ToUpperInvariant(), cached) Then
                        key = cached
                    Else
                        cached = RegistryCache.gkm.CreateSubKey(keyPath)
                        RegistryCache.gkn.Add(keyPath.ToUpperInvariant(), cached)
                        key = cached
                    End If
                End If
            End SyncLock
            ' An index saved earlier is restored, and 0 is used if none was stored.
            .SelectedIndex = CInt(key.GetValue("OverrideCodepageIndex", 0))
        End With
    End Sub

    Public Overrides Sub Apply()

    End Sub

    Public Overrides Function IsValid() As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property Host As ConfigHost
        Get
            Return HostBinding
        End Get
    End Property

    Private Sub EncodingComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim chosen As String = CStr(Me.EncodingComboBox.SelectedItem)
        ' Items look like "437 - Name": IndexOf finds the hyphen at 4, and Substring(0, 3) keeps
        ' "437", dropping the space before the hyphen.
        If chosen.Trim() <> String.Empty Then
            Dim idx As Integer = chosen.IndexOf("-")
            chosen = chosen.Substring(0, idx - 1).Trim()
            Dim keyPath As String = "Software\tortanix\RecoveryWorksheets"
            Dim selectedCodePage As Integer = CInt(chosen)
            Dim key As RegistryKey
            SyncLock RegistryCache.gkn
                If String.IsNullOrEmpty(keyPath) Then
                    key = RegistryCache.gkm
                Else
                    Dim cached As RegistryKey = Nothing
                    If RegistryCache.gkn.TryGetValue(keyPath.ToUpperInvariant(), cached) Then
                        key = cached
                    Else
                        cached = RegistryCache.gkm.CreateSubKey(keyPath)
                        RegistryCache.gkn.Add(keyPath.ToUpperInvariant(), cached)
                        key = cached
                    End If
                End If
            End SyncLock
            ' An Integer is written as a DWORD value, which the constructor reads back through
            ' CInt.
            key.SetValue("CodepageSelected", selectedCodePage)
        End If
    End Sub


    Private Sub IndexComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim keyPath As String = "Software\tortanix\RecoveryWorksheets"
        ' The raw SelectedIndex is stored, which can be -1 when the selection is cleared.
        Dim index As Integer = Me.IndexComboBox.SelectedIndex
        Dim key As RegistryKey
        SyncLock RegistryCache.gkn
            If String.IsNullOrEmpty(keyPath) Then
                key = RegistryCache.gkm
            Else
                Dim cached As RegistryKey = Nothing
                If RegistryCache.gkn.TryGetValue(keyPath.ToUpperInvariant(), cached) Then
                    key = cached
                Else
                    cached = RegistryCache.gkm.CreateSubKey(keyPath)
                    RegistryCache.gkn.Add(keyPath.ToUpperInvariant(), cached)
                    key = cached
                End If
            End If
        End SyncLock
        key.SetValue("OverrideCodepageIndex", index)
    End Sub
End Class
End Namespace
