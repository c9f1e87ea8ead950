' Holds a text item that writes itself as a four-byte length followed by the text's UTF-8 bytes.
' Serialize and Deserialize each call the base class first, so these bytes come after whatever the
' base writes or reads, on the shared BinaryIo streams.
Imports System.Text

Public NotInheritable Class LengthPrefixedText
    Inherits KernelItem

    Private _text As String
    Public Sub New
        _text = ""
    End Sub
    ''' <summary>
    ''' Non-blank text is wrapped in square brackets, so "abc" is stored as "[abc]", while Nothing,
    ''' "" or spaces store "".
    ''' </summary>
    Public Sub New(text As String)
        If String.IsNullOrWhiteSpace(text)
            _text = ""
        Else
            _text = $"[{text}]"
        End If
    End Sub

    Friend Overrides Function GetName() As String
        Return _text
    End Function

    Friend Overrides Sub Serialize()
        MyBase.Serialize()
        Dim text As String = _text
        Dim data As Byte()
        If text Is Nothing Then
            data = Nothing
        Else
            data = Encoding.UTF8.GetBytes(text)
        End If
        Dim length As Integer
        If data Is Nothing Then
            length = -1
        Else
            length = data.Length
        End If
        ' The length goes out low byte first; -1 marks Nothing and becomes four 255 bytes, and 5
        ' becomes 05 00 00 00.
        Dim header As Byte() = BinaryIo.Buffer
        header(0) = CByte(length And 255)
        header(1) = CByte((length >> 8) And 255)
        header(2) = CByte((length >> 16) And 255)
        header(3) = CByte((length >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        ' Nothing and empty text both write no payload and differ only by their length field.
        If data IsNot Nothing AndAlso data.Length > 0 Then
            BinaryIo.Output.Write(data, 0, data.Length)
        End If
    End Sub
    Friend Overrides Sub Deserialize()
        MyBase.Deserialize()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim length As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        Dim data As Byte()
        ' A negative length restores Nothing and zero restores "", undoing the two cases Serialize
        ' writes.
        If length < 0 Then
            data = Nothing
        ElseIf length = 0 Then
            data = New Byte() {}
        Else
            Dim buffer(length - 1) As Byte
            BinaryIo.ReadExact(buffer, 0, length)
            data = buffer
        End If
        If data Is Nothing Then
            _text = Nothing
        Else
            _text = Encoding.UTF8.GetString(data)
        End If
    End Sub
End Class
