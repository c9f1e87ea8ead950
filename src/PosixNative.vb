' Declares libc entry points for links, directories, file descriptors and ioctl, plus a helper
' that turns a native pointer into a managed string. Only open, creat, write and ioctl set
' SetLastError, so Marshal.GetLastWin32Error can report errno after those calls fail. File
' descriptors are carried as IntPtr.
Imports System.Runtime.InteropServices
Imports System.Text

Friend NotInheritable Class PosixNative

    <DllImport("libc", EntryPoint:="readlink", CharSet:=CharSet.Auto)>
    Friend Shared Function Readlink(path As String, buffer As Byte(), size As IntPtr) As IntPtr
    End Function

    <DllImport("libc", EntryPoint:="mkdir")>
    Friend Shared Function Mkdir(path As String, mode As Integer) As Integer
    End Function

    <DllImport("libc", EntryPoint:="opendir")>
    Friend Shared Function Opendir(path As String) As IntPtr
    End Function

    <DllImport("libc", EntryPoint:="readdir")>
    Friend Shared Function Readdir(directory As IntPtr) As IntPtr
    End Function

    <DllImport("libc", EntryPoint:="closedir")>
    Friend Shared Function Closedir(directory As IntPtr) As Integer
    End Function

    <DllImport("libc", EntryPoint:="open", SetLastError:=True)>
    Friend Shared Function Open(path As String, flags As Integer) As IntPtr
    End Function

    <DllImport("libc", EntryPoint:="creat", SetLastError:=True)>
    Friend Shared Function Creat(path As String, mode As Integer) As IntPtr
    End Function

    <DllImport("libc", EntryPoint:="lseek")>
    Friend Shared Function Lseek(fd As IntPtr, offset As Long, whence As Integer) As Long
    End Function

    <DllImport("libc", EntryPoint:="read")>
    Friend Shared Function Read(fd As IntPtr, buffer As IntPtr, count As Long) As Long
    End Function

    <DllImport("libc", EntryPoint:="write", SetLastError:=True)>
    Friend Shared Function Write(fd As IntPtr, buffer As IntPtr, count As Long) As Long
    End Function

    <DllImport("libc", EntryPoint:="close")>
    Friend Shared Function Close(fd As IntPtr) As Integer
    End Function

    <DllImport("libc", EntryPoint:="ioctl", SetLastError:=True)>
    Friend Shared Function Ioctl(fd As IntPtr, request As IntPtr, data As Byte()) As Integer
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads a NUL-terminated UTF-8 string that starts 8 bytes past entry, in two passes: it first
    ''' counts the bytes up to the terminator, then copies them. If the first byte is already NUL,
    ''' the length is 0 and the result is an empty string. A zero pointer trips Trace.Assert.
    ''' </summary>
    Friend Function ReadNativeString(entry As IntPtr) As String
        Trace.Assert(entry <> IntPtr.Zero)
        Dim length As Integer = 0
        Dim i As Integer
        Dim bytes As Byte()
        Dim pointer As IntPtr = New IntPtr(entry.ToInt64() + 8L)
        While True
            Dim current As Byte = Marshal.ReadByte(pointer)
            pointer = New IntPtr(pointer.ToInt64() + 1L)
            If current = 0 Then
                Exit While
            End If
            length += 1
        End While
        ' New Byte(length - 1) allocates exactly length bytes, which leaves the terminator out.
        bytes = New Byte(length - 1) {}
        pointer = New IntPtr(entry.ToInt64() + 8L)
        For i = 0 To length - 1
            bytes(i) = Marshal.ReadByte(pointer)
            pointer = New IntPtr(pointer.ToInt64() + 1L)
        Next
        Return Encoding.UTF8.GetString(bytes)
    End Function
End Class
