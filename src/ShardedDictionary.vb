''' <summary>
''' A generic dictionary that spreads its entries over an array of ordinary Dictionary partitions.
''' Each keyed operation picks one partition as (key hash &gt;&gt; HashShift) And lastPartitionIndex
''' and forwards the call to it, while Count, Keys, Values, CopyTo, Clear and enumeration walk the
''' partitions in index order. It starts with two partitions. When Add or the indexer setter leaves
''' a partition holding more than one million entries, the partition count doubles and every entry
''' is rehashed into fresh partitions, up to 1024 of them, and Remove and Clear never reduce the
''' count. ShardEnumerator reads the owner's partition array and count directly.
''' </summary>
Friend NotInheritable Class ShardedDictionary(Of T0, T1)
    Implements IDictionary(Of T0, T1)

    ''' <summary>
    ''' Sets which hash bits choose the partition. For example, with HashShift 4 a hash of 4660
    ''' (0x1234) becomes 291, and 291 And 1 selects partition 1.
    ''' </summary>
    Friend ReadOnly HashShift As Integer

    ''' <summary>
    ''' The partition count is always 2 raised to currentSizeBitShift, which starts at 1 and stops
    ''' at 10, giving 2 up to 1024 partitions.
    ''' </summary>
    Private nextSizeBitShift As Integer = 1
    Private NumOfPartitionsBitShiftMax As Integer = 10
    Private currentSizeBitShift As Integer = nextSizeBitShift
    Private NumOfPartitions As Integer = 1 << currentSizeBitShift ' 2 Partitions
    ''' <summary>
    ''' Because the count is a power of two, this value works as a bit mask. Masking keeps every
    ''' index in 0..NumOfPartitions-1, even when an arithmetic shift of a negative hash leaves the
    ''' sign bits set.
    ''' </summary>
    Private lastPartitionIndex As Integer = NumOfPartitions - 1 ' Fast checking index of items within partition 

    ''' <summary>
    ''' The array length always equals NumOfPartitions. Growth replaces the array as a whole rather
    ''' than resizing it.
    ''' </summary>
    Private _dictionaryPartitions As Dictionary(Of T0, T1)()

    Friend Sub New(ByVal shift As Integer)
        ' Allocates the initial two partitions, each one empty.
        ReDim Me._dictionaryPartitions(Me.NumOfPartitions - 1)
        For i As Integer = 0 To Me._dictionaryPartitions.Length - 1
            Me._dictionaryPartitions(i) = New Dictionary(Of T0, T1)()
        Next
        Me.HashShift = shift
    End Sub


    Default Public Property Item(ByVal key As T0) As T1 Implements IDictionary(Of T0, T1).Item
        Get
            ' A Nothing key fails here on GetHashCode before any partition sees it.
            Dim hash As Integer = key.GetHashCode()
            Dim t As Integer = (hash >> Me.HashShift) And Me.lastPartitionIndex

            ' A missing key raises the partition's KeyNotFoundException.
            Return Me._dictionaryPartitions(t)(key)
        End Get
        Set(ByVal value As T1)
            Dim hash As Integer = key.GetHashCode()
            Dim partitionIndex As Integer = (hash >> Me.HashShift) And Me.lastPartitionIndex

            ' Assigning through the indexer overwrites an existing value, whereas Add throws on a
            ' duplicate.
            Me._dictionaryPartitions(partitionIndex)(key) = value

            ' Only the partition just written is checked against the one-million threshold.
            If Me._dictionaryPartitions(partitionIndex).Count > 1000000 Then
                ' Once 1024 partitions exist, growth stops and each partition keeps growing on its
                ' own.
                If Me.currentSizeBitShift <> Me.NumOfPartitionsBitShiftMax Then
                    Me.currentSizeBitShift += 1
                    Me.NumOfPartitions = (1 << Me.currentSizeBitShift)
                    ' The mask is updated before the rehash, so the loop below places entries
                    ' using the new, wider mask. For example, hash bits 291 move from partition 1
                    ' under mask 1 to partition 3 under mask 3.
                    Me.lastPartitionIndex = (Me.NumOfPartitions - 1)
                    Dim newpartitions As Dictionary(Of T0, T1)() = New Dictionary(Of T0, T1)(Me.NumOfPartitions - 1) {}
                    For idx As Integer = 0 To newpartitions.Length - 1
                        newpartitions(idx) = New Dictionary(Of T0, T1)()
                    Next
                    ' Runs one iteration per old partition, and each iteration re-derives every
                    ' entry's index.
                    Parallel.For(0, Me._dictionaryPartitions.Length, Sub(partitionIndex2 As Integer)
                                                                         For Each entry As KeyValuePair(Of T0, T1) In Me._dictionaryPartitions(partitionIndex2)
                                                                             Dim hash2 As Integer = entry.Key.GetHashCode()
                                                                             Dim partitionIndex3 As Integer = (hash2 >> Me.HashShift) And Me.lastPartitionIndex

                                                                             newpartitions(partitionIndex3).Add(entry.Key, entry.Value)
                                                                         Next
                                                                     End Sub)
                    ' The new array is swapped in only after Parallel.For has returned, that is,
                    ' after every entry has been copied.
                    Me._dictionaryPartitions = newpartitions
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property Keys() As ICollection(Of T0) Implements IDictionary(Of T0, T1).Keys
        Get
            ' Returns a new snapshot list in partition order, sized from Count up front.
            Dim allKeys As New List(Of T0)(Me.Count)

            For i As Integer = 0 To Me._dictionaryPartitions.Length - 1
                allKeys.AddRange(Me._dictionaryPartitions(i).Keys)
            Next

            Return allKeys
        End Get
    End Property
    Public ReadOnly Property Values() As ICollection(Of T1) Implements IDictionary(Of T0, T1).Values
        Get
            Dim allValues As New List(Of T1)(Me.Count)

            For i As Integer = 0 To Me._dictionaryPartitions.Length - 1
                allValues.AddRange(Me._dictionaryPartitions(i).Values)
            Next

            Return allValues
        End Get
    End Property

    ''' <summary>
    ''' Sums the count of every partition on each call, so the cost grows with the partition count.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements ICollection(Of KeyValuePair(Of T0, T1)).Count
        Get
            Dim total As Integer = 0
            For i As Integer = 0 To _dictionaryPartitions.Length - 1
                total += _dictionaryPartitions(i).Count
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of KeyValuePair(Of T0, T1)).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A duplicate key always hashes to the same partition, so that partition's Add throws
    ''' ArgumentException before the growth check runs.
    ''' </summary>
    Public Sub Add(ByVal key As T0, ByVal value As T1) Implements IDictionary(Of T0, T1).Add
        Dim hash As Integer = key.GetHashCode()
        Dim partitionIndex As Integer = (hash >> Me.HashShift) And Me.lastPartitionIndex

        Me._dictionaryPartitions(partitionIndex).Add(key, value)

        ' Applies the same doubling and rehash as the indexer setter.
        If Me._dictionaryPartitions(partitionIndex).Count > 1000000 Then
            If Me.currentSizeBitShift <> Me.NumOfPartitionsBitShiftMax Then
                Me.currentSizeBitShift += 1
                Me.NumOfPartitions = (1 << Me.currentSizeBitShift)
                Me.lastPartitionIndex = (Me.NumOfPartitions - 1)
                Dim newpartitions As Dictionary(Of T0, T1)() = New Dictionary(Of T0, T1)(Me.NumOfPartitions - 1) {}
                For idx As Integer = 0 To newpartitions.Length - 1
                    newpartitions(idx) = New Dictionary(Of T0, T1)()
                Next
                Parallel.For(0, Me._dictionaryPartitions.Length, Sub(partitionIndex2 As Integer)
                                                                     For Each entry As KeyValuePair(Of T0, T1) In Me._dictionaryPartitions(partitionIndex2)
                                                                         Dim hash2 As Integer = entry.Key.GetHashCode()
                                                                         Dim partitionIndex3 As Integer = (hash2 >> Me.HashShift) And Me.lastPartitionIndex

                                                                         newpartitions(partitionIndex3).Add(entry.Key, entry.Value)
                                                                     Next
                                                                 End Sub)
                Me._dictionaryPartitions = newpartitions
            End If
        End If
    End Sub

    Public Sub Add(ByVal pair As KeyValuePair(Of T0, T1)) Implements ICollection(Of KeyValuePair(Of T0, T1)).Add
        Me.Add(pair.Key, pair.Value)
    End Sub

    ''' <summary>
    ''' Empties each partition but keeps the current partition count.
    ''' </summary>
    Public Sub Clear() Implements ICollection(Of KeyValuePair(Of T0, T1)).Clear
        For i As Integer = 0 To Me._dictionaryPartitions.Length - 1
            Me._dictionaryPartitions(i).Clear()
        Next
    End Sub

    Public Sub ClearEntries()
        Me.Clear()
    End Sub

    ''' <summary>
    ''' Copies partition by partition and advances by each partition's count. For example,
    ''' partitions holding 3 and 2 entries with arrayIndex 5 fill slots 5-7 and then 8-9, and each
    ''' partition's own CopyTo checks that the space is there.
    ''' </summary>
    Public Sub CopyTo(ByVal array As KeyValuePair(Of T0, T1)(), ByVal arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of T0, T1)).CopyTo
        Dim dstIdx As Integer = arrayIndex
        For i As Integer = 0 To Me._dictionaryPartitions.Length - 1
            DirectCast(Me._dictionaryPartitions(i), ICollection(Of KeyValuePair(Of T0, T1))).CopyTo(array, dstIdx)
            dstIdx += Me._dictionaryPartitions(i).Count
        Next
    End Sub
    ''' <summary>
    ''' ContainsKey, Remove and TryGetValue each touch only the one partition the key maps to.
    ''' </summary>
    Public Function ContainsKey(ByVal key As T0) As Boolean Implements IDictionary(Of T0, T1).ContainsKey
        Dim hash As Integer = key.GetHashCode()
        Dim partitionIndex As Integer = (hash >> Me.HashShift) And Me.lastPartitionIndex

        Return Me._dictionaryPartitions(partitionIndex).ContainsKey(key)
    End Function

    Public Function Remove(ByVal key As T0) As Boolean Implements IDictionary(Of T0, T1).Remove
        Dim hash As Integer = key.GetHashCode()
        Dim partitionIndex As Integer = (hash >> Me.HashShift) And Me.lastPartitionIndex

        Return Me._dictionaryPartitions(partitionIndex).Remove(key)
    End Function

    Public Function Remove(ByVal pair As KeyValuePair(Of T0, T1)) As Boolean Implements ICollection(Of KeyValuePair(Of T0, T1)).Remove
        ' Removes only when the stored value equals pair.Value.
        Return Me.Contains(pair) AndAlso Me.Remove(pair.Key)
    End Function

    Public Function TryGetValue(ByVal key As T0, ByRef value As T1) As Boolean Implements IDictionary(Of T0, T1).TryGetValue
        Dim hash As Integer = key.GetHashCode()
        Dim partitionIndex As Integer = (hash >> Me.HashShift) And Me.lastPartitionIndex

        Return Me._dictionaryPartitions(partitionIndex).TryGetValue(key, value)
    End Function

    Public Function Contains(ByVal pair As KeyValuePair(Of T0, T1)) As Boolean Implements ICollection(Of KeyValuePair(Of T0, T1)).Contains
        Dim value = CType(Nothing, T1)

        ' Uses the default equality comparer for T1, which also accepts a Nothing value.
        Return Me.TryGetValue(pair.Key, value) AndAlso System.Collections.Generic.EqualityComparer(Of T1).Default.Equals(value, pair.Value)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of T0, T1)) Implements IEnumerable(Of KeyValuePair(Of T0, T1)).GetEnumerator
        ' Each call returns a new enumerator positioned before the first partition.
        Dim enumerator As New ShardEnumerator()
        enumerator.Owner = Me
        Return enumerator
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator()
    End Function

    Friend NotInheritable Class ShardEnumerator
        Implements IEnumerator(Of KeyValuePair(Of T0, T1))

        Friend Owner As ShardedDictionary(Of T0, T1)
        ''' <summary>
        ''' Here -1 means no partition has been opened yet, and NumOfPartitions means enumeration
        ''' has finished.
        ''' </summary>
        Friend BucketIndex As Integer = -1
        Friend BucketEnumerator As IEnumerator(Of KeyValuePair(Of T0, T1)) = Nothing
        ''' <summary>
        ''' Current returns this default pair before the first MoveNext and after the end.
        ''' </summary>
        Friend CurrentEntry As KeyValuePair(Of T0, T1) = Nothing

        Public ReadOnly Property Current() As KeyValuePair(Of T0, T1) Implements IEnumerator(Of KeyValuePair(Of T0, T1)).Current
            Get
                Return CurrentEntry
            End Get
        End Property

        Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
            Get
                Return CurrentEntry
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Nothing to Dispose
        End Sub

        Public Sub Reset() Implements IEnumerator.Reset
            Me.BucketIndex = -1
            Me.BucketEnumerator = Nothing
            Me.CurrentEntry = Nothing
        End Sub

        ''' <summary>
        ''' Drains the open partition first. When it is exhausted, the method opens the next
        ''' partition and calls itself again, so each empty partition costs one recursive call. For
        ''' example, with partition 0 empty and partition 1 holding A, the first call opens 0,
        ''' recurses, opens 1, recurses and returns A.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If Me.BucketEnumerator IsNot Nothing AndAlso Me.BucketEnumerator.MoveNext() Then
                Me.CurrentEntry = Me.BucketEnumerator.Current
                Return True
            End If

            ' After the end, BucketIndex stays at NumOfPartitions, so repeated calls keep
            ' returning False without advancing further.
            If Me.BucketIndex >= Me.Owner.NumOfPartitions Then
                Return False
            End If

            Me.BucketIndex += 1

            If Me.BucketIndex >= Me.Owner.NumOfPartitions Then
                ' no more partitions
                Me.BucketEnumerator = Nothing
                Me.CurrentEntry = Nothing
                Return False
            End If

            Me.BucketEnumerator = Me.Owner._dictionaryPartitions(Me.BucketIndex).GetEnumerator()
            Me.CurrentEntry = Nothing

            Return Me.MoveNext()
        End Function
    End Class

End Class
