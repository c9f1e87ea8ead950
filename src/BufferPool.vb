' Hands out and takes back byte arrays whose lengths are the bucket sizes, and keeps a total of
' pooled bytes against a soft limit. A rent picks its stripe from a rolling counter, and a return
' picks its stripe from the array's identity. The nested statistics object registers with
' MemoryPressureMonitor, which can sample activity, trim the pool toward a byte target, clear it
' or read its status text through that object.
Imports System.Runtime.CompilerServices
Imports System.Threading

''' <summary>
''' Buffers are kept by exact bucket size across 1024 stripes, each with its own lock, so threads
''' rarely wait on one another. A rent stripe is chosen from a counter masked with 1023 and a
''' return stripe from the array's identity hash masked with 1023. A buffer is
''' rented only from the stripe it was returned to.
''' </summary>
Friend NotInheritable Class BufferPool
    ''' <summary>
    ''' This is the sum of the lengths of all arrays held in every stripe. It is changed with
    ''' Interlocked because the callers hold different stripe locks.
    ''' </summary>
    Private Shared _pooledBytes As Long
    ''' <summary>
    ''' Counts returned arrays whose length is not exactly a bucket size; such arrays are dropped.
    ''' </summary>
    Private Shared _unmatchedReturns As Long
    ''' <summary>
    ''' Each rent increments this value, and its low ten bits choose the stripe. TrimPool also
    ''' increments it to vary the stripe where its walk starts.
    ''' </summary>
    Private Shared _rentCounter As Long
    ''' <summary>
    ''' Rises when an over-limit return is kept and falls when TrimPool frees bytes; ClearPool
    ''' leaves it alone. For example, with the limit and the pooled total both at 64 MiB, keeping a
    ''' 4096-byte return moves both up by 4096.
    ''' </summary>
    Private Shared _softLimit As Long
    Private Shared ReadOnly _bucketSizes As Long()
    Private Shared ReadOnly _bucketCount As Integer
    Private Shared _locks As SizeFormatter.LockHandle()
    Private Shared _buckets As List(Of Byte())()()
    ''' <summary>
    ''' Holds the arrays now pooled in each stripe, compared by reference, so returning the same
    ''' array twice is caught.
    ''' </summary>
    Private Shared _pooled As HashSet(Of Byte())()
    Private Shared _maxBufferSize As Long
    ''' <summary>
    ''' Set by every non-empty rent and every non-null return; RecordSample clears it.
    ''' </summary>
    Private Shared _activitySinceSample As Boolean
    ''' <summary>
    ''' These per-stripe counters change only under their stripe's lock; Describe sums them without
    ''' taking any lock.
    ''' </summary>
    Private Shared _misses As Long()
    Private Shared _rejected As Long()
    Private Shared _rents As Long()
    Private Shared _returns As Long()
    Private Shared _statistics As BufferPoolStatistics

    ''' <summary>
    ''' Buckets are the powers of two from 512 bytes to 16 MiB. The soft limit starts at 64 MiB.
    ''' </summary>
    Shared Sub New()
        _bucketCount = 16
        ReDim _bucketSizes(_bucketCount - 1)
        For bucket As Integer = 0 To _bucketCount - 1
            _bucketSizes(bucket) = 512L << bucket
        Next
        _maxBufferSize = _bucketSizes(_bucketCount - 1)
        _softLimit = 67108864L
        ReDim _locks(1023), _buckets(1023), _pooled(1023), _misses(1023), _rejected(1023), _rents(1023), _returns(1023)
        For stripe As Integer = 0 To 1023
            _locks(stripe) = New SizeFormatter.LockHandle()
            _pooled(stripe) = New HashSet(Of Byte())()
            ReDim _buckets(stripe)(_bucketCount - 1)
            For bucket As Integer = 0 To _bucketCount - 1
                _buckets(stripe)(bucket) = New List(Of Byte())()
            Next
        Next
        _statistics = New BufferPoolStatistics()
    End Sub

    ''' <summary>
    ''' Finds the smallest bucket that fits the size. For example, 600 gives bucket 1 (1024 bytes),
    ''' any size up to 512 gives bucket 0, and a size over 16 MiB gives -1.
    ''' </summary>
    Private Shared Function FindBucket(ByVal size As Integer) As Integer
        If size <= _bucketSizes(0) Then
            Return 0
        End If
        For i As Integer = 1 To _bucketCount - 1
            If size > _bucketSizes(i - 1) AndAlso size <= _bucketSizes(i) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Only an exact bucket length matches, so a 1000-byte array gives -1.
    ''' </summary>
    Private Shared Function FindExactBucket(ByVal size As Integer) As Integer
        For i As Integer = 0 To _bucketCount - 1
            If size = _bucketSizes(i) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Friend Shared Sub ReturnBuffer(ByVal buffer As Byte())
        If buffer IsNot Nothing Then
            _activitySinceSample = True
            Dim stripe As Long
            Dim size As Integer = buffer.Length
            ' Zero-length and oversized arrays are ignored without being counted.
            If size <> 0 AndAlso size <= _maxBufferSize Then
                Dim bucket As Integer = FindExactBucket(size)
                If bucket < 0 Then
                    Interlocked.Increment(_unmatchedReturns)
                    Return
                End If
                ' The stripe comes from the array's identity, so a buffer always lands in the same stripe.
                stripe = RuntimeHelpers.GetHashCode(buffer) And 1023L
                SyncLock _locks(stripe)
                    _returns(stripe) += 1L
                    ' A second return of an array already pooled throws after _returns has been
                    ' counted.
                    If _pooled(stripe).Contains(buffer) Then
                        Throw New ArgumentException(String.Format(StringResolver.Lookup(-2108065709), Environment.StackTrace))
                    End If
                    ' Past the soft limit, the array is kept and the limit is raised by its size
                    ' only when GetCurrentMode returns 0; otherwise it is counted as rejected and
                    ' dropped.
                    If _pooledBytes + size > _softLimit Then
                        If MemoryPressureMonitor.GetCurrentMode() = 0 Then
                            _buckets(stripe)(bucket).Add(buffer)
                            _pooled(stripe).Add(buffer)
                            Interlocked.Add(_pooledBytes, size)
                            Interlocked.Add(_softLimit, size)
                            Return
                        End If
                        _rejected(stripe) += 1L
                        Return
                    End If
                    _buckets(stripe)(bucket).Add(buffer)
                    _pooled(stripe).Add(buffer)
                    Interlocked.Add(_pooledBytes, size)
                End SyncLock
            End If
        End If
    End Sub

    Friend Shared Function RentBuffer(ByVal size As Integer) As Byte()
        Dim bucket As Integer
        Dim stripe As Long
        If size = 0 Then
            Return New Byte(-1) {}
        End If
        _activitySinceSample = True
        ' Rents rotate across stripes and see only arrays returned to their own stripe, so a rent
        ' can miss while other stripes hold suitable arrays.
        stripe = Interlocked.Increment(_rentCounter) And 1023L
        SyncLock _locks(stripe)
            _rents(stripe) += 1L
            bucket = FindBucket(size)
            ' Requests over 16 MiB get an exact-size array; a later return of it is ignored.
            If bucket < 0 Then
                Return New Byte(size - 1) {}
            End If
            ' Only the fitting bucket and the next larger one are tried. A 600-byte request checks
            ' 1024 and then 2048, and the top bucket gets a single try.
            Dim attempts As Integer = 2
            Dim candidates As List(Of Byte())
            Dim count As Integer
            Dim found As Byte()
            Dim firstBucket As Integer = bucket
            While bucket < _bucketCount AndAlso attempts > 0
                candidates = _buckets(stripe)(bucket)
                count = candidates.Count
                If count > 0 Then
                    ' Taking the last entry keeps removal constant-time, which gives last-in
                    ' first-out reuse.
                    found = candidates(count - 1)
                    candidates.RemoveAt(count - 1)
                    ' The bucket size equals found.Length because only exact-length arrays are
                    ' ever pooled.
                    Interlocked.Add(_pooledBytes, -_bucketSizes(bucket))
                    _pooled(stripe).Remove(found)
                    Return found
                End If
                bucket += 1
                attempts -= 1
            End While
            _misses(stripe) += 1L
            ' A miss allocates the whole bucket size so the array can be pooled when it comes
            ' back. A 600-byte request therefore gets a 1024-byte array.
            Return New Byte(_bucketSizes(firstBucket) - 1) {}
        End SyncLock
    End Function

    Private Shared Function Describe() As String
        Dim rentCount As Long = _rents.Sum()
        Dim text As String
        Dim returnCount As Long = _returns.Sum()
        Dim missCount As Long = _misses.Sum()
        ' Both ratios are 0 before any rent, which avoids division by zero.
        Dim returnRatio As Double = If(rentCount > 0L, returnCount / rentCount, 0.0)
        Dim missRatio As Double = If(rentCount > 0L, missCount / rentCount, 0.0)
        ' The rent count is scaled so at most four digits are shown before a looked-up suffix. For
        ' example, 20000 becomes 19 because 20000 \ 1024 = 19.
        If rentCount < 10240L Then
            text = rentCount.ToString()
        ElseIf rentCount < 10485760L Then
            text = (rentCount \ 1024L) & StringResolver.Lookup(-2108089849)
        ElseIf rentCount < 10737418240L Then
            text = (rentCount \ 1048576L) & StringResolver.Lookup(-2108089841)
        Else
            text = (rentCount \ 1073741824L) & StringResolver.Lookup(-2108089833)
        End If

        Return String.Format(StringResolver.Lookup(-2108065742), text, missRatio, returnRatio, _unmatchedReturns, SizeFormatter.FormatSize(_pooledBytes), SizeFormatter.FormatSize(_softLimit))
    End Function

    ''' <summary>
    ''' Walks buckets from largest to smallest, visiting all 1024 stripes per bucket from a rotating
    ''' start. Each stripe gives at most one array per bucket. The freed bytes are subtracted from
    ''' both the pooled total and the soft limit, and the total freed is returned.
    ''' </summary>
    Private Shared Function TrimPool(ByVal target As Long) As Long
        Dim clock As New UptimeClock()
        Dim bucket As Integer
        Dim freed As Long = 0L
        Dim stripe As Long, offset As Long
        Dim count As Integer
        Dim length As Long
        Dim removed As Byte()
        ' Starting from a fresh counter value spreads successive trims over different stripes.
        Dim start As Long = Interlocked.Increment(_rentCounter)
        For bucket = _bucketCount - 1 To 0 Step -1
            For offset = 0L To 1023L
                stripe = (start + offset) And 1023L
                SyncLock _locks(stripe)
                    count = _buckets(stripe)(bucket).Count
                    If count = 0 Then
                        Continue For
                    End If
                    removed = _buckets(stripe)(bucket)(count - 1)
                    length = removed.Length
                    freed += length
                    _buckets(stripe)(bucket).RemoveAt(count - 1)
                    _pooled(stripe).Remove(removed)
                    Interlocked.Add(_pooledBytes, -length)
                    Interlocked.Add(_softLimit, -length)
                End SyncLock
                ' The strict comparison means a target of 0 still frees one array if any exist.
                ' The result can pass the target by up to one array, or fall short when the pool
                ' runs out.
                If freed > target Then
                    Return freed
                End If
            Next
        Next
        Return freed
    End Function

    ''' <summary>
    ''' Empties every stripe and subtracts count times bucket size from the pooled total. The soft
    ''' limit is left unchanged.
    ''' </summary>
    Friend Shared Sub ClearPool()
        For stripe As Long = 0 To 1023
            SyncLock _locks(stripe)
                For bucket As Integer = 0 To _bucketCount - 1
                    Interlocked.Add(_pooledBytes, -(_buckets(stripe)(bucket).Count * _bucketSizes(bucket)))
                    _buckets(stripe)(bucket).Clear()
                Next
                _pooled(stripe).Clear()
            End SyncLock
        Next
    End Sub

    ''' <summary>
    ''' Adapts the shared pool to ICacheStatistics. A single instance is made in the shared
    ''' constructor and registers itself there.
    ''' </summary>
    Private NotInheritable Class BufferPoolStatistics
        Implements ICacheStatistics

        Private _lastSample As Long

        Public Sub New()
            MemoryPressureMonitor.RegisterCache(Me)
        End Sub

        Public Function GetTotalBytes() As Long Implements ICacheStatistics.GetCachedBytes
            Return BufferPool._pooledBytes
        End Function

        Public Function TrimTo(ByVal target As Long) As Long Implements ICacheStatistics.ReleaseMemory
            Return BufferPool.TrimPool(target)
        End Function

        Public Function Describe() As String Implements ICacheStatistics.GetStatusText
            Return BufferPool.Describe()
        End Function

        ''' <summary>
        ''' A sample is stored only when rents or returns happened since the last one, so
        ''' GetLastSample reports the last sample taken while the pool was active.
        ''' </summary>
        Public Sub RecordSample(ByVal sample As Long) Implements ICacheStatistics.RecordUsage
            If BufferPool._activitySinceSample Then
                _lastSample = sample
                BufferPool._activitySinceSample = False
            End If
        End Sub

        Public Function GetLastSample() As Long Implements ICacheStatistics.GetLastUsage
            Return _lastSample
        End Function

        Public Sub Clear2() Implements ICacheStatistics.Clear
            BufferPool.ClearPool()
        End Sub
    End Class
End Class
