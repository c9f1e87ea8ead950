' Keeps per-key queues of weak references to ManagedHandle objects so handles can be reused
' instead of recreated, with all bookkeeping under one shared lock. Acquire takes a live handle
' from the key's queue and hands out a generation stamp. Return pools the handle again only if
' that stamp still matches the queue's Limit, and closes it otherwise. DrainPool bumps a queue's
' Limit and ClearAll raises the global generation, so handles issued earlier are closed rather
' than pooled; TrimPool keeps each queue within its Threshold.
Imports System.Threading

Friend NotInheritable Class PagePool(Of T As System.WeakReference)
    Private Shared ReadOnly _sync As New Object
    ''' <summary>
    ''' Keys are compared ordinally and case-insensitively, so "A" and "a" share one queue.
    ''' </summary>
    Private Shared _queues As New System.Collections.Generic.SortedList(Of String, WorkQueue(Of T))(
        System.StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Generation given to newly created queues; ClearAll moves it above the Limit of every cleared
    ''' queue.
    ''' </summary>
    Private Shared _generation As Integer = 1
    Private Shared _hits As Integer = 0
    Private Shared _returns As Integer = 0

    Public Shared Sub GetStats(ByVal key As String, ByRef counts As System.Collections.Generic.Dictionary(Of String, Integer), ByRef hits As Integer, ByRef returns As Integer, ByRef total As Integer)
        SyncLock _sync
            hits = _hits
            returns = _returns
            ' A supplied dictionary is added to, so a key already in it makes Add throw; total is
            ' also added to rather than reset.
            If counts Is Nothing Then counts = New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
            If key IsNot Nothing Then
                Dim pool As WorkQueue(Of T) = Nothing
                If _queues.TryGetValue(key, pool) Then
                    Dim items As System.Collections.Generic.Queue(Of T) = pool.Items
                    Dim itemCount As Integer
                    If items IsNot Nothing Then
                        itemCount = items.Count
                    Else
                        itemCount = 0
                    End If
                    counts.Add(key, itemCount)
                    total += itemCount
                End If
            Else
                ' Without a key, every non-null queue is reported.
                For Each pair As System.Collections.Generic.KeyValuePair(Of String, WorkQueue(Of T)) In _queues
                    If pair.Value Is Nothing Then Continue For

                    Dim items As System.Collections.Generic.Queue(Of T) = pair.Value.Items
                    Dim itemCount As Integer
                    If items IsNot Nothing Then
                        itemCount = items.Count
                    Else
                        itemCount = 0
                    End If
                    counts.Add(pair.Key, itemCount)
                    total += itemCount
                Next
            End If
        End SyncLock
    End Sub

    Public Shared Sub DrainPool(ByVal key As String)
        SyncLock _sync
            Dim items As System.Collections.Generic.Queue(Of T)
            Dim handle As ManagedHandle
            Dim entry As T

            Dim pool As WorkQueue(Of T) = Nothing
            If _queues.TryGetValue(key, pool) Then
                ' Raising Limit makes generations handed out before the drain fail the check in
                ' Return, so those handles are closed instead of pooled.
                pool.Limit += 1
                items = pool.Items
                If items Is Nothing Then
                    Return
                End If
                While items.Count > 0
                    entry = items.Dequeue()
                    If Not (entry Is Nothing) Then
                        handle = TryCast(entry.Target, ManagedHandle)
                        If Not (handle Is Nothing) Then handle.Dispose()
                        GC.KeepAlive(handle)
                    End If
                End While
            End If
        End SyncLock
    End Sub

    Public Shared Sub ClearAll()
        SyncLock _sync
            For Each pair As System.Collections.Generic.KeyValuePair(Of String, WorkQueue(Of T)) In _queues
                If Not (pair.Value Is Nothing) Then
                    Dim items As System.Collections.Generic.Queue(Of T) = pair.Value.Items
                    While items.Count > 0
                        Dim entry As T = items.Dequeue()
                        If Not (entry Is Nothing) Then
                            Dim handle As ManagedHandle = TryCast(entry.Target, ManagedHandle)
                            If Not (handle Is Nothing) Then handle.Dispose()
                            GC.KeepAlive(handle)
                        End If
                    End While
                    ' Keeps _generation above the Limit of every cleared queue; for example, Limit
                    ' 7 sets it to 8, so queues created later issue stamps that no old handle
                    ' carries.
                    If _generation <= pair.Value.Limit Then
                        _generation = (pair.Value.Limit + 1)
                    End If
                End If
            Next
            _queues.Clear()
        End SyncLock
    End Sub

    Public Shared Sub [Return](ByVal key As String, ByVal handle As ManagedHandle, ByVal generation As Integer)
        SyncLock _sync
            Dim pool As WorkQueue(Of T) = Nothing
            ' A missing queue or a stale generation means the handle is closed, not pooled.
            If _queues.TryGetValue(key, pool) AndAlso generation = pool.Limit Then
                ' Trimming with reserve leaves room for this handle: with Threshold 4 and five
                ' queued, two are disposed and the new one brings the count back to 4.
                TrimPool(pool, True)
                Dim items As System.Collections.Generic.Queue(Of T) = pool.Items
                If items Is Nothing Then
                    Return
                End If
                ' Stored as a weak reference, so a pooled handle that nothing else holds can be
                ' collected; Acquire skips such entries.
                items.Enqueue(DirectCast(CObj(New System.WeakReference(handle, False)), T))
                Interlocked.Increment(_returns)
            ElseIf Not (handle Is Nothing) Then
                handle.Close()
            End If
            GC.KeepAlive(handle)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing when no usable handle is queued, and creates the key's queue on first use;
    ''' generation is set from _generation, or from the existing queue's Limit.
    ''' </summary>
    Public Shared Function Acquire(ByVal key As String, ByVal threshold As Integer, ByRef generation As Integer) As ManagedHandle
        Dim pending As System.Collections.Generic.Queue(Of T)
        Dim candidate As ManagedHandle
        Dim pool As WorkQueue(Of T) = Nothing
        Dim target As WorkQueue(Of T) = Nothing
        Dim entry As T
        Dim created As Boolean
        Dim limit As Integer

        SyncLock _sync
            generation = _generation

            If Not _queues.TryGetValue(key, pool) Then
                pool = New WorkQueue(Of T)(_generation, threshold)
                _queues.Add(key, pool)
                Return Nothing
            End If

            limit = pool.Limit
            generation = limit
            pool.Threshold = threshold
            TrimPool(pool, False)

            pending = pool.Items
            If pending Is Nothing Then
                Return Nothing
            End If

            ' The queue is removed and its entries copied, so the slow validity checks below run
            ' outside the lock while other callers see no queue for this key.
            _queues.Remove(key)

            pending = New System.Collections.Generic.Queue(Of T)(pending)
        End SyncLock

        Try
            While pending.Count > 0
                entry = pending.Dequeue()
                If Not (entry Is Nothing) Then
                    candidate = TryCast(entry.Target, ManagedHandle)
                    If Not (candidate Is Nothing) Then
                        ' Finalization is suppressed and pending finalizers are drained before the
                        ' IsInvalid and IsClosed checks, then re-registered in the Finally, even
                        ' for the handle that is returned.
                        GC.SuppressFinalize(candidate)
                        Try
                            GC.WaitForPendingFinalizers()
                            If (Not candidate.IsInvalid AndAlso Not candidate.IsClosed) Then
                                Interlocked.Increment(_hits)
                                Return candidate
                            End If
                        Finally
                            GC.ReRegisterForFinalize(candidate)
                        End Try
                        GC.KeepAlive(candidate)
                    End If
                End If
            End While
        Finally
            ' Entries not yet examined go back to the key's queue, which another thread may have
            ' recreated meanwhile; a new queue keeps the saved limit. The returned handle, dead
            ' references and invalid handles are not re-queued.
            SyncLock _sync
                If _queues.TryGetValue(key, target) Then
                    created = False
                Else
                    created = True
                    target = New WorkQueue(Of T)(limit, threshold)
                End If

                Dim items As System.Collections.Generic.Queue(Of T) = target.Items
                While (pending.Count > 0)
                    items.Enqueue(pending.Dequeue())
                End While
                TrimPool(target, False)

                If created Then
                    _queues.Add(key, target)
                End If
            End SyncLock
        End Try
        Return Nothing
    End Function

    Public Shared Sub ResetCounters()
        SyncLock _sync
            _hits = 0
            _returns = 0
        End SyncLock
    End Sub

    Public Shared Sub GetCounters(ByRef hits As Integer, ByRef returns As Integer)
        SyncLock _sync
            hits = _hits
            returns = _returns
        End SyncLock
    End Sub

    ''' <summary>
    ''' Keeps at most Threshold entries, or one fewer when reserve is set and Threshold is positive,
    ''' and disposes the oldest entries first.
    ''' </summary>
    Private Shared Sub TrimPool(ByVal pool As WorkQueue(Of T), ByVal reserve As Boolean)
        Dim keep As Integer = pool.Threshold
        If reserve AndAlso keep > 0 Then keep -= 1
        Dim items As System.Collections.Generic.Queue(Of T) = pool.Items
        If items Is Nothing Then Return
        While items.Count > keep
            Dim entry As T = items.Dequeue()
            If Not (entry Is Nothing) Then
                Dim handle As ManagedHandle = TryCast(entry.Target, ManagedHandle)
                If Not (handle Is Nothing) Then handle.Dispose()
                GC.KeepAlive(handle)
            End If
        End While
    End Sub
End Class
