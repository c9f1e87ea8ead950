' Builds an options page that loads each setting from the registry into its check boxes and combo
' boxes, then writes each change back to the registry as soon as the user makes it. Every read and
' write first resolves a subkey through the same lookup. The lookup uses RegistryCache.dmu, a
' dictionary shared under a lock and keyed by the upper-cased section name, with RegistryCache.dmt
' as the root key. The constructor must run its reads before UpdateOptions, because UpdateOptions
' copies the check boxes into OptionState.dbc and saves them again. Only the ShowAbout handler
' raises Changed, and GetBridge hands out the Bridge object created with this page.
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Microsoft.Win32

Namespace App.Analysis
    ''' <summary>
    ''' Interaction logic for Options.xaml
    ''' </summary>
    Partial Public NotInheritable Class Options
        Inherits OptionsPageBase

        ''' <summary>
        ''' Created once per page with the page itself as its argument, and returned unchanged by
        ''' GetBridge.
        ''' </summary>
        Friend Bridge As New OptionsBridge(Me)

        ''' <summary>
        ''' The order matters: InitializeComponent must run first so that the named controls exist
        ''' before any registry value is assigned to them.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            ' The application value from AppInfo.dnz is formatted into a string-table template;
            ' the placeholder in that template decides where it appears.
            Me.TitleLabel.Content = String.Format(StringTable.bph(-423657394), AppInfo.dnz())

            Dim section As String
            Dim key As RegistryKey
            Dim found As RegistryKey
            Dim path As String
            Dim size As Integer

            ' Up to a fixed threshold year the label shows a plain string; after it, the current
            ' year from AppInfo.doa is filled into a format string instead.
            Dim currentYear As Integer = AppInfo.doa().Year
            If currentYear <= 2022 Then
                Me.VersionLabel.Content = StringTable.bph(-423691637)
            Else
                Me.VersionLabel.Content = String.Format(StringTable.bph(-423691534), currentYear)
            End If

            ' Every block shaped like this resolves a section name to an open RegistryKey. An
            ' empty name gives the root key dmt. Otherwise the name is upper-cased with the
            ' invariant culture, so names that differ only in case share one cached key. A cache
            ' miss calls CreateSubKey, which opens or creates the subkey, and stores the result.
            ' Holding the lock around the lookup and the Add keeps two threads from both missing
            ' and then both adding, because a second Add for the same key would throw.
            section = StringTable.bph(-423691487)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    ' On first use this creates the subkey under dmt, so opening the page can
                    ' create registry keys as a side effect.
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' GetValue returns the default True when the value is absent. SetValue stores a
            ' Boolean as its string form, "True" or "False", and CBool turns that text back into a
            ' Boolean.
            Me.EnableOptionCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423691473), True))
            ' Applies the loaded state to the shared visibility resource straight away, not only
            ' when the box is clicked.
            UpdateEnableOptionVisibility()

            section = StringTable.bph(-423691515)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' The value checked here is the one OptionSevenCheckBox loads further down. When it is
            ' stored as False, both sub-option values are forced to False before they are read, so
            ' the sub-option boxes always load unchecked in that case.
            If Not CBool(key.GetValue(StringTable.bph(-423666700), True)) Then
                section = StringTable.bph(-423691515)
                SyncLock RegistryCache.dmu
                    If String.IsNullOrEmpty(section) Then
                        key = RegistryCache.dmt
                    ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                        key = found
                    Else
                        found = RegistryCache.dmt.CreateSubKey(section)
                        RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                        key = found
                    End If
                End SyncLock
                ' The table id passed here as a value name is also used as the section name for
                ' the encoding settings further down; the two lookups are separate.
                key.SetValue(StringTable.bph(-423635882), False)

                section = StringTable.bph(-423691515)
                SyncLock RegistryCache.dmu
                    If String.IsNullOrEmpty(section) Then
                        key = RegistryCache.dmt
                    ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                        key = found
                    Else
                        found = RegistryCache.dmt.CreateSubKey(section)
                        RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                        key = found
                    End If
                End SyncLock
                key.SetValue(StringTable.bph(-423638107), False)

                ' Disabled now so they already look inactive; UpdateOptions later sets IsEnabled
                ' again from OptionSevenCheckBox.
                Me.SubOptionOneCheckBox.IsEnabled = False
                Me.SubOptionTwoCheckBox.IsEnabled = False
            End If

            section = StringTable.bph(-423691515)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' Because of the forcing step above, this reads False whenever option seven was stored
            ' off, and True by default on first run.
            Me.SubOptionOneCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423635882), True))

            section = StringTable.bph(-423691515)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            Me.SubOptionTwoCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423638107), True))

            section = StringTable.bph(-423691515)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            Me.OptionThreeCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423645912), True))

            section = StringTable.bph(-423691515)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            Me.OptionFourCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423640412), True))

            section = StringTable.bph(-423691515)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            Me.OptionFiveCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423635357), True))

            section = StringTable.bph(-423691515)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            Me.OptionSixCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423691499), True))

            section = StringTable.bph(-423691515)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' Loaded last because UpdateOptions, called next, reads it first to decide whether the
            ' two sub-options may stay checked.
            Me.OptionSevenCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423666700), True))
            ' Copies the loaded state into OptionState.dbc and writes every option back. On first
            ' run this persists the True defaults. Setting IsChecked in code does not raise Click,
            ' so the handlers did not do this during loading.
            UpdateOptions()

            section = StringTable.bph(-423635882)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' The list is rebuilt from the encodings the runtime reports, and the item to select
            ' is worked out while it is filled.
            With Me.EncodingComboBox
                .Items.Clear()
                Dim sysOEMCP As Integer = CultureInfo.CurrentCulture.TextInfo.OEMCodePage
                ' A code page saved earlier is preselected instead of the OEM one.
                Dim savedCodePage As Integer = CInt(key.GetValue(StringTable.bph(-423635808), sysOEMCP))
                Dim codePageList As New List(Of Integer)()
                ' Only the code page numbers are collected first, so the list can be sorted
                ' numerically before any text is built.
                For Each ei As EncodingInfo In Encoding.GetEncodings()
                    codePageList.Add(ei.CodePage)
                Next ei
                ' Sorting gives ascending numeric order, for example 437 before 850 before 1252,
                ' whatever order GetEncodings returned.
                codePageList.Sort()
                ' Stays 0 if that code page is not in the list, which selects the lowest
                ' code page; if it matched more than once, the last match would win.
                Dim selectedIndex As Integer = 0
                For i As Integer = 0 To codePageList.Count - 1
                    ' Each number is turned back into an Encoding to get its display name; the
                    ' item index is recorded before Add, so it equals the position the new item
                    ' will take.
                    Dim myEncoding As Encoding = Encoding.GetEncoding(codePageList(i))
                    If myEncoding.CodePage = savedCodePage Then
                        selectedIndex = .Items.Count
                    End If
                    ' Each entry is the code page number, then a separator string, then the
                    ' encoding name. EncodingComboBox_SelectionChanged relies on the number coming
                    ' first.
                    .Items.Add(myEncoding.CodePage.ToString() & StringTable.bph(-423653583) & myEncoding.EncodingName)
                Next i
                ' Assigning SelectedIndex raises SelectionChanged for any attached handler, so the
                ' encoding handler can write the selected code page back during construction.
                .SelectedIndex = selectedIndex
            End With

            section = StringTable.bph(-423645912)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' What is stored is the list position, not a code page: 0 when absent, so the first
            ' item is chosen by default.
            Me.CodePageComboBox.SelectedIndex = CInt(key.GetValue(StringTable.bph(-423662260), 0))

            section = StringTable.bph(-423655005)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' The four display flags below share one section and each defaults to True when its
            ' value is absent.
            Me.ShowTitleCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423654996), True))

            section = StringTable.bph(-423655005)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            Me.ShowFooterCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423655638), True))

            section = StringTable.bph(-423655005)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            Me.ShowDateCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423673102), True))

            section = StringTable.bph(-423655005)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            Me.ShowLinkCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423673029), True))

            section = StringTable.bph(-423681628)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' Unlike the other flags, this one defaults to False when nothing has been saved.
            Me.ShowAboutCheckBox.IsChecked = CBool(key.GetValue(StringTable.bph(-423681603), False))

            section = StringTable.bph(-423681628)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' A missing value yields an empty string, and the test below treats empty and
            ' whitespace alike.
            path = CStr(key.GetValue(StringTable.bph(-423661089), String.Empty))
            ' When no path has been saved, or only blanks were saved, a text from the string table
            ' is shown instead; that text is not written to the registry.
            If String.IsNullOrWhiteSpace(path) Then
                path = StringTable.bph(-423691489)
            End If
            Me.PathTextBlock.Text = path

            section = StringTable.bph(-423681628)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' Defaults to 5000 when no value has been saved. The loop selects the first item whose
            ' Tag converts to the same integer. For example, if item 2 has Tag 5000, index 2 is
            ' selected. If no Tag matches, the selection from the markup stays as it is.
            size = CInt(key.GetValue(StringTable.bph(-423684538), 5000))
            ' CInt on each Tag means a Tag stored as the text "5000" still matches the number
            ' 5000.
            For index As Integer = 0 To Me.SizeComboBox.Items.Count - 1
                If CInt(CType(Me.SizeComboBox.Items(index), ComboBoxItem).Tag) = size Then
                    Me.SizeComboBox.SelectedIndex = index
                    Exit For
                End If
            Next index

            section = StringTable.bph(-423681628)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' As with the code page box, the stored value is an index; 0, the first item, when
            ' nothing has been saved.
            Me.DelayComboBox.SelectedIndex = CInt(key.GetValue(StringTable.bph(-423684524), 0))
        End Sub

        ''' <summary>
        ''' Nothing needs resetting here: each setting is already saved by its own handler when it
        ''' changes.
        ''' </summary>
        Public Overrides Sub OnReset()
        End Sub

        ''' <summary>
        ''' Closing is never blocked, since no change waits to be applied.
        ''' </summary>
        Public Overrides Function CanClose() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Raised only by ShowAboutCheckBox_Click, after the new value has been stored.
        ''' </summary>
        Public Event Changed As ChangedHandler

        ''' <summary>
        ''' Has two jobs, run in this order. First it enforces the dependency between option seven
        ''' and its two sub-options and mirrors every check box into OptionState.dbc. Then it saves
        ''' all seven options to the same section. It is called once at the end of loading and again
        ''' on every click of an option box.
        ''' </summary>
        Private Sub UpdateOptions()
            Dim section As String
            Dim value As Boolean
            Dim key As RegistryKey
            Dim found As RegistryKey

            ' IsChecked is a nullable Boolean; CBool maps an unset value to False.
            OptionState.dbc(6) = CBool(Me.OptionSevenCheckBox.IsChecked)
            ' Clearing the sub-options before they are copied into dbc(0) and dbc(1) keeps those
            ' slots False whenever slot 6 is False.
            If Not OptionState.dbc(6) Then
                Me.SubOptionOneCheckBox.IsChecked = False
                Me.SubOptionTwoCheckBox.IsChecked = False
            End If
            ' The sub-options can be changed only while option seven is on; turning it back on
            ' enables them but leaves them unchecked.
            Me.SubOptionOneCheckBox.IsEnabled = OptionState.dbc(6)
            Me.SubOptionTwoCheckBox.IsEnabled = OptionState.dbc(6)
            OptionState.dbc(0) = CBool(Me.SubOptionOneCheckBox.IsChecked)
            OptionState.dbc(1) = CBool(Me.SubOptionTwoCheckBox.IsChecked)
            OptionState.dbc(2) = CBool(Me.OptionThreeCheckBox.IsChecked)
            OptionState.dbc(3) = CBool(Me.OptionFourCheckBox.IsChecked)
            ' The slots do not follow control order: OptionFive goes to dbc(5) and OptionSix to
            ' dbc(4). Code that reads dbc must use this mapping.
            OptionState.dbc(5) = CBool(Me.OptionFiveCheckBox.IsChecked)
            OptionState.dbc(4) = CBool(Me.OptionSixCheckBox.IsChecked)

            ' Each of the seven saves below repeats the section lookup. The value names match the
            ' ones the constructor reads, so a box's state comes back on the next load.
            section = StringTable.bph(-423691515)
            value = CBool(Me.SubOptionOneCheckBox.IsChecked)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(StringTable.bph(-423635882), value)

            section = StringTable.bph(-423691515)
            value = CBool(Me.SubOptionTwoCheckBox.IsChecked)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(StringTable.bph(-423638107), value)

            section = StringTable.bph(-423691515)
            value = CBool(Me.OptionThreeCheckBox.IsChecked)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(StringTable.bph(-423645912), value)

            section = StringTable.bph(-423691515)
            value = CBool(Me.OptionFourCheckBox.IsChecked)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(StringTable.bph(-423640412), value)

            section = StringTable.bph(-423691515)
            value = CBool(Me.OptionFiveCheckBox.IsChecked)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(StringTable.bph(-423635357), value)

            section = StringTable.bph(-423691515)
            value = CBool(Me.OptionSixCheckBox.IsChecked)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(StringTable.bph(-423691499), value)

            section = StringTable.bph(-423691515)
            value = CBool(Me.OptionSevenCheckBox.IsChecked)
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' Saved last. A load reads this value both to force the sub-options off and to set
            ' OptionSevenCheckBox.
            key.SetValue(StringTable.bph(-423666700), value)
        End Sub

        ''' <summary>
        ''' Returns the single OptionsBridge created with this page, typed as ElementNode.
        ''' </summary>
        Public Overrides Function GetBridge() As ElementNode
            Return Bridge
        End Function

        ''' <summary>
        ''' Stores a Visibility value under a string-table key in the Resources of
        ''' ListRefresher.eeg, so anything that looks up that resource follows this check box.
        ''' </summary>
        Private Sub UpdateEnableOptionVisibility()
            ' A nullable IsChecked of Nothing counts as False in this If, so an unset box
            ' collapses the content just as an unchecked one does.
            If Me.EnableOptionCheckBox.IsChecked Then
                ListRefresher.eeg.Resources(StringTable.bph(-423691332)) = Visibility.Visible
                Return
            End If
            ListRefresher.eeg.Resources(StringTable.bph(-423691332)) = Visibility.Collapsed
        End Sub

        ''' <summary>
        ''' Saves the new state under the same section and name the constructor reads, then updates
        ''' the shared visibility resource at once.
        ''' </summary>
        Private Sub EnableOptionCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim section As String = StringTable.bph(-423691487)
            Dim valueName As String = StringTable.bph(-423691473)
            Dim value As Boolean = CBool(Me.EnableOptionCheckBox.IsChecked)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
            UpdateEnableOptionVisibility()
        End Sub

        ''' <summary>
        ''' Turns the chosen entry back into its code page number and saves it as an integer under
        ''' the name the constructor reads.
        ''' </summary>
        Private Sub EncodingComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            Dim selectedItem As String = CStr(Me.EncodingComboBox.SelectedItem)
            ' Only non-blank entries are parsed; a blank selection saves nothing.
            If selectedItem.Trim() <> String.Empty Then
                ' The marker searched for here is a different string-table entry from the
                ' separator used when the items were built. The text before its position, minus
                ' one more character and then trimmed, is what CInt receives. For an entry built
                ' from code page 1252, that leading number must be all that remains.
                Dim index As Integer = selectedItem.IndexOf(StringTable.bph(-423625728))
                selectedItem = selectedItem.Substring(0, index - 1).Trim()
                Dim section As String = StringTable.bph(-423635882)
                Dim valueName As String = StringTable.bph(-423635808)
                ' Stored as an Int32, so the registry holds a number; the constructor's CInt reads
                ' it back as the preselected code page.
                Dim value As Integer = CInt(selectedItem)
                Dim key As RegistryKey
                Dim found As RegistryKey = Nothing
                SyncLock RegistryCache.dmu
                    If String.IsNullOrEmpty(section) Then
                        key = RegistryCache.dmt
                    ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                        key = found
                    Else
                        found = RegistryCache.dmt.CreateSubKey(section)
                        RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                        key = found
                    End If
                End SyncLock
                key.SetValue(valueName, value)
            End If
        End Sub

        ''' <summary>
        ''' Passes the link's URI as text to AppState.fgf, with Nothing as the second argument.
        ''' </summary>
        Private Sub Hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
            AppState.fgf(e.Uri.ToString(), Nothing)
        End Sub

        ''' <summary>
        ''' Saves the selected position as an integer; picking the third item stores 2, and the
        ''' constructor restores that same index.
        ''' </summary>
        Private Sub CodePageComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            Dim section As String = StringTable.bph(-423645912)
            Dim valueName As String = StringTable.bph(-423662260)
            ' A cleared selection gives -1, which is stored as is.
            Dim value As Integer = Me.CodePageComboBox.SelectedIndex
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
        End Sub

        ''' <summary>
        ''' The four display-flag handlers follow the same pattern: read the box, resolve the shared
        ''' section, and store the Boolean as text under its own name.
        ''' </summary>
        Private Sub ShowDateCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim section As String = StringTable.bph(-423655005)
            Dim valueName As String = StringTable.bph(-423673102)
            Dim value As Boolean = CBool(Me.ShowDateCheckBox.IsChecked)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
        End Sub

        Private Sub ShowFooterCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim section As String = StringTable.bph(-423655005)
            Dim valueName As String = StringTable.bph(-423655638)
            Dim value As Boolean = CBool(Me.ShowFooterCheckBox.IsChecked)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
        End Sub

        Private Sub ShowTitleCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim section As String = StringTable.bph(-423655005)
            Dim valueName As String = StringTable.bph(-423654996)
            Dim value As Boolean = CBool(Me.ShowTitleCheckBox.IsChecked)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
        End Sub

        ''' <summary>
        ''' Shared by all the option check boxes, so any click re-applies the dependency rule and
        ''' saves all seven values together.
        ''' </summary>
        Private Sub OptionCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            UpdateOptions()
        End Sub

        ''' <summary>
        ''' Saves the flag, then raises Changed so a listener can react. This is the only setting on
        ''' the page that notifies anyone.
        ''' </summary>
        Private Sub ShowAboutCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim section As String = StringTable.bph(-423681628)
            Dim valueName As String = StringTable.bph(-423681603)
            Dim value As Boolean = CBool(Me.ShowAboutCheckBox.IsChecked)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
            ' Raised after SetValue, so a handler that reads the registry sees the new value.
            RaiseEvent Changed()
        End Sub

        ''' <summary>
        ''' Lets the user choose one existing file; its full path is saved and shown.
        ''' </summary>
        Private Sub BrowseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim dialog As OpenFileDialog = New OpenFileDialog()
            dialog.Title = StringTable.bph(-423691370)
            dialog.CheckFileExists = True
            dialog.Multiselect = False
            ' ShowDialog returns a nullable Boolean. Equals(True) holds only when the user
            ' confirmed, so cancelling or closing the dialog changes nothing.
            If dialog.ShowDialog().Equals(True) Then
                Dim selectedFilePath As String = dialog.FileName
                Dim section As String = StringTable.bph(-423681628)
                Dim valueName As String = StringTable.bph(-423661089)
                Dim key As RegistryKey
                Dim found As RegistryKey = Nothing
                SyncLock RegistryCache.dmu
                    If String.IsNullOrEmpty(section) Then
                        key = RegistryCache.dmt
                    ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                        key = found
                    Else
                        found = RegistryCache.dmt.CreateSubKey(section)
                        RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                        key = found
                    End If
                End SyncLock
                ' The registry is written first and the text block updated second; both receive
                ' the same full path.
                key.SetValue(valueName, selectedFilePath)
                Me.PathTextBlock.Text = selectedFilePath
            End If
        End Sub

        ''' <summary>
        ''' Saves the Tag of the chosen item as an integer, so an item tagged 5000 stores 5000, the
        ''' same number the constructor's loop matches against.
        ''' </summary>
        Private Sub SizeComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            Dim section As String = StringTable.bph(-423681628)
            Dim valueName As String = StringTable.bph(-423684538)
            ' The items are assumed to be ComboBoxItem elements whose Tag converts to an integer.
            Dim value As Integer = CInt(CType(Me.SizeComboBox.SelectedItem, ComboBoxItem).Tag)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
        End Sub

        ''' <summary>
        ''' Deletes every value directly in one section while leaving the key and its subkeys in
        ''' place, then reports completion.
        ''' </summary>
        Private Sub ClearHistoryButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim section As String = StringTable.bph(-423625768)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            ' When the section has no values the loop does nothing, and the message is still
            ' shown.
            For Each valueName As String In key.GetValueNames()
                key.DeleteValue(valueName)
            Next valueName
            ' Shown with an empty caption and the information icon, whether or not any values were
            ' deleted.
            MessageBox.Show(StringTable.bph(-423691451), String.Empty, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        End Sub

        ''' <summary>
        ''' Same pattern as the other display flags, stored under its own name in the shared display
        ''' section.
        ''' </summary>
        Private Sub ShowLinkCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim section As String = StringTable.bph(-423655005)
            Dim valueName As String = StringTable.bph(-423673029)
            Dim value As Boolean = CBool(Me.ShowLinkCheckBox.IsChecked)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
        End Sub

        ''' <summary>
        ''' Stores the selected index itself, not the item's content; the constructor assigns it
        ''' back to SelectedIndex.
        ''' </summary>
        Private Sub DelayComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            Dim value As Integer = Me.DelayComboBox.SelectedIndex
            Dim section As String = StringTable.bph(-423681628)
            Dim valueName As String = StringTable.bph(-423684524)
            Dim key As RegistryKey
            Dim found As RegistryKey = Nothing
            SyncLock RegistryCache.dmu
                If String.IsNullOrEmpty(section) Then
                    key = RegistryCache.dmt
                ElseIf RegistryCache.dmu.TryGetValue(section.ToUpperInvariant(), found) Then
                    key = found
                Else
                    found = RegistryCache.dmt.CreateSubKey(section)
                    RegistryCache.dmu.Add(section.ToUpperInvariant(), found)
                    key = found
                End If
            End SyncLock
            key.SetValue(valueName, value)
        End Sub

        ''' <summary>
        ''' Takes no arguments, so a Changed listener must read whatever state it needs from the
        ''' registry itself.
        ''' </summary>
        Public Delegate Sub ChangedHandler()

    End Class

End Namespace
