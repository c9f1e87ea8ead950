''' <summary>
''' Stores values at non-negative Long indexes in a three-level tree of dictionaries, splitting each
''' index into 21-bit top, mid and leaf parts, so only used ranges take space. The indexer returns
''' Nothing for unset indexes, rejects negative indexes and Nothing values, and keeps _count equal
''' to the number of stored indexes. The nested enumerator walks the three levels in dictionary
''' order and rebuilds each index from its parts, so results are not sorted by index. RunSelfTest
''' checks this round trip on several key sets.
''' </summary>
Friend NotInheritable Class SparseLongMap(Of T)
    Implements IEnumerable(Of KeyValuePair(Of Long, T))

    ''' <summary>
    ''' Maps the top 21-bit part to a dictionary keyed by the middle part, whose values map the low
    ''' part to the stored value.
    ''' </summary>
    Private _root As New Dictionary(Of Integer, Dictionary(Of Integer, Dictionary(Of Integer, T)))
    Private _count As Long

    Public Sub New()
    End Sub

    Default Friend Property Item(index As Long) As T
        Get
            If index < 0L Then
                Throw New IndexOutOfRangeException()
            End If

            Dim remaining As Long = index
            Dim top As Integer
            Dim mid As Integer
            Dim leaf As Integer
            ' Splits index into three 21-bit parts from the low end, so &H200001 gives leaf 1, mid
            ' 1, top 0; a non-negative Long has 63 bits, so top needs no more than 21.
            leaf = CInt(remaining And &H1FFFFFL)
            remaining >>= 21
            mid = CInt(remaining And &H1FFFFFL)
            remaining >>= 21
            top = CInt(remaining And &H1FFFFFL)
            Dim midLevel As Dictionary(Of Integer, Dictionary(Of Integer, T)) = Nothing
            If Not _root.TryGetValue(top, midLevel) Then
                ' Any missing level means the index was never set and Nothing is returned; for a
                ' value type T that is the default value, which looks the same as a stored
                ' default.
                Return Nothing
            End If

            Trace.Assert(midLevel IsNot Nothing)
            Dim leafLevel As Dictionary(Of Integer, T) = Nothing
            If Not midLevel.TryGetValue(mid, leafLevel) Then
                Return Nothing
            End If

            Dim found As T = Nothing
            If leafLevel.TryGetValue(leaf, found) Then
                Return found
            End If

            Return Nothing
        End Get

        Set(value As T)
            If index < 0L Then
                Throw New IndexOutOfRangeException()
            End If

            ' A Nothing value is refused, so for reference types a Nothing read always means the
            ' index is absent.
            If value Is Nothing Then
                Throw New InvalidOperationException()
            End If

            Dim remaining As Long = index
            Dim top As Integer
            Dim mid As Integer
            Dim leaf As Integer
            leaf = CInt(remaining And &H1FFFFFL)
            remaining >>= 21
            mid = CInt(remaining And &H1FFFFFL)
            remaining >>= 21
            top = CInt(remaining And &H1FFFFFL)
            Dim leafLevel As Dictionary(Of Integer, T) = Nothing
            Dim midLevel As Dictionary(Of Integer, Dictionary(Of Integer, T)) = Nothing
            ' Levels are created on first use and never removed, so every mid and leaf dictionary
            ' holds at least one entry, which the enumerator's asserts rely on.
            If Not _root.TryGetValue(top, midLevel) Then
                midLevel = New Dictionary(Of Integer, Dictionary(Of Integer, T))
                _root(top) = midLevel
            End If

            If Not midLevel.TryGetValue(mid, leafLevel) Then
                leafLevel = New Dictionary(Of Integer, T)
                midLevel.Add(mid, leafLevel)
            End If

            ' Taking the leaf count before and after the write makes an overwrite leave _count
            ' unchanged and a new index add one.
            _count -= leafLevel.Count
            leafLevel(leaf) = value
            _count += leafLevel.Count
        End Set
    End Property

    Friend Function GetCount() As Long
        Return _count
    End Function

    Friend Shared Sub RunSelfTestAsync()
        ' The returned task is discarded, so the caller does not wait; failures show up only
        ' through Trace.Assert on the pool thread.
        Task.Run(New Action(AddressOf SparseLongMap(Of T).RunSelfTest))
    End Sub

    Private Shared Sub VerifyRoundTrip(values As List(Of Long))
        ' Always tests a SparseLongMap(Of String), whatever T is; each key's text is stored so
        ' every value can be checked against its key.
        Dim map As New SparseLongMap(Of String)
        For i As Integer = 0 To values.Count - 1
            map(values(i)) = values(i).ToString()
        Next

        Dim keys As New List(Of Long)(values.Count)
        Dim texts As New List(Of String)(values.Count)
        For Each pair As KeyValuePair(Of Long, String) In map
            keys.Add(pair.Key)
            texts.Add(pair.Value)
        Next

        Dim keyArray As Long() = keys.ToArray()
        Dim textArray As String() = texts.ToArray()
        Dim expected As Long() = values.ToArray()
        ' Sorting texts alongside keys keeps each text paired with its key, so enumeration order
        ' does not matter; values must be unique, because duplicates collapse into one entry and
        ' fail the length check.
        Array.Sort(keyArray, textArray)
        Array.Sort(expected)
        Trace.Assert(keyArray.Length = expected.Length)
        Dim position As Integer = 0
        While position <= expected.Length - 1
            Trace.Assert(expected(position) = keyArray(position))
            Trace.Assert(keyArray(position).ToString() = textArray(position))
            position += 1
        End While
    End Sub

    Private Shared Sub RunSelfTest()
        SparseLongMap(Of T).VerifyRoundTrip(New List(Of Long) From {
            0
        })
        Dim lowKeys As New List(Of Long)()
        Dim lowIndex As Integer = 0
        ' 0 to &H1FFFFF fill exactly one leaf dictionary under mid 0, top 0.
        While lowIndex <= &H1FFFFF
            lowKeys.Add(lowIndex)
            lowIndex += 1
        End While

        SparseLongMap(Of T).VerifyRoundTrip(lowKeys)
        Dim offsetKeys As New List(Of Long)()
        Dim offsetIndex As Integer = 0
        While offsetIndex <= &H1FFFFF
            ' Adding &H400000 moves the same leaf range under mid 2.
            offsetKeys.Add(offsetIndex + &H400000L)
            offsetIndex += 1
        End While

        SparseLongMap(Of T).VerifyRoundTrip(offsetKeys)
        Dim rangeKeys As New List(Of Long)()
        Dim rangeIndex As Integer = &H1FFFFF
        ' &H1FFFFF to 10485759 (&H9FFFFF) crosses from mid 0 through mid 4.
        While rangeIndex <= 10485759
            rangeKeys.Add(rangeIndex)
            rangeIndex += 1
        End While

        SparseLongMap(Of T).VerifyRoundTrip(rangeKeys)
        Dim randomKeys As New List(Of Long)()
        Dim seen As New HashSet(Of Long)()
        Dim generator As New Random()
        ' 80000 bytes give 10000 Int64 candidates; negatives and repeats are dropped so the keys
        ' are valid and unique, and their high bits reach the top level.
        Dim buffer As Byte() = New Byte(79999) {}
        generator.NextBytes(buffer)
        Dim randomIndex As Integer = 0
        While randomIndex <= 9999
            Dim candidate As Long = BitConverter.ToInt64(buffer, randomIndex * 8)
            If candidate >= 0 AndAlso seen.Add(candidate) Then
                randomKeys.Add(candidate)
            End If

            randomIndex += 1
        End While

        SparseLongMap(Of T).VerifyRoundTrip(randomKeys)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of Long, T)) Implements IEnumerable(Of KeyValuePair(Of Long, T)).GetEnumerator
        Return New SparseLongMapEnumerator(Me)
    End Function

    Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public NotInheritable Class SparseLongMapEnumerator
        Implements IEnumerator(Of KeyValuePair(Of Long, T))

        Friend _owner As SparseLongMap(Of T)
        ''' <summary>
        ''' Cursors for the three levels; _midEnumerator and _leafEnumerator stay Nothing until the
        ''' first MoveNext.
        ''' </summary>
        Friend _levelEnumerator As IEnumerator(Of KeyValuePair(Of Integer, Dictionary(Of Integer, Dictionary(Of Integer, T))))
        Friend _midEnumerator As IEnumerator(Of KeyValuePair(Of Integer, Dictionary(Of Integer, T)))
        Friend _leafEnumerator As IEnumerator(Of KeyValuePair(Of Integer, T))
        Private _topKey As Integer
        Private _midKey As Integer
        Private _leafKey As Integer
        Private _currentValue As T

        Public Sub New(owner As SparseLongMap(Of T))
            _owner = owner
            _levelEnumerator = owner._root.GetEnumerator()
            _midEnumerator = Nothing
            _leafEnumerator = Nothing
        End Sub

        Public ReadOnly Property Current As KeyValuePair(Of Long, T) Implements IEnumerator(Of KeyValuePair(Of Long, T)).Current
            Get
                Dim top As Integer = _topKey
                Dim mid As Integer = _midKey
                Dim leaf As Integer = _leafKey
                ' Rebuilds the index by shifting the parts back: top 0, mid 1, leaf 1 gives
                ' 2097153.
                Return New KeyValuePair(Of Long, T)(leaf Or (CLng(mid) << 21) Or (CLng(top) << 42), _currentValue)
            End Get
        End Property

        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Sub Reset() Implements IEnumerator.Reset
            ' Reset starts again from the root, but Current keeps its last values until MoveNext
            ' is called.
            _levelEnumerator = _owner._root.GetEnumerator()
            _midEnumerator = Nothing
            _leafEnumerator = Nothing
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' A Nothing leaf cursor makes the ?. result Nothing, which If treats as False; the
            ' cursors then advance leaf first, then mid, then top.
            If _leafEnumerator?.MoveNext() Then
                _leafKey = _leafEnumerator.Current.Key
                _currentValue = _leafEnumerator.Current.Value
                Return True
            End If

            If _midEnumerator?.MoveNext() Then
                _midKey = _midEnumerator.Current.Key
                _leafEnumerator = _midEnumerator.Current.Value.GetEnumerator()
                ' The assert holds because the setter only creates a leaf dictionary when storing
                ' into it.
                Trace.Assert(_leafEnumerator.MoveNext())
                _leafKey = _leafEnumerator.Current.Key
                _currentValue = _leafEnumerator.Current.Value
                Return True
            End If

            If _levelEnumerator.MoveNext() Then
                _topKey = _levelEnumerator.Current.Key
                _midEnumerator = _levelEnumerator.Current.Value.GetEnumerator()
                Trace.Assert(_midEnumerator.MoveNext())
                _midKey = _midEnumerator.Current.Key
                _leafEnumerator = _midEnumerator.Current.Value.GetEnumerator()
                Trace.Assert(_leafEnumerator.MoveNext())
                _leafKey = _leafEnumerator.Current.Key
                _currentValue = _leafEnumerator.Current.Value
                Return True
            End If

            Return False
        End Function

        Protected Sub DisposeCore(disposing As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeCore(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Class
