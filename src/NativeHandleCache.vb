''' <summary>
''' Lazily reads metadata about a native cursor and caches it for the life of this object. Name,
''' Count, Kind and Enabled share one native descriptor call, while Flags and Size each have their
''' own loader. Every loader first runs EnsureCursor, so the cursor must be non-null and open before
''' the first read. The segment getters skip the cache and query the cursor on each call. Every
''' public member checks the disposed flag first; Dispose or the finalizer sets that flag through
''' Release.
''' </summary>
Friend NotInheritable Class NativeHandleCache
    Inherits NativeResource
    Implements IDisposable

    Public Sub New(ByVal a As Cursor)
        _cursor = a
    End Sub

    ''' <summary>
    ''' Throws when the instance was built with no cursor; otherwise asks the cursor to open itself,
    ''' or fail, before any native call uses its handle.
    ''' </summary>
    Private Sub EnsureCursor()
        If _cursor Is Nothing Then Throw New InvalidOperationException(StringResolver.Lookup(-2107959937))

        _cursor.EnsureOpen()
    End Sub

    Private Sub LoadDescriptor()
        ' Reloads all four descriptor fields together when any one is missing, so they always come
        ' from the same native call. A non-Ok result throws before any field is assigned, leaving
        ' the cache empty so the next read tries again.
        If _name Is Nothing OrElse Not _count.HasValue OrElse Not _kind.HasValue OrElse Not _enabled.HasValue Then
            EnsureCursor()

            Dim namePtr As IntPtr = IntPtr.Zero
            Dim kind As ValueKind = ValueKind.Unknown
            Dim enabled As Integer = 0
            Dim count As Integer = 0
            Dim result = NativeMethods2.GetDescriptor(_cursor.GetHandle(), namePtr, count, kind, enabled)
            If result <> ResultCode.Ok Then Throw New SqliteException(result, StringResolver.Lookup(-2107959813))

            _name = Utf8Marshal.PtrToString(namePtr)
            _count = count
            _kind = kind
            ' Any non-zero native integer counts as enabled, so 2 gives True.
            _enabled = enabled <> 0
        End If
    End Sub

    Private Sub LoadFlags()
        If _flags Is Nothing Then
            EnsureCursor()

            Dim flagsPtr As IntPtr = IntPtr.Zero
            Dim length As Integer = 0
            Dim result = NativeMethods2.GetFlags(_cursor.GetHandle(), flagsPtr, length)
            If result <> ResultCode.Ok Then Throw New SqliteException(result, StringResolver.Lookup(-2107959843))

            ' If no byte array comes back, _flags stays Nothing and the next Flags read calls the
            ' native side again.
            Dim bytes() As Byte = NativeBuffer.ReadBytes(flagsPtr, length)
            If bytes IsNot Nothing Then
                ReDim _flags(length - 1)
                For i As Integer = 0 To bytes.Length - 1
                    ' Each byte maps to one flag: bytes {0, 3, 1} become {False, True, True}.
                    _flags(i) = bytes(i) <> 0
                Next
            End If
        End If
    End Sub

    Private Sub LoadSize()
        If Not _size.HasValue Then
            EnsureCursor()

            Dim a As Integer = 0
            Dim e = NativeMethods2.GetSize(_cursor.GetHandle(), a)
            If e <> ResultCode.Ok Then Throw New SqliteException(e, StringResolver.Lookup(-2107959881))

            _size = a
        End If
    End Sub

    ''' <summary>
    ''' Unlike the properties, segment reads are not cached: each call fetches a fresh native
    ''' pointer for index a and wraps it in a NativeVariant.
    ''' </summary>
    Public Function GetLeftSegment(ByVal a As Integer) As NativeVariant
        ThrowIfDisposed()
        EnsureCursor()

        Dim segment As IntPtr = IntPtr.Zero
        NativeMethods2.GetLeftSegment(_cursor.GetHandle(), a, segment)

        Return NativeVariant.FromHandle(segment)
    End Function

    Public Function GetRightSegment(ByVal a As Integer) As NativeVariant
        ThrowIfDisposed()
        EnsureCursor()

        Dim segment As IntPtr = IntPtr.Zero
        NativeMethods2.GetRightSegment(_cursor.GetHandle(), a, segment)

        Return NativeVariant.FromHandle(segment)
    End Function

    Public Function GetTailSegment(ByVal a As Integer) As NativeVariant
        ThrowIfDisposed()
        EnsureCursor()

        Dim segment As IntPtr = IntPtr.Zero
        NativeMethods2.GetTailSegment(_cursor.GetHandle(), a, segment)

        Return NativeVariant.FromHandle(segment)
    End Function

    ''' <summary>
    ''' An explicit Dispose clears the cursor reference, so the finalizer has nothing left to do and
    ''' is suppressed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Release(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "Properties"
    Public ReadOnly Property Name As String
        Get
            ThrowIfDisposed()
            LoadDescriptor()

            Return _name
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            ThrowIfDisposed()
            LoadDescriptor()

            Return _count.Value
        End Get
    End Property

    Public ReadOnly Property Kind As ValueKind
        Get
            ThrowIfDisposed()
            LoadDescriptor()

            Return _kind.Value
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean
        Get
            ThrowIfDisposed()
            LoadDescriptor()

            Return _enabled.Value
        End Get
    End Property

    Public ReadOnly Property Flags As Boolean()
        Get
            ThrowIfDisposed()
            LoadFlags()

            Return _flags
        End Get
    End Property

    Public ReadOnly Property Size As Integer
        Get
            ThrowIfDisposed()
            LoadSize()

            Return _size.Value
        End Get
    End Property
#End Region

    Private _cursor As Cursor
    Private _name As String
    Private _count As Integer?
    Private _kind As ValueKind?
    Private _enabled As Boolean?
    Private _flags() As Boolean
    Private _size As Integer?
    Private _disposed As Boolean

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(GetType(NativeHandleCache).Name)
    End Sub

    ''' <summary>
    ''' Only an explicit Dispose (a = True) clears the cursor reference; the finalizer passes False
    ''' and leaves managed fields alone. The Finally block marks the object disposed even if the
    ''' body throws, so later member calls raise ObjectDisposedException.
    ''' </summary>
    Private Sub Release(ByVal a As Boolean)
        Try
            If Not _disposed Then
                If a AndAlso _cursor IsNot Nothing Then
                    _cursor = Nothing
                End If
            End If
        Finally
            _disposed = True
        End Try
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Release(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

End Class
