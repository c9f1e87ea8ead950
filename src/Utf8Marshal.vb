Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
'''   Allows access to system marshalling of unmanaged strings
''' </summary>
Friend Module Utf8Marshal

    ''' <summary>
    ''' This is the upper bound on scanning an unterminated native string in PtrToString(ptr):
    ''' 1073741823 = 2^30 - 1 bytes.
    ''' </summary>
    Private _maxLength As Integer = 1073741823

    Private ReadOnly _encoding As Encoding = Encoding.UTF8

    ''' <summary>
    ''' Encodes a string into a Byte array
    ''' </summary>
    ''' <param name="str">String to encode</param>
    ''' <returns></returns>
    Public Function ToUtf8Bytes(ByVal str As String) As Byte()
        If str Is Nothing Then Return Nothing
        Return _encoding.GetBytes(str)
    End Function

    ''' <summary>
    ''' Decodes a byte array into a string
    ''' </summary>
    ''' <param name="buffer">Array to use to decode</param>
    ''' <returns></returns>
    Public Function FromUtf8Bytes(ByVal buffer As Byte()) As String
        If buffer Is Nothing Then Return Nothing
        Return _encoding.GetString(buffer)
    End Function

    ''' <summary>
    '''   Counts the number of bytes in the pointer before the null terminator
    ''' </summary>
    ''' <param name = "ptr">
    '''   Pointer to count the bytes of
    ''' </param>
    ''' <param name = "max">
    '''   The max bytes to count. If the value is encountered, it will return this value.
    ''' </param>
    ''' <returns></returns>
    Public Function GetStringLength(ByVal ptr As IntPtr, ByVal max As Integer) As Integer
        Dim offset As Integer = 0
        ' A zero pointer or a non-positive max returns 0.
        If (ptr <> IntPtr.Zero AndAlso max > 0) Then

            While True
                ' The scan stops at the first zero byte or when offset reaches max, so the result
                ' is always between 0 and max.
                If Marshal.ReadByte(ptr, offset) = 0 OrElse offset >= max Then Exit While
                offset += 1
            End While
        End If
        Return offset
    End Function

    ''' <summary>
    '''   Reads a null-terminated UTF-8 string
    ''' </summary>
    ''' <param name = "ptr">
    '''   Pointer to the string
    ''' </param>
    ''' <returns></returns>
    Public Function PtrToString(ByVal ptr As IntPtr) As String
        ' The length is measured first so the bytes are decoded in one pass, and the terminator is
        ' not included.
        Return PtrToString(ptr, GetStringLength(ptr, _maxLength))
    End Function

    ''' <summary>
    '''   Reads a UTF-8 string of the given number of bytes
    ''' </summary>
    ''' <param name = "ptr">
    '''   Pointer to the string
    ''' </param>
    ''' <param name = "len">
    '''   The number of bytes to read
    ''' </param>
    ''' <returns></returns>
    Public Function PtrToString(ByVal ptr As IntPtr, ByVal len As Integer) As String
        ' A zero pointer gives Nothing, while a zero or negative length on a valid pointer gives
        ' an empty string.
        If (ptr = IntPtr.Zero) Then Return Nothing
        If (len > 0) Then
            Dim array() As Byte = New Byte(len - 1) {}
            Marshal.Copy(ptr, array, 0, len)
            Return FromUtf8Bytes(array)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    '''   Allocates a null-terminated UTF-8 copy of a string in unmanaged memory
    ''' </summary>
    ''' <param name = "str">
    '''   The string that will be allocated
    ''' </param>
    ''' <returns></returns>
    Public Function StringToPtr(ByVal str As String) As IntPtr
        Return StringToPtr(str, True)
    End Function

    ''' <summary>
    '''   Allocates a null-terminated UTF-8 copy of a string in unmanaged memory
    ''' </summary>
    ''' <param name = "str">
    '''   The string that will be allocated
    ''' </param>
    ''' <param name = "isUnicode">
    '''   Selects the allocator that is used
    ''' </param>
    ''' <returns></returns>
    Public Function StringToPtr(ByVal str As String, ByVal isUnicode As Boolean) As IntPtr
        Dim len As Integer = 0
        Return StringToPtr(str, isUnicode, len)
    End Function

    ''' <summary>
    '''   Allocates a null-terminated UTF-8 copy of a string in unmanaged memory
    ''' </summary>
    ''' <param name = "str">
    '''   The string that will be allocated
    ''' </param>
    ''' <param name = "len">
    '''   The number of bytes allocated, excluding the null terminator
    ''' </param>
    ''' <returns></returns>
    Public Function StringToPtr(ByVal str As String, ByRef len As Integer) As IntPtr
        Return StringToPtr(str, True, len)
    End Function

    ''' <summary>
    '''   Allocates a null-terminated UTF-8 copy of a string in unmanaged memory
    ''' </summary>
    ''' <param name = "str">
    '''   The string that will be allocated
    ''' </param>
    ''' <param name = "isUnicode">
    '''   Selects the allocator that is used
    ''' </param>
    ''' <param name = "len">
    '''   The number of bytes allocated, excluding the null terminator
    ''' </param>
    ''' <returns></returns>
    Public Function StringToPtr(ByVal str As String, ByVal isUnicode As Boolean, ByRef len As Integer) As IntPtr
        ' Input of Nothing returns IntPtr.Zero and leaves len unchanged.
        If (str Is Nothing) Then Return IntPtr.Zero
        Dim ptr As IntPtr = IntPtr.Zero
        Dim buffer() As Byte = ToUtf8Bytes(str)
        If (buffer Is Nothing) Then Return IntPtr.Zero
        len = buffer.Length
        ' isUnicode chooses only the allocator, and the contents are UTF-8 either way. The pointer
        ' must be freed with the routine matching the allocator chosen here.
        If (isUnicode) Then
            ' One extra byte is allocated for the terminator. For example, "é" is 2 UTF-8 bytes,
            ' so 3 bytes are allocated and len is 2.
            ptr = NativeMemory.AllocHGlobal(len + 1)
        Else
            ptr = NativeMemory.AllocCoTaskMem(len + 1)
        End If
        If (ptr = IntPtr.Zero) Then Return IntPtr.Zero
        Marshal.Copy(buffer, 0, ptr, len)
        Marshal.WriteByte(ptr, len, 0)
        Return ptr
    End Function

    ''' <summary>
    '''   Reads an array of string pointers
    ''' </summary>
    ''' <param name = "length">
    '''   The number of strings to read
    ''' </param>
    ''' <param name = "ptr">
    '''   Pointer to the array of string pointers
    ''' </param>
    ''' <returns></returns>
    Public Function PtrToStringArray(ByVal length As Integer, ByVal ptr As IntPtr) As String()
        ' A negative length gives Nothing, and a zero length gives an empty array.
        If (length < 0) Then Return Nothing
        If (ptr = IntPtr.Zero) Then Return Nothing
        Dim strArr(length - 1) As String
        Dim offset As Integer = 0
        Dim index As Integer = 0
        While (index < strArr.Length)
            Dim str As IntPtr = MemoryAccess.ReadIntPtr(ptr, offset)
            ' Entries are read one pointer size apart, and zero entries become Nothing elements.
            strArr(index) = If((str <> IntPtr.Zero), PtrToString(str), Nothing)
            index += 1
            offset += IntPtr.Size
        End While
        Return strArr
    End Function

    ''' <summary>
    '''   Allocates a null-terminated UTF-8 copy of each string in unmanaged memory
    ''' </summary>
    ''' <param name = "values">
    '''   The strings that will be allocated
    ''' </param>
    ''' <param name = "isUnicode">
    '''   Selects the allocator that is used
    ''' </param>
    ''' <returns></returns>
    Public Function StringArrayToPtrs(ByVal values() As String, ByVal isUnicode As Boolean) As IntPtr()
        ' Each element is a separate allocation that the caller must free, and elements that are
        ' Nothing become IntPtr.Zero.
        If (values Is Nothing) Then Return Nothing
        Dim handleArr(values.Length - 1) As IntPtr
        Dim index As Integer = 0
        While (index < handleArr.Length)
            handleArr(index) = StringToPtr(values(index), isUnicode)
            index += 1
        End While
        Return handleArr
    End Function

End Module
