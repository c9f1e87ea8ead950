' A ribbon tab tied to one detail page: it logs and forwards Apply to that page, switches which of
' the page's view and edit panels is visible, and copies the page's tree of log entries to the
' clipboard as a table. The page comes in through the constructor, and every handler uses it.
Imports System.Windows

Namespace Views

    Partial Public NotInheritable Class ModeSwitchPanel
        Inherits RibbonPartitionTab

        ''' <summary>
        ''' Set once in the constructor, so it must be non-null before any handler runs.
        ''' </summary>
        Private detailPage As DetailPageBase

        Public Sub New(ByVal page As DetailPageBase)
            InitializeComponent()
            detailPage = page
        End Sub

        Friend Sub OnApplyClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' The trace entry is written before ApplyChanges, so it is logged even if applying
            ' fails.
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108161582), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            detailPage.ApplyChanges()
        End Sub

        ''' <summary>
        ''' Walks the tree depth-first, in pre-order: each node's row comes before its children, and
        ''' Indent is the depth. A root with children A and B gives root(0), A(1), A's children(2),
        ''' and then B(1).
        ''' </summary>
        Private Sub CollectRows(ByVal node As SmartLogEntry, ByVal level As Integer, ByVal rows As List(Of TableWriter.TableRow))
            Dim row As New TableWriter.TableRow() From {node.Name, node.Value}
            row.Indent = level
            rows.Add(row)
            For Each child As SmartLogEntry In node.Children
                CollectRows(child, level + 1, rows)
            Next
        End Sub

        ''' <summary>
        ''' Copies the page's log tree to the clipboard as a table; the menu item's position picks
        ''' the format (CSV, space-delimited, tab-delimited, HTML, then again from CSV).
        ''' </summary>
        Private Sub OnExtraMenuClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim item As Fluent.MenuItem = CType(sender, Fluent.MenuItem)
            ' The position counts every entry in the parent's Items, not only menu items.
            Dim index As Integer = CType(item.Parent, System.Windows.Controls.ItemsControl).Items.IndexOf(item)
            Dim rows As New List(Of TableWriter.TableRow)
            For Each node As SmartLogEntry In detailPage.GetTreeView.Items
                CollectRows(node, 0, rows)
            Next
            ' The header and footer lists are empty, so only the body rows are written.
            Clipboard.SetText(TableWriter.ToFormattedString(CType(index Mod 4, TableWriter.TableFormat), New List(Of TableWriter.TableRow), rows, New List(Of TableWriter.TableRow)))
        End Sub

        Private Sub OnEditToggleClicked(
ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Both toggles are set on purpose, so clicking an already checked toggle leaves it
            ' checked.
            EditToggle.IsChecked = True
            ViewToggle.IsChecked = False
            detailPage.GetViewPanel().Visibility = Visibility.Collapsed
            detailPage.GetEditPanel().Visibility = Visibility.Visible
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108161176), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        Private Sub OnViewToggleClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
            EditToggle.IsChecked = False
            ViewToggle.IsChecked = True
            detailPage.GetViewPanel().Visibility = Visibility.Visible
            detailPage.GetEditPanel().Visibility = Visibility.Collapsed
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108161153), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub
    End Class
End Namespace
