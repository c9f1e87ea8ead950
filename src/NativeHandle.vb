''' <summary>
''' NativeHandle wraps an IntPtr and counts as valid only when it is non-zero. NameValuePair pairs a
''' Views.NativeHandle name with a pointer value and prints both.
''' </summary>
Friend Structure NativeHandle
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _value As IntPtr

    ''' <summary>
    ''' The default value of the structure is zero, so a new instance is invalid, and Reset returns
    ''' it to that state.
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

Friend NotInheritable Class NameValuePair

    Public Sub New(handleName As Views.NativeHandle, handleValue As IntPtr)
        Name = handleName
        Value = handleValue
    End Sub

    ReadOnly Property Name As Views.NativeHandle
    ReadOnly Property Value As IntPtr

    Public Overrides Function ToString() As String
        Return $"{Me.GetType().Name}(Name={Name}, Value={Value.ToString})"
    End Function
End Class
