' Wraps a native OpenCL event, recording its owning Host, its options context and a resource taken
' from that host. RegisterHandle attaches one callback to both fault and completion, so a GCHandle
' is freed whichever way the event ends; Duplicate retains the native event first, so the copy
' holds its own reference.
Imports System.Runtime.InteropServices

Friend Class GcHandleOwner
    Inherits EventSource

    Private ReadOnly _owner As Host

    Friend Sub New(ByVal handle As NativeHandle3, ByVal owner As Host, ByVal settings As Options)
        SetHandle(handle)
        iaa(GetHandle().Value)
        _owner = owner
        SetContext(settings)
        SetResource(owner.jbc())
    End Sub

    Public Function GetOwner() As Host
        Return _owner
    End Function

    Friend Sub RegisterHandle(ByVal handle As GCHandle)
        Dim callback As New ReleaseCallback(Sub(sender As Object, e As NotifyEventArgs)
                                                ' Both registrations share this closure, so after
                                                ' one firing frees the handle, IsAllocated stops a
                                                ' second Free.
                                                If handle.IsAllocated AndAlso handle.Target IsNot Nothing Then
                                                    handle.Free()
                                                End If
                                            End Sub)
        AddFaulted(callback)
        AddCompleted(callback)
    End Sub

    Public Overrides Function Duplicate() As EventSource
        OpenClNative2.clRetainEvent(GetHandle())
        Return New GcHandleOwner(GetHandle(), GetOwner(), GetContext())
    End Function
End Class

Friend Structure NativeHandle4

    <System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)>
    Private _value As IntPtr

    Public Function HasHandle() As Boolean
        Return Me._value <> IntPtr.Zero
    End Function

    Public ReadOnly Property Value As IntPtr
        Get
            Return Me._value
        End Get
    End Property

    ''' <summary>
    ''' Zeroes the pointer without releasing anything; HasHandle then reports False.
    ''' </summary>
    Public Sub ClearHandle()
        Me._value = IntPtr.Zero
    End Sub
End Structure
