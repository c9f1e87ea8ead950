' Finds the first element equal to a given item in a MemorySlice and returns its position as a
' nullable gi, or Nothing when none matches. TryFind scans the whole slice as one ArraySlice when
' sequence.ihk() is true, and otherwise passes to FindInSegments. FindInSegments fetches segments
' one by one through TryGet and scans each with hci.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Friend Module ChainedBufferExtensions

    <Extension()> _
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Function TryFind(Of T As IEquatable(Of T))( _
            <[In](), MarkerAttribute3()> ByRef sequence As MemorySlice(Of T), _
            ByVal item As T _
        ) As Nullable(Of gi)

        If sequence.ihk() Then
            Dim segment As ArraySlice(Of T) = sequence.ToSequence()
            ' hci returns -1 for no match; any other value is an offset counted from the slice
            ' start.
            Dim offset As Integer = CharSequenceExtensions.hci(Of T)(segment.luf(), item)

            If offset <> -1 Then
                Return New Nullable(Of gi)(sequence.GetPosition(CLng(offset)))
            End If

            Return Nothing
        End If

        Return FindInSegments(Of T)(sequence, item)
    End Function

    Private Function FindInSegments(Of T As IEquatable(Of T))( _
            <[In](), MarkerAttribute3()> ByRef sequence As MemorySlice(Of T), _
            ByVal item As T _
        ) As Nullable(Of gi)

        Dim position As gi = sequence.Start()
        Dim lastPosition As gi = position

        Do
            Dim offset As Integer
            Dim segment As ArraySlice(Of T)

            If Not sequence.TryGet(position, segment, True) Then
                Exit Do
            End If

            offset = CharSequenceExtensions.hci(Of T)(segment.luf(), item)

            If offset <> -1 Then
                ' The offset is local to the current segment, so it is measured from lastPosition,
                ' the position from which that segment was fetched.
                Return New Nullable(Of gi)(sequence.GetPosition(CLng(offset), lastPosition))
            End If

            If position.dxs() Is Nothing Then
                Exit Do
            End If

            lastPosition = position
        Loop

        Return Nothing
    End Function

End Module
