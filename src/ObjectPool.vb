' Keeps reset items of type T for reuse, with one bucket per thread slot so that threads mostly
' lock different buckets. Rent pops the latest item from the caller's bucket or builds a new one.
' Return resets an item and pushes it back, unless the bucket is over the byte limit while memory
' is tight. Through ICacheStatistics the memory monitor reads sizes and usage and calls
' ReleaseMemory or Clear, which shrink the buckets and the shared limit.
Imports System.Threading

Partial Friend NotInheritable Class ObjectPool(Of T As {IResettable, CacheItem, New})
    Implements ICacheStatistics

    Private _buckets As Bucket()
    Private _name As String
    Private _byteLimit As Long
    Private _limitWarned As Boolean
    Private _lastUsage As Long
    Private _used As Boolean

    ''' <summary>
    ''' One bucket per thread slot, each allowed 128 KiB of pooled items at first. The pool
    ''' registers with the memory monitor, which asks it to give memory back.
    ''' </summary>
    Friend Sub New(name As String)
        _name = name
        _byteLimit = 131072
        ReDim _buckets(ThreadSlot.SlotCount - 1)
        For i As Integer = 0 To _buckets.Length - 1
            _buckets(i) = New Bucket()
        Next
        MemoryPressureMonitor.RegisterCache(Me)
    End Sub

    Friend Function Rent() As T
        ' Marks activity so that the next RecordUsage keeps the monitor's value.
        _used = True
        Dim slot As Bucket
        Dim item As T
        item = Nothing
        slot = _buckets(ThreadSlot.GetThreadSlot())
        SyncLock slot.LockObject
            Dim count As Integer = slot.Items.Count
            ' Items come off the end of the list, so removal shifts nothing and the most recently
            ' returned item is reused first; a new T is built only when the bucket is empty.
            If count > 0 Then
                item = slot.Items(count - 1)
                slot.Items.RemoveAt(count - 1)
                slot.Bytes -= item.GetByteSize()
            End If
        End SyncLock
        If item Is Nothing Then
            item = New T()
        End If
        ' Called on reused and new items alike, so T must accept it on a fresh instance.
        item.RefreshFromPool()
        Return item
    End Function

    Friend Sub ReturnRange(items As List(Of T))
        For i As Integer = 0 To items.Count - 1
            [Return](items(i))
        Next
        items.Clear()
    End Sub

    Friend Sub [Return](item As T)
        If item IsNot Nothing Then
            _used = True
            ' Reset runs before the limit check, so even a dropped item has released what Reset
            ' frees, and pooled items are always stored reset.
            item.Reset()
            Dim slot As Bucket = _buckets(ThreadSlot.GetThreadSlot())
            SyncLock slot.LockObject
                ' The check uses the bucket size before this item, so a bucket can pass the limit
                ' by one item. In mode 0 the limit grows instead: with a limit of 131072, a bucket
                ' at 131100 and an item of 500, the limit becomes 131572 and the bucket 131600.
                ' Interlocked is used because buckets with different locks share the limit.
                If slot.Bytes > _byteLimit Then
                    If MemoryPressureMonitor.GetCurrentMode() = 0 Then
                        Interlocked.Add(_byteLimit, item.GetByteSize())
                    Else
                        ' Otherwise the item is not pooled. The warning is logged once for the
                        ' pool's lifetime, since nothing clears the flag.
                        If Not _limitWarned Then
                            _limitWarned = True
                            TraceLog.LogMessage(StringResolver.Lookup(-2108047239), _name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                        Return
                    End If
                End If
                slot.Items.Add(item)
                slot.Bytes += item.GetByteSize()
            End SyncLock
        End If
    End Sub

    Private Function ReleaseMemory(bytesToFree As Long) As Long Implements ICacheStatistics.ReleaseMemory
        Dim i, bucketIndex As Integer
        Dim freed As Long
        Dim total As Long = 0
        ' The target is split evenly across buckets, so 1,000,000 over 8 buckets gives 125,000
        ' each. Each bucket pops items until its freed bytes exceed that share, so it gives up at
        ' least one item when it has any, even when the share rounds to zero.
        bytesToFree = bytesToFree \ _buckets.Length
        Dim slot As Bucket
        Dim pooled As List(Of T)
        Dim size As Long
        For bucketIndex = 0 To _buckets.Length - 1
            freed = 0
            slot = _buckets(bucketIndex)
            SyncLock slot.LockObject
                pooled = slot.Items
                For i = pooled.Count To 1 Step -1
                    Dim item As T = pooled(i - 1)
                    pooled.RemoveAt(i - 1)
                    size = item.GetByteSize()
                    slot.Bytes -= size
                    freed += size
                    If freed > bytesToFree Then
                        Exit For
                    End If
                Next
                total += freed
            End SyncLock
        Next
        ' The limit then falls to its square root but never below 128 KiB, so it returns to 131072
        ' unless it was above 2^34 bytes; for example, 4,000,000 gives 2000, which is raised to
        ' 131072.
        _byteLimit = CLng(Math.Max(Math.Sqrt(_byteLimit), 131072.0))
        Return total
    End Function

    Private Function GetCachedBytes() As Long Implements ICacheStatistics.GetCachedBytes
        Dim total As Long = 0
        For i As Integer = 0 To _buckets.Length - 1
            ' Buckets are read without their locks, so the total is a snapshot that may lag behind
            ' concurrent Rent and Return calls.
            total += _buckets(i).Bytes
        Next
        Return total
    End Function

    Private Function GetStatusText() As String Implements ICacheStatistics.GetStatusText
        Dim i As Integer
        Dim result As String
        If Not TraceLog.IsLogging Then
            ' Empty when logging is off. Otherwise counts are taken under each bucket's lock, and
            ' any exception gives the fallback text.
            result = String.Empty
        Else
            Try
                Dim count As Long = 0
                Dim bytes As Long = 0
                For i = 0 To _buckets.Length - 1
                    SyncLock _buckets(i).LockObject
                        count += _buckets(i).Items.Count
                        bytes += _buckets(i).Bytes
                    End SyncLock
                Next
                result = String.Format(StringResolver.Lookup(-2108047324), _name, SizeFormatter.FormatSize(bytes), SizeFormatter.FormatSize(_byteLimit), count)
            Catch ex As Exception
                result = StringResolver.Lookup(-2108047352)
            End Try
        End If
        Return result
    End Function

    Friend Sub Clear() Implements ICacheStatistics.Clear
        For i As Integer = 0 To _buckets.Length - 1
            SyncLock _buckets(i).LockObject
                _buckets(i).Bytes = 0
                _buckets(i).Items.Clear()
                ' Setting Capacity to 0 also drops each list's backing array, not just its items.
                _buckets(i).Items.Capacity = 0
            End SyncLock
        Next
    End Sub

    Private Sub RecordUsage(value As Long) Implements ICacheStatistics.RecordUsage
        ' The value is kept only if the pool was used since the last call, so GetLastUsage reports
        ' the last sample taken after activity and stays unchanged while the pool is idle.
        If _used Then
            _lastUsage = value
            _used = False
        End If
    End Sub

    Private Function GetLastUsage() As Long Implements ICacheStatistics.GetLastUsage
        Return _lastUsage
    End Function

    ''' <summary>
    ''' Per-slot state; Items and Bytes are changed only while LockObject is held, except by
    ''' GetCachedBytes, which only reads.
    ''' </summary>
    Private NotInheritable Class Bucket
        Friend LockObject As New SizeFormatter.LockHandle()
        Friend Items As New List(Of T)()
        Friend Bytes As Long
    End Class
End Class
