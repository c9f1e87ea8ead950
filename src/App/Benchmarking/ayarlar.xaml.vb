' Ribbon page handlers that copy ComboBox choices into the DiskSurfaceWindow passed to the
' constructor, toggle its fill pattern, and swap which buttons are shown. Each selection handler
' reads an index from the ComboBox Tag and a value from the chosen item's Tag.
Namespace App.Benchmarking
Partial Class RibbonPageView

    Dim diskWindow As DiskSurfaceWindow

    Public Sub New(window As DiskSurfaceWindow)
        InitializeComponent()
        diskWindow = window
    End Sub


    Private Sub ChunkSize_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' InitializeComponent runs before diskWindow is assigned, so selections made while the
        ' XAML loads end here.
        If diskWindow Is Nothing Then Exit Sub
        Dim secilen = CType(sender, Fluent.ComboBox)
        Dim li = CType(secilen.SelectedItem, System.Windows.Controls.ComboBoxItem)
        ' Both Tags must hold numeric text or Parse throws. With box Tag "2" and item Tag "4096",
        ' _chunkSizes(2) becomes 4096.
        Dim ikon = Integer.Parse(secilen.Tag.ToString)
        Dim secilenDeger = Long.Parse(li.Tag.ToString)
        diskWindow._chunkSizes(ikon) = secilenDeger
        Logger.esc(Strings.bko(1622432476), Arithmetic.eez(secilenDeger), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub RetryDelay_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If diskWindow Is Nothing Then Exit Sub
        Dim secilen = CType(sender, Fluent.ComboBox)
        Dim li = CType(secilen.SelectedItem, System.Windows.Controls.ComboBoxItem)
        Dim ikon = Integer.Parse(secilen.Tag.ToString)
        Dim secilenDeger = Long.Parse(li.Tag.ToString)
        ' The value is parsed as Long, so CInt throws OverflowException for values outside the
        ' Integer range.
        diskWindow._retryDelays(ikon) = CInt(secilenDeger)
        Logger.esc(Strings.bko(1622432057), secilenDeger, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub
    Private Sub FillPattern_Toggled(sender As Object, e As System.Windows.RoutedEventArgs)
        If diskWindow Is Nothing Then Exit Sub
        ' Whatever state was requested, a False result leaves the toggle checked, and the logged
        ' state is the one after that reset.
        If diskWindow.TryApplyFillPattern(ToggleButton.IsChecked.Value) = False Then
            ToggleButton.IsChecked = True
        End If
        Logger.esc(Strings.bko(1622432003), ToggleButton.IsChecked, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub RunButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Logger.esc(Strings.bko(1622432150), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The sender's Tag text is spliced between two fixed strings for the call below.
        Dim sekmeMi = CStr(CType(sender, Fluent.Button).Tag)
        Logger.erv(Strings.bko(1622465169), sekmeMi, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        AppEnvironment.gkb(Strings.bko(1622465253) + sekmeMi + Strings.bko(1622464812), Nothing)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Logger.esc(Strings.bko(1622432229), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Swaps the visible buttons, then unchecks the toggle and disables ModeGroup.
        CloseButton.Visibility = System.Windows.Visibility.Collapsed
        ToggleButton.Visibility = System.Windows.Visibility.Visible
        ConfirmButton.Visibility = System.Windows.Visibility.Visible

        ToggleButton.IsChecked = False
        ModeGroup.IsEnabled = False
    End Sub
End Class

End Namespace
