''' <summary>
''' Keeps a shared list of byte chunks and a list of observer delegates behind one lock; AddChunk
''' appends a chunk and then passes it to each observer registered so far, in registration order.
''' </summary>
Public NotInheritable Class ChunkRegistry
    Private Shared _lock As New SizeFormatter.LockHandle()
    Private Shared _chunks As New List(Of Byte())
    Private Shared _observers As New List(Of ChunkObserver)

    Friend Shared Function GetChunk(index As Integer) As Byte()
        SyncLock _lock
            Return _chunks(index)
        End SyncLock
    End Function

    Friend Shared Function GetChunkCount() As Integer
        SyncLock _lock
            Return _chunks.Count
        End SyncLock
    End Function

    Friend Shared Sub AddObserver(observer As ChunkObserver)
        SyncLock _lock
            _observers.Add(observer)
        End SyncLock
    End Sub

    Friend Shared Sub AddChunk(chunk As Byte())
        SyncLock _lock
            _chunks.Add(chunk)
            ' Observers run synchronously while the lock is held, so other threads calling
            ' GetChunk or AddChunk wait until every observer returns.
            For Each observer As ChunkObserver In _observers
                observer.Invoke(chunk)
            Next
        End SyncLock
    End Sub

    Friend Delegate Sub ChunkObserver(data As Byte())
End Class
