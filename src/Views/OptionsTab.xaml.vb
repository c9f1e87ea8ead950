' A ribbon tab that copies the user's choices into fields of the SurfaceScanWindow given to its
' constructor. The combo boxes fill slots of the window's pass-size and timeout arrays, a checkbox
' sets _hasStarted, and the buttons toggle throttling, swap visible controls or request
' cancellation. reloadLang reads one stored setting to decide whether the checkbox may be used.
' The constructor also registers reloadLang as a refresh handler on the current device's owner, so
' it runs again on each refresh until unReload removes it.
Imports Fluent
Imports System.Windows

Namespace Views
    Partial Public NotInheritable Class OptionsTab

        Inherits RibbonPartitionTab


        ''' <summary>
        ''' The scan window that every handler writes into; most handlers skip their work when it is
        ''' Nothing.
        ''' </summary>
        Private m_contextRibbon As SurfaceScanWindow

        Public Sub New(scanWindow As SurfaceScanWindow)
            Me.InitializeComponent()
            Me.m_contextRibbon = scanWindow
            reloadLang()
            DisplayHelpers._currentDevice.Owner.AddRefreshHandler(New PanelOwner.RefreshHandler(AddressOf reloadLang))
        End Sub

        ''' <summary>
        ''' Undoes the registration made in the constructor; without it the owner keeps calling
        ''' reloadLang on this tab.
        ''' </summary>
        Friend Sub unReload()
            DisplayHelpers._currentDevice.Owner.RemoveRefreshHandler(New PanelOwner.RefreshHandler(AddressOf reloadLang))
        End Sub

        Private Sub reloadLang()
            ' The section, key and default value come from resolved strings, and the stored entry
            ' replaces the default only when both the section and the key exist.
            Dim sectionName As String = StringResolver.Lookup(-2108159287)
            Dim keyName As String = StringResolver.Lookup(-2108159328)
            Dim value As String = StringResolver.Lookup(-2108067374)
            ' Reads from SettingsCache.Sections happen under SettingsCache.SyncRoot.
            SyncLock SettingsCache.SyncRoot
                Dim entries As Dictionary(Of String, String) = Nothing
                If SettingsCache.Sections.TryGetValue(sectionName, entries) Then
                    Dim stored As String = Nothing
                    If entries.TryGetValue(keyName, stored) Then
                        value = stored
                    End If
                End If
            End SyncLock
            ' The checkbox is enabled only when the setting equals one particular resolved string.
            chkLockPower.IsEnabled = If(value = StringResolver.Lookup(-2108067366), True, False)
            ' A disabled checkbox is cleared, so the next line always sets _hasStarted to False in
            ' that case.
            If Not chkLockPower.IsEnabled Then
                chkLockPower.IsChecked = False
            End If
            ' GetValueOrDefault turns an indeterminate (Nothing) check state into False.
            Me.m_contextRibbon._hasStarted = chkLockPower.IsChecked.GetValueOrDefault()
        End Sub

        Private Sub Combo_PC_StatusChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            If Not Me.m_contextRibbon Is Nothing Then
                Dim combo = CType(sender, ComboBox)
                Dim item As System.Windows.Controls.ComboBoxItem = CType(combo.SelectedItem, System.Windows.Controls.ComboBoxItem)
                ' The combo's Tag picks the array slot and the chosen item's Tag holds the number,
                ' so both must parse. For example, Tag "1" with item Tag "4096" sets _passSizes(1)
                ' to 4096.
                Dim index = Integer.Parse(combo.Tag.ToString())
                Dim value = Long.Parse(item.Tag.ToString())
                Me.m_contextRibbon._passSizes(index) = value
                TraceLog.LogPrefixed(StringResolver.Lookup(-2108159307), SizeFormatter.FormatSize(value), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        Private Sub Combo_VT_StatusChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            If Not Me.m_contextRibbon Is Nothing Then
                Dim combo = CType(sender, ComboBox)
                Dim item As System.Windows.Controls.ComboBoxItem = CType(combo.SelectedItem, System.Windows.Controls.ComboBoxItem)
                Dim index = Integer.Parse(combo.Tag.ToString())
                Dim value = Long.Parse(item.Tag.ToString())
                ' CInt narrows the Long and throws OverflowException for values outside the Int32
                ' range.
                Me.m_contextRibbon._passTimeouts(index) = CInt(value)
                TraceLog.LogPrefixed(StringResolver.Lookup(-2108159350), value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        Private Sub pwrStatus_Click(sender As Object, e As RoutedEventArgs)
            If Not Me.m_contextRibbon Is Nothing Then

                ' When SetThrottleEnabled returns False, the toggle is forced back to checked, and
                ' the log records that final state.
                If Not Me.m_contextRibbon.SetThrottleEnabled(btnTogglePower.IsChecked.Value) Then
                    btnTogglePower.IsChecked = True
                End If
                TraceLog.LogPrefixed(StringResolver.Lookup(-2108158612), btnTogglePower.IsChecked, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Hides this button, shows the power and toggle buttons, starts the toggle unchecked and
        ''' disables the gbFrekuensi group.
        ''' </summary>
        Private Sub btnPump_Click(sender As Object, e As RoutedEventArgs)
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158465), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            btnPump.Visibility = Visibility.Collapsed
            btnTogglePower.Visibility = Visibility.Visible
            btnPower.Visibility = Visibility.Visible
            btnTogglePower.IsChecked = False
            gbFrekuensi.IsEnabled = False
        End Sub

        Private Sub btnPower_Click(sender As Object, e As RoutedEventArgs)
            Dim message = StringResolver.Lookup(-2108158600) + Environment.NewLine + StringResolver.Lookup(-2108158675)
            ' The Yes/No question defaults to No, so only an explicit Yes sets _cancelRequested.
            Dim result = Dialogs.CreateMessage(message, StringResolver.Lookup(-2108158691), MessageBoxImage.Question, MessageBoxButton.YesNo, MessageBoxResult.No)
            If result = MessageBoxResult.Yes Then
                TraceLog.LogPrefixed(StringResolver.Lookup(-2108158488), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Me.m_contextRibbon._cancelRequested = True
            End If


        End Sub

        Private Sub cmbDoubleTap_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            If Not Me.m_contextRibbon Is Nothing Then
                ' The list position is cast straight to RetryLimit, so the combo's items must stay
                ' in the same order as the enum's values.
                Me.m_contextRibbon._retryLimit = CType(cmbDoubleTap.SelectedIndex, SurfaceScanWindow.RetryLimit)
                Dim panelVisibility As Visibility = Visibility.Visible
                ' Choosing RetryLimit.None collapses the window's three retry progress controls.
                ' Any other choice shows them.
                If Me.m_contextRibbon._retryLimit = SurfaceScanWindow.RetryLimit.None Then
                    panelVisibility = Visibility.Collapsed
                End If
                Me.m_contextRibbon.RetryPassProgress.Visibility = panelVisibility
                Me.m_contextRibbon.StatusLabel.Visibility = panelVisibility
                Me.m_contextRibbon.RetryPassTotalLabel.Visibility = panelVisibility

            End If
        End Sub

        Private Sub chkLockPower_Click(sender As Object, e As RoutedEventArgs)
            If Not Me.m_contextRibbon Is Nothing Then
                ' The checkbox click writes its state straight into _hasStarted, the same field
                ' that reloadLang sets.
                Me.m_contextRibbon._hasStarted = chkLockPower.IsChecked.Value
            End If
        End Sub
    End Class
End Namespace
