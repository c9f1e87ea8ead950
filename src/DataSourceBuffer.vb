''' <summary>
''' A buffer filled from a storage device. Each segment read copies up to count bytes from the
''' device at offset into BufferData. When the device ends before count bytes, the first count bytes
''' are cleared first, so the part past the end reads as zeros.
''' </summary>
Friend NotInheritable Class DataSourceBuffer
	Inherits BufferBase

	Private _device As StorageDevice2

	Public Sub New(name As String, device As StorageDevice2, size As Long)
		MyBase.New(name, size)
		_device = device
	End Sub

	Public Sub New(name As String, device As StorageDevice2, size As Long, data As Byte(), start As Long, length As Long, position As Long)
		MyBase.New(name, size, data, start, length, position)
		_device = device
	End Sub

	Protected Overrides Sub ReadSegment(offset As Long, count As Long)
		Dim available As Long = Math.Min(_device.GetSize() - offset, count)
		If available < count Then
			Array.Clear(BufferData, 0, CInt(count))
		End If
		_device.TryReadCached(offset, BufferData, available, 0, 0)
	End Sub
End Class
