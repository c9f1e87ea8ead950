''' <summary>
''' Indexes entries by a sorted TKey bucket and, inside each bucket, by ascending ULong position. It
''' stores CacheKeys and turns them into TEntry values through the KeyedRegistry given to the
''' constructor, only when visiting or copying. The three ForEach methods walk buckets in key order
''' and positions in ascending order, handing visitors raw keys, resolved entries or merged runs.
''' GetBucketValues returns a fresh resolved copy of one bucket, and TraceDump prints the runs.
''' </summary>
Friend NotInheritable Class OrderedBucketIndex(Of TKey As IEquatable(Of TKey), TEntry As CacheEntryBase)
    Friend _allocator As SizeFormatter.LockHandle
    Friend _resolver As KeyedRegistry(Of TEntry)
    Friend _buckets As SortedDictionary(Of TKey, SortedList(Of ULong, CacheKey))
    ''' <summary>
    ''' Shared by all instances of the same closed generic type and returned in place of a missing
    ''' bucket, so it must stay empty; GetBucketValues asserts that.
    ''' </summary>
    Friend Shared _emptyBucket As New SortedList(Of ULong, CacheKey)

    Public Sub New(resolver As KeyedRegistry(Of TEntry))
        _allocator = New SizeFormatter.LockHandle()
        _buckets = New SortedDictionary(Of TKey, SortedList(Of ULong, CacheKey))
        _resolver = resolver
    End Sub

    Friend Sub ForEachValue(visitor As ValueVisitor)
        For Each bucket As KeyValuePair(Of TKey, SortedList(Of ULong, CacheKey)) In _buckets
            For Each entry As KeyValuePair(Of ULong, CacheKey) In bucket.Value
                ' GetItem is called for every entry at visit time, so the visitor sees what the
                ' registry holds at that moment.
                visitor(bucket.Key, entry.Key, _resolver.GetItem(entry.Value))
            Next
        Next
    End Sub

    Friend Function CountEntries() As Integer
        Dim total As Integer = 0
        For Each bucket As KeyValuePair(Of TKey, SortedList(Of ULong, CacheKey)) In _buckets
            ' Sums bucket sizes on each call; no running total is kept.
            total += bucket.Value.Count
        Next
        Return total
    End Function

    Friend Sub ForEachEntry(visitor As EntryVisitor)
        For Each bucket As KeyValuePair(Of TKey, SortedList(Of ULong, CacheKey)) In _buckets
            For Each entry As KeyValuePair(Of ULong, CacheKey) In bucket.Value
                visitor(bucket.Key, entry.Key, entry.Value)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Groups neighbouring positions that share an equal CacheKey
    ''' into one run; numeric gaps do not split a run. Example: 5→A, 6→A, 9→A, 10→B gives runs 5-9
    ''' for A and 10-10 for B. Every bucket must be non-empty, because Keys(0) is read without a
    ''' check.
    ''' </summary>
    Friend Sub ForEachRun(visitor As RunVisitor)
        For Each bucket As KeyValuePair(Of TKey, SortedList(Of ULong, CacheKey)) In _buckets
            Dim entries As SortedList(Of ULong, CacheKey) = bucket.Value
            Dim position As Integer = 1
            Dim runEnd As ULong = entries.Keys(0)
            Dim runStart As ULong = entries.Keys(0)
            Dim runKey As CacheKey = entries.Values(0)
            ' Index 0 seeds the run, so the scan starts at 1; each change of CacheKey emits the
            ' finished run and starts a new one.
            While position < entries.Count
                If entries.Values(position) = runKey Then
                    runEnd = entries.Keys(position)
                Else
                    visitor(bucket.Key, runStart, runEnd, _resolver.GetItem(runKey), runKey)
                    runStart = entries.Keys(position)
                    runEnd = entries.Keys(position)
                    runKey = entries.Values(position)
                End If

                position += 1
            End While

            ' The last run of each bucket is emitted only here; a one-entry bucket yields a single
            ' run whose start equals its end.
            visitor(bucket.Key, runStart, runEnd, _resolver.GetItem(runKey), runKey)
        Next
    End Sub

    Friend Function GetBucketValues(key As TKey) As SortedList(Of ULong, TEntry)
        Dim owner = Me
        Dim found As SortedList(Of ULong, CacheKey)
        Dim bucket As SortedList(Of ULong, CacheKey)
        Dim selected As SortedList(Of ULong, CacheKey)
        Dim lookupKey As TKey = key
        found = Nothing

        selected = Nothing
        found = Nothing
        ' A missing key falls back to the empty list, so the result is an empty copy rather than
        ' Nothing.
        If owner._buckets.TryGetValue(lookupKey, found) Then
            selected = found
        Else
            Trace.Assert(_emptyBucket.Count = 0)
            selected = _emptyBucket
        End If

        bucket = selected
        ' The copy is new, so callers may change it without touching the index; positions are
        ' added in ascending order.
        Dim result As New SortedList(Of ULong, TEntry)(bucket.Count)
        Dim last As Integer = bucket.Count - 1
        Dim position As Integer = 0
        While position <= last
            result.Add(bucket.Keys(position), owner._resolver.GetItem(bucket.Values(position)))
            position += 1
        End While

        Return result
    End Function

    Friend Sub TraceDump(message As String)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108052766), message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim label As String = StringResolver.Lookup(-2108052829)
        ' The per-run label changes when TKey is ULong; header and footer lines, each carrying
        ' message, frame the runs.
        If GetType(TKey) Is GetType(ULong) Then
            label = StringResolver.Lookup(-2108052852)
        End If

        ForEachRun(Sub(bucketKey As TKey, runStart As ULong, runEnd As ULong, entry As TEntry, runKey As CacheKey) TraceLog.WriteToFile(label, bucketKey, runStart, runEnd, entry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108052114), message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Friend Delegate Sub EntryVisitor(bucketKey As TKey, position As ULong, entryKey As CacheKey)

    Friend Delegate Sub ValueVisitor(bucketKey As TKey, position As ULong, entry As TEntry)

    Friend Delegate Sub RunVisitor(bucketKey As TKey, runStart As ULong, runEnd As ULong, entry As TEntry, entryKey As CacheKey)
End Class
