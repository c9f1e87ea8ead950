' Ribbon tab that turns user actions into calls on a SectorLayoutPage and writes a trace entry for
' each. Buttons call page operations directly. The filter operator, filter value and sort order
' combos rebuild the page's sectors when their selection changes. The filter field combo also
' enables the dependent combos and grows or trims their item lists. The Get functions hand the
' XAML controls out to other code.
Namespace Views
Partial Public NotInheritable Class SectorLayoutRibbonTab
    Inherits RibbonPartitionTab

    ''' <summary>
    ''' Set once in the constructor; every handler delegates its work to it.
    ''' </summary>
    Private ReadOnly sectorPage As SectorLayoutPage

    ''' <summary>
    ''' InitializeComponent runs before the page is stored, so any SelectionChanged raised while the
    ''' XAML loads finds sectorPage still Nothing, and the selection handlers' Nothing test skips
    ''' it.
    ''' </summary>
    Public Sub New(ByVal page As SectorLayoutPage)
        MyBase.New()
        InitializeComponent()
        Me.sectorPage = page
    End Sub

    Private Sub PreviewButton_Click(ByVal sender As System.Object, e As System.Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158065), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Me.sectorPage.ShowResult()
    End Sub

    Private Sub ExportMenuItem_Click(ByVal sender As System.Object, e As System.Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158054), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Throw New System.NotImplementedException()
    End Sub

    Private Sub PrintMenuItem_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158338), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Throw New System.NotImplementedException()
    End Sub

    Private Sub FilterFieldCombo_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim enabled As Boolean
        If Not Me.sectorPage Is Nothing Then
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158382), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Index 0 disables the sort order, operator and value combos; any other index enables
            ' them.
            enabled = Me.FilterFieldCombo.SelectedIndex > 0
            Me.SortOrderCombo.IsEnabled = enabled
            Me.FilterOperatorCombo.IsEnabled = enabled
            Me.FilterValueCombo.IsEnabled = enabled
            ' Index 2 adds one operator item and two value items, guarded by Count < 3 so that
            ' reselecting it adds nothing twice. Starting from two items each, the operator list
            ' grows to 3 and the value list to 4. Any other index then removes trailing items
            ' while Count >= 3, bringing both lists back to 2.
            If Me.FilterFieldCombo.SelectedIndex = 2 Then
                If Me.FilterOperatorCombo.Items.Count < 3 Then
                    Me.FilterOperatorCombo.Items.Add(
                        New System.Windows.Controls.ComboBoxItem() With {
                            .Content = StringResolver.Lookup(-2108158412)
                        }
                    )
                End If
                If Me.FilterValueCombo.Items.Count < 3 Then
                    Me.FilterValueCombo.Items.Add(
                        New System.Windows.Controls.ComboBoxItem() With {
                            .Content = StringResolver.Lookup(-2108158458)
                        }
                    )
                    Me.FilterValueCombo.Items.Add(
                        New System.Windows.Controls.ComboBoxItem() With {
                            .Content = StringResolver.Lookup(-2108158448)
                        }
                    )
                End If
            Else
                While Me.FilterOperatorCombo.Items.Count >= 3
                    Me.FilterOperatorCombo.Items.RemoveAt(Me.FilterOperatorCombo.Items.Count - 1)
                End While
                While Me.FilterValueCombo.Items.Count >= 3
                    Me.FilterValueCombo.Items.RemoveAt(Me.FilterValueCombo.Items.Count - 1)
                End While
            End If
            ' Runs only after the item lists and enabled states have been updated.
            Me.sectorPage.RebuildSectors()
        End If
    End Sub

    Private Sub SortOrderCombo_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not Me.sectorPage Is Nothing Then
            Me.sectorPage.RebuildSectors()
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158237), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    Private Sub FilterOperatorCombo_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not Me.sectorPage Is Nothing Then
            Me.sectorPage.RebuildSectors()
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158268), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other combos, a sort field change only logs and does not rebuild the sectors.
    ''' </summary>
    Private Sub SortFieldCombo_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158241), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub FilterValueCombo_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not Me.sectorPage Is Nothing Then
            Me.sectorPage.RebuildSectors()
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108158268), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Adds a sector on the page. Unlike the selection handlers, this has no Nothing check, so it
    ''' needs a page passed to the constructor.
    ''' </summary>
    Private Sub RefreshButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.sectorPage.AddSector()
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158288), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub ExportButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.sectorPage.RemoveLastSector()
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108158322), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Like the two handlers above and the one below, this acts on the page before logging; here a
    ''' move up, and in the next a move down.
    ''' </summary>
    Private Sub NewButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.sectorPage.MoveUp()
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108161692), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub OpenButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.sectorPage.MoveDown()
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108161673), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' These Get functions expose the named XAML controls, so code outside this partial class can
    ''' reach them.
    ''' </summary>
    Friend Function GetFilterFieldCombo() As Fluent.ComboBox
        Return FilterFieldCombo
    End Function

    Friend Function GetFilterOperatorCombo() As Fluent.ComboBox
        Return FilterOperatorCombo
    End Function

    Friend Function GetFilterValueCombo() As Fluent.ComboBox
        Return FilterValueCombo
    End Function

    Friend Function GetSortFieldCombo() As Fluent.ComboBox
        Return SortFieldCombo
    End Function

    Friend Function GetSortTextBox() As Fluent.TextBox
        Return SortTextBox
    End Function

    Friend Function GetSortOrderCombo() As Fluent.ComboBox
        Return SortOrderCombo
    End Function

    Friend Function GetRefreshButton() As Fluent.Button
        Return RefreshButton
    End Function

    Friend Function GetExportButton() As Fluent.Button
        Return ExportButton
    End Function

    Friend Function GetNewButton() As Fluent.Button
        Return NewButton
    End Function

    Friend Function GetOpenButton() As Fluent.Button
        Return OpenButton
    End Function

    Friend Function GetNewScreenTip() As Fluent.ScreenTip
        Return NewScreenTip
    End Function

    Friend Function GetOpenScreenTip() As Fluent.ScreenTip
        Return OpenScreenTip
    End Function
End Class
End Namespace
