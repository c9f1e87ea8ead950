''' <summary>
''' The session stream that scan state and opened devices are saved to and read back from. Writers
''' stage each field in Buffer and write it to Output; readers fill Buffer with ReadExact in the
''' same order. Only one save or load runs at a time.
''' </summary>
Friend NotInheritable Class BinaryIo

    Friend Shared Output As IO.Stream

    ''' <summary>
    ''' Scratch bytes for one field. Callers that need more grow it.
    ''' </summary>
    Friend Shared Buffer As Byte() = New Byte(15) {}

    ''' <summary>
    ''' Exactly 16 bytes, the size that New Guid takes.
    ''' </summary>
    Friend Shared ReadOnly GuidBuffer As Byte() = New Byte(15) {}

    ''' <summary>
    ''' The running record number. Writer and reader each advance it after a record and wrap
    ''' 65535 to 0, so both start a session from the same value.
    ''' </summary>
    Friend Shared Sequence As Integer

    ''' <summary>
    ''' Maps the device index saved in a session to the device's index in the current list.
    ''' </summary>
    Friend Shared ReadOnly DeviceMap As New Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' The indices that saved devices refer to: every position in PageGroups.PendingPages.
    ''' </summary>
    Friend Shared Function GetDeviceIndices() As List(Of Integer)
        Return Enumerable.Range(0, PageGroups.PendingPages.Count).ToList()
    End Function

    ''' <summary>
    ''' Reads count bytes, or throws EndOfStreamException when the stream ends first.
    ''' </summary>
    Friend Shared Sub ReadExact(data As Byte(), offset As Integer, count As Integer)
        While count > 0
            Dim read As Integer = Output.Read(data, offset, count)
            If read <= 0 Then Throw New IO.EndOfStreamException()
            offset += read
            count -= read
        End While
    End Sub

End Class
