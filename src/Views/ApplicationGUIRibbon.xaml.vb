' Handles the ribbon tab's controls and forwards each action to the MainWindow3 passed to the
' constructor, usually logging it through TraceLog first. Work that recomputes state goes through
' ProgressRunner.RunWithProgress, with a callback that marshals the real call onto the UI
' dispatcher. Two flags are shared across the handlers: _isBusy blocks the three toggles, and
' _updatingChoices mutes the choice combo while the category handler rebuilds it. Friend accessors
' at the end expose the XAML-named controls to other code.
Option Explicit On
Imports Microsoft.Win32
Namespace Views
''' <summary>
''' Interaction logic for ApplicationGUIRibbon.xaml
''' </summary>
Partial Public NotInheritable Class MainRibbonView
    Inherits RibbonPartitionTab
#Region "Variables"
    Private _mainWindow As MainWindow3
    ''' <summary>
    ''' Only read in this class. While it is True, the three toggle handlers do nothing.
    ''' </summary>
    Friend _isBusy As Boolean = False

    ''' <summary>
    ''' Row n holds n+1 labels, and each row extends the one before it. The selected category index
    ''' picks the row, so category 0 offers one choice and category 2 offers three. Category indexes
    ''' outside 0–2 have no row.
    ''' </summary>
    Private _choiceLabels As String()() = {
        New String() {StringResolver.Lookup(-2108158583)},
        New String() {StringResolver.Lookup(-2108158583),
        StringResolver.Lookup(-2108158566)},
        New String() {StringResolver.Lookup(-2108158583),
        StringResolver.Lookup(-2108158566),
        StringResolver.Lookup(-2108158860)}
    }

    ''' <summary>
    ''' Set True while the category handler clears and refills ChoiceCombo. Those changes raise
    ''' SelectionChanged, and this flag makes the choice handler ignore them instead of issuing a
    ''' second ToggleCell.
    ''' </summary>
    Private _updatingChoices As Boolean = False
#End Region

#Region "Main"
    ''' <summary>
    ''' The window is stored after InitializeComponent. Most handlers check it for Nothing before
    ''' use.
    ''' </summary>
    Public Sub New(ByVal mainWindow As MainWindow3)
        InitializeComponent()
        _mainWindow = mainWindow
    End Sub

    Friend Sub OnFirstButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158906), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _mainWindow.StartSearch()
    End Sub

    ''' <summary>
    ''' Cancellation is only requested through the main window's flag, not performed here. The
    ''' button is disabled so it cannot be pressed twice, and nothing in this class enables it
    ''' again; GetStopButton exposes it for that.
    ''' </summary>
    Private Sub OnSecondButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158881), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _mainWindow.CancelRequested = True
        SecondButton.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Halving is allowed while the length is at least 64, so the smallest result is 32. Doubling
    ''' is allowed while it is at most 16384, so the largest result is 32768. For example, halving
    ''' 64 gives 32 and disables Halve.
    ''' </summary>
    Private Sub UpdateSliceButtons()
        HalveButton.IsEnabled = _mainWindow.SliceLength >= 64
        DoubleButton.IsEnabled = _mainWindow.SliceLength <= 16384
    End Sub

    Private Sub OnHalveButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _mainWindow IsNot Nothing Then
            ' Integer division, so an odd length loses its remainder, for example 65 becomes 32.
            _mainWindow.SliceLength \= 2
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158921), _mainWindow.SliceLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            UpdateSliceButtons()
            ' ComputeProfiles is not called directly. It is wrapped in Dispatcher.Invoke inside
            ' the callback given to RunWithProgress, so it runs on the application's UI thread
            ' whichever thread calls the callback.
            ProgressRunner.RunWithProgress(Sub(state) System.Windows.Application.Current.Dispatcher.Invoke(Sub() _mainWindow.ComputeProfiles(False)), Nothing, False, StringResolver.Lookup(-2108158966))
        End If
    End Sub

    Private Sub OnDoubleButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _mainWindow IsNot Nothing Then
            ' UpdateSliceButtons disables this path once the length passes 16384, so the largest
            ' length reachable here is 32768.
            _mainWindow.SliceLength *= 2
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158743), _mainWindow.SliceLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            UpdateSliceButtons()
            ProgressRunner.RunWithProgress(Sub(state) System.Windows.Application.Current.Dispatcher.Invoke(Sub() _mainWindow.ComputeProfiles(False)), Nothing, False, StringResolver.Lookup(-2108158966))
        End If
    End Sub

    ''' <summary>
    ''' The three toggles share one pattern: do nothing while _isBusy is set, otherwise log and show
    ''' the matching message.
    ''' </summary>
    Private Sub OnFirstToggleClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _mainWindow IsNot Nothing AndAlso Not _isBusy Then
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158771), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _mainWindow.ShowCompleteMessage()
        End If
    End Sub

    Private Sub OnSecondToggleClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _mainWindow IsNot Nothing AndAlso Not _isBusy Then
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158811), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _mainWindow.ShowErrorMessage()
        End If
    End Sub

    Private Sub OnThirdToggleClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _mainWindow IsNot Nothing AndAlso Not _isBusy Then
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158787), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _mainWindow.ShowCancelMessage()
        End If
    End Sub

    Private Sub OnDivisorComboSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If _mainWindow IsNot Nothing Then
            ' The shown value is replaced by its remainder modulo the divisor stored in the
            ' selected item's Tag. For example, 17 with a Tag of 5 shows 2. The new text feeds the
            ' next selection, so choosing 3 afterwards gives 2 Mod 3 = 2. VB Mod keeps the sign of
            ' the value.
            Dim value As Long = Long.Parse(ValueText.Text)
            Dim divisor As Long = Long.Parse(DirectCast(DivisorCombo.SelectedItem, System.Windows.Controls.ComboBoxItem).Tag.ToString)
            Dim remainder As Long = value Mod divisor
            ValueText.Text = CStr(remainder)
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158840), divisor, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ProgressRunner.RunWithProgress(Sub(state) System.Windows.Application.Current.Dispatcher.Invoke(Sub() _mainWindow.PushSettings()), Nothing, False, StringResolver.Lookup(-2108158966))
        End If
    End Sub

    Private Sub OnCategoryComboSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If _mainWindow IsNot Nothing Then
            Dim choiceIndex As Integer = ChoiceCombo.SelectedIndex
            Dim categoryIndex As Integer = CategoryCombo.SelectedIndex
            ' The main window's current category is read from GetShape().GetSpare(). The choice
            ' list is rebuilt only when the selection differs from it, so picking the current
            ' category again changes nothing.
            Dim currentCategory As Integer = CInt(_mainWindow.GetShape().GetSpare())
            If categoryIndex <> currentCategory Then
                TraceLog.LogPrefixed(StringResolver.Lookup(-2108158085), categoryIndex, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                _updatingChoices = True
                ' Category k has only k+1 choices, so the choice index is clamped. For example,
                ' choice 2 under category 1 becomes 1.
                If choiceIndex > categoryIndex Then choiceIndex = categoryIndex
                ChoiceCombo.Items.Clear()
                Dim lastIndex As Integer = _choiceLabels(categoryIndex).Length - 1
                For i As Integer = 0 To lastIndex
                    ChoiceCombo.Items.Add(New System.Windows.Controls.ComboBoxItem With {
                                   .Content = _choiceLabels(categoryIndex)(i)
                                   })
                Next
                ChoiceCombo.SelectedIndex = choiceIndex
                ' categoryIndex and choiceIndex are locals captured by the lambda, so ToggleCell
                ' receives the clamped values. _updatingChoices is cleared only after this call
                ' returns.
                ProgressRunner.RunWithProgress(Sub(state) System.Windows.Application.Current.Dispatcher.Invoke(Sub() _mainWindow.ToggleCell(categoryIndex, choiceIndex)), Nothing, False, StringResolver.Lookup(-2108158966))
                _updatingChoices = False
            End If
        End If
    End Sub

    Private Sub OnChoiceComboSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The check skips the call during a rebuild, and also when the selection already equals
        ' GetShape().GetExtra(). Both cases avoid a repeated ToggleCell.
        If _mainWindow IsNot Nothing AndAlso Not _updatingChoices AndAlso ChoiceCombo.SelectedIndex <> _mainWindow.GetShape().GetExtra() Then
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158114), ChoiceCombo.SelectedIndex, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Unlike the category handler, this lambda reads both SelectedIndex values when it
            ' runs, not when the event was raised.
            ProgressRunner.RunWithProgress(Sub(state) System.Windows.Application.Current.Dispatcher.Invoke(Sub() _mainWindow.ToggleCell(CategoryCombo.SelectedIndex, ChoiceCombo.SelectedIndex)), Nothing, False, StringResolver.Lookup(-2108158966))
        End If
    End Sub

    Private Sub OnActionButtonClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If _mainWindow IsNot Nothing Then
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158158), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _mainWindow.ShowResult()
        End If
    End Sub

    ''' <summary>
    ''' The two menu-item handlers only write a log entry.
    ''' </summary>
    Private Sub OnFirstMenuItemClick(sender As Object, e As System.Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158195), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub OnSecondMenuItemClick(sender As Object, e As System.Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108157977), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub OnResetButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        If _mainWindow IsNot Nothing Then
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158099), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The button is named ResetButton in XAML but is exposed as GetApplyButton. It calls
            ' ApplyPermutation.
            _mainWindow.ApplyPermutation()
        End If
    End Sub
#End Region

#Region "Controls"
    ''' <summary>
    ''' Each accessor returns a control named in the XAML so other code can change it. Some names
    ''' differ: GetStopButton returns SecondButton, GetToolsGroup returns TogglesGroup, and
    ''' GetApplyButton and GetApplyTip return ResetButton and ResetTip.
    ''' </summary>
    Friend Function GetPrimaryCombo() As Fluent.ComboBox
        Return PrimaryCombo
    End Function

    Friend Function GetSecondaryCombo() As Fluent.ComboBox
        Return SecondaryCombo
    End Function

    Friend Function GetFirstButton() As Fluent.Button
        Return FirstButton
    End Function

    Friend Function GetStopButton() As Fluent.Button
        Return SecondButton
    End Function

    Friend Function GetSecondaryGroup() As Fluent.RibbonGroupBox
        Return SecondaryGroup
    End Function

    Friend Function GetHalveTip() As Fluent.ScreenTip
        Return HalveTip
    End Function

    Friend Function GetDoubleTip() As Fluent.ScreenTip
        Return DoubleTip
    End Function

    Friend Function GetToolsGroup() As Fluent.RibbonGroupBox
        Return TogglesGroup
    End Function

    Friend Function GetFirstToggle() As Fluent.ToggleButton
        Return FirstToggle
    End Function

    Friend Function GetSecondToggle() As Fluent.ToggleButton
        Return SecondToggle
    End Function

    Friend Function GetThirdToggle() As Fluent.ToggleButton
        Return ThirdToggle
    End Function

    Friend Function GetDisplayGroup() As Fluent.RibbonGroupBox
        Return DisplayGroup
    End Function

    Friend Function GetDivisorCombo() As Fluent.ComboBox
        Return DivisorCombo
    End Function

    ''' <summary>
    ''' ValueText is the text that OnDivisorComboSelectionChanged parses as a Long and overwrites
    ''' with the remainder.
    ''' </summary>
    Friend Function GetValueText() As System.Windows.Controls.TextBlock
        Return ValueText
    End Function

    Friend Function GetValueGroup() As Fluent.RibbonGroupBox
        Return ValueGroup
    End Function

    Friend Function GetOptionsGroup() As Fluent.RibbonGroupBox
        Return OptionsGroup
    End Function

    Friend Function GetApplyButton() As Fluent.Button
        Return ResetButton
    End Function

    Friend Function GetApplyTip() As Fluent.ScreenTip
        Return ResetTip
    End Function

    Friend Function GetActionsGroup() As Fluent.RibbonGroupBox
        Return ActionsGroup
    End Function

    Friend Function GetActionTip() As Fluent.ScreenTip
        Return ActionTip
    End Function
#End Region
End Class
End Namespace
