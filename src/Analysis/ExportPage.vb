' Drives a copy/export tab. The constructor wraps the given sources in a CopyEngine, builds one
' FileEntry per item of each enabled category, and starts a one-second DispatcherTimer. RunCopy is
' meant to run on _workerThread: it stops the engine's scan, totals the selected parts with
' CountSelected, then walks the folder tree through CopyFolder and CopyFile, writing each part in
' 1 MiB chunks. The worker and the timer share the counter fields, _currentFileName and
' _cancelRequested; OnTimerTick only reads them to redraw labels and bars, while the worker makes
' UI changes through Dispatcher.Invoke. Engine callbacks and panel visibility handlers switch
' ribbon buttons and tips between progress and results states.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace Analysis
Partial Public NotInheritable Class ExportPage
	Inherits ITabContent

#Region "Var"

	''' <summary>
	''' CountSelected fills these before copying starts; with _copiedBytes and _failedFiles they
	''' feed the copy progress shown by OnTimerTick.
	''' </summary>
	Friend _totalFiles As Long
	Friend _totalBytes As Long
	Friend _failedFiles As Long
	Friend _copiedBytes As Long
	''' <summary>
	''' CountSelected, CopyFolder and CopyFile poll this between steps, so setting it stops the copy
	''' at the next check rather than at once.
	''' </summary>
	Friend _cancelRequested As Boolean = False
	''' <summary>
	''' Decides what CopyFile does when a generated name is taken or not plain: Ask and Rename both
	''' try the next numbered name, and Skip gives the part up.
	''' </summary>
	Friend _conflictChoice As ConflictChoice = ConflictChoice.Rename
	Friend _processState As ProcessState = ProcessState.Idle
	''' <summary>
	''' When True, unchecked folders and parts are counted and copied as well.
	''' </summary>
	Friend _includeUnchecked As Boolean = False
	Friend _destinationRoot As String = String.Empty
	Friend _workerThread As Thread
	Friend _binder As New ExportRibbonView(Me)
	Friend _engine As CopyEngine
	''' <summary>
	''' Ticks once a second after the constructor enables it, calling OnTimerTick until OnDeactivate
	''' stops it.
	''' </summary>
	Private _timer As New DispatcherTimer
	Public _statusItems As New ObservableCollection(Of FileEntry)
	''' <summary>
	''' Holds the time of the last update that ReportProgress accepted.
	''' </summary>
	Private _throttle As New ExportTotals
	Friend _selectedFolder As FolderNode = Nothing
	''' <summary>
	''' Keeps the save tip's reason while AdvancedPanel is shown, so it can be put back when the
	''' panel hides.
	''' </summary>
	Private _savedDisableReason As String = String.Empty

	Friend Enum ConflictChoice
		Ask = 0
		Rename = 1
		Skip = 2
	End Enum

	Friend Enum ProcessState
		Idle = 0
	End Enum

	''' <summary>
	''' Row of ItemList that pairs a CopyItem with a display name; the timer polls it for status
	''' text.
	''' </summary>
	Public NotInheritable Class FileEntry
		Implements INotifyPropertyChanged

		Friend _source As CopyItem

		Public Sub New(ByVal source As CopyItem, ByVal fileSystemName As String)
			FsName = fileSystemName
			Msg = Msg

			_source = source
		End Sub

		''' <summary>
		''' Copies the item's current status message into Msg only when it differs, so
		''' PropertyChanged fires only for real changes; the returned flag tells OnTimerTick whether
		''' the list needs a refresh.
		''' </summary>
		Friend Function UpdateMessage() As Boolean
			Dim current As String = _source.GetStatusMessage()
			Dim changed As Boolean
			If Msg <> current Then
				Msg = current
				changed = True
			Else
				changed = False
			End If
			Return changed
		End Function

		Public Property FsName As String

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		Private _msg As String
		Public Property Msg As String
			Get
				Return _msg
			End Get
			Set(ByVal value As String)
				_msg = value
				RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(StringTable.GetString(-1552301843)))
			End Set
		End Property
	End Class

#End Region

#Region "Init"

	Public Sub New(ByVal sources() As Object, ByVal contexts As ComponentContext())

		InitializeComponent()

		_binder.GetHelpButton().Tag = StringTable.GetString(-1552302016)

		CopyOptions.Owner = Me

		Dim sourceArray(sources.Length - 1) As CopySource
		Dim i, j As Integer
		Dim fileSystemName As String
		' Each element of sources must be a CopySource, or DirectCast throws before the engine is
		' built.
		For i = 0 To sources.Length - 1
			sourceArray(i) = DirectCast(sources(i), CopySource)
		Next
		_engine = New CopyEngine(Me, sourceArray, contexts)

		' A single source shows its display name; several sources show a formatted count, so three
		' sources give the count 3.
		Dim caption As String = CStr(IIf(sourceArray.Length = 1, sourceArray(0).DisplayName, String.Format(StringTable.GetString(-1552301967), sourceArray.Length)))

		Dim totalSize As Long
		Dim copySize As Long
		' Only copySize, the second out value, appears in the summary text.
		_engine.MeasureSizes(totalSize, copySize, Long.MaxValue)
		SummaryText.Text = String.Format(StringTable.GetString(-1552301981), caption, ByteFormatter.Format(copySize))

		_engine.Prepare()

		_timer.Interval = New TimeSpan(0, 0, 1)
		AddHandler _timer.Tick, AddressOf OnTimerTick
		_timer.IsEnabled = True

		' OnDeactivate removes these handlers again, using the same method addresses.
		_engine.AddDisabledHandler(AddressOf OnCopyDisabled)
		_engine.AddStartedHandler(AddressOf OnCopyStarted)
		_engine.AddFinishedHandler(AddressOf OnCopyFinished)

		ItemList.ItemsSource = _statusItems

		' Walks the categories from FAT through value 10; only enabled categories add rows, one
		' per item in that category.
		For category As CategoryTable.ItemCategory = CategoryTable.ItemCategory.FAT To CType(10, CategoryTable.ItemCategory)
			If CategoryTable.Enabled(category) Then
				For j = 0 To _engine.ItemsByCategory(category).Length - 1
					fileSystemName = _engine.ItemsByCategory(category)(0).GetFileSystemName()
					' When a category holds more than one item, the row name gets a formatted
					' suffix with a source display name to tell the rows apart.
					If _engine.ItemsByCategory(category).Length > 1 Then
						fileSystemName &= String.Format(StringTable.GetString(-1552302069), sourceArray(j).DisplayName)
					End If

					_statusItems.Add(New FileEntry(_engine.ItemsByCategory(category)(j), fileSystemName))
				Next
			End If
		Next

		AppState.RefreshView(ItemList)

	End Sub

	Friend Sub NotifyChecked(ByVal value As Boolean)
		Dim args(1) As Object
		args(0) = Me
		args(1) = value
		EventBus.GetDefault().Send(EventBus.GetKey(), "", args)
	End Sub

	Friend Sub NotifyUnchecked(ByVal value As Boolean)
		Dim args(1) As Object
		args(0) = Me
		args(1) = value
		EventBus.GetDefault().Send(EventBus.GetKey(), "", args)
	End Sub

	Public Overrides Function GetBinder() As ControlHelper
		Return _binder
	End Function

	''' <summary>
	''' Stops the tab: marks the engine deactivated and signals it as ResumeCopy does, flags the
	''' copy loops to stop, stops the timer and detaches every handler the constructor attached.
	''' </summary>
	Public Overrides Sub OnDeactivate()
		_engine.IsDeactivated = True
		_engine.Signal()
		_cancelRequested = True
		_timer.IsEnabled = False
		_engine.RemoveDisabledHandler(AddressOf OnCopyDisabled)
		_engine.RemoveStartedHandler(AddressOf OnCopyStarted)
		_engine.RemoveFinishedHandler(AddressOf OnCopyFinished)
		RemoveHandler _timer.Tick, AddressOf OnTimerTick
	End Sub

	''' <summary>
	''' The tab can close only when no copy worker, engine scan thread or engine read thread is
	''' referenced; RunCopy clears _workerThread when it ends.
	''' </summary>
	Public Overrides Function CanClose() As Boolean
		Dim result As Boolean
		If _workerThread IsNot Nothing Then
			result = False
		ElseIf _engine.ScanThread IsNot Nothing Then
			result = False
		ElseIf _engine.ReadThread IsNot Nothing Then
			result = False
		Else
			result = True
		End If
		Return result
	End Function

	Public Overrides Sub CollectSources(ByVal sources As HashSet(Of CopySource))
		For Each source As CopySource In _engine.Sources
			source.AddTo(sources)
		Next
	End Sub

#End Region

#Region "Create Files"

	''' <summary>
	''' A name is plain when it holds no directory separator and is not empty after trailing dots
	''' and spaces are trimmed; for example "a/b" and "..." both fail, while "a.txt" passes.
	''' </summary>
	Private Shared Function IsPlainName(ByVal name As String) As Boolean
		If name.IndexOfAny(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}) >= 0 Then Return False
		Return name.TrimEnd("."c, " "c).Length > 0
	End Function

	''' <summary>
	''' Recursively adds the size and count of every part to be copied under folder into _totalBytes
	''' and _totalFiles. A folder whose IsChecked is anything but False, Nothing included, is
	''' entered, but a part counts only when IsChecked is True, unless _includeUnchecked is set.
	''' Each part counts as one file, so a file with three checked parts adds 3.
	''' </summary>
	Private Sub CountSelected(ByVal folder As FolderNode)
		Dim k, j, i As Integer
		Dim file As RecoveredFile

		Dim child As FolderNode
		For j = 0 To folder.Folders.Count - 1
			If _cancelRequested Then Exit Sub
			child = folder.Folders(j)
			If Not child.IsChecked.Equals(False) OrElse _includeUnchecked Then
				CountSelected(child)
			End If
		Next

		For i = 0 To folder.Files.Count - 1
			If _cancelRequested Then Exit For
			file = folder.Files(i)
			For k = 0 To file.PartCount() - 1
				If file.GetPart(k).IsChecked.GetValueOrDefault() OrElse _includeUnchecked Then
					_totalBytes += file.GetPart(k).GetSize()
					_totalFiles += 1
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Copies one part of file into targetDir under a generated name, trying up to 100 names. Each
	''' name is built from the base name, a part suffix (none for part 0), an attempt suffix (none
	''' for attempt 0) and the extension. Names already recorded for the directory in Cleanup
	''' (compared in upper case) and names that are not plain are passed over.
	''' </summary>
	Private Sub CopyFile(ByVal item As CopyItem, ByVal file As RecoveredFile, ByVal partIndex As Integer, ByVal targetDir As String)
		If Not _cancelRequested Then
			Dim length As Long
			Dim part As SourceFile = file.GetPart(partIndex)
			Dim remaining As Long
			Dim offset As Long
			Dim choice As ConflictChoice
			Dim handle As Storage.CopyHandle
			Dim buffer As Byte()
			Dim baseName As String
			Dim extension As String
			Dim partSuffix As String
			Dim attemptSuffix As String
			Dim chunk As RecoveredFile.FileChunk

			' Uses the same selection rule as CountSelected, so the bytes copied line up with the
			' totals.
			If part.IsChecked.Equals(True) Or _includeUnchecked Then
				Logger.Write(StringTable.GetString(-1552300433), targetDir, file.GetName(), partIndex, part.GetSize(), ByteFormatter.Format(part.GetSize()), Nothing, Nothing, Nothing, Nothing, Nothing)

				Dim fileName As String = file.GetName()
				baseName = Path.GetFileNameWithoutExtension(fileName)
				extension = Path.GetExtension(fileName)
				partSuffix = CStr(IIf(partIndex = 0, String.Empty, String.Format(StringTable.GetString(-1552300487), partIndex)))

				For attempt As Integer = 0 To 99
					If _cancelRequested Then Exit For

					attemptSuffix = CStr(IIf(attempt = 0, String.Empty, String.Format(StringTable.GetString(-1552300504), attempt)))

					_currentFileName = String.Format(StringTable.GetString(-1552300067), baseName, partSuffix, attemptSuffix, extension)

					Logger.Write(StringTable.GetString(-1552300088), _currentFileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

					Dim exists As Boolean = False
					' Cleanup's name table is read under its SyncRoot lock.
					SyncLock Cleanup.SyncRoot
						exists = Cleanup.GetNames(targetDir.ToUpperInvariant()).Contains(_currentFileName.ToUpperInvariant())
					End SyncLock

					' Ask and Rename fall through to the next attempt, and after attempt 99 the
					' part is left uncopied; any other value throws GcStats.PathException.
					If exists OrElse Not IsPlainName(_currentFileName) Then
						choice = _conflictChoice
						Select Case choice
							Case ConflictChoice.Ask, ConflictChoice.Rename
							Case ConflictChoice.Skip
								Exit For
							Case Else
								Throw New GcStats.PathException()
						End Select
					Else
						Try
							handle = Cleanup.CreateFile(targetDir, _currentFileName, New DateTime(file.GetPart(partIndex).GetCreatedTicks()), New DateTime(file.GetPart(partIndex).GetModifiedTicks()))
						Catch ex As UnauthorizedAccessException
							_failedFiles += 1
							Exit For
						End Try
						Try
							file.Open(item, partIndex)
						Catch
							Cleanup.CloseFile(handle)
							Throw
						End Try

						Try
							file.Prepare(item, partIndex)
							remaining = part.GetSize()
							offset = 0
							' Reads and writes at most 1 MiB per pass, so a 2.5 MiB part goes as 1
							' MiB, 1 MiB, then 0.5 MiB, with offset and _copiedBytes advanced by
							' each length.
							While remaining > 0
								' Returning on cancel still runs the Finally, so the part and the
								' handle are closed and the partly written file stays in place.
								If _cancelRequested Then
									Return
								End If

								length = Math.Min(remaining, 1048576L)
								buffer = BufferPool.GetBuffer(CInt(length))
								chunk = file.Read(item, offset, length, buffer, 0L, partIndex)
								Cleanup.WriteChunk(handle, chunk, buffer, length)

								offset += length
								remaining -= length

								_copiedBytes += length
							End While

						Finally
							file.Close(item, partIndex)
							Cleanup.CloseFile(handle)
						End Try

						_failedFiles += 1

						Return
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Recreates folder's selected subfolders under targetDir, then copies every part of its files
	''' there; folder selection matches CountSelected.
	''' </summary>
	Private Sub CopyFolder(ByVal folder As FolderNode, ByVal targetDir As String)
		If Not _cancelRequested Then
			Dim folderName As String
			Dim attempt, i, j, k As Integer
			Dim child As FolderNode
			Dim created As Boolean
			Dim file As RecoveredFile
			Dim item As CopyItem = folder.GetCopyItem()

			Logger.Write(StringTable.GetString(-1552300033), targetDir, folder.Folders.Count, folder.Files.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

			For i = 0 To folder.Folders.Count - 1
				If _cancelRequested Then Exit Sub
				child = folder.Folders(i)
				If Not child.IsChecked.Equals(False) OrElse _includeUnchecked Then
					attempt = 0
					created = False
					folderName = String.Empty
					' Tries up to 100 names: the child's own name, then the name with a numbered
					' attempt suffix. A created name is recorded upper-cased under targetDir in
					' Cleanup, so CopyFile's conflict check sees it.
					Do While attempt < 100 AndAlso Not created
						folderName = child.GetName()
						If attempt > 0 Then
							folderName &= String.Format(StringTable.GetString(-1552300504), attempt)
						End If
						If IsPlainName(folderName) AndAlso Cleanup.CreateDirectory(GcStats.NormalizePath(targetDir & folderName)) Then
							Cleanup.GetNames(targetDir.ToUpperInvariant()).Add(folderName.ToUpperInvariant())
							created = True
						ElseIf folderName.Length > 0 AndAlso folderName.Substring(0, 1) = StringTable.GetString(-1552377710) Then
							folderName = StringTable.GetString(-1552369646) & folderName.Substring(1)
							If IsPlainName(folderName) AndAlso Cleanup.CreateDirectory(GcStats.NormalizePath(targetDir & folderName)) Then
								Cleanup.GetNames(targetDir.ToUpperInvariant()).Add(folderName.ToUpperInvariant())
								created = True
							End If
						End If
						attempt += 1
					Loop
					' Recursion uses the last name tried; targetDir and that name are joined
					' directly and passed through GcStats.NormalizePath.
					If IsPlainName(folderName) Then
						CopyFolder(child, GcStats.NormalizePath(targetDir & folderName))
					End If
				End If
			Next

			For j = 0 To folder.Files.Count - 1
				If _cancelRequested Then Exit For
				file = folder.Files(j)
				' Part 0 is copied first, then parts 1 onward, with a cancel check before each
				' further part.
				CopyFile(item, file, 0, targetDir)
				For k = 1 To file.PartCount() - 1
					If _cancelRequested Then Exit Sub
					CopyFile(item, file, k, targetDir)
				Next
			Next
		End If
	End Sub

	''' <summary>
	''' Body of the copy worker. Errors anywhere from the scan wait to the last file are caught and
	''' only their message is kept, so the end-of-copy UI steps below always run.
	''' </summary>
	Private Sub RunCopy()
		Dim errorMessage As String = String.Empty

		Try
		' Asks the engine's scan to stop, then polls every 100 ms until its thread reference is
		' cleared, so the totals and the copy see a settled tree.
		_engine.StopScan = True

		While _engine.ScanThread IsNot Nothing
			Thread.Sleep(100)
		End While

		CountSelected(_engine.GetRoot())
		Logger.Write(StringTable.GetString(-1552300150), ByteFormatter.Format(_totalBytes), _totalFiles, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

		' Invoke blocks this worker until the UI thread has set the totals label, which shows
		' _destinationRoot before it is normalized.
		Application.Current.Dispatcher.Invoke(Sub()
												 TotalsLabel.Content = String.Format(StringTable.GetString(-1552300745), _totalFiles, ByteFormatter.Format(_totalBytes), _destinationRoot)
											 End Sub)

		_destinationRoot = GcStats.NormalizePath(_destinationRoot)

		' Clearing Cleanup's created-directory and name tables keeps names from an earlier run
		' from forcing renames in this one.
		Cleanup.CreatedDirectories.Clear()
		Cleanup.NamesByDirectory.Clear()

		Cleanup.CreateDirectory(_destinationRoot)

		CopyFolder(_engine.GetRoot(), _destinationRoot)
		Catch ex As Exception
			errorMessage = ex.Message
		End Try

		' Status is refreshed unless OnDeactivate has marked the engine deactivated.
		If Not _engine.IsDeactivated Then _engine.UpdateStatus()

		' Back on the UI thread: shows any caught error, switches to the results view and enables
		' the report group.
		Application.Current.Dispatcher.Invoke(Sub()
												 If errorMessage <> String.Empty Then
													 System.Windows.MessageBox.Show(StringTable.GetString(-1552301849) + Environment.NewLine + errorMessage, StringTable.GetString(-1552382130), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Hand)
												 End If
												 ResultsPanel.Visibility = Windows.Visibility.Visible
												 AdvancedPanel.Visibility = Windows.Visibility.Collapsed
												 _binder.GetReportGroup().IsEnabled = True
											 End Sub)
		' Clearing the reference lets CanClose return True once the engine threads are gone too.
		_workerThread = Nothing
	End Sub

#End Region

#Region "GUI"

	''' <summary>
	''' The engine is signalled before Paused is cleared.
	''' </summary>
	Friend Sub ResumeCopy()
		_engine.Signal()
		_engine.Paused = False
	End Sub

	Friend Sub PauseCopy()
		_engine.Paused = True
	End Sub

	Private Sub OnCopyStarted()

		_binder.GetCancelButton().IsEnabled = False
		_binder.GetSaveButton().IsEnabled = True

		ProgressPanel.Visibility = Windows.Visibility.Collapsed
		ResultsPanel.Visibility = Windows.Visibility.Visible

		' Setting ItemsSource to Nothing first makes SourceTree rebuild from the root's folders
		' even when the same collection is assigned again.
		SourceTree.ItemsSource = Nothing
		SourceTree.ItemsSource = _engine.GetRoot().Folders

		_engine.UpdateStatus()

		Logger.Write(StringTable.GetString(-1552300200), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

	End Sub

	''' <summary>
	''' Reverses OnCopyStarted's button and panel states and resets the step bar and text.
	''' </summary>
	Private Sub OnCopyFinished()

		_binder.GetCancelButton().IsEnabled = True
		_binder.GetSaveButton().IsEnabled = False

		ProgressPanel.Visibility = Windows.Visibility.Visible
		ResultsPanel.Visibility = Windows.Visibility.Collapsed

		StepProgress.Value = 0
		StepProgress.IsIndeterminate = False

		StepText.Text = String.Empty

		Logger.Write(StringTable.GetString(-1552300214), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

	End Sub

	''' <summary>
	''' Works like OnCopyStarted, but also disables save and sets a tip giving the reason.
	''' </summary>
	Private Sub OnCopyDisabled()

		_binder.GetCancelButton().IsEnabled = False
		_binder.GetSaveButton().IsEnabled = False

		_binder.GetSaveTip().DisableReason = StringTable.GetString(-1552300171)

		ProgressPanel.Visibility = Windows.Visibility.Collapsed
		ResultsPanel.Visibility = Windows.Visibility.Visible

		' ItemsSource is cleared first so the tree rebuilds, as in OnCopyStarted.
		SourceTree.ItemsSource = Nothing
		SourceTree.ItemsSource = _engine.GetRoot().Folders

		_engine.UpdateStatus()

	End Sub

	''' <summary>
	''' Throttled progress report callable from any thread: calls less than one second after the
	''' last accepted one are dropped, not queued. An accepted call sets StepText with or without
	''' the detail and sets StepProgress: a negative fraction makes the bar indeterminate, and any
	''' other fraction is scaled by 1000, so 0.25 gives 250. Invoke makes the caller wait for the UI
	''' update.
	''' </summary>
	Friend Sub ReportProgress(ByVal itemName As String, ByVal detail As String, ByVal fraction As Double)
		Dim throttle As ExportTotals = _throttle
		Dim interval As Double = 1
		Dim now As DateTime
		Dim elapsed As TimeSpan
		Dim due As Boolean

		now = DateTime.UtcNow
		elapsed = now.Subtract(throttle.LastUpdate)
		If elapsed.TotalSeconds >= interval Then
			throttle.LastUpdate = DateTime.UtcNow
			due = True
		Else
			due = False
		End If

		If due Then
			If detail Is Nothing Then detail = String.Empty

			Application.Current.Dispatcher.Invoke(Sub()
													 If detail = String.Empty Then
														 StepText.Text = String.Format(StringTable.GetString(-1552301915), itemName)
													 Else
														 StepText.Text = String.Format(StringTable.GetString(-1552302000), itemName, detail)
													 End If

													 If fraction < 0 Then
														 StepProgress.Value = 0
														 StepProgress.IsIndeterminate = True
													 Else
														 StepProgress.IsIndeterminate = False
														 StepProgress.Value = fraction * 1000
													 End If
												 End Sub)
		End If
	End Sub

	''' <summary>
	''' Runs on the UI thread every second. The overall text takes the first case that holds: scan
	''' complete (bar full), paused, no current name (formatted fraction), then the current name.
	''' </summary>
	Private Sub OnTimerTick(ByVal sender As Object, ByVal e As EventArgs)

		Dim overallText As String
		If _engine.ScanComplete Then
			overallText = StringTable.GetString(-1552300228)
			OverallProgress.Value = OverallProgress.Maximum
		ElseIf _engine.Paused Then
			overallText = StringTable.GetString(-1552300246)
		ElseIf _engine.GetCurrentName() = String.Empty Then
			overallText = String.Format(StringTable.GetString(-1552300833), _engine.GetOverallFraction())
			OverallProgress.Value = _engine.GetOverallFraction() * OverallProgress.Maximum
		Else
			overallText = String.Format(StringTable.GetString(-1552300857), _engine.GetCurrentName())
			OverallProgress.Value = _engine.GetOverallFraction() * OverallProgress.Maximum
		End If

		If CStr(OverallLabel.Content) <> overallText Then
			OverallLabel.Content = overallText
		End If

		Dim i As Integer
		Dim currentText As String
		' The current-file text and the file bar change only once the scan is complete;
		' ActiveNames is joined under its own lock.
		If _engine.ScanComplete Then
			If _engine.Paused Then
				currentText = StringTable.GetString(-1552300246)
			Else
				SyncLock _engine.ActiveNames
					currentText = String.Format(StringTable.GetString(-1552300820), String.Join(StringTable.GetString(-1552377703), _engine.ActiveNames), _engine.GetFileFraction())
				End SyncLock
			End If

			If CStr(CurrentFileLabel.Content) <> currentText Then
				CurrentFileLabel.Content = currentText
			End If

			FileCountProgress.Value = _engine.GetFileFraction() * OverallProgress.Maximum
		End If

		Dim changed As Boolean = False
		Dim percent As Double
		Dim percentText As String
		Dim matchedRatio As Double
		Dim validRatio As Double
		Dim progress As Double
		Dim progressText As String

		' Uses Or rather than OrElse, so every entry updates its message even after one has
		' already changed.
		For i = 0 To _statusItems.Count - 1
			Dim entry As FileEntry = _statusItems(i)
			changed = changed Or entry.UpdateMessage()
		Next

		If changed Then
			AppState.RefreshView(ItemList)
		End If

		If _engine.ScanDone Then
			_binder.GetScanProgress().Visibility = Windows.Visibility.Collapsed
			_binder.GetProgressStatusLabel().Content = StringTable.GetString(-1552300914)
		Else
			' The scan percent is processed items over total items, or 0 when the total is 0; for
			' example 30 of 120 gives 0.25. The bar moves only when the text changes.
			percent = 0
			If _engine.TotalItems > 0 Then
				percent = _engine.ProcessedItems / _engine.TotalItems
			End If
			percentText = String.Format(StringTable.GetString(-1552300880), percent)

			If _binder.GetProgressStatusLabel().Content.ToString() <> percentText Then
				_binder.GetProgressStatusLabel().Content = percentText
				_binder.GetScanProgress().Value = percent * _binder.GetScanProgress().Maximum
			End If
		End If

		' Matched share of processed items and valid share of matched items, each 0 when its
		' divisor is 0.
		matchedRatio = 0
		validRatio = 0
		If _engine.ProcessedItems > 0 Then
			matchedRatio = _engine.MatchedItems / _engine.ProcessedItems
		End If
		If _engine.MatchedItems > 0 Then
			validRatio = _engine.ValidItems / _engine.MatchedItems
		End If

		_binder.GetProgressTitleLabel().Content = String.Format(StringTable.GetString(-1552300891), _engine.ValidItems, validRatio, _engine.MatchedItems)
		_binder.GetProgressPercentLabel().Content = String.Format(StringTable.GetString(-1552300990), _engine.MatchedItems, matchedRatio, _engine.ProcessedItems)

		' Copy progress is the smaller of the file ratio and the byte ratio, so 3 of 10 files with
		' 600 of 1000 bytes gives 0.3. Nothing is shown until CountSelected has found both files
		' and bytes.
		If _totalFiles > 0 AndAlso _totalBytes > 0 Then
			progress = Math.Min(_failedFiles / _totalFiles, _copiedBytes / _totalBytes)
			progressText = String.Format(StringTable.GetString(-1552300880), progress)

			If PercentLabel.Content.ToString() <> progressText Then
				PercentLabel.Content = progressText
				CopyProgress.Value = progress * CopyProgress.Maximum
			End If

			CopiedLabel.Content = String.Format(StringTable.GetString(-1552301030), _failedFiles, ByteFormatter.Format(_copiedBytes))
			PathLabel.Content = _currentFileName.Replace(StringTable.GetString(-1552369646), StringTable.GetString(-1552301003))
		End If
	End Sub

#End Region

#Region "Events"

	''' <summary>
	''' Unbinds the previous folder, then fills StatsList from the new one and binds it; a null
	''' selection leaves the list empty.
	''' </summary>
	Private Sub SourceTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
		If _selectedFolder IsNot Nothing Then _selectedFolder.SetBindings(False)

		_selectedFolder = DirectCast(SourceTree.SelectedItem, FolderNode)

		StatsList.Items.Clear()
		If _selectedFolder IsNot Nothing Then
			For Each line As StatLine In _selectedFolder.Stats
				StatsList.Items.Add(line)
			Next
			_selectedFolder.SetBindings(True)
		End If
	End Sub

	''' <summary>
	''' All four mode toggles are first disabled and unchecked, so an empty selection leaves them
	''' off. A SourceFile selects its owner file at the part's index, which must be found; a
	''' RecoveredFile selects part 0. Each toggle is then enabled by its bit in the available modes,
	''' and checked only if it equals the current mode.
	''' </summary>
	Private Sub OptionTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
		CopyOptions.Reset()
		_binder.GetAllItemsToggle().IsEnabled = False
		_binder.GetCheckedItemsToggle().IsEnabled = False
		_binder.GetUncheckedItemsToggle().IsEnabled = False
		_binder.GetMixedItemsToggle().IsEnabled = False
		_binder.GetAllItemsToggle().IsChecked = False
		_binder.GetCheckedItemsToggle().IsChecked = False
		_binder.GetUncheckedItemsToggle().IsChecked = False
		_binder.GetMixedItemsToggle().IsChecked = False

		If e.NewValue IsNot Nothing Then
			Dim file As RecoveredFile = Nothing
			Dim partIndex As Integer = 0
			If TypeOf e.NewValue Is SourceFile Then
				Dim part As SourceFile = DirectCast(e.NewValue, SourceFile)
				file = part.Owner
				partIndex = file.IndexOf(part)
				Trace.Assert(partIndex >= 0)
			Else
				file = DirectCast(e.NewValue, RecoveredFile)
			End If

			CopyOptions.SetSelection(file, partIndex)

			_binder.GetAllItemsToggle().IsEnabled = (CopyOptions.GetAvailableModes() And Global.CopyOptions.CopyOptionFlag.All) <> 0
			_binder.GetCheckedItemsToggle().IsEnabled = (CopyOptions.GetAvailableModes() And Global.CopyOptions.CopyOptionFlag.Checked) <> 0
			_binder.GetUncheckedItemsToggle().IsEnabled = (CopyOptions.GetAvailableModes() And Global.CopyOptions.CopyOptionFlag.Unchecked) <> 0
			_binder.GetMixedItemsToggle().IsEnabled = (CopyOptions.GetAvailableModes() And Global.CopyOptions.CopyOptionFlag.Mixed) <> 0

			_binder.GetAllItemsToggle().IsChecked = (CopyOptions.GetMode() = Global.CopyOptions.CopyOptionFlag.All)
			_binder.GetCheckedItemsToggle().IsChecked = (CopyOptions.GetMode() = Global.CopyOptions.CopyOptionFlag.Checked)
			_binder.GetUncheckedItemsToggle().IsChecked = (CopyOptions.GetMode() = Global.CopyOptions.CopyOptionFlag.Unchecked)
			_binder.GetMixedItemsToggle().IsChecked = (CopyOptions.GetMode() = Global.CopyOptions.CopyOptionFlag.Mixed)
		End If
	End Sub

	''' <summary>
	''' The options, export, refresh, report and display groups are usable only while the results
	''' are visible.
	''' </summary>
	Private Sub ResultsPanel_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
		_binder.GetOptionsGroup().IsEnabled = ResultsPanel.IsVisible
		_binder.GetExportButton().IsEnabled = ResultsPanel.IsVisible
		_binder.GetRefreshButton().IsEnabled = ResultsPanel.IsVisible
		_binder.GetReportGroup().IsEnabled = ResultsPanel.IsVisible
		_binder.GetDisplayGroup().IsEnabled = ResultsPanel.IsVisible
	End Sub

	Private Sub AdvancedPanel_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
		_binder.GetCopyGroup().IsEnabled = AdvancedPanel.IsVisible
		_binder.GetFileGroup().IsEnabled = Not AdvancedPanel.IsVisible

		' The save tip's reason is stashed when AdvancedPanel appears and put back when it hides;
		' the export and refresh tips are set only when it shows.
		If AdvancedPanel.IsVisible Then
			_savedDisableReason = _binder.GetSaveTip().DisableReason
			_binder.GetSaveTip().DisableReason = StringTable.GetString(-1552301010)
		Else
			_binder.GetSaveTip().DisableReason = _savedDisableReason
		End If

		If AdvancedPanel.IsVisible Then
			_binder.GetExportTip().DisableReason = StringTable.GetString(-1552300603)
			_binder.GetRefreshTip().DisableReason = StringTable.GetString(-1552300603)
		End If

	End Sub

	Private Sub ProgressPanel_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
		' Only showing the panel sets these tips; hiding it leaves them as they are.
		If ProgressPanel.IsVisible Then
			_binder.GetExportTip().DisableReason = StringTable.GetString(-1552300566)
			_binder.GetRefreshTip().DisableReason = StringTable.GetString(-1552300566)
		End If
	End Sub

	''' <summary>
	''' Rebuilds StatsList from the selected folder's Stats after a checkbox click, without
	''' rebinding the folder.
	''' </summary>
	Private Sub CheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		StatsList.Items.Clear()
		If _selectedFolder IsNot Nothing Then
			For Each line As StatLine In _selectedFolder.Stats
				StatsList.Items.Add(line)
			Next
		End If
	End Sub

#End Region

End Class
End Namespace
