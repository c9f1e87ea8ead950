Imports System.Runtime.InteropServices

''' <summary>
''' Each extension function is bound only when the device's tags list the matching extension.
''' Unbound fields stay Nothing, and their wrappers throw EntryPointNotFoundException. If a listed
''' function's address is zero, GetDelegateForFunctionPointer throws at construction.
''' </summary>
Friend NotInheritable Class NativeBindings
    Public Sub New(device As DisplayDevice)
        ' One tag enables query, close and release together.
        If device.GetTags().Contains(StringResolver.Lookup(-2108083405)) Then
            Me._query = CType(Marshal.GetDelegateForFunctionPointer(OpenClNative.GetExtensionFunctionAddressForPlatform(device.GetHandle(), StringResolver.Lookup(-2108083433)), GetType(Delegates.QueryFn)), Delegates.QueryFn)
            Me._close = CType(Marshal.GetDelegateForFunctionPointer(OpenClNative.GetExtensionFunctionAddressForPlatform(device.GetHandle(), StringResolver.Lookup(-2108083221)), GetType(Delegates.CloseFn)), Delegates.CloseFn)
            Me._release = CType(Marshal.GetDelegateForFunctionPointer(OpenClNative.GetExtensionFunctionAddressForPlatform(device.GetHandle(), StringResolver.Lookup(-2108083252)), GetType(Delegates.ReleaseFn)), Delegates.ReleaseFn)
        End If

        ' Execute has its own tag and can be present without the others.
        If device.GetTags().Contains(StringResolver.Lookup(-2108083292)) Then
            Me._execute = CType(Marshal.GetDelegateForFunctionPointer(OpenClNative.GetExtensionFunctionAddressForPlatform(device.GetHandle(), StringResolver.Lookup(-2108083269)), GetType(Delegates.ExecuteFn)), Delegates.ExecuteFn)
        End If

        If device.GetTags().Contains(StringResolver.Lookup(-2108083610)) Then
            Me._enumerate = CType(Marshal.GetDelegateForFunctionPointer(OpenClNative.GetExtensionFunctionAddressForPlatform(device.GetHandle(), StringResolver.Lookup(-2108083586)), GetType(Delegates.EnumerateFn)), Delegates.EnumerateFn)
        End If
    End Sub

    Public Function QueryInfo(handle As IntPtr, tags As Tag(), tagCount As Integer, values As IntPtr(), <Out> ByRef resultCount As Integer) As ErrorCode
        If Me._query Is Nothing Then
            Throw New EntryPointNotFoundException()
        End If

        Return Me._query(handle, tags, tagCount, values, resultCount)
    End Function

    Public Function Execute(handle As IntPtr, itemCount As Integer, items As IntPtr(), options As ExecuteOption, flags As Integer, inputs As IntPtr(), outputs As IntPtr()) As ErrorCode
        If Me._execute Is Nothing Then
            Throw New EntryPointNotFoundException()
        End If

        Return Me._execute(handle, itemCount, items, options, flags, inputs, outputs)
    End Function

    Public Function Enumerate([handles] As IntPtr(), context As ContextHandle, first As IntPtr, second As IntPtr, <Out> ByRef result As IntPtr) As ErrorCode
        If Me._enumerate Is Nothing Then
            Throw New EntryPointNotFoundException()
        End If

        Return Me._enumerate([handles], context, first, second, result)
    End Function

    Public Function Close(handle As IntPtr) As ErrorCode
        If Me._close Is Nothing Then
            Throw New EntryPointNotFoundException()
        End If

        Return Me._close(handle)
    End Function

    Public Function Release(handle As IntPtr) As ErrorCode
        If Me._release Is Nothing Then
            Throw New EntryPointNotFoundException()
        End If

        Return Me._release(handle)
    End Function

    ''' <summary>
    ''' Set only in the constructor; Nothing means the device lacks that extension.
    ''' </summary>
    Private ReadOnly _query As Delegates.QueryFn
    Private ReadOnly _execute As Delegates.ExecuteFn
    Private ReadOnly _enumerate As Delegates.EnumerateFn
    Private ReadOnly _close As Delegates.CloseFn
    Private ReadOnly _release As Delegates.ReleaseFn

    ''' <summary>
    ''' Signatures must match the native functions exactly; LPArray passes each array as a pointer
    ''' to its first element.
    ''' </summary>
    Friend NotInheritable Class Delegates
        Friend Delegate Function LegacyQueryFn(count As Integer, <MarshalAs(UnmanagedType.LPArray)> values As IntPtr(), <Out> ByRef resultCount As Integer) As ErrorCode

        Friend Delegate Function ExecuteFn(handle As IntPtr, itemCount As Integer, <MarshalAs(UnmanagedType.LPArray)> items As IntPtr(), options As ExecuteOption, flags As Integer, <MarshalAs(UnmanagedType.LPArray)> inputs As IntPtr(), <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=0, SizeConst:=1)> outputs As IntPtr()) As ErrorCode

        Friend Delegate Function EnumerateFn(<MarshalAs(UnmanagedType.LPArray)> [handles] As IntPtr(), context As ContextHandle, first As IntPtr, second As IntPtr, <Out> ByRef result As IntPtr) As ErrorCode

        Friend Delegate Function QueryFn(handle As IntPtr, <MarshalAs(UnmanagedType.LPArray)> tags As Tag(), tagCount As Integer, <MarshalAs(UnmanagedType.LPArray)> values As IntPtr(), <Out> ByRef resultCount As Integer) As ErrorCode

        Friend Delegate Function CloseFn(handle As IntPtr) As ErrorCode

        Friend Delegate Function ReleaseFn(handle As IntPtr) As ErrorCode
    End Class
End Class
