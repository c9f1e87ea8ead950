''' <summary>
''' Event data carrying a native handle and its Source; the chained private constructor presets
''' IntPtr.Zero and Source.Unhandled.
''' </summary>
Friend NotInheritable Class NativeEventArgs
    Inherits EventArgs

    Public ReadOnly _handle As IntPtr

    Public _source As Source

    Private Sub New()
        _handle = IntPtr.Zero
        _source = Source.Unhandled
    End Sub

    Friend Sub New(ByVal handle As IntPtr, ByVal eventSource As Source)
        Me.New()
        _handle = handle
        _source = eventSource
    End Sub

End Class
