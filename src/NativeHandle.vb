Friend Structure NativeHandle
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _value As IntPtr

    ''' <summary>
    ''' Zero means no handle. Reset only forgets the value; it releases nothing.
    ''' </summary>
    Public Function IsValid() As Boolean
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
