''' <summary>
''' Holds a raw native pointer, with zero meaning no handle. HasHandle tests for zero, and Reset
''' sets the value back to zero without releasing anything.
''' </summary>
Friend Structure NativeHandle2
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _value As IntPtr

    Friend Sub New(handle As IntPtr)
        _value = handle
    End Sub

    Public Function HasHandle() As Boolean
        Return _value <> IntPtr.Zero
    End Function

    Public ReadOnly Property Value As IntPtr
        Get
            Return _value
        End Get
    End Property

    Public Sub Reset()
        _value = IntPtr.Zero
    End Sub
End Structure
