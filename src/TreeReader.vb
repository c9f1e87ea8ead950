Imports System.Runtime.InteropServices

''' <summary>
''' reads tree nodes and collects the leaf entries
''' </summary>
Partial Public NotInheritable Class TreeReader
    Inherits TreeLoaderBase

    ''' <summary>
    ''' Reads the node at offset and checks its header. A valid node either records its key-value
    ''' pairs in entries or recurses into each child block; offsets not on a block boundary are
    ''' ignored.
    ''' </summary>
    Private Shared Sub ReadNode(ByVal document As Document, ByVal blockSize As Long, ByVal offset As Long, ByVal node As TreeNode, ByVal entries As Dictionary(Of Long, Long), ByVal depth As Integer, ByVal visitedBlocks As LongList)
        If offset Mod blockSize = 0L Then
            ' Depth over 1000 is logged and stops the descent, which bounds recursion if child
            ' links form a loop.
            If depth > 1000 Then
                Logger.Write(StringTable.Get(36917493), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            Dim buffer As Byte() = ByteArrayPool.Rent(CInt(blockSize))
            Try
                document.ReadAt(offset, buffer, blockSize, 0, 0)
                Dim handle As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                ' Only the header is copied into node; keys and values stay in buffer, which each
                ' call rents for itself.
                Marshal.PtrToStructure(handle.AddrOfPinnedObject(), node)
                handle.Free()

                Dim blockNumber As Long = offset \ blockSize
                Dim valid As Boolean
                ' A node is used only if its kind is known, it names the block it was read from,
                ' its key count fits its nonzero capacity and Int32, and keys are 8 bytes. The
                ' header plus 16 bytes per capacity slot must also fit in the block, summed in
                ' Decimal so it cannot overflow.
                If node.Kind <> NodeKind.Internal AndAlso node.Kind <> NodeKind.Leaf Then
                    valid = False
                ElseIf node.BlockNumber <> blockNumber Then
                    valid = False
                ElseIf node.KeyCount > node.Capacity Then
                    valid = False
                ElseIf node.Capacity = 0 Then
                    valid = False
                ElseIf CDec(Marshal.SizeOf(Of TreeNode)()) + CDec(node.Capacity) * 16D > CDec(blockSize) Then
                    valid = False
                ElseIf node.KeySize <> 8UL Then
                    valid = False
                ElseIf node.KeyCount > Integer.MaxValue Then
                    valid = False
                Else
                    valid = True
                End If
                If Not valid Then
                    Return
                End If
                Trace.Assert(node.KeySize = 8UL)
                If visitedBlocks IsNot Nothing Then
                    visitedBlocks.Mark(blockNumber, 1L)
                End If

                ' These are copied to locals because the recursive calls below read child headers
                ' into the same node object.
                Dim count As Integer = CInt(node.KeyCount)
                Dim capacity As Integer = CInt(node.Capacity)
                Dim kind As NodeKind = node.Kind
                For i As Integer = 0 To count - 1
                    ' Keys start right after the header and values after all capacity keys: with
                    ' capacity 10, entry 2 has its key at header size + 16 and its value at header
                    ' size + 96.
                    Dim key As Long = BitConverter.ToInt64(buffer, Marshal.SizeOf(Of TreeNode)() + i * 8)
                    Dim value As Long = BitConverter.ToInt64(buffer, Marshal.SizeOf(Of TreeNode)() + capacity * 8 + i * 8)
                    Select Case kind
                        Case NodeKind.Internal
                            ' Child block numbers are bounded so that value * blockSize cannot
                            ' overflow Long.
                            If value >= 0L AndAlso value <= Long.MaxValue \ blockSize Then
                                ReadNode(document, blockSize, value * blockSize, node, entries, depth + 1, visitedBlocks)
                            End If
                        Case NodeKind.Leaf
                            ' A later leaf with the same key overwrites the earlier value.
                            entries(key) = value
                        Case Else
                            Throw New ByteUtilities.UnexpectedStateException()
                    End Select
                Next
            Finally
                ByteArrayPool.Release(buffer)
            End Try
        End If
    End Sub

End Class
