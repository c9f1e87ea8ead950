Imports System
Imports System.Runtime.CompilerServices

''' <summary>
''' Each exception is built in a NoInlining factory, so a throwing caller contains only a call and
''' stays small enough to be inlined.
''' </summary>
Friend Module ThrowHelper
    ''' <summary>
    ''' The ArgumentNames value's ToString text becomes the reported parameter name.
    ''' </summary>
    Friend Sub ThrowArgumentNull(participantName As ArgumentNames)
        ' The throw stays in this small Sub while the NoInlining factory below builds the
        ' exception, and every other Throw method here follows the same two-step split.
        Throw CreateArgumentNullException(participantName)
    End Sub
    ''' <summary>
    ''' Without NoInlining the JIT could fold the constructor call back into the Throw method and
    ''' undo the size saving the module relies on.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArgumentNullException(participantName As ArgumentNames) As Exception
        ' The single-string constructor takes a parameter name, so the message is the framework's
        ' default null-argument text plus that name.
        Return New ArgumentNullException(participantName.ToString())
    End Function
    Friend Sub ThrowArrayTypeMismatch()
        Throw CreateArrayTypeMismatchException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArrayTypeMismatchException() As Exception
        ' No message is passed, so the framework's default text for this exception type is used,
        ' as in the other parameterless factories below.
        Return New ArrayTypeMismatchException()
    End Function
    Friend Sub ThrowInvalidType(invalidType As Type)
        Throw CreateInvalidTypeException(invalidType)
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateInvalidTypeException(invalidType As Type) As Exception
        ' The rejected Type is the only format argument filled into resource message 03, so the
        ' message names the type that was refused.
        Return New ArgumentException(ResourceText.Format(ResourceText.GetMessage03(), invalidType))
    End Function
    Friend Sub ThrowArgument()
        Throw CreateArgumentException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArgumentException() As Exception
        Return New ArgumentException(ResourceText.GetMessage04())
    End Function
    Friend Sub ThrowIndexOutOfRange()
        Throw CreateIndexOutOfRangeException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateIndexOutOfRangeException() As Exception
        Return New IndexOutOfRangeException()
    End Function
    Friend Sub ThrowArgumentOutOfRange()
        Throw CreateArgumentOutOfRangeException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArgumentOutOfRangeException() As Exception
        ' This overload carries no parameter name; the overload below is chosen whenever an
        ' ArgumentNames value is supplied.
        Return New ArgumentOutOfRangeException()
    End Function
    Friend Sub ThrowArgumentOutOfRangeForArgument(participantName As ArgumentNames)
        Throw CreateArgumentOutOfRangeException(participantName)
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArgumentOutOfRangeException(participantName As ArgumentNames) As Exception
        ' The segment, array and long-range factories further down also build their exceptions
        ' here, each choosing which name to report.
        Return New ArgumentOutOfRangeException(participantName.ToString())
    End Function
    Friend Sub ThrowArgumentOutOfRangeWithValue()
        Throw CreateArgumentOutOfRangeWithValueException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArgumentOutOfRangeWithValueException() As Exception
        ' The first argument is the parameter name from StringResolver, and the second is message
        ' 10 with the Byte 99 as its only format argument.
        Return New ArgumentOutOfRangeException(StringResolver.Lookup(-2107953144), ResourceText.Format(ResourceText.GetMessage10(), CByte(99)))
    End Function
    Friend Sub ThrowInvalidArgumentRange()
        Throw CreateInvalidArgumentRangeException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateInvalidArgumentRangeException() As Exception
        ' Message 07 is the same text CreateFormatException uses, here paired with a parameter
        ' name looked up from StringResolver.
        Return New ArgumentOutOfRangeException(StringResolver.Lookup(-2107921146), ResourceText.GetMessage07())
    End Function
    Friend Sub ThrowInvalidOperation()
        Throw CreateInvalidOperationException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateInvalidOperationException() As Exception
        Return New InvalidOperationException()
    End Function
    Friend Sub ThrowInvalidOperationWithMessage()
        Throw CreateInvalidOperationWithMessageException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateInvalidOperationWithMessageException() As Exception
        Return New InvalidOperationException(ResourceText.GetMessage06())
    End Function
    Friend Sub ThrowInvalidOperationState()
        Throw CreateInvalidOperationStateException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateInvalidOperationStateException() As Exception
        ' The three message-bearing InvalidOperationException variants take their text from
        ' different ResourceText getters (06, 13 and 12), while the bare one uses the framework
        ' default.
        Return New InvalidOperationException(ResourceText.GetMessage13())
    End Function
    Friend Sub ThrowInvalidOperationMessage()
        Throw CreateInvalidOperationMessageException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateInvalidOperationMessageException() As Exception
        Return New InvalidOperationException(ResourceText.GetMessage12())
    End Function
    Friend Sub ThrowArgumentOutOfRangeMessage()
        Throw CreateArgumentOutOfRangeMessageException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArgumentOutOfRangeMessageException() As Exception
        ' Only a parameter name is passed, so the message is the framework default for an
        ' out-of-range argument.
        Return New ArgumentOutOfRangeException(StringResolver.Lookup(-2107921141))
    End Function
    Friend Sub ThrowArgumentOutOfRangeIndex()
        Throw CreateArgumentOutOfRangeIndexException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArgumentOutOfRangeIndexException() As Exception
        Return New ArgumentOutOfRangeException(StringResolver.Lookup(-2108063535))
    End Function
    Friend Sub ThrowObjectDisposed()
        Throw CreateObjectDisposedException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateObjectDisposedException() As Exception
        ' The looked-up string becomes the object name the ObjectDisposedException reports.
        Return New ObjectDisposedException(StringResolver.Lookup(-2107921126))
    End Function
    Friend Sub ThrowFormat()
        Throw CreateFormatException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateFormatException() As Exception
        ' ThrowFormat is also the failure path of TryFailInt and TryFailValue below.
        Return New FormatException(ResourceText.GetMessage07())
    End Function
    Friend Sub ThrowArgumentInvalid()
        Throw CreateArgumentInvalidException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateArgumentInvalidException() As Exception
        Return New ArgumentException(ResourceText.GetMessage11())
    End Function
    Friend Sub ThrowNotSupported()
        Throw CreateNotSupportedException()
    End Sub
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateNotSupportedException() As Exception
        Return New NotSupportedException()
    End Function
    ''' <summary>
    ''' This always throws FormatException, so the result reset and the Boolean return are never
    ''' observed by a caller.
    ''' </summary>
    Public Function TryFailInt(<System.Runtime.InteropServices.Out> ByRef result As Integer) As Boolean
        result = Nothing
        ThrowFormat()
        Return Nothing
    End Function
    ''' <summary>
    ''' This is the same always-throwing pattern as TryFailInt, made generic over the value type,
    ''' and both Out parameters are reset before the throw.
    ''' </summary>
    Public Function TryFailValue(Of T)(<System.Runtime.InteropServices.Out> ByRef value As T, <System.Runtime.InteropServices.Out> ByRef start As Integer) As Boolean
        value = Nothing
        start = Nothing
        ThrowFormat()
        Return Nothing
    End Function
    ''' <summary>
    ''' Callers hand over the segment bounds that failed their check, the factory below works out
    ''' which one to blame, and this Sub throws the result.
    ''' </summary>
    Public Sub ThrowSegmentError(Of T)(start As ChainNode(Of T), endExclusive As Integer, end_ As ChainNode(Of T))
        Throw CreateSegmentException(start, endExclusive, end_)
    End Sub
    ''' <summary>
    ''' The blame is picked in order: a null start, then a null end, then a start stamp later than
    ''' the end's, then the index comparison.
    ''' </summary>
    Private Function CreateSegmentException(Of T)(start As ChainNode(Of T), endExclusive As Integer, end_ As ChainNode(Of T)) As Exception
        ' The null checks must come before the stamp comparison, which dereferences both nodes.
        If start Is Nothing Then
            Return CreateArgumentNullException(ArgumentNames.startSegment)
        ElseIf end_ Is Nothing Then
            Return CreateArgumentNullException(ArgumentNames.endSegment)
        End If

        ' When start and end are the same node, the stamp comparison is skipped.
        If start IsNot end_ AndAlso start.GetStamp() > end_.GetStamp() Then
            Return CreateArgumentOutOfRangeException(ArgumentNames.endSegment)
        ElseIf (CLng(start.GetPayload().luc()) And &HFFFFFFFFL) < (CLng(endExclusive) And &HFFFFFFFFL) Then
            Return CreateArgumentOutOfRangeException(ArgumentNames.startIndex)
        Else
            ' This branch is reached when the payload value is at or above endExclusive in
            ' unsigned terms, for example 12 against 10, so the end index is blamed.
            Return CreateArgumentOutOfRangeException(ArgumentNames.endIndex)
        End If
    End Function
    Public Sub ThrowArrayError(target As Array, index As Integer)
        Throw CreateArrayException(target, index)
    End Sub
    Private Function CreateArrayException(target As Array, index As Integer) As Exception
        ' Note this method is only called for the (array, index) pair and (index)
        ' overloads, and reports it as the index argument. The length argument
        ' is only checked in the (array, index, length) overload.
        If target Is Nothing Then
            ' The null check comes first because target.Length below would fail on Nothing.
            Return CreateArgumentNullException(ArgumentNames.array)
        ElseIf (CLng(index) And &HFFFFFFFFL) > CLng(target.Length) Then
            Return CreateArgumentOutOfRangeException(ArgumentNames.start)
        Else
            ' An index from 0 up to the length itself, for example 3 against a length of 3, lands
            ' here, and the length argument is blamed.
            Return CreateArgumentOutOfRangeException(ArgumentNames.length)
        End If
    End Function
    Public Sub ThrowLongRange(value As Long)
        Throw CreateLongRangeException(value)
    End Sub
    ''' <summary>
    ''' A negative value is reported as start and any other value as length, so 0 is reported as
    ''' length.
    ''' </summary>
    Private Function CreateLongRangeException(value As Long) As Exception
        If value < 0 Then
            ' For example, -5 is reported as start, while 0 or 7 fall through to length.
            Return CreateArgumentOutOfRangeException(ArgumentNames.start)
        Else
            Return CreateArgumentOutOfRangeException(ArgumentNames.length)
        End If
    End Function
End Module
