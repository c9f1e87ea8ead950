' Adapts the bridge and host interfaces onto the shared PagePool(Of WeakReference) statics. Each
' Forward method passes its arguments straight to one pool method and returns that method's
' result, so the instance keeps no state of its own. ReleaseHandle and ObserveHandle have empty
' bodies.
Imports System.Runtime.InteropServices

Friend NotInheritable Class ForwardingSink
    Implements IResourceHost, IStateBridge

    Public Sub New()
    End Sub

    Public Sub ForwardLoadState(poolName As String, ByRef stats As Dictionary(Of String, Integer), ByRef first As Integer, ByRef second As Integer, ByRef third As Integer) Implements IStateBridge.ForwardLoadState
        ' stats and the three counters are passed ByRef, so the pool writes its figures straight
        ' into the caller's variables.
        PagePool(Of WeakReference).GetStats(poolName, stats, first, second, third)
    End Sub

    Public Sub ForwardRemove(poolName As String) Implements IStateBridge.ForwardRemove
        PagePool(Of WeakReference).DrainPool(poolName)
    End Sub

    Public Sub ForwardReset() Implements IStateBridge.ForwardReset
        PagePool(Of WeakReference).ClearAll()
    End Sub

    Public Sub ForwardStore(poolName As String, item As Object, size As Integer) Implements IStateBridge.ForwardStore
        ' TryCast gives Nothing for any item that is not a ManagedHandle, and that Nothing is what
        ' the pool receives.
        PagePool(Of WeakReference).[Return](poolName, TryCast(item, ManagedHandle), size)
    End Sub

    Public Function ForwardFetch(poolName As String, size As Integer, <Out> ByRef count As Integer) As Object Implements IStateBridge.ForwardFetch
        Return PagePool(Of WeakReference).Acquire(poolName, size, count)
    End Function

    Public Sub ReleaseHandle(handle As Object) Implements IStateBridge.ReleaseHandle
    End Sub

    Public Sub ObserveHandle(handle As Object) Implements IStateBridge.ObserveHandle
    End Sub

    Public Sub ForwardCounters(ByRef first As Integer, ByRef second As Integer) Implements IStateBridge.ForwardCounters
        PagePool(Of WeakReference).GetCounters(first, second)
    End Sub

    Public Sub ForwardFlush() Implements IStateBridge.ForwardFlush
        PagePool(Of WeakReference).ResetCounters()
    End Sub
End Class
