' Holds one folder in a tree of folders and file groups, and serializes that tree recursively.
' Serialize writes a count of subfolders, then each subfolder, then a count of file groups, then
' each group. Deserialize reads back in that same order, with the scanner building the child
' objects. Check changes flow down to every descendant, but the parent is notified only from the
' outermost call, which the shared ViewItemBase.Counter tracks. Statistics, duplicate removal and
' state resets walk the subtrees in parallel; the thread-static scratch fields keep concurrent
' sorts and ancestor checks from sharing buffers.
Imports System.Threading

Namespace Views
Public Class FolderNode
    Inherits GroupNode

#Region "ctor"
    ''' <summary>
    ''' Runs once, before the class is first used.
    ''' </summary>
    Shared Sub New()
        SortingTests.RunAll()
    End Sub

    Public Sub New(ByVal a As Object)
        MyBase.New(a)

        Subdirs = New List(Of FolderNode)
        Files = New List(Of ArchiveFolder)
        ' A new node starts out marked as modified.
        SetModified(True)
    End Sub
#End Region


#Region "Serializacija"
    Friend Overrides Sub Serialize()
        MyBase.Serialize()

        Dim i, jIndex As Integer
        Dim buf As Byte()
        Dim value As Integer

        '*** Serijalizacija direktorijuma
        value = Subdirs.Count
        ' Writes the count as four little-endian bytes through the shared buffer. The write has to
        ' happen before the child calls, because the children reuse the same buffer.
        buf = BinaryIo.Buffer
        buf(0) = CByte(value And 255)
        buf(1) = CByte((value >> 8) And 255)
        buf(2) = CByte((value >> 16) And 255)
        buf(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        For i = 0 To Subdirs.Count - 1
            Subdirs.Item(i).Serialize()
        Next

        '*** Serijalizacija fajlova
        value = Files.Count
        buf = BinaryIo.Buffer
        buf(0) = CByte(value And 255)
        buf(1) = CByte((value >> 8) And 255)
        buf(2) = CByte((value >> 16) And 255)
        buf(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        For jIndex = 0 To Files.Count - 1
            DirectCast(Files.Item(jIndex), GroupNode).Serialize()
        Next
    End Sub

    ''' <summary>
    ''' Must consume exactly what Serialize wrote, in the same order. A count of zero or below runs
    ''' neither loop.
    ''' </summary>
    Friend Overrides Sub Deserialize(ByVal a As IScanner)
        MyBase.Deserialize(a)

        Dim jIndex As Integer
        Dim jCount As Integer

        '***** Deserijalizacija direktorijuma
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        ' BitConverter uses the machine byte order, so this matches Serialize's little-endian
        ' bytes on little-endian hosts.
        jCount = BitConverter.ToInt32(BinaryIo.Buffer, 0)

        For jIndex = 0 To jCount - 1
            Dim podDir As FolderNode = a.CreateFolder()
            podDir.Deserialize(a)
            ' Each child is linked back to this node before it is added to the list.
            podDir.SetParent(Me)
            Subdirs.Add(podDir)
        Next

        '***** Deserijalizacija fajlova
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        jCount = BitConverter.ToInt32(BinaryIo.Buffer, 0)

        For jIndex = 0 To jCount - 1
            Dim dF As ArchiveFolder
            dF = a.CreateFileGroup()
            DirectCast(dF, GroupNode).Deserialize(a)
            dF.SetParent(Me)
            Files.Add(dF)
        Next
    End Sub
#End Region

#Region "Statistika"
    ''' <summary>
    ''' Adds this folder and its whole subtree into the five running totals, so the root counts
    ''' itself. A root with two empty subfolders gives a directory total of 3. The parameters may be
    ''' shared across threads, so they are updated only through Interlocked.
    ''' </summary>
    Friend Sub AccumulateStats(ByRef brDirektorijuma As Long, ByRef brFajlova As Long, ByRef brBajtovaFajlova As Long, ByRef brObeleženihFajlova As Long, ByRef brObeleženihBajtova As Long)
        ' broja fajlova --> brFajlova ; broja bajtova --> brBajtova
        Interlocked.Increment(brDirektorijuma)

        Dim lcl_brDirektorijuma As Long = 0L
        Dim lcl_brBajtovaFajlova As Long = 0L
        Dim lcl_brFajlova As Long = 0L
        Dim lcl_brOznacenihBajtova As Long = 0L
        Dim lcl_brOznacenihFajlova As Long = 0L

        ' Subfolders run in parallel and write into these locals through their own Interlocked
        ' calls. The locals are then added to the caller's totals once.
        Parallel.For(0, Subdirs.Count, Sub(i)
                                           Subdirs(i).AccumulateStats(lcl_brDirektorijuma, lcl_brFajlova, lcl_brBajtovaFajlova, lcl_brOznacenihFajlova, lcl_brOznacenihBajtova)
                                       End Sub)

        For Each dF As ArchiveFolder In Files
            For i As Integer = 0 To dF.GetEntryCount() - 1
                Dim dFa As FileEntry = dF.GetEntry(i)

                ' Every entry of every file group counts toward the totals. Checked entries are
                ' counted a second time in the checked totals.
                lcl_brBajtovaFajlova += dFa.GetSize()
                lcl_brFajlova += 1
                If dFa.IsChecked Then
                    lcl_brOznacenihBajtova += dFa.GetSize()
                    lcl_brOznacenihFajlova += 1
                End If
            Next
        Next
        Interlocked.Add(brDirektorijuma, lcl_brDirektorijuma)
        Interlocked.Add(brFajlova, lcl_brFajlova)
        Interlocked.Add(brBajtovaFajlova, lcl_brBajtovaFajlova)
        Interlocked.Add(brObeleženihFajlova, lcl_brOznacenihFajlova)
        Interlocked.Add(brObeleženihBajtova, lcl_brOznacenihBajtova)
    End Sub

    ''' <summary>
    ''' Walks the whole subtree again on every read, so the cost grows with the tree size. Assigning
    ''' a value throws.
    ''' </summary>
    Public Property Stats As List(Of ExportStatistic)
        Get
            Dim brDirektoriuma As Long = 0L, brFajlova As Long = 0L, brBajtovaFajlova As Long = 0L, brObeleženihFajlova As Long = 0L, brObeleženihBajtova As Long = 0L

            AccumulateStats(brDirektoriuma, brFajlova, brBajtovaFajlova, brObeleženihFajlova, brObeleženihBajtova)

            Return New List(Of ExportStatistic)(New ExportStatistic() _
            {
                New ExportStatistic("Broj direktoriuma:", brDirektoriuma.ToString("N0")),
                New ExportStatistic("Broj fajlova:", brFajlova.ToString("N0")),
                New ExportStatistic("Ukupna prostorna velicina:", SizeFormatter.FormatSize(brBajtovaFajlova)),
                New ExportStatistic("Obeleženi fajlovi:", brObeleženihFajlova.ToString("N0")),
                New ExportStatistic("Velicina obelezenih fajlova:", SizeFormatter.FormatSize(brObeleženihBajtova))
            })
        End Get
        Set(value As List(Of ExportStatistic))
            Throw New InvalidOperationException
        End Set
    End Property
#End Region

#Region "Provera pretka"
    ''' <summary>
    ''' Puts this node and each of its ancestors into the set. It returns False when a is this node
    ''' or one of its ancestors, and True otherwise.
    ''' </summary>
    Friend Function MarkVisited(ByVal a As FolderNode) As Boolean

        If visitedSet Is Nothing Then visitedSet = New HashSet(Of FolderNode)
        Try
            Dim zt As FolderNode = Me
            While zt IsNot Nothing
                visitedSet.Add(zt)
                zt = zt.GetParent()
            End While

            Return visitedSet.Add(a)
        Finally
            ' Empties the thread-static set on every exit, so the next call on this thread starts
            ' clean.
            visitedSet.Clear()
        End Try
    End Function
#End Region

#Region "Prikaz"
    ''' <summary>
    ''' Returns the live list rather than a copy. Assigning a value throws.
    ''' </summary>
    Public Property DisplaySubdirs As IList
        Get
            Return Subdirs
        End Get
        Set(value As IList)
            Throw New InvalidOperationException
        End Set
    End Property

    Public Property DisplayFiles As IList
        Get
            Return Files
        End Get
        Set(value As IList)
            Throw New InvalidOperationException
        End Set
    End Property

    Friend Function IsEmpty() As Boolean
        Return Subdirs.Count = 0 AndAlso Files.Count = 0
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0} ... {1} F, {2} D", GetName(), Subdirs.Count, Files.Count)
    End Function

#Region "Cekiranje Sve"
    ''' <summary>
    ''' The getter returns the stored tri-state value. The assertions check that no counter has gone
    ''' negative around SetChecked.
    ''' </summary>
    Public Overrides Property IsChecked As Boolean?
        Get
            Return CheckState
        End Get
        Set(value As Boolean?)
            Trace.Assert(CheckedCount >= 0)
            Trace.Assert(UncheckedCount >= 0)
            Trace.Assert(PartialCount >= 0)

            SetChecked(value)

            Trace.Assert(CheckedCount >= 0)
            Trace.Assert(UncheckedCount >= 0)
            Trace.Assert(PartialCount >= 0)
        End Set
    End Property

    ''' <summary>
    ''' Accepts only True or False, and Nothing throws. When the value already equals IsChecked,
    ''' nothing happens.
    ''' </summary>
    Friend Overrides Sub SetChecked(ByVal a As Boolean?)
        If Not a.HasValue Then Throw New InvalidOperationException("FolderNode.IscekiranoSet.a.HasValue")

        If Not a.Equals(IsChecked) Then
            ' Keeps the previous state so the parent can be told which counter to move.
            Dim _1staBul = CheckState

            Trace.Assert(CheckedCount >= 0)
            Trace.Assert(UncheckedCount >= 0)
            Trace.Assert(PartialCount >= 0)
            CheckedFlag = a.GetValueOrDefault

            ' With 3 subfolders and 2 file groups, checking gives CheckedCount 5 and the other two
            ' counters 0. Unchecking gives UncheckedCount 5 instead.
            CheckedCount = 0 : UncheckedCount = 0 : PartialCount = 0
            If a.GetValueOrDefault Then
                'Ovi brojevi su za selektovanje foldera
                CheckedCount = Subdirs.Count + Files.Count
            Else
                UncheckedCount = Subdirs.Count + Files.Count
            End If

            ' While this is above zero, nested folder calls skip notifying their parents. Only the
            ' outermost call reports to its parent, and only if the state actually changed.
            ViewItemBase.Counter += 1
            For jFIndex As Integer = 0 To Files.Count - 1
                Files.Item(jFIndex).SetChecked(a)
            Next

            For iFIndex As Integer = 0 To Subdirs.Count - 1
                Subdirs.Item(iFIndex).SetChecked(a)
            Next
            ViewItemBase.Counter -= 1

            CheckState = a

            If Not _1staBul.Equals(a) Then
                If GetParent() IsNot Nothing AndAlso ViewItemBase.Counter = 0 Then
                    DirectCast(GetParent(), GroupNode).ChangeCheckedState(_1staBul, a)
                End If
                If IsModified() Then
                    RaisePropertyChanged(NameOf(DisplaySubdirs))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Orders groups by ordinal name, then newest timestamp first. When both tie, the group whose
    ''' first entry is larger comes first, which needs each such group to hold at least one entry.
    ''' </summary>
    Friend Shared Sub SortFiles(ByVal files As List(Of ArchiveFolder))
        If files Is Nothing OrElse files.Count < 2 Then Return
        files.Sort(Function(x As ArchiveFolder, y As ArchiveFolder) As Integer
                    Dim cmp As Integer = String.CompareOrdinal(x.GetName(), y.GetName())
                    If cmp <> 0 Then Return cmp
                    Dim razlika As Long = y.GetTimestamp() - x.GetTimestamp()
                    If razlika <> 0L Then Return Math.Sign(razlika)
                    Return Math.Sign(y.GetEntry(0).GetSize() - x.GetEntry(0).GetSize())
                End Function)
    End Sub

    ''' <summary>
    ''' Sorts by GetName using Array.Sort's default string comparison over the first Items slots. It
    ''' then writes the objects back in place.
    ''' </summary>
    Friend Shared Sub SortByName(Of T As GroupNode)(ByVal e As List(Of T))
        If e Is Nothing OrElse e.Count < 2 Then Return

        '******************* Nizovi su u thread-static storage-u, jer se
        '******************* stalno poziva ova funkcija.

        Dim i As Integer
        Dim Items = e.Count

        ' The thread-static arrays only grow, and they are reused while they are large enough.
        ' Slots past Items are ignored by the sort.
        If sortKeys Is Nothing OrElse sortKeys.Length < Items Then
            sortKeys = New String(Items - 1) {}
            sortValues = New Object(Items - 1) {}
        End If

        For i = 0 To Items - 1
            sortKeys(i) = e(i).GetName()
            sortValues(i) = e(i)
        Next i

        Array.Sort(sortKeys, sortValues, 0, Items)

        For i = 0 To Items - 1
            e(i) = CType(sortValues(i), T)
        Next i
    End Sub

    ''' <summary>
    ''' Always sorts subfolders and file groups. When a is True, it also prunes zero-size entries
    ''' and duplicate zero-size groups, then repeats the same work for every subfolder in parallel.
    ''' </summary>
    Friend Sub RemoveDuplicates(ByVal a As Boolean)
        Dim lic As ArchiveFolder, objIndex As Integer

        'sortiramo prvo foldere i fajlove, radi lakseg pronalazenja duplih
        SortByName(Of FolderNode)(Subdirs)
        SortFiles(Files)

        If a Then

            Dim duplikatFolder As Dictionary(Of String, List(Of Integer)) = Nothing

            For j As Integer = 0 To Files.Count - 1
                lic = Files.Item(j)

                ' In a group with several entries where any entry has size zero, zero-size entries
                ' are removed while more than one entry remains. Sizes [0,10,0] become [10], and
                ' [0,0] become [0].
                If lic.GetEntryCount() > 1 Then
                    Dim sacekajDoZadnje As Boolean = False
                    objIndex = 0
                    For m As Integer = 0 To lic.GetEntryCount() - 1
                        If lic.GetEntry(m).GetSize() = 0L Then
                            sacekajDoZadnje = True
                        End If
                    Next m
                    If sacekajDoZadnje Then
                        objIndex = 0

                        While objIndex < lic.GetEntryCount() And lic.GetEntryCount() > 1
                            If lic.GetEntry(objIndex).GetSize() = 0L Then
                                lic.RemoveEntry(objIndex)
                            Else
                                objIndex += 1
                            End If
                        End While
                    End If
                End If

                ' Groups left with a single zero-size entry are bucketed by lower-case name,
                ' keeping their indices in Files.
                If lic.GetEntryCount() = 1 AndAlso lic.GetEntry(0).GetSize() = 0L Then
                    If duplikatFolder Is Nothing Then duplikatFolder = New Dictionary(Of String, List(Of Integer))
                    Dim duplikatFiles As List(Of Integer) = Nothing
                    If Not duplikatFolder.TryGetValue(lic.GetName().ToLowerInvariant, duplikatFiles) Then
                        duplikatFiles = New List(Of Integer)
                        duplikatFolder.Add(lic.GetName().ToLowerInvariant, duplikatFiles)
                    End If
                    duplikatFiles.Add(j)      'Lista indexa fajlova velicine 0 sa istim imenom.
                End If
            Next j

            If duplikatFolder IsNot Nothing Then

                '** Fajlovi velicine 0 koji nose ime nekog podfoldera se brisu svi,
                '** od ostalih istoimenih se zadrzava poslednji.
                Dim indexiZaBrisanje As List(Of Integer) = Nothing
                ' Buckets whose name matches a subfolder, ignoring case, are marked for removal in
                ' full and dropped from the dictionary.
                For j As Integer = 0 To Subdirs.Count - 1
                    Dim indexiFolder As List(Of Integer) = Nothing
                    If duplikatFolder.TryGetValue(Subdirs.Item(j).GetName().ToLowerInvariant, indexiFolder) Then
                        If indexiZaBrisanje Is Nothing Then indexiZaBrisanje = New List(Of Integer)
                        indexiZaBrisanje.AddRange(indexiFolder)
                        duplikatFolder.Remove(Subdirs.Item(j).GetName().ToLowerInvariant)
                    End If
                Next j

                ' In each remaining bucket with two or more indices, the highest index is kept and
                ' the rest are marked.
                For Each indexiGrupe As List(Of Integer) In duplikatFolder.Values
                    If indexiGrupe.Count = 1 Then Continue For
                    indexiGrupe.RemoveAt(indexiGrupe.Count - 1)

                    If indexiZaBrisanje Is Nothing Then indexiZaBrisanje = New List(Of Integer)
                    indexiZaBrisanje.AddRange(indexiGrupe)
                Next

                If indexiZaBrisanje IsNot Nothing Then
                    indexiZaBrisanje.Sort(ComparerCache.IntComparer)
                    For k As Integer = 0 To indexiZaBrisanje.Count - 1
                        Files.RemoveAt(indexiZaBrisanje(k))
                    Next
                End If
            End If
        End If

        ' Recursion happens after this folder's own lists are final.
        Parallel.For(0, Subdirs.Count, Sub(i) Subdirs(i).RemoveDuplicates(a))

    End Sub
#End Region

#Region "Cekiranje Dva Stanja"
    ''' <summary>
    ''' Sets this node to unchecked with no partial children, so UncheckedCount equals the total
    ''' child count. It then resets every file group and subfolder in parallel.
    ''' </summary>
    Friend Sub ResetState()
        UncheckedCount = Files.Count + Subdirs.Count

        PartialCount = 0
        CheckedCount = 0
        CheckState = False
        CheckedFlag = False

        Parallel.For(0, Files.Count, Sub(i)
                                         Files(i).ResetState()
                                     End Sub)
        Parallel.For(0, Subdirs.Count, Sub(i)
                                           Subdirs(i).ResetState()
                                       End Sub)
    End Sub

    ''' <summary>
    ''' Applies the state only to this folder's direct file groups, not to subfolders.
    ''' </summary>
    Friend Sub SetFilesState(ByVal a As Boolean)
        For jIndex As Integer = 0 To Files.Count - 1
            Files(jIndex).SetState(a)
        Next
    End Sub
#End Region

#End Region

    Friend Subdirs As List(Of FolderNode) 'lista direktorijuma.
    Friend Files As List(Of ArchiveFolder)  'lista fajlova
    ''' <summary>
    ''' Thread-static, so each thread gets its own instance. Parallel recursion in RemoveDuplicates
    ''' therefore never shares the sort arrays, and calls on different threads never share the
    ''' visited set.
    ''' </summary>
    <ThreadStatic()> Private Shared visitedSet As HashSet(Of FolderNode)
    <ThreadStatic()> Private Shared sortKeys As String()
    <ThreadStatic()> Private Shared sortValues As Object()
End Class
End Namespace
