' Declares P/Invoke entry points into the OpenCL library and wraps further native calls from
' OpenClNative2 under this class's own method names. No method here checks anything: each returns
' the native error code, pointer or handle unchanged, so callers must inspect it. New events come
' back through a one-element NativeHandle3 array or a ByRef handle.
Imports System.Runtime.InteropServices
Imports System.Security

''' <summary>
'''   This class contains P/Invoke specification of the
'''   library of native OpenCL functions.
''' </summary>
<SuppressUnmanagedCodeSecurity>
Friend NotInheritable Class OpenClNative
    Inherits NativeBase

    ''' <summary>
    ''' With an empty wait list, the marker completes when all commands enqueued earlier on the
    ''' queue have completed. Otherwise it waits only on the listed events.
    ''' </summary>
    <DllImport("OpenCL", EntryPoint:="clEnqueueMarkerWithWaitList")>
    Public Shared Function EnqueueMarkerWithWaitList(
        ByVal commandQueue As Queue2,
        ByVal numEventsInWaitList As Integer,
        <MarshalAs(UnmanagedType.LPArray)> ByVal eventWaitList As NativeHandle3(),
        <Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=0, SizeConst:=1)> ByVal newEvent As NativeHandle3()) As ErrorCode
    End Function

    ''' <summary>
    ''' Works like the marker, but also holds back commands enqueued after it until its wait list
    ''' has completed, or all earlier commands when the list is empty.
    ''' </summary>
    <DllImport("OpenCL", EntryPoint:="clEnqueueBarrierWithWaitList")>
    Public Shared Function EnqueueBarrierWithWaitList(
        ByVal commandQueue As Queue2,
        ByVal numEventsInWaitList As Integer,
        <MarshalAs(UnmanagedType.LPArray)> ByVal eventWaitList As NativeHandle3(),
        <Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=0, SizeConst:=1)> ByVal newEvent As NativeHandle3()) As ErrorCode
    End Function

    ''' <summary>
    ''' OpenCL repeats the patternSize bytes at pattern across size bytes of the buffer, starting at
    ''' offset. Offset and size must be multiples of patternSize, so a 4-byte pattern over 16 bytes
    ''' is written 4 times.
    ''' </summary>
    <DllImport("OpenCL", EntryPoint:="clEnqueueFillBuffer")>
    Public Shared Function EnqueueFillBuffer(
        ByVal commandQueue As Queue2,
        ByVal buffer As NativeHandle2,
        ByVal pattern As IntPtr,
        ByVal patternSize As IntPtr,
        ByVal offset As IntPtr,
        ByVal size As IntPtr,
        ByVal numEventsInWaitList As Integer,
        <MarshalAs(UnmanagedType.LPArray)> ByVal eventWaitList As NativeHandle3(),
        <Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=0, SizeConst:=1)> ByVal newEvent As NativeHandle3()) As ErrorCode
    End Function

    ''' <summary>
    '''   Returns the address of the extension function named by funcname for a given platform. If
    '''   the extension function is supported, clGetExtensionFunctionAddressForPlatform
    '''   returns a non-NULL address. Clients can then cast the returned function pointer to the
    '''   specific extension function signature.
    ''' </summary>
    ''' <param name = "platform">
    '''   Refers to the platform returned by clGetPlatformIDs.
    ''' </param>
    ''' <param name = "name">
    '''   An OpenCL extension function name.
    ''' </param>
    ''' <returns>
    '''   If the extension function is supported, clGetExtensionFunctionAddressForPlatform
    '''   returns a non-NULL address. Clients can then cast the returned function pointer to the
    '''   specific extension function signature.
    ''' </returns>
    <DllImport("OpenCL", EntryPoint:="clGetExtensionFunctionAddressForPlatform")>
    Public Shared Function GetExtensionFunctionAddressForPlatform(
        ByVal platform As HandleHolder,
        ByVal name As String) As IntPtr
    End Function

    ''' <summary>
    ''' Forwards to clCreateFromGLTexture2D, which creates an image object from an OpenGL 2D texture
    ''' at the given target and mip level.
    ''' </summary>
    Public Shared Function CreateBuffer(
        ByVal ctx As Context,
        ByVal flags As DeviceOptions,
        ByVal target As Integer,
        ByVal mipLevel As Integer,
        ByVal texture As Integer,
        <Out()> ByRef errorCode As ErrorCode) As NativeHandle2
        Return OpenClNative2.clCreateFromGLTexture2D(ctx, flags, target, mipLevel, texture, errorCode)
    End Function

    ''' <summary>
    ''' Forwards to clCreateFromGLTexture3D, which does the same for an OpenGL 3D texture.
    ''' </summary>
    Public Shared Function CreateSubBuffer(
        ByVal ctx As Context,
        ByVal flags As DeviceOptions,
        ByVal target As Integer,
        ByVal mipLevel As Integer,
        ByVal texture As Integer,
        <Out()> ByRef errorCode As ErrorCode) As NativeHandle2
        Return OpenClNative2.clCreateFromGLTexture3D(ctx, flags, target, mipLevel, texture, errorCode)
    End Function

    ''' <summary>
    ''' Forwards to clCreateImage2D; format is passed ByRef, so the native side receives a pointer
    ''' to the ReferencePair.
    ''' </summary>
    Public Shared Function CreateImageRegion(
        ByVal ctx As Context,
        ByVal flags As DeviceOptions,
        ByRef format As ReferencePair,
        ByVal width As IntPtr,
        ByVal height As IntPtr,
        ByVal rowPitch As IntPtr,
        ByVal hostPtr As IntPtr,
        <Out()> ByRef errorCode As ErrorCode) As NativeHandle2
        Return OpenClNative2.clCreateImage2D(ctx, flags, format, width, height, rowPitch, hostPtr, errorCode)
    End Function

    ''' <summary>
    ''' Forwards to clCreateImage3D, which adds depth and slicePitch to the 2D form.
    ''' </summary>
    Public Shared Function CreateImageRegionWithPitch(
        ByVal ctx As Context,
        ByVal flags As DeviceOptions,
        ByRef format As ReferencePair,
        ByVal width As IntPtr,
        ByVal height As IntPtr,
        ByVal depth As IntPtr,
        ByVal rowPitch As IntPtr,
        ByVal slicePitch As IntPtr,
        ByVal hostPtr As IntPtr,
        <Out()> ByRef errorCode As ErrorCode) As NativeHandle2
        Return OpenClNative2.clCreateImage3D(ctx, flags, format, width, height, depth, rowPitch, slicePitch, hostPtr, errorCode)
    End Function

    ''' <summary>
    ''' Forwards to clEnqueueBarrier, which enqueues a barrier on the queue and releases no event.
    ''' </summary>
    Public Shared Function ReleaseEventObject(
        ByVal commandQueue As Queue2) As ErrorCode
        Return OpenClNative2.clEnqueueBarrier(commandQueue)
    End Function

    ''' <summary>
    ''' Forwards to clEnqueueMarker, which writes the new marker event to markerEvent.
    ''' </summary>
    Public Shared Function GetEventStatus(
        ByVal commandQueue As Queue2,
        <Out()> ByRef markerEvent As NativeHandle3) As ErrorCode
        Return OpenClNative2.clEnqueueMarker(commandQueue, markerEvent)
    End Function

    ''' <summary>
    ''' Forwards to clEnqueueWaitForEvents, which makes later commands on the queue wait for the
    ''' listed events without blocking the host thread.
    ''' </summary>
    Public Shared Function WaitForEvents(
        ByVal commandQueue As Queue2,
        ByVal numEventsInWaitList As Integer,
        <MarshalAs(UnmanagedType.LPArray)> ByVal eventWaitList As NativeHandle3()) As ErrorCode
        Return OpenClNative2.clEnqueueWaitForEvents(commandQueue, numEventsInWaitList, eventWaitList)
    End Function

    ''' <summary>
    ''' Forwards to clGetExtensionFunctionAddress, which, unlike the platform variant above, takes
    ''' no platform handle.
    ''' </summary>
    Public Shared Function GetExtensionAddress(
        ByVal name As String) As IntPtr
        Return OpenClNative2.clGetExtensionFunctionAddress(name)
    End Function

    ''' <summary>
    ''' Forwards to clUnloadCompiler, a hint that the OpenCL compiler may be released; it takes no
    ''' queue and finishes none.
    ''' </summary>
    Public Shared Function FinishQueue() As ErrorCode
        Return OpenClNative2.clUnloadCompiler()
    End Function

End Class
