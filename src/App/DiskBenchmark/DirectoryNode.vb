' Models one folder in a scanned tree as a TreeNode with lists of child folders and files, and
' keeps its check state and its counts of checked, unchecked and mixed children. CollectStats
' walks the subtree, running child folders in parallel, to build the Stats list that the read-only
' display properties expose. SetCheckedState pushes a definite state down to every descendant and,
' only at the outermost call, reports the change to the parent. Compact sorts each level by name
' and can drop redundant zero-size file entries before recursing into child folders.
Imports System.Threading

Namespace App.DiskBenchmark
Public Class DirectoryNode : Inherits TreeNode

    Friend Subdirs As New List(Of DirectoryNode)
    Friend Files As New List(Of FileNode)

    Public Sub New(ByVal context As TreeContext)
        MyBase.New(context)
        ' Turns on notification so the property-changed call in SetCheckedState is raised for this
        ' node.
        SetNotifyEnabled(True)
    End Sub

    ''' <summary>
    ''' Counts this folder plus everything below it and adds the totals into the caller's variables;
    ''' fileCount counts every item of every file, not FileNode objects.
    ''' </summary>
    Friend Sub CollectStats(ByRef directoryCount As Long, ByRef fileCount As Long, ByRef totalSize As Long, ByRef checkedFileCount As Long, ByRef checkedSize As Long)
        ' Interlocked is needed because sibling folders call this in parallel against the same
        ' parent locals.
        Interlocked.Increment(directoryCount)
        Dim subDirectoryCount = 0L
        Dim subFileCount = 0L
        Dim subTotalSize = 0L
        Dim subCheckedFileCount = 0L
        Dim subCheckedSize = 0L
        ' Each child adds into these locals, which the lambda captures, and the sums are passed up
        ' once below.
        Parallel.For(0, Subdirs.Count,
        Sub(ByVal index As Integer)
            Subdirs(index).CollectStats(subDirectoryCount, subFileCount, subTotalSize, subCheckedFileCount, subCheckedSize)
        End Sub)

        For fileIndex = 0 To Files.Count - 1
            Dim file = Files(fileIndex)
            For itemIndex = 0 To file.GetItemCount() - 1
                Dim item = file.GetItem(itemIndex)
                subTotalSize += item.GetSize()
                subFileCount += 1
                If item.IsChecked Then
                    subCheckedSize += item.GetSize()
                    subCheckedFileCount += 1
                End If
            Next
        Next

        Interlocked.Add(directoryCount, subDirectoryCount)
        Interlocked.Add(fileCount, subFileCount)
        Interlocked.Add(totalSize, subTotalSize)
        Interlocked.Add(checkedFileCount, subCheckedFileCount)
        Interlocked.Add(checkedSize, subCheckedSize)
    End Sub
    ''' <summary>
    ''' Each read walks the whole subtree again; the setter throws, so the property is effectively
    ''' read-only.
    ''' </summary>
    Public Property Stats As List(Of StatItem)
        Get
            Dim fileCount = 0L
            Dim totalSize = 0L
            Dim checkedFileCount = 0L
            Dim checkedSize = 0L
            Dim directoryCount = 0L
            CollectStats(directoryCount, fileCount, totalSize, checkedFileCount, checkedSize)
            Return New List(Of StatItem) From {New StatItem(ResourceStrings.dyq(726980235), directoryCount.ToString(ResourceStrings.dyq(726980249))), New StatItem(ResourceStrings.dyq(726980240), fileCount.ToString(ResourceStrings.dyq(726980249))), New StatItem(ResourceStrings.dyq(726979966), SizeFormatter.FormatSize(totalSize)), New StatItem(ResourceStrings.dyq(726979917), checkedFileCount.ToString(ResourceStrings.dyq(726980249))), New StatItem(ResourceStrings.dyq(726979928), SizeFormatter.FormatSize(checkedSize))}
        End Get
        Set
            Throw New InvalidOperationException
        End Set
    End Property

    ''' <summary>
    ''' Returns the live Subdirs list typed as IList, not a copy; assigning to the property throws.
    ''' </summary>
    Public Property DisplaySubdirs As System.Collections.IList
        Get
            Return Subdirs
        End Get
        Set
            Throw New InvalidOperationException
        End Set
    End Property
    Public Property DisplayFiles As System.Collections.IList
        Get
            Return Files
        End Get
        Set
            Throw New InvalidOperationException
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return String.Format(ResourceStrings.dyq(726979876), GetName(), Subdirs.Count, Files.Count)
    End Function
    ''' <summary>
    ''' The assertions around the call check that no child count has gone negative, before or after
    ''' the change.
    ''' </summary>
    Public Overrides Property IsChecked As Boolean?
        Get
            Return CheckedState
        End Get
        Set(ByVal value As Boolean?)
            Trace.Assert(CheckedCount >= 0)
            Trace.Assert(UncheckedCount >= 0)
            Trace.Assert(MixedCount >= 0)

            SetCheckedState(value)

            Trace.Assert(CheckedCount >= 0)
            Trace.Assert(UncheckedCount >= 0)
            Trace.Assert(MixedCount >= 0)
        End Set
    End Property
    ''' <summary>
    ''' Pushes a definite state down the subtree and resets this folder's child counts to match.
    ''' </summary>
    Friend Overrides Sub SetCheckedState(ByVal state As Boolean?)
        ' A folder may not be set to the mixed (Nothing) state directly.
        If Not state.HasValue Then Throw New InvalidOperationException(ResourceStrings.dyq(726979867))
        If Not state.Equals(Me.IsChecked) Then
            Dim oldState = CheckedState

            Trace.Assert(CheckedCount >= 0) : Trace.Assert(UncheckedCount >= 0) : Trace.Assert(MixedCount >= 0)

            ' RecursionGuard.hix is zero only on the outermost call, so timing is captured once
            ' per user action.
            Dim startTime As DateTime : If RecursionGuard.hix = 0 Then startTime = Now

            CheckedValue = state.Value
            ' Keeps CheckedCount + UncheckedCount + MixedCount equal to the number of children,
            ' all in one bucket; for example, 3 files and 2 folders checked gives CheckedCount 5.
            CheckedCount = 0 : UncheckedCount = 0 : MixedCount = 0
            If state Then CheckedCount = Subdirs.Count + Files.Count Else UncheckedCount = Subdirs.Count + Files.Count

            RecursionGuard.hix += 1
            For index = 0 To Files.Count - 1 : Files(index).SetCheckedState(state) : Next
            For index = 0 To Subdirs.Count - 1 : Subdirs(index).SetCheckedState(state) : Next
            RecursionGuard.hix -= 1

            ' After the decrement, depth zero again means this is the outermost call, and its
            ' elapsed seconds are passed to Logger.els.
            If RecursionGuard.hix = 0 Then Logger.els(ResourceStrings.dyq(726980042), Now.Subtract(startTime).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            CheckedState = state
            If Not oldState.Equals(state) Then
                ' Only the top node of a cascade tells its parent, so each parent count changes
                ' once per action.
                If GetParent() IsNot Nothing AndAlso RecursionGuard.hix = 0 Then CType(GetParent(), TreeNode).OnChildCheckedChanged(oldState, state)
                If GetNotifyEnabled() Then NotifyPropertyChanged(ResourceStrings.dyq(726978789))
            End If
        End If
    End Sub

    '''<summary>Sorts the nodes by name.</summary>
    Friend Shared Sub SortByName(Of T As TreeNode)(ByRef nodes As List(Of T))
        ' Replaces the caller's list with a new sorted list instead of sorting in place.
        ' Array.Sort moves order along with names: names b,a,c with order 0,1,2 become a,b,c with
        ' order 1,0,2. Nodes with equal names may come out in any order.
        If nodes Is Nothing OrElse nodes.Count < 2 Then Return
        Dim names(0 To nodes.Count - 1) As String
        Dim order(0 To nodes.Count - 1) As Integer
        For index = 0 To nodes.Count - 1
            names(index) = nodes(index).GetName()
            order(index) = index
        Next
        Array.Sort(names, order)
        Dim sorted As New List(Of T)(nodes.Count)
        For index = 0 To order.Length - 1
            sorted.Add(nodes(order(index)))
        Next
        nodes = sorted
    End Sub
    ''' <summary>
    ''' Works on this folder first and then on each child folder in parallel; each call touches only
    ''' its own lists.
    ''' </summary>
    Friend Sub Compact(ByVal collapse As Boolean)
        SortByName(Subdirs)
        SortByName(Files)

        If collapse Then
            Dim namesToFiles As Dictionary(Of String, List(Of Integer)) = Nothing
            For fileIndex As Integer = 0 To Files.Count - 1
                Dim file = Files(fileIndex)
                ' Within one file, keeps the first zero-size item and drops later ones: sizes
                ' 0,5,0,0 become 0,5.
                If file.GetItemCount() > 1 Then
                    Dim hasZeroSize = False
                    Dim itemIndex = 0
                    While itemIndex < file.GetItemCount()
                        Dim item = file.GetItem(itemIndex)
                        If item.GetSize() = 0 AndAlso hasZeroSize Then
                            file.RemoveItem(itemIndex)
                            'Dont increment since next item gets moved down
                        Else
                            If item.GetSize() = 0 Then hasZeroSize = True 'There is at least one size 0 file
                            itemIndex += 1
                        End If
                    End While
                End If
                ' Files left with one zero-size item are grouped by lower-case name, storing
                ' indices into Files as it stands after sorting.
                If file.GetItemCount() = 1 AndAlso file.GetItem(0).GetSize() = 0 Then
                    'Just one left of this size 0 file. We now allow it to be removed if there is a folder with the same name.
                    If namesToFiles Is Nothing Then namesToFiles = New Dictionary(Of String, List(Of Integer))
                    Dim fileIndices As List(Of Integer) = Nothing
                    If Not namesToFiles.TryGetValue(file.GetName().ToLowerInvariant(), fileIndices) Then
                        fileIndices = New List(Of Integer) : namesToFiles.Add(file.GetName().ToLowerInvariant(), fileIndices)
                    End If

                    fileIndices.Add(fileIndex)
                End If
            Next
            If namesToFiles IsNot Nothing Then
                Dim toRemove As List(Of Integer) = Nothing

                'Associate the subdirs with the files
                For index = 0 To Subdirs.Count - 1
                    Dim fileIndices As List(Of Integer) = Nothing
                    ' A matching child folder name, ignoring case, marks every zero-size file of
                    ' that name for removal.
                    If namesToFiles.TryGetValue(Subdirs(index).GetName().ToLowerInvariant(), fileIndices) Then
                        'This subfolder has at least one file associated with it.
                        If toRemove Is Nothing Then toRemove = New List(Of Integer)
                        toRemove.AddRange(fileIndices)
                        namesToFiles.Remove(Subdirs(index).GetName().ToLowerInvariant())
                    End If
                Next

                'Now all folders with subfolders are accounted for. Remove all but at least 1
                For Each fileIndices In namesToFiles.Values
                    If fileIndices.Count = 1 Then Continue For 'This one is needed
                    ' Of a group with no matching folder, the last index is kept and the rest are
                    ' marked.
                    fileIndices.RemoveAt(fileIndices.Count - 1) 'The last one is not needed. The Removes are in the loop below have to go backwards.
                    If toRemove Is Nothing Then toRemove = New List(Of Integer)
                    toRemove.AddRange(fileIndices)
                Next

                'Remove the files to be removed
                If toRemove IsNot Nothing Then
                    ' The order of removal matters, because each RemoveAt shifts every later index
                    ' in Files down by one.
                    toRemove.Sort(NameComparer.ddu)
                    For index As Integer = 0 To toRemove.Count - 1 : Files.RemoveAt(toRemove(index)) : Next
                End If
            End If
        End If

        Parallel.For(0, Subdirs.Count, Sub(ByVal index As Integer) Subdirs(index).Compact(collapse))
    End Sub

    ''' <summary>
    ''' Marks the whole subtree unchecked, counting every child as unchecked, and resets the
    ''' children in parallel.
    ''' </summary>
    Friend Sub ResetCounts()
        UncheckedCount = Files.Count + Subdirs.Count : MixedCount = 0 : CheckedCount = 0
        CheckedState = False
        CheckedValue = False

        Parallel.For(0, Files.Count, Sub(ByVal i As Integer) Files(i).ResetCounts())
        Parallel.For(0, Subdirs.Count, Sub(ByVal i As Integer) Subdirs(i).ResetCounts())

    End Sub


    ''' <summary>
    ''' Applies the flag only to this folder's own files, not to files in child folders.
    ''' </summary>
    Friend Sub ApplyToFiles(ByVal value As Boolean)
        For index As Integer = 0 To Files.Count - 1 : Files(index).ApplyFlag(value) : Next
    End Sub

End Class
End Namespace
