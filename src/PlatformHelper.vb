Imports System.Runtime.InteropServices

Friend NotInheritable Class PlatformHelper
    ''' <summary>
    ''' Splits on spaces and drops empty tokens, so runs of spaces do not shift the index; for "x
    ''' 1.2.3" index 1 yields 1.2.3. An index past the last token throws IndexOutOfRangeException,
    ''' and a token that is not a version makes the Version constructor throw.
    ''' </summary>
    Public Shared Function ParseVersionToken(ByVal text As String, ByVal index As Integer) As Version
        Dim versions As String() = text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim ver As New Version(versions(index))
        Return ver
    End Function

    ''' <summary>
    ''' Converts an array of 64-bit values to an array of pointers.
    ''' </summary>
    ''' <param name="values">The values to convert.</param>
    ''' <returns>An array of pointers, or Nothing if the input array is Nothing.</returns>
    Friend Shared Function ToIntPtrArray(ByVal values As Long()) As IntPtr()

        ' Nothing maps to Nothing rather than to an empty array, so callers can tell no input from
        ' zero elements.
        If values Is Nothing Then

            Return Nothing
        End If

        Dim ptrs(0 To values.Length - 1) As IntPtr
        Dim x As Long = 0
        While x < values.Length
            Try

                ' In a 32-bit process, a value outside the Int32 range throws OverflowException
                ' here.
                ptrs(x) = New IntPtr(values(x))
            Finally

                x += 1
            End Try
        End While

        Return ptrs
    End Function

    ''' <summary>
    ''' Converts an array of pointers to an array of 64-bit values.
    ''' </summary>
    ''' <param name="pointers">The pointers to convert.</param>
    ''' <returns>An array of 64-bit values, or Nothing if the input array is Nothing.</returns>
    Friend Shared Function ToInt64Array(ByVal pointers As IntPtr()) As Long()

        If pointers Is Nothing Then

            Return Nothing
        End If

        Dim ints(0 To pointers.Length - 1) As Long
        Dim x As Long = 0
        While x < pointers.Length
            Try

                ints(x) = pointers(x).ToInt64()
            Finally

                x += 1
            End Try
        End While

        Return ints
    End Function

    ''' <summary>
    ''' Nothing or an empty collection gives Nothing with a count of 0, never an empty array.
    ''' Otherwise the array follows the collection's enumeration order and numInstances equals its
    ''' length.
    ''' </summary>
    Public Shared Function ToDescriptorArray(ByVal entries As ICollection(Of PackageInfo), <Out()> ByRef numInstances As Integer) As NativeHandle4()

        If entries Is Nothing OrElse entries.Count = 0 Then

            numInstances = 0
            Return Nothing
        End If

        Dim array(0 To entries.Count - 1) As NativeHandle4
        Dim x As Integer = 0
        For Each item As PackageInfo In entries
            array(x) = item.Owner()
            x += 1
        Next
        numInstances = entries.Count
        Return array
    End Function

    Public Shared Function ToDescriptorArray(ByVal entries As ICollection(Of EventSource), <Out()> ByRef numInstances As Integer) As NativeHandle3()

        If entries Is Nothing OrElse entries.Count = 0 Then

            numInstances = 0
            Return Nothing
        End If

        Dim array(0 To entries.Count - 1) As NativeHandle3
        Dim x As Integer = 0
        For Each item As EventSource In entries
            array(x) = item.GetHandle()
            x += 1
        Next
        numInstances = entries.Count
        Return array
    End Function

    ''' <summary>
    ''' Same contract as ToDescriptorArray, but stores only the raw pointer value of each handle.
    ''' </summary>
    Public Shared Function ToHandleValueArray(ByVal entries As ICollection(Of EventSource), <Out()> ByRef numInstances As Integer) As IntPtr()

        If entries Is Nothing OrElse entries.Count = 0 Then

            numInstances = 0
            Return Nothing
        End If

        Dim array(0 To entries.Count - 1) As IntPtr
        Dim x As Integer = 0
        For Each item As EventSource In entries
            array(x) = item.GetHandle().Value
            x += 1
        Next
        numInstances = entries.Count
        Return array
    End Function

    Public Shared Function ToDescriptorArray(ByVal entries As ICollection(Of Host), <Out()> ByRef numInstances As Integer) As Queue2()

        If entries Is Nothing OrElse entries.Count = 0 Then

            numInstances = 0
            Return Nothing
        End If

        Dim array(0 To entries.Count - 1) As Queue2
        Dim x As Integer = 0
        For Each item As Host In entries
            array(x) = item.jba()
            x += 1
        Next
        numInstances = entries.Count
        Return array
    End Function

    Public Shared Function ToDescriptorArray(ByVal entries As ICollection(Of Device), <Out()> ByRef numInstances As Integer) As NativeHandle2()

        If entries Is Nothing OrElse entries.Count = 0 Then

            numInstances = 0
            Return Nothing
        End If

        Dim array(0 To entries.Count - 1) As NativeHandle2
        Dim x As Integer = 0
        For Each item As Device In entries
            array(x) = item.pry()
            x += 1
        Next
        numInstances = entries.Count
        Return array
    End Function

    ''' <summary>
    ''' Calculates the number of bytes for a generic .NET type by using native interop methods.
    ''' </summary>
    ''' <typeparam name="T">Any .NET type.</typeparam>
    ''' <returns>The size of the struct or type as it would be allocated in unmanaged memory.</returns>
    ''' <seealso cref="Marshal.SizeOf(Object)">Marshal.SizeOf(T) does not work for Generic types.</seealso>
    Friend Shared Function GetMarshalSize(Of T)() As Integer

        ' The Type overload rejects generic types, so generic types are measured with the instance
        ' overload and a default value.
        If Not GetType(T).IsGenericType Then
            Return Marshal.SizeOf(GetType(T))
        End If

        Return Marshal.SizeOf(Of T)(Nothing)
    End Function

    ''' <summary>
    ''' Calculates the number of bytes for a particular instance of a generic .NET type by using native interop methods.
    ''' </summary>
    ''' <typeparam name="T">Any .NET type.</typeparam>
    ''' <param name="value">An instance of the type (required for generic .NET types).</param>
    ''' <returns>The size of the struct or type as it would be allocated in unmanaged memory.</returns>
    ''' <seealso cref="Marshal.SizeOf(Object)">Marshal.SizeOf(T) does not work for Generic types.</seealso>
    Friend Shared Function GetMarshalSize(Of T)(ByVal value As T) As Integer

        ' For a reference type, value must not be Nothing, because the instance overload needs an
        ' object to measure.
        Return Marshal.SizeOf(Of T)(value)
    End Function

End Class
