' Keeps per-file pools of idle native handles, keyed by file name without regard to case, so later
' opens of the same file can reuse them. Acquire takes one usable handle from a file's pool, or
' returns Nothing when the caller must open a new one. ReturnHandle pools a handle only if the
' version it was acquired with still matches the entry, and closes it otherwise. DrainEntry and
' DisposeAll dispose pooled handles and move versions forward, so handles still in use are closed
' when they come back. All changes to shared state happen under SyncRoot.
Imports System.Threading

Friend NotInheritable Class ObjectPool2(Of T As Class)

    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared Pools As New SortedList(Of String, WorkQueue(Of T))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Version given to newly created entries. DisposeAll raises it above every entry's Limit, so
    ''' recreated entries do not match older versions.
    ''' </summary>
    Private Shared PoolVersion As Integer = 1
    ''' <summary>
    ''' OpenedCount counts handles reused by Acquire, and ClosedCount counts handles put back by
    ''' ReturnHandle.
    ''' </summary>
    Private Shared OpenedCount As Integer = 0
    Private Shared ClosedCount As Integer = 0

    ''' <summary>
    ''' counts is created when it is Nothing and filled with Add, so a name already present throws.
    ''' totalCount is added to rather than reset, so the caller sets its starting value.
    ''' </summary>
    Public Shared Sub CollectStats(fileName As String,
                                   ByRef counts As Dictionary(Of String, Integer),
                                   ByRef openCount As Integer,
                                   ByRef closeCount As Integer,
                                   ByRef totalCount As Integer)
        SyncLock SyncRoot
            openCount = OpenedCount
            closeCount = ClosedCount

            If counts Is Nothing Then
                counts = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            End If

            If fileName IsNot Nothing Then
                Dim queue As WorkQueue(Of T) = Nothing
                If Pools.TryGetValue(fileName, queue) Then
                    Dim pooled As Queue(Of T) = queue.Items
                    Dim count As Integer = If(pooled IsNot Nothing, pooled.Count, 0)
                    counts.Add(fileName, count)
                    totalCount = totalCount + count
                End If
            Else
                For Each pair As KeyValuePair(Of String, WorkQueue(Of T)) In Pools
                    If pair.Value IsNot Nothing Then
                        Dim pooled As Queue(Of T) = pair.Value.Items
                        Dim count As Integer = If(pooled IsNot Nothing, pooled.Count, 0)
                        counts.Add(pair.Key, count)
                        totalCount = totalCount + count
                    End If
                Next
            End If
        End SyncLock
    End Sub

    Public Shared Sub DrainEntry(fileName As String)
        SyncLock SyncRoot
            Dim queue As WorkQueue(Of T) = Nothing
            If Pools.TryGetValue(fileName, queue) Then
                ' Limit serves as the entry's version, so raising it makes every handle acquired
                ' before the drain fail the version check in ReturnHandle and be closed there.
                queue.Limit += 1
                Dim pooled As Queue(Of T) = queue.Items
                If pooled Is Nothing Then
                    Return
                End If
                Do While pooled.Count > 0
                    Dim item As T = pooled.Dequeue()
                    If item IsNot Nothing Then
                        Dim handle As ManagedHandle = TryCast(CObj(item), ManagedHandle)
                        If handle IsNot Nothing Then
                            handle.Dispose()
                        End If
                    End If
                Loop
            End If
        End SyncLock
    End Sub

    Public Shared Sub DisposeAll()
        SyncLock SyncRoot
            For Each pair As KeyValuePair(Of String, WorkQueue(Of T)) In Pools
                If pair.Value IsNot Nothing Then
                    Dim pooled As Queue(Of T)
                    Dim item As Object
                    Dim handle As ManagedHandle
                    pooled = pair.Value.Items
                    Do While pooled.Count > 0
                        item = pooled.Dequeue()
                        If item IsNot Nothing Then
                            handle = TryCast(item, ManagedHandle)
                            If handle IsNot Nothing Then
                                handle.Dispose()
                            End If
                        End If
                    Loop
                    ' For example, an entry with Limit 3 while PoolVersion is 1 lifts PoolVersion
                    ' to 4.
                    If PoolVersion <= pair.Value.Limit Then
                        PoolVersion = pair.Value.Limit + 1
                    End If
                End If
            Next
            Pools.Clear()
        End SyncLock
    End Sub

    Public Shared Sub ReturnHandle(fileName As String, handle As ManagedHandle, version As Integer)
        SyncLock SyncRoot
            Dim queue As WorkQueue(Of T) = Nothing
            ' The queue is first trimmed to one below Threshold so the returned handle fits.
            If Pools.TryGetValue(fileName, queue) AndAlso version = queue.Limit Then
                ResizeQueue(queue, True)
                Dim pooled As Queue(Of T) = queue.Items
                If pooled Is Nothing Then
                    Return
                End If
                pooled.Enqueue(TryCast(CObj(handle), T))
                Interlocked.Increment(ClosedCount)
                Return
            End If
            ' Handles for unknown files or with stale versions are closed instead of pooled.
            If handle IsNot Nothing Then
                handle.Close()
            End If
        End SyncLock
    End Sub

    Public Shared Function Acquire(fileName As String, maxPoolSize As Integer, ByRef version As Integer) As ManagedHandle
        Dim pooled As Queue(Of T) = Nothing
        Dim queue As WorkQueue(Of T) = Nothing

        SyncLock SyncRoot
            version = PoolVersion
            ' The first request for a file only creates its entry under the current PoolVersion
            ' and returns Nothing. The caller then opens a fresh handle and later returns it under
            ' that version.
            If Not Pools.TryGetValue(fileName, queue) Then
                queue = New WorkQueue(Of T)(PoolVersion, maxPoolSize)
                Pools.Add(fileName, queue)
                Return Nothing
            End If
            version = queue.Limit
            queue.Threshold = maxPoolSize
            ResizeQueue(queue, False)
            pooled = queue.Items
            If pooled Is Nothing Then
                Return Nothing
            End If
            ' The entry leaves Pools and its items are copied, so the search for a usable handle
            ' runs outside the lock.
            Pools.Remove(fileName)
            pooled = New Queue(Of T)(pooled)
        End SyncLock

        Try
            Do While pooled.Count > 0
                Dim item As Object = pooled.Dequeue()
                If item IsNot Nothing Then
                    Dim handle As ManagedHandle = TryCast(item, ManagedHandle)
                    ' Items that are invalid, closed or not handles are skipped and not put back.
                    If handle IsNot Nothing AndAlso Not handle.IsInvalid AndAlso Not handle.IsClosed Then
                        Interlocked.Increment(OpenedCount)
                        Return handle
                    End If
                End If
            Loop
        Finally
            ' Items not yet examined go back into the file's entry. If another thread created an
            ' entry meanwhile, that entry receives them; otherwise a new entry with the caller's
            ' version is added. In both cases the result is trimmed to Threshold.
            SyncLock SyncRoot
                Dim current As WorkQueue(Of T) = Nothing
                Dim addBack As Boolean
                If Pools.TryGetValue(fileName, current) Then
                    addBack = False
                Else
                    addBack = True
                    current = New WorkQueue(Of T)(version, maxPoolSize)
                End If
                Dim target As Queue(Of T) = current.Items
                Do While pooled.Count > 0
                    target.Enqueue(pooled.Dequeue())
                Loop
                ResizeQueue(current, False)
                If addBack Then
                    Pools.Add(fileName, current)
                End If
            End SyncLock
        End Try

        Return Nothing
    End Function

    Public Shared Sub ResetCounters()
        SyncLock SyncRoot
            OpenedCount = 0
            ClosedCount = 0
        End SyncLock
    End Sub

    Public Shared Sub GetCounters(ByRef openCount As Integer, ByRef closeCount As Integer)
        SyncLock SyncRoot
            openCount = OpenedCount
            closeCount = ClosedCount
        End SyncLock
    End Sub

    ''' <summary>
    ''' With Threshold 5, five items and adding True, the queue is trimmed to four and the following
    ''' enqueue restores five. A Threshold of 0 is not lowered, so adding still empties the queue
    ''' before the enqueue.
    ''' </summary>
    Private Shared Sub ResizeQueue(queue As WorkQueue(Of T), adding As Boolean)
        Dim target As Integer = queue.Threshold
        If adding AndAlso target > 0 Then
            target -= 1
        End If
        Dim pooled As Queue(Of T) = queue.Items
        If pooled Is Nothing Then
            Return
        End If
        Do While pooled.Count > target
            Dim item As Object = pooled.Dequeue()
            If item IsNot Nothing Then
                Dim handle As ManagedHandle = TryCast(item, ManagedHandle)
                If handle IsNot Nothing Then
                    handle.Dispose()
                End If
            End If
        Loop
    End Sub
End Class
