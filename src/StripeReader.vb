Friend NotInheritable Class StripeReader
    Inherits BufferBase

    Private _folder As Views.ArchiveFolder

    Private _device As StorageDevice

    Private _index As Integer

    Private _length As Long

    Public Sub New(name As String, device As StorageDevice, folder As Views.ArchiveFolder, index As Integer, capacity As Long)
        MyBase.New(name, capacity)
        Init(device, folder, index)
    End Sub

    Public Sub New(name As String, device As StorageDevice, folder As Views.ArchiveFolder, index As Integer, capacity As Long, data As Byte(), start As Long, count As Long, position As Long)
        MyBase.New(name, capacity, data, start, count, position)
        Init(device, folder, index)
    End Sub

    Private Sub Init(device As StorageDevice, folder As Views.ArchiveFolder, index As Integer)
        _folder = folder
        _device = device
        _index = index

        ' The entry length is read once here and bounds every later segment read.
        Dim entry As Views.FileEntry = folder.GetEntry(index)
        _length = entry.GetSize()
    End Sub

    Protected Overrides Sub ReadSegment(offset As Long, length As Long)

        ' Example: _length 1000, offset 900, length 512 gives available 100. The remaining 412
        ' bytes are left zeroed by the clear below.
        Dim available As Long = Math.Min(_length - offset, length)

        ' A segment wholly past the end of the entry is returned as zeros without reading.
        If available <= 0 Then
            Array.Clear(BufferData, 0, CInt(length))
            Return
        End If

        If available < length Then Array.Clear(BufferData, 0, CInt(length))

        _folder.ReadData(_device, offset, available, BufferData, 0L, _index)
    End Sub
End Class
