''' <summary>
''' A folder node that carries two unsigned 64-bit values alongside its base data. Serialize and
''' Deserialize extend the base record with the pair through the shared BinaryIo buffer. When no
''' label is set, the Label getter returns a formatted text built from the pair instead.
''' </summary>
Friend NotInheritable Class LongPairRecord
    Inherits Views.FolderNode

    ''' <summary>
    ''' Always written and read before _secondValue, and passed first to the fallback label format.
    ''' </summary>
    Private _firstValue As ULong
    Friend _secondValue As ULong

    Public Sub New(ByVal device As StorageDevice, ByVal firstValue As ULong, ByVal secondValue As ULong)
        MyBase.New(device)
        _firstValue = firstValue
        _secondValue = secondValue
    End Sub

    ''' <summary>
    ''' Each value goes out as 8 bytes, least significant first, after the base record; e.g. 258
    ''' (&amp;H0102) is written as 02 01 00 00 00 00 00 00.
    ''' </summary>
    Friend Overrides Sub Serialize()
        MyBase.Serialize()
        Dim value As ULong = _firstValue
        Dim buffer As Byte() = BinaryIo.Buffer
        Dim offset As Integer = 0
        buffer(offset + 0) = CByte(value And 255UL)
        buffer(offset + 1) = CByte((value >> 8) And 255UL)
        buffer(offset + 2) = CByte((value >> 16) And 255UL)
        buffer(offset + 3) = CByte((value >> 24) And 255UL)
        buffer(offset + 4) = CByte((value >> 32) And 255UL)
        buffer(offset + 5) = CByte((value >> 40) And 255UL)
        buffer(offset + 6) = CByte((value >> 48) And 255UL)
        buffer(offset + 7) = CByte((value >> 56) And 255UL)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        ' The shared buffer is refilled only after the first value has been passed to
        ' Output.Write, so the two writes must stay in this order.
        value = _secondValue
        buffer = BinaryIo.Buffer
        offset = 0
        buffer(offset + 0) = CByte(value And 255UL)
        buffer(offset + 1) = CByte((value >> 8) And 255UL)
        buffer(offset + 2) = CByte((value >> 16) And 255UL)
        buffer(offset + 3) = CByte((value >> 24) And 255UL)
        buffer(offset + 4) = CByte((value >> 32) And 255UL)
        buffer(offset + 5) = CByte((value >> 40) And 255UL)
        buffer(offset + 6) = CByte((value >> 48) And 255UL)
        buffer(offset + 7) = CByte((value >> 56) And 255UL)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
    End Sub

    ''' <summary>
    ''' Must read exactly what Serialize wrote, in the same order: base data, then _firstValue, then
    ''' _secondValue, 8 bytes each.
    ''' </summary>
    Friend Overrides Sub Deserialize(ByVal scanner As IScanner)
        MyBase.Deserialize(scanner)
        Dim buffer As Byte()
        Dim offset As Integer
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        buffer = BinaryIo.Buffer
        offset = 0
        ' Bytes are combined least significant first, so 02 01 00 00 00 00 00 00 gives back 258.
        _firstValue = CULng(buffer(offset + 0)) Or (CULng(buffer(offset + 1)) << 8) Or (CULng(buffer(offset + 2)) << 16) Or (CULng(buffer(offset + 3)) << 24) Or _
                      (CULng(buffer(offset + 4)) << 32) Or (CULng(buffer(offset + 5)) << 40) Or (CULng(buffer(offset + 6)) << 48) Or (CULng(buffer(offset + 7)) << 56)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        buffer = BinaryIo.Buffer
        offset = 0
        _secondValue = CULng(buffer(offset + 0)) Or (CULng(buffer(offset + 1)) << 8) Or (CULng(buffer(offset + 2)) << 16) Or (CULng(buffer(offset + 3)) << 24) Or _
                       (CULng(buffer(offset + 4)) << 32) Or (CULng(buffer(offset + 5)) << 40) Or (CULng(buffer(offset + 6)) << 48) Or (CULng(buffer(offset + 7)) << 56)
    End Sub

    ''' <summary>
    ''' Names the folder by an interned name id; 0 stands for no name.
    ''' </summary>
    Friend Sub SetTextId(ByVal value As Integer)
        ' An id of 0 leaves the existing name as it is rather than clearing it.
        If value <> 0 Then SetName(StringInterner.Resolve(value))
    End Sub

    Friend Overrides Property Label As String
        Get
            Dim text As String
            If String.IsNullOrEmpty(MyBase.Label) Then
                text = String.Format(StringResolver.Lookup(-2108082905), _firstValue, _secondValue)
            Else
                text = MyBase.Label
            End If
            Return text
        End Get
        Set(ByVal value As String)
            ' Setting an empty or Nothing label makes the getter return the generated text again.
            MyBase.Label = value
        End Set
    End Property
End Class
