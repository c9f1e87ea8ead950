' Represents a directory in a checkable tree of subdirectories and files, built on CheckGroup.
' CollectStatistics walks the tree, with subdirectories in parallel, adding each directory's item
' counts and byte sizes into shared totals, and Stats turns one such walk into display rows.
' ApplyCheckedState pushes a checked or unchecked value down to every file and subdirectory and
' resets this node's child counters; only the outermost call notifies the parent. SortTree and
' ResetCounts walk the same tree to order children by name and to return every node to unchecked.
Namespace App.Layout
Public Class DirectoryNode
    Inherits CheckGroup

    ''' <summary>
    ''' Exposed unchanged through DisplaySubdirs and DisplayFiles. SortTree replaces both list
    ''' instances, so anything still holding the old list sees the unsorted order.
    ''' </summary>
    Friend Subdirectories As New List(Of DirectoryNode)
    Friend Files As New List(Of FileEntry)
    Public Sub New(ByVal source As CopySource)
        MyBase.New(source)
        InitializeState(True)
    End Sub

    ''' <summary>
    ''' Adds this directory and everything below it into the five ByRef totals with Interlocked, so
    ''' a parent can pass the same variables to many children at once. Children add into this call's
    ''' locals in parallel. Parallel.For returns only after all of them finish, so the plain
    ''' additions for this directory's own items do not race with them. Each item of each FileEntry
    ''' counts as one file, and only items whose IsChecked is True count as checked.
    ''' </summary>
    Friend Sub CollectStatistics(ByRef directoryCount As Int64, ByRef totalFiles As Int64, ByRef totalSize As Int64, ByRef checkedFiles As Int64, ByRef checkedSize As Int64)
        Dim folderCount As Int64
        Dim fileCount As Int64
        Dim fileLength As Int64
        Dim selfOrCh As Int64
        Dim yourselfOrCh As Int64

        ' Counts this directory itself. For example, a directory with two leaf subdirectories ends
        ' with 1 plus the 2 added from folderCount, so 3.
        Call System.Threading.Interlocked.Increment(directoryCount)
        folderCount = 0
        fileCount = 0
        fileLength = 0
        selfOrCh = 0
        yourselfOrCh = 0
        Parallel.For(0, Subdirectories.Count, Sub(index As Integer)
                                                  Subdirectories(index).CollectStatistics(folderCount, fileCount, fileLength, selfOrCh, yourselfOrCh)
                                              End Sub)
        For fileIndex As Integer = 0 To Files.Count - 1
            Dim fileInfo As FileEntry = Files(fileIndex)
            For itemIndex As Integer = 0 To fileInfo.GetItemCount() - 1
                Dim item As TestResultItem = fileInfo.GetItem(itemIndex)
                fileLength += item.GetSizeBytes()
                fileCount += 1
                If item.IsChecked.GetValueOrDefault() Then
                    yourselfOrCh += item.GetSizeBytes()
                    selfOrCh += 1
                End If
            Next itemIndex
        Next fileIndex
        System.Threading.Interlocked.Add(totalFiles, fileCount)
        System.Threading.Interlocked.Add(totalSize, fileLength)
        System.Threading.Interlocked.Add(checkedFiles, selfOrCh)
        System.Threading.Interlocked.Add(checkedSize, yourselfOrCh)
        System.Threading.Interlocked.Add(directoryCount, folderCount)
    End Sub

    Public Property Stats As System.Collections.Generic.List(Of StatItem)
        Get
            Dim count As Int64 = 0
            Dim skipped As Int64, length As Int64, chosen_but_skipped As Int64, chosen_but_skipped_length As Int64
            ' Arguments are positional: count gets directories, chosen_but_skipped the item count,
            ' length the total bytes, chosen_but_skipped_length the checked item count, and
            ' skipped the checked bytes.
            CollectStatistics(count, chosen_but_skipped, length, chosen_but_skipped_length, skipped)
            ' Counts are formatted as numbers, and the two byte totals go through
            ' SizeFormatter.FormatSize.
            Return New List(Of StatItem)({New StatItem(Strings.GetText(1821455133), count.ToString(Strings.GetText(1821455211))), New StatItem(Strings.GetText(1821455216), chosen_but_skipped.ToString(Strings.GetText(1821455211))), New StatItem(Strings.GetText(1821455182), SizeFormatter.FormatSize(length)), New StatItem(Strings.GetText(1821455199), chosen_but_skipped_length.ToString(Strings.GetText(1821455211))), New StatItem(Strings.GetText(1821454504), SizeFormatter.FormatSize(skipped))})
        End Get
        Set(ByVal value As System.Collections.Generic.List(Of StatItem))
            ' Assigning any value throws.
            Throw New InvalidOperationException
        End Set
    End Property

    Public Property DisplaySubdirs As System.Collections.IList
        Get
            Return Subdirectories
        End Get
        Set(ByVal value As System.Collections.IList)
            Throw New InvalidOperationException
        End Set
    End Property

    Public Property DisplayFiles As System.Collections.IList
        Get
            Return Files
        End Get
        Set(ByVal value As System.Collections.IList)
            Throw New InvalidOperationException
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return String.Format(Strings.GetText(1821454468), GetName(), Subdirectories.Count, Files.Count)
    End Function

    ''' <summary>
    ''' The setter brackets ApplyCheckedState with assertions that no child counter has gone
    ''' negative.
    ''' </summary>
    Public Overrides Property IsChecked As Boolean?
        Set(ByVal value As Boolean?)
            Call System.Diagnostics.Trace.Assert(CheckedChildren >= 0)
            Call System.Diagnostics.Trace.Assert(UncheckedChildren >= 0)
            Call System.Diagnostics.Trace.Assert(MixedChildren >= 0)
            ApplyCheckedState(value)
            Call System.Diagnostics.Trace.Assert(CheckedChildren >= 0)
            Call System.Diagnostics.Trace.Assert(UncheckedChildren >= 0)
            Call System.Diagnostics.Trace.Assert(MixedChildren >= 0)
        End Set
        Get
            Return CheckedState
        End Get
    End Property
    ''' <summary>
    ''' Null is rejected, and an unchanged value returns at once. Otherwise every direct child is
    ''' counted as checked or unchecked, and each file and subdirectory is set recursively.
    ''' UpdateDepth tracks nesting: only the outermost call records the start time, logs the elapsed
    ''' seconds and notifies the parent group, so a subtree change reaches the parent once rather
    ''' than once per descendant.
    ''' </summary>
    Friend Overrides Sub ApplyCheckedState(ByVal value As Global.System.Nullable(Of Boolean))

        If Not value.HasValue Then
            Throw New InvalidOperationException(Strings.GetText(1821454573))
        End If

        If value.Equals(IsChecked) Then
            Return
        End If
        Dim oldState As Boolean? = CheckedState

        Call System.Diagnostics.Trace.Assert(CheckedChildren >= 0)
        Call System.Diagnostics.Trace.Assert(UncheckedChildren >= 0)
        Call System.Diagnostics.Trace.Assert(MixedChildren >= 0)
        Dim StartBenchmark As Date
        If CheckableItemBase.UpdateDepth = 0 Then
            StartBenchmark = Now
        End If
        CheckedValue = value.Value
        CheckedChildren = 0
        UncheckedChildren = 0
        MixedChildren = 0
        If value Then
            ' All direct children take the same value, so one counter holds them all and the mixed
            ' count stays zero.
            CheckedChildren = Subdirectories.Count + Files.Count
        Else
            UncheckedChildren = Subdirectories.Count + Files.Count
        End If
        CheckableItemBase.UpdateDepth += 1
        For index As Integer = 0 To Files.Count - 1
            Files(index).ApplyCheckedState(value)
        Next
        For index As Integer = 0 To Subdirectories.Count - 1
            Subdirectories(index).ApplyCheckedState(value)
        Next
        CheckableItemBase.UpdateDepth -= 1
        If CheckableItemBase.UpdateDepth = 0 Then
            Logger.Log(Strings.GetText(1821454554), Now.Subtract(StartBenchmark).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
        ' CheckedState is written after the children, and the change is announced only when it
        ' differs from the state before the call.
        CheckedState = value
        If Not oldState.Equals(value) Then
            If GetParentGroup() IsNot Nothing AndAlso CheckableItemBase.UpdateDepth = 0 Then
                CType(GetParentGroup(), CheckGroup).NotifyCheckedChanged(oldState, value)
            End If
            If HasPropertyChangedListeners() Then
                OnPropertyChanged(Strings.GetText(1821453785))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each child sorts only its own lists, so the parallel iterations share no list.
    ''' </summary>
    Friend Sub SortTree()
        SortByName(Subdirectories)
        SortByName(Files)
        Parallel.For(0, Subdirectories.Count, Sub(index As Integer)
                                                  Subdirectories(index).SortTree()
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Array.Sort uses the names as keys and permutes the index array along with them; the new list
    ''' is built from those indices and assigned back through ByRef. The sort is not stable, so
    ''' entries with equal names may come out in any order. Lists with fewer than two entries are
    ''' left as they are.
    ''' </summary>
    Private Sub SortByName(Of T As CheckGroup)(ByRef list As List(Of T))
        If list IsNot Nothing AndAlso list.Count >= 2 Then
            Dim names() As String
            Dim sort() As Integer
            Dim ordered As List(Of T)
            ReDim names(0 To list.Count - 1)
            ReDim sort(0 To list.Count - 1)
            For index As Integer = 0 To list.Count - 1
                names(index) = list(index).GetName()
                sort(index) = index
            Next index
            Array.Sort(names, sort)
            ordered = New List(Of T)(list.Count)
            For index As Integer = 0 To sort.Length - 1
                ordered.Add(list(sort(index)))
            Next index
            list = ordered
        End If
    End Sub


    ''' <summary>
    ''' Returns this node and everything below it to unchecked, with every direct child counted as
    ''' unchecked. Files and subdirectories are reset in parallel.
    ''' </summary>
    Friend Sub ResetCounts()
        UncheckedChildren = Files.Count + Subdirectories.Count
        MixedChildren = 0
        CheckedChildren = 0
        CheckedState = New Boolean?(False)
        CheckedValue = False
        Parallel.For(0, Files.Count, Sub(index As Integer)
                                         Files(index).ResetState()
                                     End Sub)

        Parallel.For(0, Subdirectories.Count, Sub(index As Integer)
                                                  Subdirectories(index).ResetCounts()
                                              End Sub)
    End Sub
    ''' <summary>
    ''' Reaches only the files directly in this directory, not those in subdirectories, and leaves
    ''' this node's child counters as they are.
    ''' </summary>
    Friend Sub SetFilesChecked(value As Boolean)
        For index As Integer = 0 To Files.Count - 1
            Files(index).SetItemsChecked(value)
        Next
    End Sub
End Class
End Namespace
