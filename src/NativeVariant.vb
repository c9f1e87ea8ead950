''' <summary>
''' Wraps a pointer to a native value and reads it through NativeMethods2, either live or as a
''' snapshot. Each GetNative method queries the pointer on every call and falls back to 0, Nothing
''' or code 11 when the pointer is zero. Load reads the type code and caches the value together with
''' flags, scale and precision, then zeroes the pointer and sets isLoaded. Value, GetFlags, GetScale
''' and GetPrecision throw until that has happened. The constructor is private and the factories
''' never wrap a zero pointer, so a new instance always starts with a live handle.
''' </summary>
Friend NotInheritable Class NativeVariant
    Inherits NativeObject

    ''' <summary>
    ''' Cleared by Load, after which every GetNative call returns its fallback.
    ''' </summary>
    Private handle As IntPtr
    Private isLoaded As Boolean = False
    Private cachedValue As Object
    Private flags As UInt32
    Private scale As Int32
    Private precision As Int32

    Private Sub New(ByVal nativeHandle As IntPtr)
        handle = nativeHandle
    End Sub

    ''' <summary>
    ''' Only forgets the pointer; nothing is called on the native side.
    ''' </summary>
    Private Sub ReleaseHandle()
        handle = IntPtr.Zero
    End Sub

    'Factory.
    Friend Shared Function FromHandle(ByVal nativeHandle As IntPtr) As NativeVariant
        If (nativeHandle = IntPtr.Zero) Then
            Return Nothing
        End If
        Return New NativeVariant(nativeHandle)
    End Function

    ''' <summary>
    ''' A negative count or a zero pointer yields Nothing, and count 0 yields an empty array. Slots
    ''' are read pointer-sized apart, so three items in a 64-bit process sit at offsets 0, 8 and 16.
    ''' Zero slots stay Nothing, which keeps the array exactly count long.
    ''' </summary>
    Friend Shared Function FromHandleArray(ByVal count As Integer, ByVal arrayPointer As IntPtr) As NativeVariant()
        If (count < 0) Then
            Return Nothing
        End If
        If (arrayPointer = IntPtr.Zero) Then
            Return Nothing
        End If
        Dim items() As NativeVariant = New NativeVariant(count - 1) {}

        Dim index As Int32 = 0
        Dim offset As Int32 = 0
        While (index < items.Length)
            Dim itemHandle As IntPtr = MemoryAccess.ReadIntPtr(arrayPointer, offset)
            If (itemHandle <> IntPtr.Zero) Then
                items(index) = New NativeVariant(itemHandle)
            Else
                items(index) = Nothing
            End If
            ' be sure to go to next
            index = (index + 1)
            offset += IntPtr.Size
        End While
        Return items
    End Function

    Public Function GetHandle() As IntPtr
        Return handle
    End Function

    ''' <summary>
    ''' Reports whether Load succeeded, not whether the handle is non-zero.
    ''' </summary>
    Public Function IsValid() As Boolean
        Return isLoaded
    End Function

    ''' <summary>
    ''' Reads only the snapshot taken by Load.
    ''' </summary>
    Public ReadOnly Property Value() As Object
        Get
            If (isLoaded = False) Then
                Throw New System.InvalidOperationException(StringResolver.Lookup(-2107917798))
            End If
            Return cachedValue
        End Get
    End Property

    Public Function GetFlags() As UInt32
        If (isLoaded = False) Then
            Throw New System.InvalidOperationException(StringResolver.Lookup(-2107917798))
        End If
        Return flags
    End Function

    Public Function GetScale() As Int32
        If (isLoaded = False) Then
            Throw New System.InvalidOperationException(StringResolver.Lookup(-2107917798))
        End If
        Return scale
    End Function

    Public Function GetPrecision() As Int32
        If (isLoaded = False) Then
            Throw New System.InvalidOperationException(StringResolver.Lookup(-2107917798))
        End If
        Return precision
    End Function


    Public Function GetNativeFlags() As UInt32
        If (handle = IntPtr.Zero) Then
            Return 0
        End If
        Return NativeMethods2.mmb(handle)
    End Function


    Public Function GetNativeScale() As Int32
        If (handle = IntPtr.Zero) Then
            Return 0
        End If
        Return NativeMethods2.mmd(handle)
    End Function

    Public Function GetNativePrecision() As Int32
        If (handle = IntPtr.Zero) Then
            Return 0
        End If
        Return NativeMethods2.mmf(handle)
    End Function

    ''' <summary>
    ''' Code 11 is the no-handle fallback here and in GetNativeCode. ReadValue and Load match only
    ''' codes 0 to 5, so code 11 falls through both.
    ''' </summary>
    Public Function GetNativeKind() As SourceColumn
        If (handle = IntPtr.Zero) Then
            Return CType(11, SourceColumn)
        End If
        Return NativeMethods2.mmc(handle)
    End Function


    Public Function GetNativeCode() As SourceColumn
        If (handle = IntPtr.Zero) Then
            Return CType(11, SourceColumn)
        End If
        Return NativeMethods2.mma(handle)
    End Function


    Public Function GetNativeLength() As Int32
        If (handle = IntPtr.Zero) Then
            Return 0
        End If
        Return NativeMethods2.mlv(handle)
    End Function


    Public Function GetNativeInt32() As Int32
        If (handle = IntPtr.Zero) Then
            Return 0
        End If
        Return NativeMethods2.mly(handle)
    End Function


    Public Function GetNativeInt64() As Int64
        If (handle = IntPtr.Zero) Then
            Return 0
        End If
        Return NativeMethods2.mlz(handle)
    End Function


    Public Function GetNativeDouble() As Double
        If (handle = IntPtr.Zero) Then
            Return 0
        End If
        Return NativeMethods2.mlx(handle)
    End Function


    ''' <summary>
    ''' length starts at 0 and is passed to mjb before PtrToString receives it, because arguments
    ''' are evaluated left to right.
    ''' </summary>
    Public Function GetNativeString() As String
        If (handle = IntPtr.Zero) Then
            Return Nothing
        End If
        Dim length As Integer = 0
        Return Utf8Marshal.PtrToString(NativeMethods2.mjb(handle, length), length)
    End Function

    ''' <summary>
    ''' The byte count comes from a second native call, GetNativeLength.
    ''' </summary>
    Public Function GetNativeBytes() As Byte()
        If (handle = IntPtr.Zero) Then
            Return Nothing
        End If
        Return NativeBuffer.ixm(NativeMethods2.mlu(handle), GetNativeLength())
    End Function

    ''' <summary>
    ''' Reads the value live, without caching. Code 0 matches an empty case and, like any unmatched
    ''' code, returns Nothing; code 4 returns the length, not the bytes.
    ''' </summary>
    Public Function ReadValue() As Object
        Select Case GetNativeCode()
            Case 0
            Case 1
                Return GetNativeInt64()
            Case 2
                Return GetNativeDouble()
            Case 3
                Return GetNativeString()
            Case 4
                Return GetNativeLength()
            Case 5
                Return System.DBNull.Value
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' In each case the metadata is read before ReleaseHandle, because afterwards the getters would
    ''' return 0. Code 0 caches Nothing without reading anything else.
    ''' </summary>
    Public Function Load() As Boolean
        Dim code As SourceColumn = GetNativeCode()
        Select Case code
            Case 0
                cachedValue = Nothing
                flags = 0
                scale = 0
                precision = 0
                ReleaseHandle()
                isLoaded = True
                Return True

            Case 1
                cachedValue = GetNativeInt64()
                flags = GetNativeFlags()
                scale = GetNativeScale()
                precision = GetNativePrecision()
                ReleaseHandle()
                isLoaded = True
                Return True

            Case 2
                cachedValue = GetNativeDouble()
                flags = GetNativeFlags()
                scale = GetNativeScale()
                precision = GetNativePrecision()
                ReleaseHandle()
                isLoaded = True
                Return True

            Case 3
                cachedValue = GetNativeString()
                flags = GetNativeFlags()
                scale = GetNativeScale()
                precision = GetNativePrecision()
                ReleaseHandle()
                isLoaded = True
                Return True

            Case 4
                cachedValue = GetNativeLength()
                flags = GetNativeFlags()
                scale = GetNativeScale()
                precision = GetNativePrecision()
                ReleaseHandle()
                isLoaded = True
                Return True

            Case 5
                cachedValue = System.DBNull.Value
                flags = GetNativeFlags()
                scale = GetNativeScale()
                precision = GetNativePrecision()
                ReleaseHandle()
                isLoaded = True
                Return True

        End Select
        ' An unknown code leaves the handle and isLoaded untouched. A second Load after a
        ' successful one finds no handle, gets code 11 and returns False, but the earlier snapshot
        ' and isLoaded stay as they were.
        Return False
    End Function
End Class
