''' <summary>
''' Exercises Views.FolderNode.SortByName on a Nothing list, an empty list and lists of one to four
''' nodes, checking counts, names or node identity with Trace.Assert. Node names come from
''' StringResolver.Lookup keys, so each expected order below is stated in terms of those keys.
''' RunAll calls every test in turn; each builds its own list, so none depends on another.
''' </summary>
Friend NotInheritable Class SortingTests
#Region "Methods"
    ''' <summary>
    ''' Passes Nothing to the FolderNode constructor and sets only the name, so test nodes differ
    ''' from each other only by name.
    ''' </summary>
    Private Shared Function CreateNode(name As String) As Views.FolderNode
        Dim node As New Views.FolderNode(Nothing)
        node.SetName(name)
        Return node
    End Function

    ''' <summary>
    ''' The call must not throw on Nothing, and the variable must still be Nothing afterwards.
    ''' </summary>
    Friend Shared Sub SortNullList()
        Dim list As List(Of Views.FolderNode) = Nothing

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list Is Nothing)
    End Sub

    ''' <summary>
    ''' Sorting an empty list must leave it empty rather than fail.
    ''' </summary>
    Friend Shared Sub SortEmptyList()
        Dim list As New List(Of Views.FolderNode)

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list.Count = 0)
    End Sub

    ''' <summary>
    ''' Checked by reference, so a sort that replaced nodes with copies would fail here.
    ''' </summary>
    Friend Shared Sub SortSingleItem()
        Dim first = CreateNode(StringResolver.Lookup(-2108047410))

        Dim list As New List(Of Views.FolderNode) From {first}

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list.Count = 1)

        Trace.Assert(list(0) Is first)
    End Sub

    ''' <summary>
    ''' Compares names, not references: input already in the order key -2108047406 then -2108047450
    ''' must stay that way.
    ''' </summary>
    Friend Shared Sub SortTwoItemsInOrder()
        Dim first = CreateNode(StringResolver.Lookup(-2108047406))

        Dim second = CreateNode(StringResolver.Lookup(-2108047450))

        Dim list As New List(Of Views.FolderNode) From {first, second}

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list.Count = 2)

        Trace.Assert(list(0).GetName() = StringResolver.Lookup(-2108047406))
        Trace.Assert(list(1).GetName() = StringResolver.Lookup(-2108047450))
    End Sub

    ''' <summary>
    ''' Input order -2108047445, -2108047425 must come out swapped, so the node created second ends
    ''' up first.
    ''' </summary>
    Friend Shared Sub SortTwoItemsReversed()
        Dim first = CreateNode(StringResolver.Lookup(-2108047445))

        Dim second = CreateNode(StringResolver.Lookup(-2108047425))

        Dim list As New List(Of Views.FolderNode) From {first, second}

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list.Count = 2)

        Trace.Assert(list(0).GetName() = StringResolver.Lookup(-2108047425))
        Trace.Assert(list(1).GetName() = StringResolver.Lookup(-2108047445))
    End Sub

    ''' <summary>
    ''' The inputs are keys ending 445, 425, 487 and 467. The expected output is 425, 467, 487, 445,
    ''' meaning the 2nd, 4th, 3rd and 1st inputs, which agrees with the reversed pair test where 425
    ''' precedes 445.
    ''' </summary>
    Friend Shared Sub SortFourItems()
        Dim list As New List(Of Views.FolderNode) From {
            CreateNode(StringResolver.Lookup(-2108047445)),
            CreateNode(StringResolver.Lookup(-2108047425)),
            CreateNode(StringResolver.Lookup(-2108047487)),
            CreateNode(StringResolver.Lookup(-2108047467))
        }

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list.Count = 4)
        Trace.Assert(list(0).GetName() = StringResolver.Lookup(-2108047425))
        Trace.Assert(list(1).GetName() = StringResolver.Lookup(-2108047467))
        Trace.Assert(list(2).GetName() = StringResolver.Lookup(-2108047487))
        Trace.Assert(list(3).GetName() = StringResolver.Lookup(-2108047445))
    End Sub

    ''' <summary>
    ''' The expected output is exactly the input reversed: the third node's name first, the first
    ''' node's name last.
    ''' </summary>
    Friend Shared Sub SortThreeItems()
        Dim list As New List(Of Views.FolderNode) From {
            CreateNode(StringResolver.Lookup(-2108047462)),
            CreateNode(StringResolver.Lookup(-2108047762)),
            CreateNode(StringResolver.Lookup(-2108047758))
        }

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list.Count = 3)
        Trace.Assert(list(0).GetName() = StringResolver.Lookup(-2108047758))
        Trace.Assert(list(1).GetName() = StringResolver.Lookup(-2108047762))
        Trace.Assert(list(2).GetName() = StringResolver.Lookup(-2108047462))
    End Sub

    ''' <summary>
    ''' Both nodes share one name and only names are checked, so this passes whether or not
    ''' SortByName keeps equal items in input order.
    ''' </summary>
    Friend Shared Sub SortDuplicateItems()
        Dim first = CreateNode(StringResolver.Lookup(-2108047801))

        Dim second = CreateNode(StringResolver.Lookup(-2108047801))

        Dim list As New List(Of Views.FolderNode) From {first, second}

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list.Count = 2)

        Trace.Assert(list(0).GetName() = StringResolver.Lookup(-2108047801))

        Trace.Assert(list(1).GetName() = StringResolver.Lookup(-2108047801))
    End Sub

    ''' <summary>
    ''' Identity checks: inputs first, second, third must come out as second, third, first.
    ''' </summary>
    Friend Shared Sub SortThreeItemsReversed()
        Dim first = CreateNode(StringResolver.Lookup(-2108047798))

        Dim second = CreateNode(StringResolver.Lookup(-2108047784))

        Dim third = CreateNode(StringResolver.Lookup(-2108047828))

        Dim list As New List(Of Views.FolderNode) From {first, second, third}

        Views.FolderNode.SortByName(Of Views.FolderNode)(list)

        Trace.Assert(list.Count = 3)

        Trace.Assert(list(0) Is second)

        Trace.Assert(list(1) Is third)

        Trace.Assert(list(2) Is first)
    End Sub

    ''' <summary>
    ''' Runs each test once in a fixed order.
    ''' </summary>
    Friend Shared Sub RunAll()
        SortNullList()
        SortEmptyList()
        SortSingleItem()
        SortTwoItemsInOrder()
        SortTwoItemsReversed()
        SortFourItems()
        SortThreeItems()
        SortDuplicateItems()
        SortThreeItemsReversed()
    End Sub
#End Region

End Class
