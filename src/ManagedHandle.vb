Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' A critical handle whose live instances are counted.
''' </summary>
Friend NotInheritable Class ManagedHandle
    Inherits CriticalHandle

    '
    ' Whether or not we are actually supposed to release the handle...
    '
    Private ReadOnly _isOwner As Boolean

    ''' <summary>
    ''' Create a new instance of the handle.
    ''' </summary>
    ''' <param name="handle">The handle value.</param>
    ''' <param name="isOwner">Whether or not we are expected to release this handle.</param>
    Friend Sub New(handle As IntPtr, isOwner As Boolean)
        ' The counter is incremented before the handle is stored. Only owning instances are
        ' counted, matching the decrement in ReleaseHandle.
        Me.New(isOwner)
        _isOwner = isOwner
        Me.SetHandle(handle)
    End Sub

    ''' <summary>
    ''' Create a new instance and count it if it owns its handle.
    ''' </summary>
    Private Sub New(owner As Boolean)
        MyBase.New(IntPtr.Zero)
        If owner Then
            Interlocked.Increment(Counters.HandleCount)
        End If
    End Sub

    ''' <summary>
    ''' Release the handle.
    ''' </summary>
    ''' <returns>True in all cases.</returns>
    Protected Overrides Function ReleaseHandle() As Boolean
        If Not _isOwner Then
            ' Don't release a handle that is not owned by this instance.
            Return True
        End If

        Try
            ' Swapping in zero means the native free runs at most once, even if release is reached
            ' twice.
            Dim current As IntPtr = Interlocked.Exchange(Me.handle, IntPtr.Zero)
            If current <> IntPtr.Zero Then
                NativeMethods.FreeHandle(Me, current)
            End If
            Interlocked.Decrement(Counters.HandleCount)
        Catch ex As SqliteException
        Finally
            ' The reference is invalid even if an exception was thrown
            Me.SetHandleAsInvalid()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Decrement the handle counter.
    ''' </summary>
    ''' <returns>The decremented counter value.</returns>
    Public Function ReleaseCount() As Integer
        Return Interlocked.Decrement(Counters.HandleCount)
    End Function

    ''' <summary>
    ''' True if this instance owns its handle.
    ''' </summary>
    Public Function OwnsHandle() As Boolean
        Return _isOwner
    End Function

    ''' <summary>
    ''' Implicit conversion to the raw handle value.
    ''' </summary>
    Public Shared Widening Operator CType(h As ManagedHandle) As IntPtr
        ' A Nothing handle converts to IntPtr.Zero instead of throwing.
        If h IsNot Nothing Then
            Return h.handle
        End If
        Return IntPtr.Zero
    End Operator

    ''' <summary>
    ''' Returns true if the handle is invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsInvalid As Boolean
        Get
            ' Zero is the only invalid value, so a handle cleared by ReleaseHandle reads as
            ' invalid.
            Return handle = IntPtr.Zero
        End Get
    End Property
End Class
