''' <summary>
''' Holds a native prepared-statement pointer and forwards column count, reset, binding, status and
''' finalization calls to NativeMethods2. Every method throws InvalidOperationException once the
''' pointer is zero, which FinalizeStatement causes, so no call may follow finalization. Text is
''' converted to UTF-8 bytes before binding. Null text, blob or variant arguments are rejected with
''' ArgumentNullException before any native call.
''' </summary>
Friend NotInheritable Class Statement
    Inherits NativeObject

    Private statementHandle As IntPtr

    Friend Sub New(handle As IntPtr)
        statementHandle = handle
    End Sub

    Public Function GetHandle() As IntPtr
        Return statementHandle
    End Function

    Public Function GetColumnCount() As Integer
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        Return NativeMethods2.ColumnCount(statementHandle)
    End Function

    Public Sub Reset()
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        NativeMethods2.ResetStatement(statementHandle)
    End Sub

    Public Sub BindDouble(value As Double)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        NativeMethods2.BindDouble(statementHandle, value)
    End Sub

    Public Sub BindInt(value As Integer)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        NativeMethods2.BindInt(statementHandle, value)
    End Sub

    Public Sub BindInt64(value As Long)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        NativeMethods2.BindInt64(statementHandle, value)
    End Sub

    Public Sub BindText(value As String)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        ' A conversion that returns Nothing is reported as a null argument. The byte length, not
        ' the character count, is passed, with -1 as the last argument.
        Dim bytes As Byte() = Utf8Marshal.ToUtf8Bytes(value)
        If bytes Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107939362))
        End If
        NativeMethods2.BindText(statementHandle, bytes, bytes.Length, New IntPtr(-1))
    End Sub

    Public Sub BindTextStatic(value As String)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        Dim bytes As Byte() = Utf8Marshal.ToUtf8Bytes(value)
        If bytes Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107939423))
        End If
        ' Unlike BindText, this call passes no -1 argument.
        NativeMethods2.BindTextStatic(statementHandle, bytes, bytes.Length)
    End Sub

    Public Sub ClearStatus(status As ResultCode)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        NativeMethods2.ClearStatus(statementHandle, status)
    End Sub

    Public Sub ClearBindings()
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        NativeMethods2.ClearBindings(statementHandle)
    End Sub

    Public Sub FinalizeStatement()
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        NativeMethods2.FinalizeStatement(statementHandle)
        ' Clearing the pointer makes every later call, a second finalize included, throw instead
        ' of reaching the native layer.
        statementHandle = IntPtr.Zero
    End Sub

    Public Sub BindBlob(value As Byte())
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        If value Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107939404))
        End If
        ' The array's full length is bound, with -1 as the last argument as in BindText.
        NativeMethods2.BindBlob(statementHandle, value, value.Length, New IntPtr(-1))
    End Sub

    Public Sub BindZeroBlob(size As Integer)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        ' Only a size is passed to the native call, with no bytes.
        NativeMethods2.BindZeroBlob(statementHandle, size)
    End Sub

    Public Sub BindUnsigned(value As UInteger)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        NativeMethods2.BindUnsigned(statementHandle, value)
    End Sub

    Public Sub BindValue(value As NativeVariant)
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException()
        End If
        If value Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107939393))
        End If
        ' The variant's own native handle is what gets bound.
        NativeMethods2.BindValue(statementHandle, value.GetHandle())
    End Sub
End Class
