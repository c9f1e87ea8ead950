' Spreads one key-value map over a list of ordinary dictionaries so that none grows past a chunk
' capacity. Each key lives in exactly one chunk, and lookups, updates and removals scan the chunks
' in order until the key is found. Add fills the first chunk with room or appends a new chunk, and
' halves the capacity after an out-of-memory error. The nested enumerator walks the chunks in
' order and yields each chunk's pairs in turn.
Imports System
Imports System.Collections.Generic

''' <summary>
''' A combination of multiple dictionaries into one.
''' By default the maximum number of dictionary entries is one million
''' after which a new dictionary is added to the list avoiding the dictionary
''' bucket size from growing too large and causing the dictionary to operate
''' more slowly and fail with OutOfMemoryException.
''' </summary>
Friend NotInheritable Class SplitDictionary(Of TKey, TValue) 'This class allows a large dictionary to grow beyond 85000 bytes with minimal impact on performance
    Implements IDictionary(Of TKey, TValue)

    ''' <summary>
    ''' Upper bound on entries per chunk before Add moves on. Halving it after an out-of-memory
    ''' error makes later chunks smaller and makes existing chunks at or above the new bound count
    ''' as full.
    ''' </summary>
    Private _chunkCapacity As Integer = 1000000
    Private ReadOnly _chunks As New List(Of Dictionary(Of TKey, TValue))
    ''' <summary>
    ''' Makes sure the per-chunk counts are logged only for the first out-of-memory error.
    ''' </summary>
    Friend _overflowReported As Boolean = False
    Friend Function GetChunks() As List(Of Dictionary(Of TKey, TValue))
        Return _chunks
    End Function

#Region "IDictionary Implementation"

    ''' <summary>
    ''' Adds up every chunk's count on each call, so the cost grows with the number of chunks.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
        Get
            Dim total As Long = 0
            For i As Integer = 0 To _chunks.Count - 1
                total += _chunks(i).Count
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the first chunk's match, which is the only match while keys stay unique
    ''' across chunks. The setter replaces the value inside the chunk that holds the key and
    ''' otherwise falls back to Add.
    ''' </summary>
    Default Public Property Item(key As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
        Get
            If key Is Nothing Then Throw New ArgumentNullException("Key")
            Dim found As TValue = Nothing
            For i As Integer = 0 To _chunks.Count - 1
                If _chunks(i).TryGetValue(key, found) Then Return found
            Next
            Throw New KeyNotFoundException
        End Get
        Set(value As TValue)
            If key Is Nothing Then Throw New ArgumentNullException("Key")
            For i As Integer = 0 To _chunks.Count - 1
                If _chunks(i).ContainsKey(key) Then
                    _chunks(i)(key) = value
                    Exit Property
                End If
            Next
            Add(key, value)
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list on each call, so later changes do not show up in it. Keys and Values both
    ''' follow chunk order and each chunk's own order, so their positions line up for an unchanged
    ''' dictionary.
    ''' </summary>
    Public ReadOnly Property Keys As ICollection(Of TKey) Implements IDictionary(Of TKey, TValue).Keys
        Get
            Dim allKeys As New List(Of TKey)(Count)
            For i As Integer = 0 To _chunks.Count - 1
                allKeys.AddRange(_chunks(i).Keys)
            Next
            Return allKeys
        End Get
    End Property

    Public ReadOnly Property Values As ICollection(Of TValue) Implements IDictionary(Of TKey, TValue).Values
        Get
            Dim allValues As New List(Of TValue)(Count)
            For i As Integer = 0 To _chunks.Count - 1
                allValues.AddRange(_chunks(i).Values)
            Next
            Return allValues
        End Get
    End Property


    Public Sub Add(item As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
        Add(item.Key, item.Value)
    End Sub

    ''' <summary>
    ''' The duplicate check scans every chunk first, because keys must stay unique across chunks:
    ''' lookups stop at the first match. A key then goes into the first chunk below capacity, so
    ''' space freed by Remove is reused. When every chunk is full, or the quick path throws
    ''' OutOfMemoryException, a new chunk is appended with the current capacity, and after an error
    ''' that capacity is halved first, from 1,000,000 to 500,000.
    ''' </summary>
    Public Sub Add(key As TKey, value As TValue) Implements IDictionary(Of TKey, TValue).Add
        If ContainsKey(key) Then Throw New ArgumentException("Key already exists in collection.")
        Try
            'Quick path
            For i As Integer = 0 To _chunks.Count - 1
                If _chunks(i).Count < _chunkCapacity Then
                    _chunks(i).Add(key, value)
                    Exit Sub
                End If
            Next

        Catch ex As OutOfMemoryException
            Try
                If Not _overflowReported Then
                    _overflowReported = True
                    TraceLog.LogMessage("Too many dictionaries. Reducing bucket size from {0:N0}", _chunks.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    For i As Integer = 0 To _chunks.Count - 1
                        TraceLog.LogMessage(" Dictionary {0} has {1:N0}", i, _chunks(i).Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Next
                End If
            Catch
                TraceLog.LogMessage("Too many dictionaries", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Try

            ' Only the quick path is inside the Try, so the new chunk allocated below is not
            ' covered by this handler.
            _chunkCapacity \= 2
        End Try

        _chunks.Add(New Dictionary(Of TKey, TValue)(_chunkCapacity))
        _chunks(_chunks.Count - 1).Add(key, value)


    End Sub

    ''' <summary>
    ''' Clear drops the chunks themselves, while ClearChunks below empties each chunk but keeps it
    ''' in the list for reuse.
    ''' </summary>
    Public Sub Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
        _chunks.Clear()
    End Sub
    Friend Sub ClearChunks()
        For i As Integer = 0 To _chunks.Count - 1
            _chunks(i).Clear()
        Next
    End Sub


    ''' <summary>
    ''' Copies chunk by chunk, moving the target index forward by each chunk's count, so the pairs
    ''' land contiguously in enumeration order.
    ''' </summary>
    Public Sub CopyTo(array() As KeyValuePair(Of TKey, TValue), arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
        Dim index As Integer = arrayIndex
        For i As Integer = 0 To _chunks.Count - 1
            DirectCast(_chunks(i), ICollection(Of KeyValuePair(Of TKey, TValue))).CopyTo(array, index)
            index += _chunks(i).Count
        Next
    End Sub

    ''' <summary>
    ''' True only when the key is found and its stored value equals the given value under the
    ''' default comparer for TValue.
    ''' </summary>
    Public Function Contains(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
        For i As Integer = 0 To _chunks.Count - 1
            Dim found As TValue = Nothing
            If _chunks(i).TryGetValue(item.Key, found) Then
                If EqualityComparer(Of TValue).Default.Equals(found, item.Value) Then Return True
            End If
        Next
        Return False
    End Function

    Public Function ContainsKey(ByVal key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).ContainsKey
        For i As Integer = 0 To _chunks.Count - 1
            If _chunks(i).ContainsKey(key) Then Return True
        Next
        Return False
    End Function

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
        Return New SplitDictionaryEnumerator With {._owner = Me}
    End Function

    ''' <summary>
    ''' The pair is removed only when the stored value equals its value.
    ''' </summary>
    Public Function Remove(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
        Return Contains(item) AndAlso Remove(item.Key)
    End Function

    ''' <summary>
    ''' Removes the key from the one chunk that holds it, which leaves a free slot the next Add can
    ''' fill.
    ''' </summary>
    Public Function Remove(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).Remove
        If key Is Nothing Then Throw New ArgumentNullException("Key")
        For i As Integer = 0 To _chunks.Count - 1
            If _chunks(i).ContainsKey(key) Then Return _chunks(i).Remove(key)
        Next
        Return False
    End Function

    Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean Implements IDictionary(Of TKey, TValue).TryGetValue
        If key Is Nothing Then Throw New ArgumentNullException("Key")
        For i As Integer = 0 To _chunks.Count - 1
            If _chunks(i).TryGetValue(key, value) Then Return True
        Next
        Return False
    End Function

    Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
#End Region

    ''' <summary>
    ''' Places a pair exactly as Add does, but without the duplicate check or out-of-memory
    ''' handling. The caller must make sure the key is absent, because a copy in a later chunk would
    ''' go undetected.
    ''' </summary>
    Friend Sub AddToChunk(key As TKey, value As TValue)
        For i As Integer = 0 To _chunks.Count - 1
            If _chunks(i).Count < _chunkCapacity Then
                _chunks(i).Add(key, value)
                Exit Sub
            End If
        Next
        _chunks.Add(New Dictionary(Of TKey, TValue)(_chunkCapacity))
        _chunks(_chunks.Count - 1).Add(key, value)
    End Sub

    ''' <summary>
    ''' Walks the owner's chunks in list order and yields every pair of one chunk before moving on;
    ''' it reads the owner's live list rather than a copy.
    ''' </summary>
    Friend NotInheritable Class SplitDictionaryEnumerator
        Implements IEnumerator(Of KeyValuePair(Of TKey, TValue))
        Friend _owner As SplitDictionary(Of TKey, TValue)
        ''' <summary>
        ''' A value of -1 means no chunk has been opened yet, and one at or past the chunk count
        ''' means the walk has finished.
        ''' </summary>
        Friend _chunkIndex As Integer = -1
        Friend _chunkEnumerator As IEnumerator(Of KeyValuePair(Of TKey, TValue)) = Nothing
        Friend _currentPair As KeyValuePair(Of TKey, TValue) = Nothing
        Public ReadOnly Property Current As KeyValuePair(Of TKey, TValue) Implements IEnumerator(Of KeyValuePair(Of TKey, TValue)).Current
            Get
                Return _currentPair
            End Get
        End Property

        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return _currentPair
            End Get
        End Property
        ''' <summary>
        ''' Holds nothing that needs releasing; the chunk enumerators are simply dropped.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

        End Sub

        Public Sub Reset() Implements IEnumerator.Reset
            _chunkIndex = -1
            _chunkEnumerator = Nothing
            _currentPair = Nothing
        End Sub

        ''' <summary>
        ''' Tries the current chunk first. When that chunk is used up, it opens the next chunk and
        ''' calls itself again, which also skips empty chunks. For chunks of 2, 0 and 1 pairs it
        ''' yields two pairs, passes the empty chunk, yields one pair, and then returns False on
        ''' this call and every later one.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _chunkEnumerator IsNot Nothing AndAlso _chunkEnumerator.MoveNext Then
                _currentPair = _chunkEnumerator.Current
                Return True
            ElseIf _chunkIndex >= _owner._chunks.Count Then
                Return False
            Else
                _chunkIndex += 1
                If _chunkIndex >= _owner._chunks.Count Then
                    _chunkEnumerator = Nothing
                    _currentPair = Nothing
                    Return False
                Else
                    _chunkEnumerator = _owner._chunks(_chunkIndex).GetEnumerator
                    _currentPair = Nothing
                    Return MoveNext()
                End If
            End If
        End Function
    End Class
End Class
