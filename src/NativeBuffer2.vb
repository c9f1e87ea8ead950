''' <summary>
''' An element cursor over a native sub-buffer. The public constructor turns an element offset and
''' count into bytes using the marshaled size of T and creates that region of the parent buffer.
''' With 4-byte elements, offset 10 and count 4 give origin 40 and size 16, and a failed status
''' throws through Check. CreateCursor calls OpenCL's clRetainMemObject on the shared handle before
''' wrapping it again, so each wrapper holds its own reference.
''' </summary>
Friend NotInheritable Class NativeBuffer2(Of T As Structure)
    Inherits ElementCursor(Of T)

    Public Sub New(buffer As MemoryBuffer(Of T), options As DeviceOptions, offset As Long, count As Long)
        MyBase.New(buffer.GetSession(), options)
        Dim elementSize As Integer = PlatformHelper.GetMarshalSize(Of T)()
        Dim region As New IntPtrPair(offset * elementSize, count * elementSize)
        Dim status As ErrorCode
        AssignHandle(NativeBase.CreateSubBuffer(buffer.GetHandle(), options, BufferCreateType.Region, region, status))
        Check.ThrowOnError(status)
        Initialize()
    End Sub

    Friend Sub New(session As HandleSession, handle As NativeHandle2, options As DeviceOptions)
        MyBase.New(session, options)
        AssignHandle(handle)
        Initialize()
    End Sub

    Public Overrides Function CreateCursor() As ElementCursor(Of T)
        OpenClNative2.clRetainMemObject(GetHandle())
        Return New NativeBuffer2(Of T)(GetSession(), GetHandle(), GetOptions())
    End Function
End Class
