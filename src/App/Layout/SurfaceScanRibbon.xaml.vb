' Ribbon panel that forwards user choices to the SurfaceScanPage passed to its constructor,
' writing directly into that page's fields for chunk sizes, timeouts, retry policy, the
' skipped-regions flag and the stop request. It reads a debug setting on creation and reads it
' again whenever settings are applied, through a handler it registers with the application
' settings; UnsubscribeUpdates removes that handler again. The remaining handlers log their action
' through Logger and show, hide or toggle ribbon controls.
Imports System.Windows
Imports System.Windows.Controls

Namespace App.Layout
    Partial Public NotInheritable Class SurfaceScanRibbon
        Inherits IControlHost

        ''' <summary>
        ''' Set once in the constructor; most handlers check it for Nothing before writing to the
        ''' page.
        ''' </summary>
        Private _scanPage As SurfaceScanPage

        Public Sub New(ByVal scanPage As SurfaceScanPage)
            InitializeComponent()
            _scanPage = scanPage
            InitializeTextBoxDebugger()
            ' Registered after the first call, so the checkbox and the page flag already hold a
            ' value before any settings apply.
            AppRoot.Current.Settings.AddApplyHandler(New SettingsWindow.ApplyHandler(AddressOf InitializeTextBoxDebugger))
        End Sub

        Friend Sub UnsubscribeUpdates()
            ' A fresh delegate to the same method is built here; delegate equality compares target
            ' and method, so it matches the one that was added.
            AppRoot.Current.Settings.RemoveApplyHandler(New SettingsWindow.ApplyHandler(AddressOf InitializeTextBoxDebugger))
        End Sub

        Private Sub InitializeTextBoxDebugger()
            AutoCheckBox.IsEnabled = ConfigReader.ReadBoolean("Debug_Editor_Console_Enable", "", False)
            ' When the debug setting is off, the checkbox is disabled and forced unchecked, so the
            ' page flag becomes False; when it is on, the current check state is kept and copied
            ' to the page.
            If Not AutoCheckBox.IsEnabled Then
                AutoCheckBox.IsChecked = New Boolean?(False)
            End If
            _scanPage._hasSkippedRegions = AutoCheckBox.IsChecked.Value
        End Sub

        Private Sub ComboboxColumn_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            If _scanPage IsNot Nothing Then
                Dim combobox As Fluent.ComboBox = CType(sender, Fluent.ComboBox)
                Dim selected As ComboBoxItem = CType(combobox.SelectedItem, ComboBoxItem)
                ' The combo box Tag holds the column index and each item's Tag holds the numeric
                ' value, both parsed from text, so a non-numeric tag throws.
                Dim columnIndex As Integer = Integer.Parse(combobox.Tag.ToString())
                Dim value As Long = Long.Parse(selected.Tag.ToString())
                _scanPage._passChunkSizes(columnIndex) = value
                Logger.LogDebug("Column pos", SizeFormatter.FormatSize(value), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        Private Sub ComboboxColumnPadding_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            If _scanPage IsNot Nothing Then
                Dim combobox As Fluent.ComboBox = CType(sender, Fluent.ComboBox)
                Dim selected As ComboBoxItem = CType(combobox.SelectedItem, ComboBoxItem)
                Dim columnIndex As Integer = Integer.Parse(combobox.Tag.ToString())
                Dim value As Long = Long.Parse(selected.Tag.ToString())
                ' Uses the same tag scheme as the column handler, but narrows the value to Integer
                ' for the timeout array.
                _scanPage._passTimeoutsMs(columnIndex) = CInt(value)
                Logger.LogDebug("ColumnPadding pos", value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        Private Sub ButtonTruncate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If _scanPage IsNot Nothing Then
                ' When ApplyFillPattern reports failure, the toggle is set back to checked.
                If Not _scanPage.ApplyFillPattern(EnableToggle.IsChecked.Value) Then
                    EnableToggle.IsChecked = New Boolean?(True)
                End If
                Logger.LogDebug("Truncate", EnableToggle.IsChecked, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        Private Sub ButtonTouches_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' On Yes, this handler only logs and sets the page's stop-request flag.
            If MessageBox.Show("Voullez vous vraiment supprimer tout les touches raccourcis" + Environment.NewLine + "Ex: Ctrl + c...", "WindowsMessageBoxTilleOptionReset", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Logger.LogDebug("Reinitialiser les touches raccourcis", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                _scanPage._stopRequested = True
            End If
        End Sub

        Private Sub ButtonDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Logger.LogDebug("Clear", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The clicked button's Tag supplies the name passed to ToolRunner.
            ToolRunner.RunTool(CStr(CType(sender, Fluent.Button).Tag))
        End Sub

        Private Sub ButtonRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Logger.LogDebug("Refresh", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Swaps the collapse button for the toggle and clear buttons, unchecks the toggle and
            ' disables the data group.
            CollapseButton.Visibility = Visibility.Collapsed
            EnableToggle.Visibility = Visibility.Visible
            ClearButton.Visibility = Visibility.Visible
            EnableToggle.IsChecked = New Boolean?(False)
            DataGroup.IsEnabled = False
        End Sub

        Private Sub ComboBox_LenghtMax_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            If _scanPage IsNot Nothing Then
                ' The selected index is cast directly to RetryLimit, so the item order must match
                ' the enum values; None hides the three retry displays, and any other choice shows
                ' them.
                _scanPage._retryPolicy = CType(LayoutCombo.SelectedIndex, SurfaceScanPage.RetryLimit)
                Dim enableVisibility = Visibility.Visible
                If _scanPage._retryPolicy = SurfaceScanPage.RetryLimit.None Then
                    enableVisibility = Visibility.Collapsed
                End If
                _scanPage.GetPassGaugeRetry().Visibility = enableVisibility
                _scanPage.GetPassTimeRetry().Visibility = enableVisibility
                _scanPage.GetPassBytesRetry().Visibility = enableVisibility
            End If
        End Sub

        Private Sub ToggleButton_Data_Length_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If _scanPage IsNot Nothing Then
                ' Copies the checkbox state into the page flag, the same way the settings handler
                ' does.
                _scanPage._hasSkippedRegions = AutoCheckBox.IsChecked.Value
            End If
        End Sub
    End Class
End Namespace
