' Fills candidates for a document from a quick pass over its first and last mebibyte, then a
' ScanDocument pass over the whole document. The quick pass runs only for documents of at least 1
' MiB. Its results are sorted, and adjacent entries with equal text are dropped before they are
' added. doneEvent is set in Finally, so a waiting thread is released on every exit, including an
' empty document or an exception.
Option Explicit On
Option Strict On

Partial Public NotInheritable Class SegmentCandidateCollector
    Inherits App.Ribbon.SegmentCandidate

    Friend Shared Sub CollectChunkCandidates(ByVal doc As Document, ByVal doneEvent As System.Threading.AutoResetEvent, ByVal candidates As List(Of App.Ribbon.SegmentCandidate), ByVal deepScan As Boolean)

        ' candidates must be empty on entry, so any quick-pass results come first in the list.
        Trace.Assert(candidates.Count = 0, StringTable.GetString(36871463))

        Try
            If doc.Size = 0 Then
                Return
            End If

            Dim startIndex As Integer = CInt(doc.FirstIndex)
            Dim found As New List(Of SegmentCandidateCollector), headBuffer(1048575) As Byte, tailBuffer(1048575) As Byte
            Array.Clear(headBuffer, 0, headBuffer.Length)
            Array.Clear(tailBuffer, 0, tailBuffer.Length)
            ' Below 1 MiB the quick pass is skipped and only ScanDocument runs; below 2 MiB the
            ' head and tail windows overlap.
            If doc.Size >= headBuffer.Length Then
                ' The tail window reaches toward the end of the document, and its start is passed
                ' through AlignDown with 512.
                Dim headOffset As Long = 0, tailOffset As Long = NumberNameCheck.AlignDown(doc.Size - tailBuffer.Length, 512L)
                doc.ReadAt(headOffset, headBuffer, headBuffer.Length, 0, 0)
                doc.ReadAt(tailOffset, tailBuffer, tailBuffer.Length, 0, 0)
                CollectFromBuffer(doc, tailOffset, tailBuffer, found, startIndex, deepScan)
                CollectFromBuffer(doc, headOffset, headBuffer, found, startIndex, deepScan)
                found.Sort(New Comparison(Of SegmentCandidateCollector)(AddressOf CompareCandidates))
                Dim index As Integer = 0
                Do While index < found.Count - 1
                    ' Only neighbours are compared, so a duplicate is removed only where the sort
                    ' places it next to its twin. The index does not advance after a removal, so
                    ' the new neighbour is checked too.
                    If found(index).ToString = found(index + 1).ToString Then
                        Logger.LogInfo(StringTable.GetString(36871700), found(index + 1).ToString, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        found.RemoveAt(index + 1)
                    Else
                        index += 1
                    End If
                Loop
                For Each candidate As SegmentCandidateCollector In found
                    candidates.Add(candidate)
                Next
            End If
            ScanDocument(doc, 0, 0, 0, startIndex, candidates, deepScan)
        Finally
            If doneEvent IsNot Nothing Then
                doneEvent.Set()
            End If
        End Try
    End Sub
End Class
