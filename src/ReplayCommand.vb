''' <summary>
''' Wraps a NativeHandle3 together with its session and options; both Emit overloads pass an integer
''' code and the handle to NativeBase.ioi.
''' </summary>
Friend NotInheritable Class ReplayCommand
    Inherits EventSource

    Friend Sub New(ByVal session As HandleSession, ByVal handle As NativeHandle3, ByVal context As Options)
        SetHandle(handle)
        iaa(GetHandle().Value)
        SetContext(context)
        SetResource(session)
    End Sub

    Public Sub Emit(ByVal kind As EventKind)
        Emit(CInt(kind))
    End Sub

    Public Sub Emit(ByVal code As Integer)
        Check.gbi(NativeBase.ioi(GetHandle(), code))
    End Sub

    Public Overrides Function Duplicate() As EventSource
        ' Retains the OpenCL event first, so the copy holds its own reference to the shared
        ' handle.
        OpenClNative2.clRetainEvent(GetHandle())
        Return New ReplayCommand(GetResource(), GetHandle(), GetContext())
    End Function
End Class
