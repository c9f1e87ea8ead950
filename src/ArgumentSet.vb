''' <summary>
''' Keeps a string array of arguments together with a NativeBuffer4 context and a native handle, and
''' exposes positional getters and setters over them. Every member except SetHandle calls
''' ThrowIfDisposed first, so once Dispose or the finalizer has run they throw
''' ObjectDisposedException. Disposing only sets the flag and releases nothing else.
''' </summary>
Friend NotInheritable Class ArgumentSet
    Inherits NativeObject
    Implements IDisposable

    Private _arguments As String()
    Private _context As NativeBuffer4
    Private _handle As IntPtr
    Private _disposed As Boolean

    Public Sub New(arguments As String())
        _arguments = arguments
    End Sub

    ''' <summary>
    ''' Returns the stored array itself, not a copy, so writes made by SetThirdArgument are seen
    ''' through any array a caller already holds.
    ''' </summary>
    Public Function GetArguments() As String()
        ThrowIfDisposed()
        Return _arguments
    End Function

    ''' <summary>
    ''' Returns Nothing rather than throwing when the array is Nothing or empty; the second and
    ''' third getters follow the same rule for arrays shorter than two or three items.
    ''' </summary>
    Public Function GetFirstArgument() As String
        ThrowIfDisposed()
        Dim arguments As String() = GetArguments()
        If arguments IsNot Nothing AndAlso arguments.Length <> 0 Then
            Return arguments(0)
        End If
        Return Nothing
    End Function

    Public Function GetSecondArgument() As String
        ThrowIfDisposed()
        Dim arguments As String() = GetArguments()
        If arguments IsNot Nothing AndAlso arguments.Length > 1 Then
            Return arguments(1)
        End If
        Return Nothing
    End Function

    Public Function GetThirdArgument() As String
        ThrowIfDisposed()
        Dim arguments As String() = GetArguments()
        If arguments IsNot Nothing AndAlso arguments.Length > 2 Then
            Return arguments(2)
        End If
        Return Nothing
    End Function

    Public Function GetContext() As NativeBuffer4
        ThrowIfDisposed()
        Return _context
    End Function

    Public Function SetContext(context As NativeBuffer4) As Boolean
        ThrowIfDisposed()
        _context = context
        Return True
    End Function

    ''' <summary>
    ''' Overwrites an existing third item only and never grows the array, returning False when there
    ''' are fewer than three items.
    ''' </summary>
    Public Function SetThirdArgument(value As String) As Boolean
        ThrowIfDisposed()
        If _arguments IsNot Nothing AndAlso _arguments.Length > 2 Then
            _arguments(2) = value
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property GetHandle As IntPtr
        Get
            ThrowIfDisposed()
            Return _handle
        End Get
    End Property

    ''' <summary>
    ''' Skips the disposed check, so the handle can still be set after Dispose.
    ''' </summary>
    Friend Sub SetHandle(handle As IntPtr)
        _handle = handle
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DisposeCore(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(ArgumentSet).Name)
        End If
    End Sub

    Protected Sub DisposeCore(disposing As Boolean)
        If Not _disposed Then
            _disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        DisposeCore(False)
    End Sub
End Class
