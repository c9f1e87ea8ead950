''' <summary>
''' A spanned volume: the members one after another, each in full.
''' </summary>
Friend NotInheritable Class SpannedVolume
    Inherits RaidArray


    Public Sub New()
        DisplayModel = "Span"
    End Sub

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.RaidSpan
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return "Span" & vbNewLine & GetMemberKeys()
    End Function

    Friend Overrides Function GetSize() As Long
        Dim total As Long
        For i As Integer = 0 To Members.Count - 1
            total += Members(i).GetSize()
        Next
        Return total
    End Function

    Protected Overrides Function TryReadAt(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        If Not TryReadFull(offset, buffer, count, bufferOffset, StorageDevice2.AccessMode.Normal) Then Return False
        Dim result As Boolean = True
        Dim start As Long = 0
        For i As Integer = 0 To Members.Count - 1
            Dim size As Long = Members(i).GetSize()
            If count > 0 AndAlso offset < start + size Then
                Dim chunk As Long = Math.Min(count, start + size - offset)
                If Not Members(i).TryReadCached(offset - start, buffer, chunk, bufferOffset, flags) Then result = False
                offset += chunk
                bufferOffset = CInt(bufferOffset + chunk)
                count -= chunk
            End If
            start += size
        Next
        Return result
    End Function
End Class
