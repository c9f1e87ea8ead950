#Region "AvlMap Class"
''' <summary>
''' Ordered map from Int64 keys, kept as an AVL tree: at every node the heights of the two subtrees
''' differ by at most one. Keys are unique.
''' </summary>
Friend NotInheritable Class AvlMap(Of TValue)
    Implements IEnumerable(Of KeyValuePair(Of Int64, TValue))
    ' Root node of the AvlMap
    Private root As AvlNode
    ''' <summary>
    ''' Number of linked nodes. Insert and RemoveNode change it each time they link or unlink a
    ''' node.
    ''' </summary>
    Private Count As Int32

    ' Represents a node within an AvlMap
    Private NotInheritable Class AvlNode
        Implements IResettable, CacheItem
        Friend Key As Int64
        Friend Value As TValue
        Friend Parent As AvlNode

        Private left As AvlNode
        Private right As AvlNode
        ''' <summary>
        ''' Height is the number of nodes on the longest downward path. A leaf is 1 and a missing
        ''' child counts as 0.
        ''' </summary>
        Private nodeHeight As Integer = 1

        ''' <summary>
        ''' Shared field of a generic nested class, so there is one pool for each TValue, used by
        ''' every AvlMap of that type.
        ''' </summary>
        Friend Shared NodePool As New ObjectPool(Of AvlNode)(StringResolver.Lookup(-2108089525))

        Friend Function GetHeight() As Integer
            Return nodeHeight
        End Function

        ' Returns the left child of the node
        Friend Function GetLeft() As AvlNode
            Return left
        End Function

        '// Sets the left member to ptr and updates the height of the node.
        Friend Sub SetLeft(ByVal ptr As AvlNode)
            SetChild(ptr, left, right)
        End Sub

        '// Returns the right child of the node
        Friend Function GetRight() As AvlNode
            Return right
        End Function

        '// Sets the right member to ptr and updates the height of the node.
        Friend Sub SetRight(ByVal ptr As AvlNode)
            SetChild(ptr, right, left)
        End Sub

        '// Sets either the left or right member of the callee to ptr. Updates
        '// the height of the callee and of its ancestors.
        Private Sub SetChild(ByVal ptr As AvlNode, ByRef toChange As AvlNode, ByVal theOther As AvlNode)
            ' The new height comes from the stored heights of both children. Those must already be
            ' correct, because the subtrees are not walked again.
            Dim childHeight = 0
            If ptr IsNot Nothing Then childHeight = ptr.GetHeight()
            Dim otherChildHeight = 0
            If theOther IsNot Nothing Then otherChildHeight = theOther.GetHeight()
            Dim oldHeight As Integer = GetHeight()

            ' Example: a leaf (height 1) that gets a child of height 1 becomes 1 + Max(1, 0) = 2.
            nodeHeight = 1 + Math.Max(childHeight, otherChildHeight)
            toChange = ptr

            ' Every ancestor up to the root is recomputed from its children's stored heights, so
            ' the walk has to go bottom-up.
            If oldHeight <> GetHeight() Then
                Dim ancestor As AvlNode = Me.Parent

                ' if the height has changed we need to update all of the ancestors of the callee.
                While ancestor IsNot Nothing
                    Dim leftHeight = 0
                    Dim rightHeight = 0
                    If ancestor.GetLeft() IsNot Nothing Then leftHeight = ancestor.GetLeft().GetHeight()
                    If ancestor.GetRight() IsNot Nothing Then rightHeight = ancestor.GetRight().GetHeight()
                    ancestor.nodeHeight = 1 + Math.Max(leftHeight, rightHeight)

                    ancestor = ancestor.Parent
                End While
            End If
        End Sub

        '// Returns true if the callee is a leaf (i.e., the node has no children).
        Friend Function IsLeaf() As Boolean
            Return CountChildren() = 0
        End Function


        ' Returns true if the callee is the left child of its parent
        Friend Function IsLeftChild() As Boolean
            Return Parent IsNot Nothing AndAlso Parent.GetLeft() Is Me
        End Function

        ' Returns true if the callee is the right child of its parent
        Friend Function IsRightChild() As Boolean
            Return Parent IsNot Nothing AndAlso Parent.GetRight() Is Me
        End Function


        ' Returns the number of children the callee has
        Friend Function CountChildren() As Integer
            Dim childCount As Integer = 0

            If GetLeft() IsNot Nothing Then childCount += 1
            If GetRight() IsNot Nothing Then childCount += 1

            Return childCount
        End Function

        ' Returns true if the callee has a left child
        Friend Function HasLeft() As Boolean
            Return GetLeft() IsNot Nothing
        End Function

        ' Returns true if the callee has a right child
        Friend Function HasRight() As Boolean
            Return GetRight() IsNot Nothing
        End Function

        ' Returns a string representation of the node
        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108089510), Key, Value, HasLeft(), HasRight(), GetHeight())
        End Function

        Private Sub IResettable_Clean() Implements IResettable.Reset
            ' Returns the node to the state of a new leaf. A height of 1 matters because parent
            ' heights are derived from it.
            Key = 0L
            Value = Nothing
            Parent = Nothing
            left = Nothing
            right = Nothing
            nodeHeight = 1
        End Sub

        Private Sub IResettable_Initialize() Implements IResettable.RefreshFromPool

        End Sub

        Private Function CacheItem_GetSize() As Long Implements CacheItem.GetByteSize
            ' The same size is reported for every node, whatever TValue holds.
            Return 72L
        End Function
    End Class

    Friend Function GetCount() As Integer
        Return Count
    End Function

    ' Inserts a node into the AvlMap and rebalances its ancestors
    Friend Sub Add(ByVal key As Int64, ByVal value As TValue)
        ' Insert uses Parent as its starting point, so the rented node's Parent must be Nothing
        ' for the search to begin at the root.
        Dim newNode As AvlNode = AvlNode.NodePool.Rent()
        newNode.Key = key
        newNode.Value = value
        Insert(newNode)

        ' Every ancestor of the new leaf is checked. After a rotation the checked node sits below
        ' its pivot, so the next step reaches the pivot and then continues above it.
        Dim ancestor As AvlNode = newNode.Parent
        While ancestor IsNot Nothing
            Dim balance As Integer = GetBalance(ancestor)
            If Math.Abs(balance) = 2 Then
                Rebalance(ancestor, balance)
            End If
            ancestor = ancestor.Parent
        End While
    End Sub

    ''' <summary>
    ''' Reading a missing key throws KeyNotFoundException. Writing a missing key adds it, and
    ''' writing an existing key replaces only its value.
    ''' </summary>
    Default Friend Property Item(index As Long) As TValue
        Get
            Dim node As AvlNode = NodeForKey(index)

            If node Is Nothing Then
                Throw New KeyNotFoundException(CStr(index))
            End If

            Dim toret As TValue = node.Value

            Return toret
        End Get
        Set(value As TValue)
            Dim existingNode As AvlNode = NodeForKey(index)

            If existingNode Is Nothing Then
                Add(index, value)
            Else
                existingNode.Value = value
            End If
        End Set
    End Property

    ' Determines if an item with the specified key exists in the data structure
    Friend Function ContainsKey(ByVal key As Int64) As Boolean
        Dim node As AvlNode = NodeForKey(key)
        Return node IsNot Nothing
    End Function

    ' Insert the node, starting the search at node.Parent (or at the root if it is not set)
    Private Sub Insert(ByVal node As AvlNode)
        ' node.Parent serves as the search cursor, and once the node is linked it is left pointing
        ' at the real parent.
        If root Is Nothing Then
            root = node
            Count += 1
            Return
        End If

        If node.Parent Is Nothing Then node.Parent = root
        ' Every key on the search path is compared here, so a key that is already present always
        ' throws and Count does not change.
        If node.Key = node.Parent.Key Then Throw New InvalidOperationException(StringResolver.Lookup(-2108089578))

        ' Equal keys throw above, so this branch only ever sees smaller keys.
        If node.Key <= node.Parent.Key Then
            ' The parent has no left child, so we insert to the left of it
            If node.Parent.GetLeft() Is Nothing Then
                node.Parent.SetLeft(node)
                Count += 1
                Return
            End If
            ' Recurse to the left, so our new node.Parent is the current node's left child
            node.Parent = node.Parent.GetLeft()
            Insert(node)
            Return
        End If

        If node.Parent.GetRight() Is Nothing Then
            ' The parent has no right child, so we insert to the right of it
            node.Parent.SetRight(node)
            Count += 1
            Return
        End If
        ' Recurse to the right, so our new node.Parent is the current node's right child
        node.Parent = node.Parent.GetRight()
        Insert(node)
    End Sub

    ' Returns true if node is successfully deleted from the tree
    Friend Function Remove(ByVal key As Int64) As Boolean
        Dim nodeToDelete As AvlNode = NodeForKey(key)

        Return Remove(nodeToDelete)
    End Function

    ' Removes the node from the tree and rebalances its former ancestors
    Private Function Remove(ByVal nodeToDelete As AvlNode) As Boolean
        If nodeToDelete Is Nothing Then Return False

        ' Read before unlinking, because RemoveNode sets Parent to Nothing.
        Dim ancestor As AvlNode = nodeToDelete.Parent
        If Not RemoveNode(nodeToDelete) Then Return False

        While ancestor IsNot Nothing
            Dim balance As Integer = GetBalance(ancestor)
            ' A balance of ±1 after removal means it was 0 before, so this subtree's height is
            ' unchanged and nodes higher up are unaffected.
            If Math.Abs(balance) = 1 Then Exit While
            If Math.Abs(balance) = 2 Then
                Rebalance(ancestor, balance)
            End If
            ancestor = ancestor.Parent
        End While

        Return True
    End Function

    ' Unlinks the node from the tree
    Private Function RemoveNode(ByVal nodeToDelete As AvlNode) As Boolean
        If nodeToDelete Is Nothing Then Return False

        Dim isRoot As Boolean = (nodeToDelete Is root)

        ' With a single entry the node is the root, so only the root reference is cleared.
        If GetCount() = 1 Then
            root = Nothing
            AvlNode.NodePool.[Return](nodeToDelete)
            Count -= 1
        ElseIf nodeToDelete.IsLeaf() Then
            ' This leaf is never the root, because a leaf root means a count of one, which is
            ' handled above.
            If nodeToDelete.IsLeftChild() Then
                nodeToDelete.Parent.SetLeft(Nothing)
            Else
                nodeToDelete.Parent.SetRight(Nothing)
            End If

            nodeToDelete.Parent = Nothing

            AvlNode.NodePool.[Return](nodeToDelete)
            Count -= 1
        ElseIf nodeToDelete.CountChildren() = 1 Then
            If nodeToDelete.HasLeft() Then
                ' The lifted child takes over the deleted node's Parent. For the root that Parent
                ' is Nothing.
                nodeToDelete.GetLeft().Parent = nodeToDelete.Parent
                If isRoot Then
                    root = nodeToDelete.GetLeft()
                ElseIf nodeToDelete.IsLeftChild() Then
                    nodeToDelete.Parent.SetLeft(nodeToDelete.GetLeft())
                Else
                    nodeToDelete.Parent.SetRight(nodeToDelete.GetLeft())
                End If
            Else
                nodeToDelete.GetRight().Parent = nodeToDelete.Parent
                If isRoot Then
                    root = nodeToDelete.GetRight()
                ElseIf nodeToDelete.IsLeftChild() Then
                    nodeToDelete.Parent.SetLeft(nodeToDelete.GetRight())
                Else
                    nodeToDelete.Parent.SetRight(nodeToDelete.GetRight())
                End If
            End If

            ' Parent is cleared first so the following SetLeft/SetRight height updates do not
            ' climb back into the tree. The pooled node then holds no references into it.
            nodeToDelete.Parent = Nothing
            nodeToDelete.SetLeft(Nothing)
            nodeToDelete.SetRight(Nothing)

            AvlNode.NodePool.[Return](nodeToDelete)
            Count -= 1
        Else
            ' node is an internal node and thus the current node has an inorder predecessor
            Dim successor As AvlNode = nodeToDelete.GetLeft()

            Do While successor.GetRight() IsNot Nothing
                Dim rightChild As AvlNode = successor.GetRight()

                successor = rightChild

            Loop

            ' Only the key and value move. nodeToDelete keeps its position and its links.
            nodeToDelete.Key = successor.Key
            nodeToDelete.Value = successor.Value

            ' Remove, not RemoveNode, so rebalancing runs upward from the predecessor's parent.
            ' Count is decremented there.
            Remove(successor)
        End If

        Return True
    End Function

    ' Computes the height of the subtree and checks it against the stored height
    Private Function ComputeHeight(ByVal node As AvlNode) As Integer
        ' This is a check only: it asserts that each stored height equals the height recomputed
        ' from the subtree.
        If node Is Nothing Then Return 0

        Dim height As Integer = 1 + Math.Max(ComputeHeight(node.GetLeft()), ComputeHeight(node.GetRight()))
        Trace.Assert(height = node.GetHeight())
        Return height
    End Function

    ' Restores the balance of a node whose subtrees differ in height by two
    Private Sub Rebalance(ByVal node As AvlNode, ByVal balance As Integer)
        ' A balance of 2 means the right side is too tall. If the right child leans left (-1), a
        ' right-then-left double rotation is needed; otherwise one left rotation is enough. A
        ' balance of -2 is the mirror case.
        If balance = 2 Then
            Dim rightBalance As Integer = GetBalance(node.GetRight())
            If rightBalance = 1 Or rightBalance = 0 Then
                RotateLeft(node)
                Return
            End If
            If rightBalance = -1 Then
                RotateRight(node.GetRight())
                RotateLeft(node)
                Return
            End If
        ElseIf balance = -2 Then
            Dim leftBalance As Integer = GetBalance(node.GetLeft())
            If leftBalance = 1 Then
                RotateLeft(node.GetLeft())
                RotateRight(node)
                Return
            End If
            If leftBalance = -1 Or leftBalance = 0 Then
                RotateRight(node)
            End If
        End If
    End Sub

    ' Returns the height of the right subtree minus the height of the left subtree
    Private Function GetBalance(ByVal node As AvlNode) As Integer
        ' node must not be Nothing. Example: left height 1 and right height 3 give 2, which
        ' triggers Rebalance.
        Dim leftHeight As Integer = 0
        If node.GetLeft() IsNot Nothing Then
            leftHeight = node.GetLeft().GetHeight()
        End If
        Dim rightHeight As Integer = 0
        If node.GetRight() IsNot Nothing Then
            rightHeight = node.GetRight().GetHeight()
        End If
        Return rightHeight - leftHeight
    End Function

    Private Sub RotateLeft(ByVal node As AvlNode)
        If node Is Nothing Then Return
        ' Lifts the right child into node's place. Parent, side and root status are captured first
        ' because the calls below change them.
        Dim pivot As AvlNode = node.GetRight()
        If pivot Is Nothing Then Return

        Dim parent As AvlNode = node.Parent
        Dim wasLeftChild As Boolean = parent IsNot Nothing AndAlso parent.GetLeft() Is node
        Dim wasRoot As Boolean = root Is node

        ' node's height is updated before pivot.SetLeft so that pivot's height is computed from
        ' it. Example: chain 1→2→3 (heights 3, 2, 1): node 1 drops to height 1, and pivot 2
        ' becomes 1 + Max(1, 1) = 2.
        node.SetRight(pivot.GetLeft())
        pivot.SetLeft(node)
        node.Parent = pivot
        pivot.Parent = parent
        ' The inner subtree moved from pivot to node, so its Parent has to follow.
        If node.GetRight() IsNot Nothing Then
            node.GetRight().Parent = node
        End If
        If wasRoot Then
            root = pivot
        End If
        If wasLeftChild Then
            parent.SetLeft(pivot)
            Return
        End If
        If parent IsNot Nothing Then
            parent.SetRight(pivot)
        End If
    End Sub

    Private Sub RotateRight(ByVal node As AvlNode)
        If node Is Nothing Then Return
        ' Mirror of RotateLeft: lifts the left child into node's place.
        Dim pivot As AvlNode = node.GetLeft()
        If pivot Is Nothing Then Return

        Dim parent As AvlNode = node.Parent
        Dim wasLeftChild As Boolean = parent IsNot Nothing AndAlso parent.GetLeft() Is node
        Dim wasRoot As Boolean = root Is node

        node.SetLeft(pivot.GetRight())
        pivot.SetRight(node)
        node.Parent = pivot
        pivot.Parent = parent
        If node.GetLeft() IsNot Nothing Then
            node.GetLeft().Parent = node
        End If
        If wasRoot Then
            root = pivot
        End If
        If wasLeftChild Then
            parent.SetLeft(pivot)
            Return
        End If
        If parent IsNot Nothing Then
            parent.SetRight(pivot)
        End If
    End Sub

    '//  If key is part of a key/value pair, returns true and sets value to the
    '//  value associated with key. Otherwise returns false.
    Friend Function TryGetValue(ByVal key As Int64, ByRef value As TValue) As Boolean
        Dim node As AvlNode = NodeForKey(key)
        If node Is Nothing Then Return False

        value = node.Value
        Return True
    End Function

    ' Returns the smallest key that is not less than the input key or false if no such key exists
    Friend Function TryGetNextKey(ByVal key As Int64, ByRef nextKey As Int64, ByRef value As TValue) As Boolean
        ' The ByRef outputs are left unchanged when this returns False.
        Dim current As AvlNode = root
        Dim last As AvlNode = Nothing

        While current IsNot Nothing
            If current.Key = key Then
                nextKey = key
                value = current.Value
                Return True
            End If
            Dim goLeft As Boolean = key < current.Key
            last = current
            If goLeft Then
                current = current.GetLeft()
            Else
                current = current.GetRight()
            End If
        End While

        ' last is the node where the search fell off the tree.
        If last Is Nothing Then Return False

        ' If key is below last, then last is the answer. Otherwise the code climbs to the first
        ' node that is a left child, and its parent holds the next key. Example: root 20 with
        ' children 10 and 30. Key 15 ends at 10, which is a left child, so the result is 20. Key
        ' 35 climbs past the root and returns False.
        If key < last.Key Then
            nextKey = last.Key
            value = last.Value
            Return True
        End If

        Do While last IsNot Nothing
            If last.IsLeftChild() Then
                nextKey = last.Parent.Key
                value = last.Parent.Value
                Return True
            End If
            last = last.Parent
        Loop

        Return False
    End Function

    ' Returns the largest key that is not greater than the input key or false if no such key exists
    Friend Function TryGetPreviousKey(ByVal key As Int64, ByRef previousKey As Int64, ByRef value As TValue) As Boolean
        Dim current As AvlNode = root
        Dim last As AvlNode = Nothing

        While current IsNot Nothing
            If current.Key = key Then
                previousKey = key
                value = current.Value
                Return True
            End If
            Dim goLeft As Boolean = key < current.Key
            last = current
            If goLeft Then
                current = current.GetLeft()
            Else
                current = current.GetRight()
            End If
        End While

        If last Is Nothing Then Return False

        ' Mirror of TryGetNextKey: climbs to the first node that is a right child, and its parent
        ' holds the previous key.
        If key > last.Key Then
            previousKey = last.Key
            value = last.Value
            Return True
        End If

        Do While last IsNot Nothing
            If last.IsRightChild() Then
                previousKey = last.Parent.Key
                value = last.Parent.Value
                Return True
            End If
            last = last.Parent
        Loop

        Return False
    End Function

    ' Returns the smallest key in the tree or false if the tree is empty
    Friend Function TryGetFirst(ByRef key As Int64, ByRef value As TValue) As Boolean
        If GetCount() = 0 Then
            Return False
        End If
        ' Get the minimum key/value
        Dim current As AvlNode = root

        While current.GetLeft() IsNot Nothing
            current = current.GetLeft()
        End While
        key = current.Key
        value = current.Value
        Return True
    End Function

    ' Returns the second smallest key in the tree or false if the tree has fewer than two entries
    Friend Function TryGetSecond(ByRef key As Int64, ByRef value As TValue) As Boolean
        Dim firstKey As Int64
        Dim firstValue As TValue

        If GetCount() < 2 Then
            Return False
        End If

        TryGetFirst(firstKey, firstValue)
        ' With at least two distinct keys the first one is below Int64.MaxValue, so +1 cannot
        ' overflow and this search always succeeds.
        TryGetNextKey(firstKey + 1L, key, value)
        Return True
    End Function

    ' Returns the largest key in the tree or false if the tree is empty
    Friend Function TryGetLast(ByRef key As Int64, ByRef value As TValue) As Boolean
        If GetCount() = 0 Then
            Return False
        End If

        ' Get the maximum key/value
        Dim current As AvlNode = root

        While current.GetRight() IsNot Nothing
            current = current.GetRight()
        End While

        key = current.Key
        value = current.Value
        Return True
    End Function

    ' Clear the AvlMap
    Friend Sub Clear()
        root = Nothing
        Count = 0
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of Int64, TValue)) Implements IEnumerable(Of KeyValuePair(Of Int64, TValue)).GetEnumerator
        Return New AvlMapEnumerator(Me)
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New AvlMapEnumerator(Me)
    End Function


#Region "Helper methods"
    ' Gets the node that has key as the associated key
    Private Function NodeForKey(ByVal key As Int64) As AvlNode
        Dim currentNode As AvlNode = root
        While currentNode IsNot Nothing
            If currentNode.Key = key Then
                Return currentNode
            ElseIf key < currentNode.Key Then
                currentNode = currentNode.GetLeft()
            Else
                currentNode = currentNode.GetRight()
            End If

        End While

        Return Nothing
    End Function

    ' Visits every node of the tree rooted at currentNode and records its key
    Private Sub CollectKeys(ByVal currentNode As AvlNode, ByVal visitedNodes As HashSet(Of Int64))
        If currentNode Is Nothing Then
            Return
        End If

        ' The Add sits inside the assert call, so builds without the TRACE constant skip it as
        ' well. A False result means a key is reachable twice.
        Trace.Assert(visitedNodes.Add(currentNode.Key))

        CollectKeys(currentNode.GetLeft(), visitedNodes)
        CollectKeys(currentNode.GetRight(), visitedNodes)
    End Sub

    Friend Sub Validate()
        Dim [set] As New HashSet(Of Int64)()
        CollectKeys(root, [set])
        ' Also fails when Count disagrees with the number of reachable nodes.
        Trace.Assert([set].Count = GetCount())
    End Sub
#End Region

    ''' <summary>
    ''' Keeps only the last returned key and searches from the root on each step. Each MoveNext
    ''' therefore costs one descent, and changes made between steps show up without being reported.
    ''' </summary>
    Public NotInheritable Class AvlMapEnumerator
        Implements IEnumerator(Of KeyValuePair(Of Int64, TValue))
        Private ReadOnly treeMap As AvlMap(Of TValue)
        Private pair As KeyValuePair(Of Int64, TValue)

        Private movedForward As Boolean

        Friend Sub New(ByVal map As AvlMap(Of TValue))
            movedForward = False
            treeMap = map

        End Sub

        Public ReadOnly Property Current() As KeyValuePair(Of Int64, TValue) Implements IEnumerator(Of KeyValuePair(Of Int64, TValue)).Current
            Get
                ' Reading Current before the first MoveNext throws.
                If Not movedForward Then
                    Throw New InvalidOperationException()
                End If

                Return pair
            End Get
        End Property

        Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
            Get
                Return pair
            End Get
        End Property

        Public Sub Reset() Implements IEnumerator.Reset
            ' The next MoveNext starts again from the smallest key.
            movedForward = False
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Dim key As Int64 = Nothing
            Dim value As TValue = Nothing
            Dim success As Boolean

            If movedForward Then
                ' The +1 skips the entry just returned, because TryGetNextKey also matches the key
                ' itself.
                success = pair.Key <> Int64.MaxValue AndAlso treeMap.TryGetNextKey(pair.Key + 1L, key, value)
            Else
                movedForward = True
                success = treeMap.TryGetFirst(key, value)
            End If

            pair = New KeyValuePair(Of Int64, TValue)(key, value)

            Return success
        End Function

#Region "IDisposable Support"
        Protected Sub DisposeCore(ByVal disposing As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeCore(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Class
#End Region
