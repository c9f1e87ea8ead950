' Wraps a native OpenCL event handle, released through clReleaseEvent, and turns its native status
' callback into managed Completed and Faulted events. AddCompleted or AddFaulted calls Start when
' the source is not yet started, and Start registers OnNativeEvent with the native handle. When
' the native status arrives, OnNativeEvent stores it and raises one of the two events under the
' same lock the Add methods use. A subscriber added after the status arrived is invoked at once
' with the stored arguments if its kind matches. Derived classes set the handle, session and
' options through the protected setters and implement Duplicate.
Imports System.Runtime.InteropServices

Friend MustInherit Class EventSource
    Inherits DisposableBase

    Private Event Completed As ReleaseCallback
    Private Event Faulted As ReleaseCallback
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _lastArgs As NotifyEventArgs
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _started As Boolean
    Private _handle As NativeHandle3
    Private _resource As HandleSession
    Private _context As Options

    Public MustOverride Function Duplicate() As EventSource

    ''' <summary>
    ''' Shared by the Add methods and OnNativeEvent, so a status cannot arrive between a
    ''' subscriber's replay check and its AddHandler and be missed.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()

    Protected Sub New()
    End Sub

    Public Sub AddCompleted(callback As ReleaseCallback)
        SyncLock _syncRoot
            If Not _started Then
                Start()
            End If
            ' The handler is invoked here and also attached below, so it runs on the stored status
            ' and again if a later native callback raises Completed.
            If _lastArgs IsNot Nothing AndAlso CInt(_lastArgs.GetPayload()) = 0 Then
                callback.Invoke(Me, _lastArgs)
            End If
            AddHandler Completed, callback
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing a handler takes no lock and does not undo the native registration made by Start.
    ''' </summary>
    Public Sub RemoveCompleted(callback As ReleaseCallback)
        RemoveHandler Completed, callback
    End Sub

    Public Sub AddFaulted(callback As ReleaseCallback)
        SyncLock _syncRoot
            If Not _started Then
                Start()
            End If
            If _lastArgs IsNot Nothing AndAlso CInt(_lastArgs.GetPayload()) <> 0 Then
                callback.Invoke(Me, _lastArgs)
            End If
            AddHandler Faulted, callback
        End SyncLock
    End Sub

    Public Sub RemoveFaulted(callback As ReleaseCallback)
        RemoveHandler Faulted, callback
    End Sub

    Public Function GetHandle() As NativeHandle3
        Return _handle
    End Function

    Protected Sub SetHandle(value As NativeHandle3)
        _handle = value
    End Sub

    Public Function GetResource() As HandleSession
        Return _resource
    End Function

    Protected Sub SetResource(value As HandleSession)
        _resource = value
    End Sub

    Public Function GetContext() As Options
        Return _context
    End Function

    Protected Sub SetContext(value As Options)
        _context = value
    End Sub

    ''' <summary>
    ''' The native event is released only while the handle is valid, and the stored handle is then
    ''' reset; the disposing flag is ignored, so the release runs on both paths.
    ''' </summary>
    Protected Overrides Sub ReleaseResources(disposing As Boolean)
        If GetHandle().IsValid() Then
            OpenClNative2.clReleaseEvent(GetHandle())
            _handle.Reset()
        End If
    End Sub

    Protected Sub Start()
        _started = True
        ' The GCHandle keeps the delegate alive while native code holds it, and its IntPtr travels
        ' as user data so OnNativeEvent can find and free it.
        Dim callback As New bec(AddressOf OnNativeEvent)
        Dim userData As IntPtr = GCHandle.ToIntPtr(GCHandle.Alloc(callback))
        ' The handle must already be set, because the current value of GetHandle is passed to the
        ' registration.
        Check.gbi(NativeBase.ioj(GetHandle(), 0, callback, userData))
    End Sub

    Protected Overridable Sub OnFaulted(sender As Object, e As NotifyEventArgs)
        RaiseEvent Faulted(sender, e)
    End Sub

    Protected Overridable Sub OnCompleted(sender As Object, e As NotifyEventArgs)
        RaiseEvent Completed(sender, e)
    End Sub

    Private Sub OnNativeEvent(eventHandle As NativeHandle3, status As Integer, userData As IntPtr)
        SyncLock _syncRoot
            ' The raw status is cast to EventKind without checking its range, so error codes pass
            ' through as their numeric values.
            _lastArgs = New NotifyEventArgs(Me, CType(status, EventKind))
            ' Status 0 (CL_COMPLETE) raises Completed, and any other (an error code) raises Faulted.
            ' AddCompleted and AddFaulted use the same split.
            If status = 0 Then
                OnCompleted(Me, _lastArgs)
            Else
                OnFaulted(Me, _lastArgs)
            End If
        End SyncLock
        ' Freeing the GCHandle after the events have been raised lets the delegate from Start be
        ' collected, so each registration serves a single callback.
        GCHandle.FromIntPtr(userData).Free()
    End Sub

End Class
