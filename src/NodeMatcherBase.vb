' Matches data made of several parts by handing each part to an inner matcher built by
' CreateMatcher. ConsumeBytes splits the data with ReadLayout and SplitParts and starts each
' part's matcher. ContinueMatch drives the current inner matcher and, once it completes, moves
' partIndex to the next part whose kind is not None. GetNodeState reports the inner matcher's
' state.
Option Explicit On
Option Strict On

Partial Friend MustInherit Class NodeMatcherBase
    Inherits MatcherNode

    Friend Overrides Function GetNodeState() As MatcherNode.NodeState
        Trace.Assert(Me IsNot Nothing, StringTable.GetString(36959315))
        Trace.Assert(Me.innerMatcher IsNot Nothing, StringTable.GetString(36959308))
        Return Me.innerMatcher.GetNodeState()
    End Function

#Disable Warning BC42105
    Friend Overrides Function ContinueMatch(data() As Byte, writer As BitmapWriter, limit As Long, isLast As Boolean, level As Integer, flags As MatcherNode.MatchFlags) As Boolean
#Enable Warning BC42105
        Trace.Assert(Me.innerMatcher IsNot Nothing)

        ' A negative limit means no limit.
        If limit < 0 Then
            limit = Long.MaxValue
        End If

        If Not Me.innerMatcher.ContinueMatch(data, writer, limit, isLast, level, flags) Then
            Return False
        End If

        ' The kind is recorded for the part in progress before any move to the next part.
        Me.partKinds(Me.partIndex) = Me.currentKind
        Me.Extent = Me.innerMatcher.Extent

        If Me.innerMatcher.IsComplete Then
            Me.partMatched(Me.partIndex) = True
            If Me.partIndex < Me.parts.Count - 1 Then
                ' Parts for which CreateMatcher gives PartKind.None are skipped. Running past the
                ' last part returns True at once, leaving Offsets and the matcher chain unchanged.
                Do
                    Me.partIndex += 1
                    If Me.partIndex = Me.parts.Count Then
                        Return True
                    End If
                    Me.CreateMatcher(Me.parts(Me.partIndex), Me.currentKind, Me.innerMatcher)
                Loop While Me.currentKind = PartKind.None

                Dim current As Part = Me.parts(Me.partIndex)

                ' When a writer is given, it receives the new part's section and any markers
                ' before matching of that part starts.
                If writer IsNot Nothing Then
                    writer.AddSection(current.PartName, current.PartStart, current.PartLength)
                    If current.Markers.Length > 0 Then
                        writer.AddMarkers(current.Markers)
                    End If
                End If
                Dim offset As Long = current.GetOffset
                Me.innerMatcher.StartMatch(data, offset, writer, limit, isLast, flags)
            End If
        End If

        Dim source As LongList = Me.innerMatcher.Offsets
        ' A new LongList receives the inner matcher's items, so Offsets does not share the inner
        ' matcher's list object.
        Dim offsets As New LongList()
        offsets.Items.AddRange(source.Items)
        Me.Offsets = offsets

        ' The inner matcher advances to its NextMatcher. This node's NextMatcher is reset if it
        ' exists, or created otherwise.
        Me.innerMatcher = Me.innerMatcher.NextMatcher
        If Me.NextMatcher IsNot Nothing Then
            Me.ResetNext(Me.NextMatcher)
        Else
            Me.NextMatcher = Me.CreateNext()
        End If

        Return True
    End Function

#Disable Warning BC42105
    Friend Overrides Function ConsumeBytes(data() As Byte, start As Long) As Long
#Enable Warning BC42105
        ' Only whole-buffer input starting at position 0 is accepted.
        Trace.Assert(start = 0)
        Me.sourceData = data
        Me.SplitParts(data, Me.ReadLayout(data))
        Dim kind As PartKind
        For Me.partIndex = 0 To Me.parts.Count - 1
            Dim current As Part = Me.parts(Me.partIndex)
            Me.CreateMatcher(current, kind, Me.innerMatcher)
            If kind <> PartKind.None AndAlso Me.innerMatcher IsNot Nothing Then
                ' A part whose matcher fails to start ends the scan with 0. A part still
                ' incomplete after starting gets a fresh matcher, whose ConsumeBytes result from
                ' the part's offset becomes the return value; later parts are not visited.
                If Not Me.innerMatcher.StartMatch(data, current.GetOffset, Nothing, current.GetLimit, False, MatcherNode.MatchFlags.None) Then
                    Return 0
                End If
                If Not Me.innerMatcher.IsComplete() Then
                    Me.CreateMatcher(current, kind, Me.innerMatcher)
                    Return Me.innerMatcher.ConsumeBytes(data, current.GetOffset)
                End If
            End If
        Next
        ' Returns 0 when every part completed or was skipped.
        Return 0
    End Function
End Class
