' Gives per-key mutual exclusion. WaitAndAdd blocks while an equal key sits in its slot's set and
' then adds it. RemoveAndPulse removes the key and wakes every waiter on that slot's lock. Each
' WaitAndAdd needs a later RemoveAndPulse with an equal key, or later callers for that key wait
' forever.
Imports System.Threading

Friend NotInheritable Class BlockingSetTable
    Private ReadOnly _sets As HashSet(Of CacheKey)()
    Private ReadOnly _locks As SizeFormatter.LockHandle()

    Friend Sub WaitAndAdd(ByVal key As CacheKey)
        Dim index As Integer = CInt(key.GetHashCode() And ThreadSlot.SlotMask)
        Dim gate As SizeFormatter.LockHandle = _locks(index)
        Dim entries As HashSet(Of CacheKey) = _sets(index)

        SyncLock gate
            ' Add returns False while an equal key is held. Wait releases the gate so the holder
            ' can remove it. The loop retests after each wake because PulseAll also wakes waiters
            ' for other keys in the same slot.
            Do Until entries.Add(key)
                Monitor.Wait(gate)
            Loop
        End SyncLock

    End Sub

    Friend Sub RemoveAndPulse(ByVal key As CacheKey)
        Dim index As Integer = CInt(key.GetHashCode() And ThreadSlot.SlotMask)
        Dim gate As SizeFormatter.LockHandle = _locks(index)
        Dim entries As HashSet(Of CacheKey) = _sets(index)

        SyncLock gate
            entries.Remove(key)
            Monitor.PulseAll(gate)
        End SyncLock
    End Sub

End Class
