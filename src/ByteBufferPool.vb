' Keeps ByteBufferPool instances on a shared freePools list for reuse, and runs the loop of each
' worker thread. Acquire hands out the most recently returned instance, or a new one, and marks it
' in use. Return waits for its pending work, clears its job fields and data, and puts it back.
' WorkerLoop waits for its worker's signal, runs the job and clears Busy under the workers lock.
Option Explicit On
Option Strict On

Partial Friend NotInheritable Class ByteBufferPool
    ''' <summary>
    ''' Last in, first out: the instance returned most recently is handed out first.
    ''' </summary>
    Private Shared Function Acquire(ByVal name As String) As ByteBufferPool
        SyncLock freePools
            Dim pooled As ByteBufferPool = Nothing
            If freePools.Count = 0 Then
                pooled = New ByteBufferPool
            Else
                Dim last As Integer = freePools.Count - 1
                pooled = freePools(last)
                freePools.RemoveAt(last)
            End If

            Trace.Assert(Not pooled.inUse)
            pooled.inUse = True
            pooled.ownerName = name

            Return pooled
        End SyncLock
    End Function

    Friend Shared Sub [Return](ByVal pool As ByteBufferPool)
        ' During shutdown the instance is neither cleared nor put back on the free list.
        If ByteUtilities.ShuttingDown = False Then
            Trace.Assert(pool.inUse)
            ' Blocks until pendingWork is signalled, so the job fields and data are cleared only
            ' after that wait returns.
            pool.pendingWork.Wait()
            pool.currentJob = Nothing
            pool.inUse = False
            pool.jobState = Nothing
            pool.jobResult = Nothing
            pool.jobBody = Nothing

            Array.Clear(pool.data, 0, pool.data.Length)

            SyncLock freePools
                freePools.Add(pool)
            End SyncLock
        End If
    End Sub

    Private Shared Sub WorkerLoop(ByVal index As Integer)
        Dim current As Worker = Nothing
        SyncLock workers
            current = workers(index)
        End SyncLock

        Do
            current.Signal.WaitOne()
            ' stopping is checked after each wake-up, so signalling a worker is also how it is
            ' told to exit.
            If stopping Then
                Exit Do
            End If
            Trace.Assert(current.Busy)

            ' With a debugger attached, an exception is left uncaught. Otherwise it is logged with
            ' the worker name and rethrown, which ends this loop.
            If Debugger.IsAttached Then
                RunWorker(current)
            Else
                Try
                    RunWorker(current)
                Catch ex As Exception
                    Logger.LogError(StringTable.GetString(36961621), current.Name, ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Throw
                End Try
            End If

            SyncLock workers
                current.Busy = False
            End SyncLock
        Loop
    End Sub
End Class
