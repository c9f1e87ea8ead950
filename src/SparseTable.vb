''' <summary>
''' Maps byte offsets to values by spreading entries over an array of sorted lists, each covering
''' 2^24 blocks. A shift amount, prefetchSize, is computed once from the block size and picks the
''' list for an offset. Every lookup, store and add uses that same shift. Enumeration visits the
''' lists in array order and each list in key order, so non-negative offsets come out ascending.
''' </summary>
Friend NotInheritable Class SparseTable(Of TValue)
    Implements IEnumerable(Of KeyValuePair(Of Long, TValue))
    Private prefetchSize As Long
    Private dataLinien() As SortedList(Of Long, TValue)
    ''' <summary>
    ''' The shared constructor is a self-check. With block size 2 and device size 4, it stores and
    ''' reads back offsets 0 to 3, which all shift to list 0, and it asserts the shift is 24 + 1 =
    ''' 25.
    ''' </summary>
    Shared Sub New()
        Dim aaa = New SparseTable(Of Long)(2, 4)
        aaa(0) = 0
        aaa(1) = 1
        aaa(2) = 2
        aaa(3) = 3
        Trace.Assert(aaa(0) = 0)
        Trace.Assert(aaa(1) = 1)
        Trace.Assert(aaa(2) = 2)
        Trace.Assert(aaa(3) = 3)
        Trace.Assert(aaa.prefetchSize = 25)
    End Sub
    Sub New(BlockSize As Long, DeviceSize As Long)
        DeviceSize = Math.Max(DeviceSize, BlockSize)
        ' The number of lists is the block count divided by 2^24, rounded up, and is at least one.
        ' For example, block size 4096 and device size 2^40 give 2^28 blocks and (2^28 + 2^24 - 1)
        ' \ 2^24 = 16 lists.
        Dim ArrayCount = (Math.Max(DeviceSize \ BlockSize, 16777216L) + 16777215L) \ 16777216
        ReDim dataLinien(CInt(ArrayCount - 1))
        For x = 0 To dataLinien.Length - 1
            dataLinien(x) = New SortedList(Of Long, TValue)
        Next
        Dim a As Long = BlockSize
        ' The block size must be a power of two so that shifting by 24 plus its base-2 logarithm
        ' divides an offset by exactly 2^24 blocks. For 4096 the loop adds 12, giving 36, and
        ' offset 2^40 - 1 maps to list 15.
        Trace.Assert((a And (a - 1)) = 0)
        prefetchSize = 24
        While Not BlockSize <= 1
            BlockSize = BlockSize >> 1
            prefetchSize += 1
        End While
    End Sub

    Friend Function Count() As Integer
        Count = 0
        For x = 0 To dataLinien.Length - 1
            Count += dataLinien(x).Count
        Next
    End Function

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of Long, TValue)) Implements IEnumerable(Of KeyValuePair(Of Long, TValue)).GetEnumerator
        Return New BlockEnumerator(Me)
    End Function
    Default Friend Property ElementBy(offset As Long) As TValue
        Get
            Dim tmp = offset >> CInt(prefetchSize)
            ' An out-of-range offset fails on the array index, and a missing key makes the
            ' SortedList getter throw KeyNotFoundException. The setter adds or replaces.
            Return dataLinien(CInt(tmp))(offset)
        End Get
        Set(value As TValue)
            Dim tmp = offset >> CInt(prefetchSize)
            dataLinien(CInt(tmp))(offset) = value
        End Set
    End Property

    Friend Function TryGetValue2(offset As Long, ByRef value As TValue) As Boolean
        Dim tmp = offset >> CInt(prefetchSize)
        ' Unlike the indexer, an offset whose list index is negative or past the array returns
        ' False instead of throwing.
        If tmp < 0 Then Return False
        If tmp >= dataLinien.Length Then Return False
        Return dataLinien(CInt(tmp)).TryGetValue(offset, value)
    End Function

    Friend Sub Add3(offset As Long, value As TValue)
        Dim tmp = offset >> CInt(prefetchSize)
        ' SortedList.Add throws ArgumentException if the offset is already present.
        dataLinien(CInt(tmp)).Add(offset, value)
    End Sub

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private NotInheritable Class BlockEnumerator
        Implements IEnumerator(Of KeyValuePair(Of Long, TValue))

        Private _table As SparseTable(Of TValue)
        Private SumEnumerator As IEnumerator(Of KeyValuePair(Of Long, TValue)) = Nothing
        Private _blockIndex As Integer = -1
        Public Sub New(parent As SparseTable(Of TValue))
            _table = parent
        End Sub

        Public ReadOnly Property Current As KeyValuePair(Of Long, TValue) Implements IEnumerator(Of KeyValuePair(Of Long, TValue)).Current
            Get
                Return SumEnumerator.Current
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
            Get
                Return SumEnumerator.Current
            End Get
        End Property

        Public Sub Reset() Implements IEnumerator.Reset
            SumEnumerator = Nothing
            _blockIndex = -1
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Empty lists are skipped: when the current list is exhausted, the enumerator moves to
            ' the next one, and it returns False only after the last list is exhausted.
            While True
                If Not SumEnumerator Is Nothing Then
                    If SumEnumerator.MoveNext Then
                        Return True
                    End If
                End If
                If _blockIndex >= _table.dataLinien.Length - 1 Then
                    Exit While
                End If
                _blockIndex += 1
                SumEnumerator = _table.dataLinien(_blockIndex).GetEnumerator
            End While
            Return False
        End Function
        Private disposedValue As Boolean
        Protected Sub DisposeCore(disposing As Boolean)
            If Not disposedValue Then
                disposedValue = True
            End If
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeCore(disposing:=True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Class
