''' <summary>
''' Splits a set across ThreadSlot.SlotCount HashSets and routes each value to the partition at
''' GetHashCode() And ThreadSlot.SlotMask, so equal values always land in the same partition.
''' Contains3 checks that partition without locking, while the stress code locks a partition around
''' each Add and Contains. The enumerator walks partitions in index order, skips empty ones and
''' yields every item of one partition before moving on. RunStress fills two sets in parallel from
''' the same random values, and VerifySets asserts equal totals and that every value appears in
''' both. StartStressLoop repeats this for eleven rounds on a background task.
''' </summary>
Friend NotInheritable Class PartitionedHashSet(Of T)
    Implements IEnumerable(Of T)

    Friend _partitions As HashSet(Of T)()

    ''' <summary>
    ''' One partition per thread slot, so that SlotMask picks a valid one.
    ''' </summary>
    Public Sub New()
        ReDim _partitions(ThreadSlot.SlotCount - 1)
        For i As Integer = 0 To _partitions.Length - 1
            _partitions(i) = New HashSet(Of T)()
        Next
    End Sub

    Friend Function Contains3(ByVal value As T) As Boolean
        Dim bucketIndex As Integer = CInt(value.GetHashCode() And ThreadSlot.SlotMask)
        Return Me._partitions(bucketIndex).Contains(value)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Dim enumerator As New PartitionedEnumerator()
        enumerator._owner = Me
        Return enumerator
    End Function

    Private Function GetObjectEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private Shared Sub RunStress(ByVal factor As Integer)
        Dim count As Integer = factor * ThreadSlot.SlotCount
        Dim i As Integer
        Dim values As Integer()
        Dim writes As New PartitionedHashSet(Of Integer)()
        Dim reads As New PartitionedHashSet(Of Integer)()
        values = New Integer(count - 1) {}
        Dim random As New Random()
        For i = 0 To count - 1
            values(i) = random.Next(count)
        Next
        VerifySets(count, writes, reads, values)
        VerifySets(count, writes, reads, values)
    End Sub

    Private Shared Sub VerifySets(ByVal count As Integer, ByVal writes As PartitionedHashSet(Of Integer), ByVal reads As PartitionedHashSet(Of Integer), ByVal values As Integer())
        Parallel.For(0, count, Sub(index As Integer)
                                   Dim value As Integer = values(index)
                                   Dim slot As Integer = CInt(value.GetHashCode() And ThreadSlot.SlotMask)
                                   Dim added As Boolean
                                   SyncLock writes._partitions(slot)
                                       added = writes._partitions(slot).Add(value)
                                   End SyncLock
                               End Sub)
        Parallel.For(0, count, Sub(index As Integer)
                                   Dim value As Integer = values(index)
                                   Dim slot As Integer = CInt(value.GetHashCode() And ThreadSlot.SlotMask)
                                   Dim added As Boolean
                                   SyncLock reads._partitions(slot)
                                       added = reads._partitions(slot).Add(value)
                                   End SyncLock
                               End Sub)
        Dim total As Integer
        Dim partition As Integer
        Dim slotIndex As Integer
        Dim found As Boolean

        total = 0
        For partition = 0 To ThreadSlot.SlotCount - 1
            SyncLock writes._partitions(partition)
                total += writes._partitions(partition).Count
            End SyncLock
        Next
        Dim writeCount As Integer = total

        total = 0
        For partition = 0 To ThreadSlot.SlotCount - 1
            SyncLock reads._partitions(partition)
                total += reads._partitions(partition).Count
            End SyncLock
        Next
        Dim readCount As Integer = total
        Trace.Assert(writeCount = readCount)

        For Each item As Integer In writes
            slotIndex = CInt(item.GetHashCode() And ThreadSlot.SlotMask)
            found = False
            SyncLock writes._partitions(slotIndex)
                found = writes._partitions(slotIndex).Contains(item)
            End SyncLock
            Trace.Assert(found)
            Trace.Assert(writes.Contains3(item))
            slotIndex = CInt(item.GetHashCode() And ThreadSlot.SlotMask)
            found = False
            SyncLock reads._partitions(slotIndex)
                found = reads._partitions(slotIndex).Contains(item)
            End SyncLock
            Trace.Assert(found)
            Trace.Assert(reads.Contains3(item))
        Next

        For Each item As Integer In reads
            slotIndex = CInt(item.GetHashCode() And ThreadSlot.SlotMask)
            found = False
            SyncLock writes._partitions(slotIndex)
                found = writes._partitions(slotIndex).Contains(item)
            End SyncLock
            Trace.Assert(found)
            Trace.Assert(writes.Contains3(item))
            slotIndex = CInt(item.GetHashCode() And ThreadSlot.SlotMask)
            found = False
            SyncLock reads._partitions(slotIndex)
                found = reads._partitions(slotIndex).Contains(item)
            End SyncLock
            Trace.Assert(found)
            Trace.Assert(reads.Contains3(item))
        Next

        For j As Integer = 0 To count - 1
            Dim value As Integer = values(j)
            slotIndex = CInt(value.GetHashCode() And ThreadSlot.SlotMask)
            found = False
            SyncLock writes._partitions(slotIndex)
                found = writes._partitions(slotIndex).Contains(value)
            End SyncLock
            Trace.Assert(found)
            Trace.Assert(writes.Contains3(value))
            slotIndex = CInt(value.GetHashCode() And ThreadSlot.SlotMask)
            found = False
            SyncLock reads._partitions(slotIndex)
                found = reads._partitions(slotIndex).Contains(value)
            End SyncLock
            Trace.Assert(found)
            Trace.Assert(reads.Contains3(value))
        Next
    End Sub

    Friend Shared Sub StartStressLoop()
        Task.Run(Sub()
                     For round As Integer = 0 To 10
                         RunStress(1)
                         RunStress(10)
                         RunStress(1000)
                     Next
                 End Sub)
    End Sub

    Friend NotInheritable Class PartitionedEnumerator
        Implements IEnumerator(Of T)

        Friend _owner As PartitionedHashSet(Of T)
        Friend _partitionIndex As Integer
        Friend _partitionEnumerator As IEnumerator(Of T)
        Friend _current As T

        Public Sub New()
            _partitionIndex = -1
            _partitionEnumerator = Nothing
            _current = Nothing
        End Sub

        Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
            Get
                Return _current
            End Get
        End Property

        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return _current
            End Get
        End Property

        Public Sub Reset() Implements IEnumerator.Reset
            _partitionIndex = -1
            _partitionEnumerator = Nothing
            _current = Nothing
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Dim result As Boolean
            If _partitionEnumerator IsNot Nothing AndAlso _partitionEnumerator.MoveNext() Then
                _current = _partitionEnumerator.Current
                result = True
            ElseIf _partitionIndex >= ThreadSlot.SlotCount Then
                result = False
            Else
                Do
                    _partitionIndex += 1
                    If _partitionIndex >= ThreadSlot.SlotCount Then
                        _partitionEnumerator = Nothing
                        _current = Nothing
                        Return False
                    End If
                Loop While _owner._partitions(_partitionIndex).Count = 0
                _partitionEnumerator = DirectCast(_owner._partitions(_partitionIndex).GetEnumerator(), IEnumerator(Of T))
                _current = Nothing
                _partitionEnumerator.MoveNext()
                _current = _partitionEnumerator.Current
                result = True
            End If
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Class
