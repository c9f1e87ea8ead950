Imports System.Runtime.InteropServices

''' <summary>
''' Win32 file and device calls: handles, overlapped reads and writes, size, file pointer, end of
''' file, file times and device control.
''' </summary>
Friend NotInheritable Class NativeMethods3

    Friend Shared ReadOnly InvalidHandleValue As IntPtr = New IntPtr(-1)

    ''' <summary>
    ''' STORAGE_BUS_TYPE values.
    ''' </summary>
    Friend Enum BusType
        BusTypeUnknown = 0
        BusTypeRAID = 8
        BusTypeFileBackedVirtual = 15
        BusTypeNvme = 17
    End Enum

    Friend Enum CreationDisposition As UInteger
        CreateAlways = 2
        OpenExisting = 3
        OpenAlways = 4
    End Enum

    ''' <summary>
    ''' OVERLAPPED: Offset is the file offset of the request, EventHandle its event.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure NativeRequest
        Friend Internal As IntPtr
        Friend InternalHigh As IntPtr
        Friend Offset As Long
        Friend EventHandle As IntPtr

        Friend Sub Dispose()
            If EventHandle <> IntPtr.Zero Then CloseHandle(EventHandle)
            EventHandle = IntPtr.Zero
        End Sub
    End Structure

    ''' <summary>
    ''' FILE_ZERO_DATA_INFORMATION: the range from FileOffset up to BeyondFinalZero.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure Overlapped
        Friend FileOffset As Long
        Friend BeyondFinalZero As Long
    End Structure

    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function CreateFile(fileName As String, desiredAccess As UInteger, shareMode As UInteger, securityAttributes As IntPtr, creationDisposition As UInteger, flagsAndAttributes As UInteger, templateFile As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function ReadFile(handle As IntPtr, buffer As IntPtr, numberOfBytesToRead As Integer, ByRef numberOfBytesRead As Integer, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function WriteFile(handle As IntPtr, buffer As IntPtr, numberOfBytesToWrite As Integer, ByRef numberOfBytesWritten As Integer, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function GetOverlappedResult(handle As IntPtr, overlapped As IntPtr, ByRef numberOfBytesTransferred As Integer, wait As Boolean) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function CancelIo(handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateEventW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function CreateEvent(eventAttributes As IntPtr, manualReset As Boolean, initialState As Boolean, name As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function WaitForSingleObject(handle As IntPtr, milliseconds As Integer) As UInteger
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function GetFileSizeEx(handle As IntPtr, ByRef fileSize As Long) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function SetFilePointerEx(handle As IntPtr, distanceToMove As Long, ByRef newFilePointer As Long, moveMethod As UInteger) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function SetEndOfFile(handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function SetFileTime(handle As IntPtr, ByRef creationTime As Long, ByRef lastAccessTime As Long, ByRef lastWriteTime As Long) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function DeviceIoControl(device As IntPtr, ioControlCode As UInteger, inBuffer As IntPtr, inBufferSize As UInteger, outBuffer As IntPtr, outBufferSize As UInteger, ByRef bytesReturned As Integer, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function DeviceIoControl(device As Microsoft.Win32.SafeHandles.SafeFileHandle, ioControlCode As UInteger, inBuffer As IntPtr, inBufferSize As UInteger, outBuffer As IntPtr, outBufferSize As UInteger, ByRef bytesReturned As Integer, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetDiskFreeSpaceExW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function GetDiskFreeSpaceEx(directoryName As String, ByRef freeBytesAvailable As Long, ByRef totalNumberOfBytes As Long, ByRef totalNumberOfFreeBytes As Long) As Boolean
    End Function

End Class
