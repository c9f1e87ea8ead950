''' <summary>
''' Holds one value in whichever typed field matches its kind. Value types are nullable so each
''' field can stay unset, and a BlobStream Writer sits alongside them.
''' </summary>
Friend NotInheritable Class TypedValue
	Public Writer As BlobStream

	Public BooleanValue As Boolean?
	Public ByteValue As Byte?
	Public BytesValue() As Byte
	Public CharValue As Char?
	Public CharsValue() As Char
	Public DateTimeValue As DateTime?
	Public DecimalValue As Decimal?
	Public DoubleValue As Double?
	Public SingleValue As Single?
	Public GuidValue As Guid?
	Public Int16Value As Short?
	Public Int32Value As Integer?
	Public Int64Value As Long?
	Public StringValue As String
	Public SqlVariantValue As Object
End Class
