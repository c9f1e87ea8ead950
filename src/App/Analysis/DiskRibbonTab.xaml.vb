' Ribbon handlers act on the DetailPageBase passed to the constructor. Refresh calls its Reload,
' the tree and list toggles swap which of its PrimaryTree and PrimaryList is visible, and the
' action button opens a link built from the button's Tag. Export reads two characters from the
' clicked menu item's Tag: the second picks a format that fixes separator, extension and filter,
' and the first picks the destination. It builds a report from the model and serial, the list
' cells as rendered, and the SmartLog tree via AppendLogEntry, then puts it on the clipboard or in
' a file chosen through a save dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Text
Imports Microsoft.Win32

Namespace App.Analysis
Partial Public NotInheritable Class DiskRibbonTab

	Private _owner As DetailPageBase
	Public Sub New(ByVal owner As DetailPageBase)
		Me.InitializeComponent()
		_owner = owner
	End Sub

#Region "Ribbon bar commands"
	Friend Sub OnRefreshClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		Logger.Info(StringTable.Lookup(-423675234), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		' In DiskDetailView this reruns SmartDataLoader.Load for the current channel.
		_owner.Reload()
	End Sub

	Private Sub OnExportClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		Dim menuItem As MenuItem = DirectCast(sender, MenuItem)
		Dim device As Channel = _owner.CurrentChannel
		' See what we want to export.
		Dim target As String = menuItem.Tag.ToString().Substring(0, 1).ToUpperInvariant()
		Dim format As String = menuItem.Tag.ToString().Substring(1, 1).ToUpperInvariant()
		Logger.Info(StringTable.Lookup(-423675193), target, format, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Dim separator As String
		Dim filter As String
		Dim extension As String
		' The first two formats share extension and filter and differ only in separator; any other
		' value throws AppState.AccessFailure before any output is built.
		Select Case format

			Case StringTable.Lookup(-423675090)
				separator = StringTable.Lookup(-423625816)
				extension = StringTable.Lookup(-423675074)
				filter = StringTable.Lookup(-423675125)
				Exit Select
			Case StringTable.Lookup(-423631980)
				separator = StringTable.Lookup(-423645096)
				extension = StringTable.Lookup(-423675074)
				filter = StringTable.Lookup(-423675125)
				Exit Select
			Case StringTable.Lookup(-423675082)
				separator = StringTable.Lookup(-423646080)
				extension = StringTable.Lookup(-423675012)
				filter = StringTable.Lookup(-423675063)
				Exit Select
			Case Else
				Throw New AppState.AccessFailure()
		End Select
		Dim output As New StringBuilder()
		' Only the third format passes model and serial through the same Replace and wrap pattern
		' that it later applies to every cell and log entry; the model is trimmed in both
		' branches, the serial in neither.
		If format = StringTable.Lookup(-423675082) Then
			output.AppendLine(String.Format(StringTable.Lookup(-423674949), String.Format(StringTable.Lookup(-423675152), device.DisplayModel.Trim().Replace(StringTable.Lookup(-423654119), StringTable.Lookup(-423675140)))))
			output.AppendLine(String.Format(StringTable.Lookup(-423674997), String.Format(StringTable.Lookup(-423675152), device.Serial.Replace(StringTable.Lookup(-423654119), StringTable.Lookup(-423675140)))))
		Else
			output.AppendLine(String.Format(StringTable.Lookup(-423674982), separator, device.DisplayModel.Trim()))
			output.AppendLine(String.Format(StringTable.Lookup(-423674900), separator, device.Serial))
		End If
		output.AppendLine()

		Dim list As ListView = _owner.PrimaryList
		Dim grid As GridView = DirectCast(list.View, GridView)
		Dim columnCount As Integer = grid.Columns.Count

		Dim headers As String() = New String(columnCount - 1) {}

		Dim rows As New List(Of String())()

		For column As Integer = 0 To columnCount - 1
			headers(column) = grid.Columns(column).Header.ToString()
		Next

		' This count is replaced below by the number of rows actually read.
		Dim rowCount As Integer = list.Items.Count

		' With UI virtualization, an off-screen item may have no container yet. ScrollIntoView
		' plus UpdateLayout forces one to be generated, and an item still without one is skipped,
		' so rows can end up shorter than Items.Count.
		For index As Integer = 0 To list.Items.Count - 1
			Dim container As ListViewItem = DirectCast(list.ItemContainerGenerator.ContainerFromIndex(index), ListViewItem)
			If container Is Nothing Then
				list.ScrollIntoView(list.Items(index))
				list.UpdateLayout()
				container = DirectCast(list.ItemContainerGenerator.ContainerFromIndex(index), ListViewItem)
			End If
			If container IsNot Nothing Then
				Dim presenter As GridViewRowPresenter = ListRefresher.FindChild(Of GridViewRowPresenter)(container)
				Dim cells As String() = New String(columnCount - 1) {}
				For cell As Integer = 0 To columnCount - 1
					' Cells are read as the presenter's visual children in column order;
					' DirectCast throws if a child is not a TextBlock, and a Nothing child becomes
					' an empty string.
					Dim block As TextBlock = DirectCast(VisualTreeHelper.GetChild(presenter, cell), TextBlock)
					If block Is Nothing Then
						cells(cell) = String.Empty
					Else
						cells(cell) = block.Text
					End If
				Next
				rows.Add(cells)
			End If
		Next

		rowCount = rows.Count
		Select Case format

			' The third format escapes and wraps every cell and does no padding.
			Case StringTable.Lookup(-423675082)
				For row As Integer = 0 To rowCount - 1
					For column As Integer = 0 To columnCount - 1
						rows(row)(column) = String.Format(StringTable.Lookup(-423675152), rows(row)(column).Replace(StringTable.Lookup(-423654119), StringTable.Lookup(-423675140)))
					Next
				Next
				Exit Select
			' Each column is padded to its longest entry, header included: header "Id" with cells
			' "7" and "123" gives width 3, so "Id " and "7  " line up with "123".
			Case StringTable.Lookup(-423675090), StringTable.Lookup(-423631980)
				For column As Integer = 0 To columnCount - 1
					Dim width As Integer = headers(column).Length
					For row As Integer = 0 To rowCount - 1
						width = Math.Max(width, rows(row)(column).Length)
					Next
					headers(column) = headers(column).PadRight(width)
					For row As Integer = 0 To rowCount - 1
						rows(row)(column) = rows(row)(column).PadRight(width)
					Next
				Next
				Exit Select
			Case Else
				Throw New AppState.AccessFailure()
		End Select

		output.AppendLine(String.Join(separator, headers))
		For row As Integer = 0 To rowCount - 1
			output.AppendLine(String.Join(separator, rows(row)))
		Next

		output.AppendLine()

		' Top-level entries start at level 0; AppendLogEntry walks their children itself.
		For Each entry As LogEntry In _owner.CurrentChannel.SmartLog
			AppendLogEntry(entry, 0, separator, output)
		Next

		' Export
		Select Case target
			Case StringTable.Lookup(-423675082)
				' Clipboard
				Clipboard.SetText(output.ToString())
				Exit Select
			Case StringTable.Lookup(-423675090)
				' File
				Dim dialog As New SaveFileDialog()
				dialog.Filter = filter
				dialog.DefaultExt = extension
				dialog.Title = StringTable.Lookup(-423674943)
				dialog.OverwritePrompt = True
				' The default name joins the model and serial, each passed through
				' AppState.ToFileName, with the chosen extension.
				dialog.FileName = String.Format(StringTable.Lookup(-423675868), AppState.ToFileName(device.DisplayModel), AppState.ToFileName(device.Serial), extension)
				dialog.FilterIndex = 0

				Dim result As Boolean? = dialog.ShowDialog()
				' ShowDialog returns a nullable Boolean, and Equals(True) holds only when the user
				' confirmed, so cancelling writes nothing.
				If result.Equals(True) Then
					' WriteAllText replaces any existing file; OverwritePrompt has already asked
					' the user.
					System.IO.File.WriteAllText(dialog.FileName, output.ToString())
				End If
				Exit Select
			Case Else
				Throw New AppState.AccessFailure()
		End Select
	End Sub

	''' <summary>
	''' Writes an entry before its children, depth-first. StrDup repeats only the first character of
	''' its string argument, level times, so an entry at level 2 gets two copies of the separator's
	''' first character as indent, and level 0 gets none. When the separator matches the third
	''' format's, name and value are escaped and wrapped like the list cells.
	''' </summary>
	Private Sub AppendLogEntry(ByVal entry As LogEntry, ByVal level As Integer, ByVal separator As String, ByVal output As StringBuilder)
		If separator = StringTable.Lookup(-423646080) Then
			output.AppendLine(String.Format(StringTable.Lookup(-423675849), StrDup(level, StringTable.Lookup(-423646080)), String.Format(StringTable.Lookup(-423675152), entry.Name.Replace(StringTable.Lookup(-423654119), StringTable.Lookup(-423675140))), String.Format(StringTable.Lookup(-423675152), entry.Value.Replace(StringTable.Lookup(-423654119), StringTable.Lookup(-423675140)))))
		Else
			output.AppendLine(String.Format(StringTable.Lookup(-423675898), StrDup(level, separator), entry.Name, separator, entry.Value))
		End If

		' Each child goes one level deeper, so indentation grows by one character per level of
		' nesting.
		For Each child As LogEntry In entry.Children
			AppendLogEntry(child, level + 1, separator, output)
		Next

	End Sub

	Private Sub OnActionClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		Logger.Info(StringTable.Lookup(-423675877), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		' The topic comes from the clicked button's Tag and sits between a fixed prefix and suffix
		' in the link handed to AppState.OpenLink.
		Dim topic As String = CStr(DirectCast(sender, Fluent.Button).Tag)
		Logger.Verbose(StringTable.Lookup(-423648007), topic, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		AppState.OpenLink(StringTable.Lookup(-423648051) & topic & StringTable.Lookup(-423647998), Nothing)
	End Sub
	Private Sub OnTreeModeClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		' Both toggles are set explicitly, so exactly one stays checked even when the already
		' active one is clicked again.
		TreeModeToggle.IsChecked = True
		ListModeToggle.IsChecked = False
		_owner.PrimaryList.Visibility = System.Windows.Visibility.Collapsed
		_owner.PrimaryTree.Visibility = System.Windows.Visibility.Visible
		Logger.Info(StringTable.Lookup(-423675800), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
	End Sub
	Private Sub OnListModeClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		' This mirrors OnTreeModeClick: the list is shown and the tree collapsed.
		TreeModeToggle.IsChecked = False
		ListModeToggle.IsChecked = True
		_owner.PrimaryList.Visibility = System.Windows.Visibility.Visible
		_owner.PrimaryTree.Visibility = System.Windows.Visibility.Collapsed
		Logger.Info(StringTable.Lookup(-423675783), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
	End Sub
#End Region

End Class
End Namespace
