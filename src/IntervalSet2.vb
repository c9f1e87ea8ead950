''' <summary>
''' Keeps a set of half-open ranges [start, start + length) as a sorted map from start to length,
''' supporting addition, range removal, intersection and totals. Additions are cheap and may leave
''' overlapping or touching entries; a dirty flag defers merging to Normalize, which the count,
''' total, enumeration and RemoveRange paths call first. The last-added range is tracked so that
''' consecutive appends continuing it extend one entry instead of creating new ones. Intersect walks
''' two normalized sets in step and builds its result directly in normalized form.
''' </summary>
Friend NotInheritable Class IntervalSet2
    Implements IEnumerable(Of KeyValuePair(Of Long, Long))

    ''' <summary>
    ''' True only when no two stored ranges overlap or touch; every AddInterval clears it.
    ''' </summary>
    Private _isNormalized As Boolean
    Private _intervals As SortedDictionary(Of Long, Long)
    ''' <summary>
    ''' Start and end of the most recently added or extended range; Long.MinValue means there is no
    ''' range to extend.
    ''' </summary>
    Private _lastStart As Long
    Private _lastEnd As Long

    Public Sub New()
        _isNormalized = True
        _intervals = New SortedDictionary(Of Long, Long)()
        _lastStart = Long.MinValue
        _lastEnd = Long.MinValue
    End Sub

    ''' <summary>
    ''' Self-test run once at type initialization, reporting failures through Trace.Assert. Adding
    ''' (0,1), (2,1), (1,1) gives three raw entries that normalize to {0:3}; removing (1,1) then
    ''' splits that into {0:1, 2:1}.
    ''' </summary>
    Shared Sub New()
        Dim test As IntervalSet2 = New IntervalSet2()
        test.AddInterval(0L, 1L)
        test.AddInterval(2L, 1L)
        test.AddInterval(1L, 1L)
        Trace.Assert(test._intervals.Count = 3)
        test.Normalize()
        Trace.Assert(test._intervals.Count = 1)
        Trace.Assert(test.GetIntervalCount() = 1)
        Trace.Assert(test._intervals(0L) = 3L)
        test.RemoveRange(1L, 1L)
        Trace.Assert(test.GetIntervalCount() = 2)
        Trace.Assert(test._intervals(0L) = 1L)
        Trace.Assert(test._intervals(2L) = 1L)
        Dim outer As IntervalSet2 = New IntervalSet2()
        outer.AddInterval(0L, 10L)
        Dim inner As IntervalSet2 = New IntervalSet2()
        inner.AddInterval(1L, 1L)
        inner.AddInterval(2L, 1L)
        Dim common As IntervalSet2 = Intersect(outer, inner)
        Trace.Assert(common.GetIntervalCount() = 1)
        Trace.Assert(common._intervals(1L) = 2L)
        outer.RemoveRange(1L, 1L)
        outer.RemoveRange(5L, 1L)
        Trace.Assert(outer.GetIntervalCount() = 3)
        Trace.Assert(outer._intervals(0L) = 1L)
        Trace.Assert(outer._intervals(6L) = 4L)
        Dim adjacent As IntervalSet2 = New IntervalSet2()
        adjacent.AddInterval(0L, 1L)
        adjacent.AddInterval(1L, 1L)
        adjacent.AddInterval(2L, 1L)
        Trace.Assert(adjacent._intervals.Count = 1)
        adjacent.Normalize()
        Trace.Assert(adjacent._intervals.Count = 1)
        Trace.Assert(adjacent._intervals(0L) = 3L)
    End Sub

    Friend Sub AddInterval(start As Long, length As Long)
        ' Fast path: a range that begins exactly where the previous one ended grows that entry, so
        ' adding (0,1), (1,1), (2,1) stores only {0:3} even before Normalize.
        If start = _lastEnd Then
            _intervals(_lastStart) += length
            _lastEnd = start + length
        Else
            Dim existing As Long = 0L
            If Not _intervals.TryGetValue(start, existing) Then
                _intervals.Add(start, length)
                _lastStart = start
                _lastEnd = _lastStart + length
            ElseIf length > existing Then
                _intervals(start) = length
                _lastStart = start
                _lastEnd = _lastStart + length
            End If
        End If
        _isNormalized = False
    End Sub

    Friend Sub Normalize()
        Dim merged As SortedDictionary(Of Long, Long)
        Dim currentStart, currentLength, currentEnd As Long
        Dim first As Boolean
        ' Merging is one pass over the keys in ascending order, carrying the current merged range
        ' and flushing it when a gap appears.
        If Not _isNormalized AndAlso _intervals.Count <> 0 Then
            merged = New SortedDictionary(Of Long, Long)()
            currentStart = 0L
            currentLength = 0L
            currentEnd = 0L
            first = True
            For Each item As KeyValuePair(Of Long, Long) In _intervals
                If first Then
                    currentStart = item.Key
                    currentLength = item.Value
                    currentEnd = currentStart + currentLength
                    first = False
                Else
                    Dim itemStart As Long = item.Key
                    Dim itemLength As Long = item.Value
                    Dim itemEnd As Long = itemStart + itemLength
                    ' Uses <= so that ranges which merely touch also merge: [0,1) and [1,2) become
                    ' [0,2).
                    If itemStart <= currentEnd Then
                        currentEnd = Math.Max(itemEnd, currentEnd)
                        currentLength = currentEnd - currentStart
                    Else
                        merged.Add(currentStart, currentLength)
                        currentStart = itemStart
                        currentLength = itemLength
                        currentEnd = itemEnd
                    End If
                End If
            Next
            merged.Add(currentStart, currentLength)
            _intervals = merged
            ' Cleared so the next AddInterval cannot try to extend through a key that may have
            ' been merged away and no longer exists.
            _lastStart = Long.MinValue
            _lastEnd = Long.MinValue
            _isNormalized = True
        End If
    End Sub

    Friend Function GetIntervalCount() As Integer
        Normalize()
        Return _intervals.Count
    End Function

    ''' <summary>
    ''' Summing after normalization counts overlaps once: adding (0,2) and (1,2) totals 3, not 4.
    ''' </summary>
    Friend Function GetTotalLength() As Long
        Normalize()
        Dim total As Long = 0L
        For Each item As KeyValuePair(Of Long, Long) In _intervals
            total += item.Value
        Next
        Return total
    End Function

    Friend Sub RemoveRange(start As Long, length As Long)
        Normalize()
        Dim itemStart As Long
        Dim i As Integer
        Dim rangeStart As Long = start
        Dim rangeEnd As Long
        Dim newStarts As List(Of Long)
        Dim j As Integer
        Dim toRemove, newLengths As List(Of Long)
        Dim itemEnd As Long
        Dim rangeLength As Long = length
        rangeEnd = rangeStart + rangeLength
        ' Changes are gathered first and applied after the loop because the dictionary cannot be
        ' modified while it is being enumerated.
        toRemove = New List(Of Long)(_intervals.Count)
        newStarts = New List(Of Long)(1000)
        newLengths = New List(Of Long)(1000)
        Dim itemLength As Long
        For Each item As KeyValuePair(Of Long, Long) In _intervals
            itemStart = item.Key
            itemLength = item.Value
            itemEnd = itemStart + itemLength
            ' Overlap test for half-open ranges; a stored range that only touches the removed
            ' range is left alone.
            If itemStart < rangeEnd AndAlso itemEnd > rangeStart Then
                toRemove.Add(itemStart)
                ' Keeps the part before the removed range and the part after it: removing (1,1)
                ' from {0:10} leaves {0:1, 2:8}, and then removing (5,1) leaves {0:1, 2:3, 6:4}.
                If itemStart < rangeStart Then
                    newStarts.Add(itemStart)
                    newLengths.Add(rangeStart - itemStart)
                End If
                If itemEnd > rangeEnd Then
                    newStarts.Add(rangeEnd)
                    newLengths.Add(itemEnd - rangeEnd)
                End If
            End If
        Next
        For j = 0 To toRemove.Count - 1
            _intervals.Remove(toRemove(j))
        Next
        ' The kept pieces are subsets of ranges that were already separated by gaps, so the set
        ' stays normalized without another merge.
        For i = 0 To newStarts.Count - 1
            _intervals.Add(newStarts(i), newLengths(i))
        Next
    End Sub

    Friend Shared Function Intersect(first As IntervalSet2, second As IntervalSet2) As IntervalSet2
        Dim result As IntervalSet2 = New IntervalSet2()
        ' GetEnumerator normalizes each input, so both sequences are sorted and free of overlaps
        ' before the walk starts.
        Dim firstItems As IEnumerator(Of KeyValuePair(Of Long, Long)) = first.GetEnumerator()
        Dim secondItems As IEnumerator(Of KeyValuePair(Of Long, Long)) = second.GetEnumerator()
        If Not firstItems.MoveNext() Then
            Return result
        End If
        If Not secondItems.MoveNext() Then
            Return result
        End If
        Do
            Dim firstItem As KeyValuePair(Of Long, Long) = firstItems.Current
            Dim secondItem As KeyValuePair(Of Long, Long) = secondItems.Current
            Dim firstStart As Long = firstItem.Key
            Dim firstLength As Long = firstItem.Value
            Dim firstEnd As Long = firstStart + firstLength
            Dim secondStart As Long = secondItem.Key
            Dim secondLength As Long = secondItem.Value
            Dim secondEnd As Long = secondStart + secondLength
            ' Advances whichever side lies wholly before the other; the loop ends as soon as
            ' either side runs out.
            If firstEnd < secondStart Then
                If Not firstItems.MoveNext() Then
                    Exit Do
                End If
            ElseIf secondEnd < firstStart Then
                If Not secondItems.MoveNext() Then
                    Exit Do
                End If
            Else
                Dim overlapStart As Long = Math.Max(firstStart, secondStart)
                Dim overlapEnd As Long = Math.Min(firstEnd, secondEnd)
                Dim overlapLength As Long = overlapEnd - overlapStart
                ' Ranges that only touch give a zero-length overlap, which is skipped. Entries go
                ' straight into the map because overlaps come out ascending and disjoint, which
                ' leaves the result normalized.
                If overlapLength > 0L Then
                    result._intervals.Add(overlapStart, overlapLength)
                End If
                ' overlapEnd is the smaller of the two ends, so one of these branches always
                ' matches. Advancing the side that ended keeps the other side's remainder for the
                ' next pair; {0:10} with {1:1, 2:1} (normalized to {1:2}) yields {1:2}.
                If overlapEnd = firstEnd Then
                    If Not firstItems.MoveNext() Then
                        Exit Do
                    End If
                ElseIf overlapEnd = secondEnd Then
                    If Not secondItems.MoveNext() Then
                        Exit Do
                    End If
                Else
                    Trace.Assert(False)
                End If
            End If
        Loop
        Return result
    End Function

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of Long, Long)) Implements IEnumerable(Of KeyValuePair(Of Long, Long)).GetEnumerator
        If Not _isNormalized Then
            Normalize()
        End If
        Return _intervals.GetEnumerator()
    End Function

    Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If Not _isNormalized Then
            Normalize()
        End If
        Return _intervals.GetEnumerator()
    End Function

    ''' <summary>
    ''' Returns the set to its freshly constructed state: empty, normalized, and with nothing to
    ''' extend.
    ''' </summary>
    Friend Sub Clear()
        _isNormalized = True
        _intervals.Clear()
        _lastStart = Long.MinValue
        _lastEnd = Long.MinValue
    End Sub
End Class
