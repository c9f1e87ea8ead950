Imports System.Windows

Namespace Analysis
Partial Public NotInheritable Class DisplayControls
    Inherits DiskPageHost

    Private _page As DiskPageBase

    ''' <summary>
    ''' Every handler uses _page, so page must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal page As DiskPageBase)
        InitializeComponent()
        _page = page
    End Sub

    ''' <summary>
    ''' resets the size of the owning page
    ''' </summary>
    Friend Sub OnPrimaryButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Log.Write(Resources.GetString(-1552302478), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _page.ResetSize()
    End Sub

    ''' <summary>
    ''' recursively adds a node and its children to the list
    ''' </summary>
    ''' <param name="node">the node to add</param>
    ''' <param name="level">depth or level of the node</param>
    ''' <param name="lines">the list of lines to add to</param>
    Private Sub AddNodeRecursive(ByVal node As MenuNode, ByVal level As Integer, ByVal lines As List(Of ExportLine))
        ' The collection initializer calls ExportLine's Add once for the name and once for the
        ' value, in that order.
        Dim line As New ExportLine() From {node.Name, node.Value}
        line.Level = level
        lines.Add(line)
        ' Depth-first, parent before children, each child one level deeper: a root at level 0 puts
        ' its grandchildren at level 2. A node with no children adds just its own line.
        For Each child As MenuNode In node.Children
            AddNodeRecursive(child, level + 1, lines)
        Next
    End Sub

    ''' <summary>
    ''' shows the list view and hides the grid view
    ''' </summary>
    Private Sub OnListViewToggleClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ListViewToggle.Click
        ' Both states are set so exactly one toggle stays checked, even when the checked one is
        ' clicked again.
        GridViewToggle.IsChecked = False
        ListViewToggle.IsChecked = True

        _page.ListPanel.Visibility = Visibility.Visible
        _page.GridPanel.Visibility = Visibility.Collapsed

        Log.Write(Resources.GetString(-1552302850), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' shows the grid view and hides the list view
    ''' </summary>
    Private Sub OnGridViewToggleClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles GridViewToggle.Click
        GridViewToggle.IsChecked = True
        ListViewToggle.IsChecked = False

        _page.ListPanel.Visibility = Visibility.Collapsed
        _page.GridPanel.Visibility = Visibility.Visible
        Log.Write(Resources.GetString(-1552302897), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' switches the engine to the mode named in the button's tag
    ''' </summary>
    Private Sub OnActionButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ActionButton.Click
        Log.Write(Resources.GetString(-1552302888), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The cast throws if sender is not a Fluent.Button.
        Dim modeName As String = CStr(CType(sender, Fluent.Button).Tag)
        ' The mode is logged before Execute, so it is recorded even if Execute throws.
        Log.WriteFormat(Resources.GetString(-1552409401), modeName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Engine.Execute(Resources.GetString(-1552409357) & modeName & Resources.GetString(-1552409414), Nothing)
    End Sub

End Class
End Namespace
