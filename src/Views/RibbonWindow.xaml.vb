' Ribbon window code-behind that turns ribbon clicks into work on the shared source library and
' the workspace tab strip. Most handlers log the action, often call WorkerHost.Interrupt, read the
' files checked in the parent view, and open a ListRow tab through AddTab and FindTab. The import,
' status and help paths pass their arguments to the ScriptContext session, and PickSourceFile
' copies the values the script leaves in its argument array back to the caller. Analysis runs a
' six-stage pipeline and then clears all check marks. Recovery starts a worker thread on the
' checked files. Settings come from registry keys cached by OpenSettingsKey.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Navigation
Imports Microsoft.Win32

Namespace Views
Partial Public NotInheritable Class RibbonWindow
	Inherits ViewBase

	''' <summary>
	''' Parent view that supplies checked and selected files, settings and view refreshes; set once
	''' in the constructor.
	''' </summary>
	Private _parentView As ParentView

	''' <summary>
	''' When subscribe is False the window never reacts to AppState.Changed, so its title, licence
	''' and visibility fields keep their designer values.
	''' </summary>
	Public Sub New(ByVal view As ParentView, ByVal subscribe As Boolean)
		InitializeComponent()
		_parentView = view

		If subscribe Then
			AddHandler AppState.Changed, AddressOf OnStateChanged
		End If
	End Sub

	''' <summary>
	''' Copies the current AppState title, licence text and four visibility values onto the ribbon
	''' controls each time the state changes.
	''' </summary>
	Private Sub OnStateChanged(ByVal sender As Object, ByVal e As EventArgs)
		TitleLabel.Content = AppState.Title
		CountLabel.Content = AppState.GetLicenseText()
		CountLabel.Visibility = AppState.GetLicenseVisibility()
		OfferText.Visibility = AppState.GetOfferVisibility()
		SizeText.Visibility = AppState.GetSizeVisibility()
		DateText.Visibility = AppState.DateVisibility
	End Sub

	Private Sub StatusButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' The script receives the window, the clicked control and the event args as a
		' three-element array, in that order.
		Dim args As Object() = New Object(2) {}
		args(0) = Me
		args(1) = sender
		args(2) = e
		ScriptContext.GetSession().Run(ScriptContext.GetStream(), "", args)
	End Sub

	''' <summary>
	''' Passes the same three arguments as StatusButton_Click to the script session.
	''' </summary>
	Private Sub HelpButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Dim args As Object() = New Object(2) {}
		args(0) = Me
		args(1) = sender
		args(2) = e
		ScriptContext.GetSession().Run(ScriptContext.GetStream(), "", args)
	End Sub

	''' <summary>
	''' Returns the script's result converted with CLng; the script receives the window, the file
	''' and the position.
	''' </summary>
	Private Function GetOffset(ByVal file As SourceFile, ByVal position As Long) As Long
		Dim args As Object() = New Object(2) {}
		args(0) = Me
		args(1) = file
		args(2) = position
		Return CLng(ScriptContext.GetSession().Evaluate(ScriptContext.GetStream(), "", args))
	End Function

	''' <summary>
	''' The script's result must be a SourceFile or Nothing, or DirectCast throws; callers treat
	''' Nothing as "no tab to open".
	''' </summary>
	Friend Function ImportFile(ByVal fileName As String, ByVal mode As FileLoader.ImportMode, ByVal source As SourceFile) As SourceFile
		Dim args As Object() = New Object(3) {}
		args(0) = Me
		args(1) = fileName
		args(2) = mode
		args(3) = source
		Return DirectCast(ScriptContext.GetSession().Evaluate(ScriptContext.GetStream(), "", args), SourceFile)
	End Function

	''' <summary>
	''' The script gets source and fileName in the array rather than by reference, so the Finally
	''' block copies slots 4 and 5 back into the ByRef parameters. The copy happens even when
	''' Evaluate throws, so callers see whatever the script stored before failing.
	''' </summary>
	Private Function PickSourceFile(ByVal title As String, ByVal filter As String, ByVal prompt As String, ByRef source As SourceFile, ByRef fileName As String) As Boolean
		Dim args As Object() = New Object(5) {}
		args(0) = Me
		args(1) = title
		args(2) = filter
		args(3) = prompt
		args(4) = source
		args(5) = fileName
		Dim session As ScriptSession = ScriptContext.GetSession()
		Dim stream As Stream = ScriptContext.GetStream()
		Try
			Return CBool(session.Evaluate(stream, "", args))
		Finally
			source = DirectCast(args(4), SourceFile)
			fileName = DirectCast(args(5), String)
		End Try
	End Function

	Private Sub ImportLayout_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' Standard import: asks the script for a file, imports it, and opens a FileCommand tab at
		' the default position near the end.
		Logger.LogAction(Strings.Lookup(-489852328), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		WorkerHost.Interrupt(TypeOf _parentView Is DesignView)
		Dim source As SourceFile = Nothing
		Dim fileName As String = String.Empty
		If PickSourceFile(Strings.Lookup(-489852291), Strings.Lookup(-489852258), Strings.Lookup(-489852218), source, fileName) Then
			Dim imported As SourceFile = ImportFile(fileName, FileLoader.ImportMode.Standard, source)
			If imported IsNot Nothing Then
				' Uses source.DisplayName, so this relies on PickSourceFile leaving a non-null
				' source whenever it returns True.
				AddTab(Workspace.Tree, String.Format(Strings.Lookup(-489852199), source.DisplayName), New FileCommand(source, imported), True, True, Nothing)
			End If
		End If
	End Sub

	''' <summary>
	''' Same flow as the standard import, but in Compact mode, with an added size limit on the
	''' picked source.
	''' </summary>
	Private Sub ImportCompactLayout_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489852181), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		WorkerHost.Interrupt(TypeOf _parentView Is DesignView)
		Dim source As SourceFile = Nothing
		Dim fileName As String = String.Empty
		If PickSourceFile(Strings.Lookup(-489852664), Strings.Lookup(-489852631), Strings.Lookup(-489852591), source, fileName) Then
			' Sources longer than 2199023255552 bytes get an error box and are never passed to
			' ImportFile.
			If source.GetLength() > 2199023255552L Then
				MessageBox.Show(Strings.Lookup(-489852572), Strings.Lookup(-489848332), MessageBoxButton.OK, MessageBoxImage.Hand)
				Return
			End If
			Dim imported As SourceFile = ImportFile(fileName, FileLoader.ImportMode.Compact, source)
			If imported IsNot Nothing Then
				AddTab(Workspace.Tree, String.Format(Strings.Lookup(-489852199), source.DisplayName), New FileCommand(source, imported), True, True, Nothing)
			End If
		End If
	End Sub

	''' <summary>
	''' Unlike the other two imports, this one does not call WorkerHost.Interrupt. It passes the
	''' selected tab as the after argument, so AddTab places the new row relative to it.
	''' </summary>
	Private Sub ImportLayoutAfterSelection_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489852515), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Dim source As SourceFile = Nothing
		Dim fileName As String = String.Empty
		If PickSourceFile(Strings.Lookup(-489852509), Strings.Lookup(-489852451), Strings.Lookup(-489852928), source, fileName) Then
			Dim imported As SourceFile = ImportFile(fileName, FileLoader.ImportMode.Append, source)
			If imported IsNot Nothing Then
				AddTab(Workspace.Tree, String.Format(Strings.Lookup(-489852199), source.DisplayName), New FileCommand(source, imported), True, True, Workspace.Tree.Tabs.SelectedItem)
			End If
		End If
	End Sub

	''' <summary>
	''' Only a JpegFile no larger than 536870912 bytes is read at all; any other file returns False
	''' without touching its data.
	''' </summary>
	Private Shared Function IsJpegFile(ByVal file As SourceFile) As Boolean
		If Not TypeOf file Is JpegFile Then
			Return False
		ElseIf file.GetLength() > 536870912L Then
			Return False
		End If
		' New Byte(10) gives an 11-byte buffer, but only the first three bytes are tested.
		Dim header As Byte() = New Byte(10) {}
		file.Read(0L, header, header.Length, 0, 0)
		' Looks for 255, 216, 255 (0xFF 0xD8 0xFF), the bytes that open a JPEG stream; a mismatch
		' in any of them returns False.
		If header(0) <> 255 Then
			Return False
		ElseIf header(1) <> 216 Then
			Return False
		ElseIf header(2) <> 255 Then
			Return False
		End If
		Return True
	End Function

	Private Sub AddFiles_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489852908), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Dim file As SourceFile
		Dim filter As String = String.Empty
		' The file-dialog filter string depends on whether a debugger is attached.
		If Debugger.IsAttached Then
			filter &= Strings.Lookup(-489852895)
		Else
			filter &= Strings.Lookup(-489852727)
		End If
		Dim fileNames As String()
		' A file name given at startup skips the dialog and is loaded as a one-element list.
		If Startup.FileArgument Is Nothing Then
			Dim dialog As New OpenFileDialog()
			dialog.Filter = filter
			dialog.Title = Strings.Lookup(-489910475)
			dialog.Multiselect = True
			Dim result As Boolean? = dialog.ShowDialog()
			' A cancelled or closed dialog returns here, before RefreshView, so the view is left
			' untouched.
			If Not result.Equals(True) Then
				Logger.LogDebug(Strings.Lookup(-489910461), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
				Return
			End If
			fileNames = dialog.FileNames
		Else
			fileNames = New String() {Startup.FileArgument}
		End If
		For i As Integer = 0 To fileNames.Length - 1
			' A file that FileLoader.Load returns as Nothing is skipped without any message.
			file = FileLoader.Load(fileNames(i))
			If file IsNot Nothing Then
				' A file that passes IsJpegFile only gets a warning naming it; it is not added to
				' Catalog or Library.Sources.
				If IsJpegFile(file) Then
					MessageBox.Show(Strings.Lookup(-489910426) & Environment.NewLine & Environment.NewLine & String.Format(Strings.Lookup(-489910784), fileNames(i)), Strings.Lookup(-489848332), MessageBoxButton.OK, MessageBoxImage.Exclamation)
				Else
					Catalog.Add(file)
					' Each added file gets its own CollectionViewSource over its Partitions, and
					' the parent view's FilterPartition handler is attached to that view's Filter
					' event.
					file.PartitionsView = New CollectionViewSource() With {.Source = file.Partitions}
					Library.Sources.Add(file)
					Logger.LogDebug(Strings.Lookup(-489910721), file.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
					For j As Integer = 0 To file.Partitions.Count - 1
						Logger.LogDebug(Strings.Lookup(-489910689), file.Partitions(j).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
					Next
					AddHandler file.PartitionsView.Filter, AddressOf _parentView.FilterPartition
				End If
			End If
		Next
		' Runs once after the loop, then selects the sources tab.
		_parentView.RefreshView()
		Logger.LogInfo(Strings.Lookup(-489840899), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		ShowTab(Workspace.Tree, Workspace.Tree.SourcesEntry)
	End Sub

	''' <summary>
	''' Returns True when the drive holding the configured work folder has room, or when the user
	''' chooses to continue anyway.
	''' </summary>
	Private Function CheckFreeSpace(ByVal files As List(Of Object)) As Boolean
		Dim required As Long
		Dim total As Long = 0L
		Dim needed As Long
		Dim folder As String
		Dim message As String
		For i As Integer = 0 To files.Count - 1
			total += DirectCast(files(i), SourceFile).GetLength()
		Next
		required = 0L
		message = String.Empty
		' The size estimate is made only when both registry flags are true; the first defaults to
		' True and the second to False.
		If CBool(OpenSettingsKey(Strings.Lookup(-489910686)).GetValue(Strings.Lookup(-489843536), True)) Then
			If CBool(OpenSettingsKey(Strings.Lookup(-489843536)).GetValue(Strings.Lookup(-489843766), False)) Then
				' The estimate is 2 percent of the combined file length, in integer division:
				' 500,000,000,000 bytes gives 10,000,000,000 required.
				needed = total * 2L \ 100L
				If needed > required Then
					required = needed
					message = String.Format(Strings.Lookup(-489910670), SizeFormatter.FormatSize(needed))
				End If
			End If
		End If
		' When no estimate was made, required stays 0 and the drive is never queried.
		If required = 0L Then
			Return True
		End If
		' The folder comes from the settings key and falls back to the temp path; DriveInfo is
		' built from that folder's path.
		folder = CStr(OpenSettingsKey(Strings.Lookup(-489833389)).GetValue(Strings.Lookup(-489836310), Path.GetTempPath()))
		Dim drive As New DriveInfo(folder)
		Dim available As Long = drive.AvailableFreeSpace
		' The comparison is strict, so free space exactly equal to required still shows the
		' prompt.
		If available > required Then
			Return True
		End If
		' The prompt defaults to No; both answers are logged with the folder, the required size
		' and the available size.
		If MessageBox.Show(Strings.Lookup(-489910612) & Environment.NewLine & String.Format(Strings.Lookup(-489910563), message, SizeFormatter.FormatSize(available)) & Environment.NewLine & Environment.NewLine & Strings.Lookup(-489910534), Strings.Lookup(-489848004), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
			Logger.LogDebug(Strings.Lookup(-489911024), folder, SizeFormatter.FormatSize(required), SizeFormatter.FormatSize(available), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
			Return True
		End If
		Logger.LogDebug(Strings.Lookup(-489910930), folder, SizeFormatter.FormatSize(required), SizeFormatter.FormatSize(available), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Return False
	End Function

	Private Sub Combine_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489910892), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		' GetCheckedFiles is called a second time below, and the tab is built from that second
		' result.
		If CheckFreeSpace(_parentView.GetCheckedFiles()) Then
			WorkerHost.Interrupt(TypeOf _parentView Is DesignView)
			Dim items As Object() = _parentView.GetCheckedFiles().ToArray()
			' spans is parallel to items: spans(i) is the Span of items(i).
			Dim spans As PartitionSpan() = New PartitionSpan(items.Length - 1) {}
			Dim total As Long = 0L
			Dim caption As String
			For i As Integer = 0 To items.Length - 1
				spans(i) = DirectCast(items(i), SourceFile).Span
				total += DirectCast(items(i), SourceFile).GetLength()
			Next
			Dim selection As New PartitionSelection(items, spans)
			' One file is captioned with its display name; several are captioned with a formatted
			' count. The caption and total size then form the tab title.
			If items.Length = 1 Then
				caption = DirectCast(items(0), SourceFile).DisplayName
			Else
				caption = String.Format(Strings.Lookup(-489910874), items.Length)
			End If
			AddTab(Workspace.Tree, String.Format(Strings.Lookup(-489910858), caption, SizeFormatter.FormatSize(total)), selection, True, True, Nothing)
		End If
	End Sub

	Private Sub ShowList_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489910824), _parentView.SelectedFiles.Count, _parentView.SelectedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		WorkerHost.Interrupt(TypeOf _parentView Is DesignView)
		' Opens a ListCommand tab over the checked files at the default position.
		AddTab(Workspace.Tree, Strings.Lookup(-489910791), New ListCommand(_parentView.GetCheckedFiles()), True, True, Nothing)
	End Sub

	Private Sub RunAnalysis_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489911291), _parentView.SelectedFiles.Count, _parentView.SelectedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		WorkerHost.Interrupt(TypeOf _parentView Is DesignView)
		Dim countAfter As Integer
		' The change in Library.Found.Count across RunPipeline decides the outcome. With no
		' change, only a message box is queued and all check marks stay.
		Dim countBefore As Integer = Library.Found.Count
		RunPipeline()
		countAfter = Library.Found.Count
		If countBefore = countAfter Then
			Logger.LogDebug(Strings.Lookup(-489911253), countAfter, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
			Me.Dispatcher.BeginInvoke(New Action(Sub() MessageBox.Show(Strings.Lookup(-489851408), String.Empty, MessageBoxButton.OK, MessageBoxImage.Asterisk)), New Object() {})
			Return
		End If
		Logger.LogDebug(Strings.Lookup(-489911175), countAfter - countBefore, countAfter, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		' The results tab is selected through the dispatcher queue, then every found and source
		' file and each of its partitions is unchecked.
		Me.Dispatcher.BeginInvoke(New Action(Sub() ShowTab(Workspace.Tree, Workspace.Tree.ResultsEntry)), New Object() {})
		For Each found As SourceFile In Library.Found
			found.IsChecked = False
			For Each partition As IPartition In found.Partitions
				partition.IsChecked = False
			Next
		Next
		For Each source As SourceFile In Library.Sources
			source.IsChecked = False
			For Each partition As IPartition In source.Partitions
				partition.IsChecked = False
			Next
		Next
	End Sub

	Private Sub RunPipeline()
		' The stages run in a fixed order: scan, index, tag, organize, report, export. Each gets a
		' SetStage label first, and cancellation is tested after each one, so a cancel stops the
		' run before the next stage starts.
		Dim stage As Pipeline.PipelineStep = Sub(state As Object)
			Dim files As List(Of Object) = DirectCast(state, List(Of Object))
			Pipeline.SetStage(Strings.Lookup(-489851867))
			Scanner.Scan(files)
			If Pipeline.Cancelled Then Return
			Pipeline.SetStage(Strings.Lookup(-489851836))
			Indexer.Build(files)
			If Pipeline.Cancelled Then Return
			Pipeline.SetStage(Strings.Lookup(-489851797))
			Tagger.Tag(files)
			If Pipeline.Cancelled Then Return
			Pipeline.SetStage(Strings.Lookup(-489851767))
			Organizer.Organize(files)
			If Pipeline.Cancelled Then Return
			Pipeline.SetStage(Strings.Lookup(-489851735))
			Reporter.Report(files)
			If Pipeline.Cancelled Then Return
			Pipeline.SetStage(Strings.Lookup(-489851701))
			Exporter.Export(files)
			If Pipeline.Cancelled Then Return
		End Sub
		' The checked files are passed as the pipeline state, which the stage casts back to
		' List(Of Object).
		Pipeline.Run(stage, _parentView.GetCheckedFiles(), True, Nothing)
	End Sub

	Private Sub DropDown_Closed(ByVal sender As Object, ByVal e As EventArgs)
		' Applies the parent view's current settings when any bound dropdown closes.
		_parentView.ApplyView()
	End Sub

	Private Sub OpenLink_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489911048), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		' The clicked button's Tag is placed between two fixed strings to build the address opened
		' by Navigator.
		Dim tag As String = CStr(DirectCast(sender, Fluent.Button).Tag)
		Logger.LogDebug(Strings.Lookup(-489816323), tag, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Navigator.Open(Strings.Lookup(-489816823) & tag & Strings.Lookup(-489816784), Nothing)
	End Sub

	Private Sub Options_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489911537), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		' Refreshes the parent view only when the dialog returns True; a cancelled dialog changes
		' nothing here.
		Dim dialog As New SettingsDialog() With {.Settings = _parentView.GetSettings()}
		Trace.Assert(dialog.Settings IsNot Nothing)
		dialog.Owner = Application.Current.MainWindow
		If dialog.ShowDialog().Equals(True) Then
			_parentView.RefreshView()
		End If
	End Sub

	Private Sub ShowItems_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Dim checkedFiles As List(Of Object) = _parentView.GetCheckedFiles()
		Dim files As New List(Of SourceFile)()
		For i As Integer = 0 To checkedFiles.Count - 1
			files.Add(DirectCast(checkedFiles(i), SourceFile))
		Next
		Logger.LogAction(Strings.Lookup(-489911529), files.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		For j As Integer = 0 To files.Count - 1
			' One ItemCommand tab per checked file; only the first (j = 0) is activated, so the
			' first file's tab ends up selected.
			AddTab(Workspace.Tree, String.Format(Strings.Lookup(-489911499), files(j).DisplayName), New ItemCommand(files(j)), True, j = 0, Nothing)
		Next
	End Sub

	''' <summary>
	''' Gives each selected file a copy of every PartitionRange that another selected file has and
	''' it lacks. Ranges are matched by their start/end pair.
	''' </summary>
	Private Sub ShareRanges_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489911483), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Dim files As New List(Of SourceFile)()
		For Each item As Object In _parentView.SelectedFiles
			files.Add(DirectCast(item, SourceFile))
		Next
		For Each file As SourceFile In files
			' known starts with the file's own range keys, so its own ranges, and ranges repeated
			' across other files, are skipped by known.Add returning False.
			Dim known As New HashSet(Of PartitionKey)()
			For i As Integer = 0 To file.Partitions.Count - 1
				If TypeOf file.Partitions(i) Is PartitionRange Then
					Dim range As PartitionRange = DirectCast(file.Partitions(i), PartitionRange)
					known.Add(New PartitionKey(CULng(range.StartOffset), CULng(range.EndOffset)))
				End If
			Next
			For Each other As SourceFile In files
				For j As Integer = 0 To other.Partitions.Count - 1
					If TypeOf other.Partitions(j) Is PartitionRange Then
						Dim otherRange As PartitionRange = DirectCast(other.Partitions(j), PartitionRange)
						Dim key As New PartitionKey(CULng(otherRange.StartOffset), CULng(otherRange.EndOffset))
						' Example: A has 0-100 and B has 0-100 and 200-300. A gains a Stolen copy
						' of 200-300 with A as its member, and B gains nothing, because A's
						' ranges, including the new copy, are already in B's set.
						If known.Add(key) Then
							Dim copy As New PartitionRange()
							copy.Kind = PartitionRange.RangeKind.Stolen
							copy.StartOffset = otherRange.StartOffset
							copy.EndOffset = otherRange.EndOffset
							copy.Members.Add(file)
							Merger.Merge(copy)
							file.Partitions.Add(copy)
						End If
					End If
				Next
			Next
		Next
	End Sub

	Private Sub Report_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489911441), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		' Opens a ReportCommand tab over the checked files at the default position.
		WorkerHost.Interrupt(TypeOf _parentView Is DesignView)
		AddTab(Workspace.Tree, Strings.Lookup(-489911435), New ReportCommand(_parentView.GetCheckedFiles()), True, True, Nothing)
	End Sub

	Private Sub Activate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Logger.LogAction(Strings.Lookup(-489911400), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		AppState.Activate()
	End Sub

	Private Sub InfoLink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
		Logger.LogAction(Strings.Lookup(-489911382), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		' The address is formatted from a fixed string and AppState.GetLinkArgument().
		Navigator.Open(String.Format(Strings.Lookup(-489911348), AppState.GetLinkArgument()), Nothing)
	End Sub

	Private Sub HomeLink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
		Logger.LogAction(Strings.Lookup(-489911793), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Navigator.Open(Strings.Lookup(-489877695), Nothing)
	End Sub

	Private Sub StartRecovery_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' Does nothing unless the parent view is a WorkerHost.
		If TypeOf _parentView Is WorkerHost Then
			' A HashSet collects the checked files from found results and from every tab entry, so
			' a file checked in several places is recovered once.
			Dim files As New HashSet(Of SourceFile)()
			For i As Integer = 0 To Library.Found.Count - 1
				Library.Found(i).CollectChecked(files)
			Next
			For j As Integer = 0 To Workspace.Tree.Tabs.Items.Count - 1
				DirectCast(DirectCast(Workspace.Tree.Tabs.Items(j), ListRow).Content, ListEntry).CollectChecked(files)
			Next
			Dim worker As WorkerHost = DirectCast(_parentView, WorkerHost)
			' The thread is only created here. It starts at the end, after the Add button is
			' disabled and the progress panel is prepared.
			worker.WorkerThread = New Thread(New ParameterizedThreadStart(Sub(state As Object) worker.Recover(DirectCast(state, HashSet(Of SourceFile)))))
			AddButton.IsEnabled = False
			Dim panel As ProgressState = worker.ProgressPanel
			Dim done As Long = 0L
			' With done 0 and total 1 the scaled value is 0, so the panel starts at 0 percent.
			' Percent is kept in tenths, 0 to 1000, and the text shows Percent \ 10 (1000 shows
			' 100).
			Dim total As Long = 1L
			Dim detail As String = Nothing
			Dim update As New ProgressState.ProgressUpdate()
			update.Owner = panel
			If Not Navigator.Silent Then
				update.Percent = 0
				If done >= total Or total = 0L Then
					update.Percent = 1000
				Else
					Dim scaled As Integer = CInt(CDbl(done) / CDbl(total) * 1000.0R)
					If scaled > 1000 Then
						update.Percent = 1000
					ElseIf scaled < 0 Then
						update.Percent = 0
					Else
						update.Percent = scaled
					End If
				End If
				update.Text = String.Format(Strings.Lookup(-489860973), update.Percent \ 10)
				' The detail suffix is added only when detail has visible text; here detail is
				' Nothing, so the text is the percentage alone.
				If Not String.IsNullOrWhiteSpace(detail) Then
					update.Text = update.Text & Strings.Lookup(-489873987) & detail
				End If
				' The update is applied synchronously on the UI dispatcher and skipped when
				' Navigator is silent.
				Application.Current.Dispatcher.Invoke(New System.Action(AddressOf update.Apply))
			End If
			worker.ProgressPanel.Visibility = Visibility.Visible
			worker.WorkerThread.Start(files)
		End If
	End Sub

	''' <summary>
	''' Returns the index of the first tab whose ListRow content equals entry, or -1. Every tab item
	''' must be a ListRow holding a ListEntry, or the casts throw.
	''' </summary>
	Private Shared Function FindTab(ByVal tree As PartitionTree, ByVal entry As ListEntry) As Integer
		For i As Integer = 0 To tree.Tabs.Items.Count - 1
			If DirectCast(DirectCast(tree.Tabs.Items(i), ListRow).Content, ListEntry).Equals(entry) Then
				Return i
			End If
		Next
		Return -1
	End Function

	''' <summary>
	''' An entry with no tab leaves the selection unchanged.
	''' </summary>
	Private Shared Sub ShowTab(ByVal tree As PartitionTree, ByVal entry As ListEntry)
		Dim index As Integer = FindTab(tree, entry)
		If index >= 0 Then
			tree.Tabs.SelectedIndex = index
		End If
	End Sub

	''' <summary>
	''' Inserts a new ListRow. after may be Nothing, a ListEntry or a ListRow; any other type throws
	''' InvalidOperationException.
	''' </summary>
	Private Shared Sub AddTab(ByVal tree As PartitionTree, ByVal caption As String, ByVal entry As ListEntry, ByVal closable As Boolean, ByVal activate As Boolean, ByVal after As Object)
		Dim row As ListRow
		Dim index As Integer
		If after Is Nothing OrElse TypeOf after Is ListEntry Then
			Dim afterEntry As ListEntry = DirectCast(after, ListEntry)
			row = New ListRow(caption, entry, closable)
			' Default position is before the last tab once there are two or more tabs: with tabs
			' a, b, c the row goes in at index 2.
			index = tree.Tabs.Items.Count
			If index > 1 Then
				index -= 1
			End If
			' With a ListEntry, a found entry also yields the before-last position, and a missing
			' one yields Count - 1.
			If afterEntry IsNot Nothing Then
				index = FindTab(tree, afterEntry)
				If index < 0 Then
					index = tree.Tabs.Items.Count - 1
				Else
					index = tree.Tabs.Items.Count
					If index > 1 Then
						index -= 1
					End If
				End If
			End If
			tree.Tabs.Items.Insert(index, row)
			If activate Then
				tree.Tabs.SelectedIndex = index
			End If
		ElseIf TypeOf after Is ListRow Then
			Dim afterRow As ListRow = DirectCast(after, ListRow)
			row = New ListRow(caption, entry, closable)
			index = tree.Tabs.Items.Count
			If afterRow IsNot Nothing Then
				' With a ListRow the new row goes directly after it: after b in a, b, c gives
				' index 2. A row not in the strip gives Count - 1.
				index = tree.Tabs.Items.IndexOf(afterRow)
				If index < 0 Then
					index = tree.Tabs.Items.Count - 1
				Else
					index += 1
				End If
			End If
			tree.Tabs.Items.Insert(index, row)
			If activate Then
				tree.Tabs.SelectedIndex = index
			End If
		Else
			Throw New InvalidOperationException()
		End If
	End Sub

	''' <summary>
	''' Returns a shared, cached RegistryKey under RegistryCache.Root; a null or empty name returns
	''' the root itself.
	''' </summary>
	Private Shared Function OpenSettingsKey(ByVal subKey As String) As RegistryKey
		Dim key As RegistryKey = Nothing
		' The lock on the cache dictionary lets different threads look up and add keys without
		' conflicting.
		SyncLock RegistryCache.Keys
			If String.IsNullOrEmpty(subKey) Then
				Return RegistryCache.Root
			End If
			' Names are cached by their upper-invariant form, so names differing only in case
			' share one key.
			If RegistryCache.Keys.TryGetValue(subKey.ToUpperInvariant(), key) Then
				Return key
			End If
			' CreateSubKey opens the subkey, or creates it if absent, so the returned key exists
			' after the first call.
			key = RegistryCache.Root.CreateSubKey(subKey)
			RegistryCache.Keys.Add(subKey.ToUpperInvariant(), key)
			Return key
		End SyncLock
	End Function

End Class
End Namespace
