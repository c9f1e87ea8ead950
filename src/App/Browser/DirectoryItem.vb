' Models one directory node in a checkable browser tree: it holds child directory and file lists
' and exposes name-sorted views of them for binding. Setting IsChecked goes through
' ApplyCheckedState, which pushes the new value to every file and then recurses into every
' subdirectory. A shared counter on CheckableNode tells the outermost call apart from nested ones,
' so only that call times the whole pass and writes it to FileLog. Changes to either child list
' are routed to bmq.
Imports System.ComponentModel
Imports System.Windows.Data

Namespace App.Browser
Public Class DirectoryItem
	Inherits FileSystemEntry

	Friend ReadOnly Subdirectories As ObservableList(Of DirectoryItem)
	Friend ReadOnly Files As ObservableList(Of FileEntry)
	Private filesSource As CollectionViewSource
	Private subdirectoriesSource As CollectionViewSource
	''' <summary>
	''' Shared by both views so subdirectories and files are sorted by the same property in
	''' ascending order.
	''' </summary>
	Private Shared nameSort As SortDescription

	Shared Sub New()
		nameSort = New SortDescription(ResourceStrings.bgu(1135300701), ListSortDirection.Ascending)
	End Sub

	Public Sub New(context As ShellContext)
		MyBase.New(context)
		Subdirectories = New ObservableList(Of DirectoryItem)()
		Files = New ObservableList(Of FileEntry)()
		filesSource = Nothing
		subdirectoriesSource = Nothing
		bmh = True
		AddHandler Files.CollectionChanged, AddressOf bmq
		AddHandler Subdirectories.CollectionChanged, AddressOf bmq
	End Sub

	Public Property DisplaySubdirs As ICollectionView
		Get
			' The view is built on first read and reused afterwards; Refresh applies the sort
			' before the view is returned.
			If subdirectoriesSource Is Nothing Then
				subdirectoriesSource = New CollectionViewSource()
				subdirectoriesSource.Source = Subdirectories
				subdirectoriesSource.SortDescriptions.Add(nameSort)
				subdirectoriesSource.View.Refresh()
			End If
			Return subdirectoriesSource.View
		End Get
		Set
			' The view is read-only, so any attempt to assign it throws.
			Throw New InvalidOperationException()
		End Set
	End Property

	Public Property DisplayFiles As ICollectionView
		Get
			If filesSource Is Nothing Then
				filesSource = New CollectionViewSource()
				filesSource.Source = Files
				filesSource.SortDescriptions.Add(nameSort)
				filesSource.View.Refresh()
			End If
			Return filesSource.View
		End Get
		Set
			Throw New InvalidOperationException()
		End Set
	End Property

	Public Overrides Function ToString() As String
		' For a directory with 2 subdirectories and 5 files this gives the text from
		' __n2925734602fe230bc5b11167 followed by " (2 subdirectories, 5 files)".
		Return $"{__n2925734602fe230bc5b11167()} ({Subdirectories.Count} subdirectories, {Files.Count} files)"
	End Function

	Public Overrides Property IsChecked As Boolean?
		Get
			Return MyBase.IsChecked
		End Get
		Set(value As Boolean?)
			ApplyCheckedState(value)
		End Set
	End Property

	Friend Overrides Sub ApplyCheckedState(value As Boolean?)
		' A directory can only be set to checked or unchecked; a null (indeterminate) value
		' throws.
		If Not value.HasValue Then
			Throw New InvalidOperationException(ResourceStrings.bgu(1135300704))
		End If

		' Assigning the current value returns at once, so the recursion below never runs.
		If value.Equals(IsChecked) Then
			Return
		End If

		' bmm keeps the state before the change so the check at the end can tell whether it really
		' changed.
		bmm = IsChecked

		Dim started As DateTime
		' Only the outermost call, with the shared counter at zero, records a start time; nested
		' calls leave it unset and never read it.
		If CheckableNode.bmn = 0 Then
			started = Now
		End If

		bmi = value.Value
		bmk = 0
		bmj = 0
		bml = 0
		' With 3 subdirectories and 4 files, checking sets bmk to 7 and bmj to 0; unchecking sets
		' bmj to 7 and bmk to 0.
		If value.GetValueOrDefault() Then
			bmk = Subdirectories.Count + Files.Count
		Else
			bmj = Subdirectories.Count + Files.Count
		End If

		' Raising the counter before recursing makes every nested call see a non-zero value, so
		' they skip timing and logging.
		CheckableNode.bmn += 1

		For i As Integer = 0 To Files.Count - 1
			Files(i).ApplyCheckedState(value)
		Next

		For i As Integer = 0 To Subdirectories.Count - 1
			Subdirectories(i).ApplyCheckedState(value)
		Next

		CheckableNode.bmn -= 1

		' Back at zero means the whole tree pass is done, so the elapsed seconds for it are logged
		' once.
		If CheckableNode.bmn = 0 Then
			Dim text As String = ResourceStrings.bgu(1135300657)
			Dim seconds As Double = Now.Subtract(started).TotalSeconds
			If FileLog.cll Then
				Try
					SyncLock FileLog.clo
						Dim line As String
						Try
							Dim uptime As TimeSpan = DateTime.Now.Subtract(FileLog.clq)
							Dim prefix As String = String.Empty
							If FileLog.clm Then
								prefix = String.Format(ResourceStrings.bgu(1135296186), New Object() {uptime.Days, uptime.Hours, uptime.Minutes, uptime.Seconds, uptime.Milliseconds, System.Threading.Thread.CurrentThread.ManagedThreadId})
							End If
							' The elapsed seconds are the first format argument, and nine Nothing
							' placeholders fill the rest.
							line = prefix & String.Format(text, New Object() {seconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing})
						Catch ex As Exception
							' If formatting fails, the line instead records the exception message,
							' the template and the stack trace.
							line = String.Format(ResourceStrings.bgu(1135296327), ex.Message, text, ex.StackTrace)
						End Try
						FileLog.cln.WriteLine(line)
					End SyncLock
				Catch ex As Exception
				End Try
			End If
		End If

		' bmp is called only if the state really changed and either the recursion has unwound or
		' bmh is set.
		If (CheckableNode.bmn <= 0 OrElse bmh) AndAlso Not bmm.Equals(IsChecked) Then
			bmp(ResourceStrings.bgu(1135306081))
		End If
	End Sub

	''' <summary>
	''' Unlike ApplyCheckedState this calls gww only on the direct files: it does not recurse or
	''' touch the shared counter.
	''' </summary>
	Friend Sub ApplyToFiles(value As Boolean)
		For i As Integer = 0 To Files.Count - 1
			Files(i).gww(value)
		Next
	End Sub
End Class
End Namespace
