' Wraps a native pointer as a CriticalHandle tied to an owning ManagedHandle, and releasing passes
' both to NativeMethods.mbw. Each construction increments the shared Counters.rgy count, and
' ReleaseHandle decrements it in its Finally block. Conversion to IntPtr yields IntPtr.Zero for a
' null reference.
Imports System.Runtime.InteropServices
Imports System.Threading

Friend NotInheritable Class OwnedHandle
    Inherits CriticalHandle

    Private _owner As ManagedHandle

    Friend Sub New(owner As ManagedHandle, nativeHandle As IntPtr)
        Me.New()
        _owner = owner
        SetHandle(nativeHandle)
    End Sub

    Private Sub New()
        MyBase.New(IntPtr.Zero)
        Interlocked.Increment(Counters.rgy)
    End Sub

    Public Shared Widening Operator CType(value As OwnedHandle) As IntPtr
        If value IsNot Nothing Then
            Return value.handle
        End If
        Return IntPtr.Zero
    End Operator

    Protected Overrides Function ReleaseHandle() As Boolean
        Try
            ' The atomic exchange zeroes the field first, so repeated or concurrent releases pass
            ' the pointer to mbw at most once.
            Dim released As IntPtr = Interlocked.Exchange(handle, IntPtr.Zero)
            If released <> IntPtr.Zero Then
                NativeMethods.mbw(_owner, released)
            End If
        Catch ex As SqliteException
            Return False
        Finally
            Interlocked.Decrement(Counters.rgy)
            SetHandleAsInvalid()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Decrements the shared counter and returns the new value without releasing anything native.
    ''' </summary>
    Public Function DecrementHandleCount() As Integer
        Return Interlocked.Decrement(Counters.rgy)
    End Function

    Public Overrides ReadOnly Property IsInvalid As Boolean
        Get
            Return handle = IntPtr.Zero
        End Get
    End Property

End Class
