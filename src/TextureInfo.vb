Imports System.Text

''' <summary>
''' Adds a bit depth, a format string, three Long scalars, a Long array, a table offset and a root
''' cluster to the KernelItem state, and writes or reads them in one fixed binary order after the
''' base fields.
''' </summary>
Public NotInheritable Class TextureInfo
    Inherits KernelItem

    Private bitDepth As Integer
    Friend Format As String = String.Empty
    Friend Origin As Long
    Friend Extent As Long
    Friend Spacing As Long
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, because Serialize writes a count of 0 for
    ''' empty and -1 for Nothing, and Deserialize restores each case as written.
    ''' </summary>
    Friend Values As Long() = New Long() {}
    Private tableOffset As Long
    Private rootCluster As Long

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The base part is copied first, then every field; Values gets its own array, so changing the
    ''' copy's elements leaves the source untouched.
    ''' </summary>
    Public Sub New(source As TextureInfo)
        MyBase.New(CType(source, KernelItem))
        SetBitDepth(source.GetBitDepth())
        Me.Format = source.Format
        Me.Origin = source.Origin
        Me.Extent = source.Extent
        Me.Spacing = source.Spacing

        If source.Values Is Nothing Then
            Me.Values = Nothing
        Else
            ' An empty source gives ReDim to index -1, which makes a zero-length array, so the
            ' copy step is skipped.
            ReDim Me.Values(source.Values.Length - 1)
            If Me.Values.Length > 0 Then
                Array.Copy(source.Values, Me.Values, Me.Values.Length)
            End If
        End If

        SetTableOffset(source.GetTableOffset())
        SetRootCluster(source.GetRootCluster())
    End Sub

    Friend Function GetBitDepth() As Integer
        Return bitDepth
    End Function

    Friend Sub SetBitDepth(value As Integer)
        bitDepth = value
    End Sub

    Friend Function GetTableOffset() As Long
        Return tableOffset
    End Function

    Friend Sub SetTableOffset(value As Long)
        tableOffset = value
    End Sub

    Friend Function GetRootCluster() As Long
        Return rootCluster
    End Function

    Friend Sub SetRootCluster(value As Long)
        rootCluster = value
    End Sub

    ''' <summary>
    ''' The base fields go first, then bit depth, the Format length and bytes, Origin, Extent,
    ''' Spacing, the Values count and data, the table offset, and the root cluster; Deserialize must
    ''' read them back in exactly this order and these sizes.
    ''' </summary>
    Friend Overrides Sub Serialize()
        MyBase.Serialize()

        Dim value As Integer = GetBitDepth()
        ' Integers are written low byte first, for example a depth of 16 goes out as 10 00 00 00.
        BinaryIo.Buffer(0) = CByte(value And 255)
        BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
        BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
        BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        Dim text As String = Format
        Dim bytes As Byte()
        If text Is Nothing Then
            bytes = Nothing
        Else
            bytes = Encoding.UTF8.GetBytes(text)
        End If
        ' The prefix is -1 for Nothing, 0 for empty, and otherwise the UTF-8 byte count, not the
        ' character count, so a single two-byte character gives 2; -1 And 255 is 255 and the
        ' arithmetic shift keeps the sign bits, so -1 is written FF FF FF FF.
        If bytes Is Nothing Then
            value = -1
        ElseIf bytes.Length = 0 Then
            value = 0
        Else
            value = bytes.Length
        End If
        BinaryIo.Buffer(0) = CByte(value And 255)
        BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
        BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
        BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
            BinaryIo.Output.Write(bytes, 0, bytes.Length)
        End If

        ' Each Long is written as eight bytes, lowest byte first, in the same way as the integers
        ' above.
        Dim number As Long = Origin
        BinaryIo.Buffer(0) = CByte(number And 255L)
        BinaryIo.Buffer(1) = CByte((number >> 8) And 255L)
        BinaryIo.Buffer(2) = CByte((number >> 16) And 255L)
        BinaryIo.Buffer(3) = CByte((number >> 24) And 255L)
        BinaryIo.Buffer(4) = CByte((number >> 32) And 255L)
        BinaryIo.Buffer(5) = CByte((number >> 40) And 255L)
        BinaryIo.Buffer(6) = CByte((number >> 48) And 255L)
        BinaryIo.Buffer(7) = CByte((number >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

        number = Extent
        BinaryIo.Buffer(0) = CByte(number And 255L)
        BinaryIo.Buffer(1) = CByte((number >> 8) And 255L)
        BinaryIo.Buffer(2) = CByte((number >> 16) And 255L)
        BinaryIo.Buffer(3) = CByte((number >> 24) And 255L)
        BinaryIo.Buffer(4) = CByte((number >> 32) And 255L)
        BinaryIo.Buffer(5) = CByte((number >> 40) And 255L)
        BinaryIo.Buffer(6) = CByte((number >> 48) And 255L)
        BinaryIo.Buffer(7) = CByte((number >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

        number = Spacing
        BinaryIo.Buffer(0) = CByte(number And 255L)
        BinaryIo.Buffer(1) = CByte((number >> 8) And 255L)
        BinaryIo.Buffer(2) = CByte((number >> 16) And 255L)
        BinaryIo.Buffer(3) = CByte((number >> 24) And 255L)
        BinaryIo.Buffer(4) = CByte((number >> 32) And 255L)
        BinaryIo.Buffer(5) = CByte((number >> 40) And 255L)
        BinaryIo.Buffer(6) = CByte((number >> 48) And 255L)
        BinaryIo.Buffer(7) = CByte((number >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

        ' The count prefix uses -1 for Nothing, so a reader can tell a missing array from an empty
        ' one.
        Dim items As Long() = Values
        If items Is Nothing Then
            value = -1
        Else
            value = items.Length
        End If
        BinaryIo.Buffer(0) = CByte(value And 255)
        BinaryIo.Buffer(1) = CByte((value >> 8) And 255)
        BinaryIo.Buffer(2) = CByte((value >> 16) And 255)
        BinaryIo.Buffer(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        If items IsNot Nothing AndAlso items.Length > 0 Then
            Dim byteCount As Integer = items.Length * 8
            ' The shared buffer grows only when it is too small and never shrinks; for example,
            ' three values need 24 bytes.
            If BinaryIo.Buffer.Length < byteCount Then
                ReDim Preserve BinaryIo.Buffer(byteCount - 1)
            End If
            ' BlockCopy moves the array's raw bytes in memory order in one step, rather than
            ' shifting each value byte by byte like the scalar fields.
            Buffer.BlockCopy(items, 0, BinaryIo.Buffer, 0, items.Length * 8)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, items.Length * 8)
        End If

        number = GetTableOffset()
        BinaryIo.Buffer(0) = CByte(number And 255L)
        BinaryIo.Buffer(1) = CByte((number >> 8) And 255L)
        BinaryIo.Buffer(2) = CByte((number >> 16) And 255L)
        BinaryIo.Buffer(3) = CByte((number >> 24) And 255L)
        BinaryIo.Buffer(4) = CByte((number >> 32) And 255L)
        BinaryIo.Buffer(5) = CByte((number >> 40) And 255L)
        BinaryIo.Buffer(6) = CByte((number >> 48) And 255L)
        BinaryIo.Buffer(7) = CByte((number >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

        number = GetRootCluster()
        BinaryIo.Buffer(0) = CByte(number And 255L)
        BinaryIo.Buffer(1) = CByte((number >> 8) And 255L)
        BinaryIo.Buffer(2) = CByte((number >> 16) And 255L)
        BinaryIo.Buffer(3) = CByte((number >> 24) And 255L)
        BinaryIo.Buffer(4) = CByte((number >> 32) And 255L)
        BinaryIo.Buffer(5) = CByte((number >> 40) And 255L)
        BinaryIo.Buffer(6) = CByte((number >> 48) And 255L)
        BinaryIo.Buffer(7) = CByte((number >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
    End Sub

    ''' <summary>
    ''' Each field is read into the shared buffer and then converted, so the read sizes must match
    ''' Serialize one for one.
    ''' </summary>
    Friend Overrides Sub Deserialize()
        MyBase.Deserialize()

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        SetBitDepth(BitConverter.ToInt32(BinaryIo.Buffer, 0))

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim length As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        Dim bytes As Byte()
        ' Any negative length, not only -1, restores Nothing; zero gives an empty array, which
        ' decodes to an empty string.
        If length < 0 Then
            bytes = Nothing
        ElseIf length = 0 Then
            bytes = New Byte() {}
        Else
            Dim data(length - 1) As Byte
            BinaryIo.ReadExact(data, 0, length)
            bytes = data
        End If
        If bytes Is Nothing Then
            Format = Nothing
        Else
            Format = Encoding.UTF8.GetString(bytes)
        End If

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        Origin = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        Extent = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        Spacing = BitConverter.ToInt64(BinaryIo.Buffer, 0)

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim count As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        ' For a count of zero, items is declared with upper bound -1, which makes an empty array,
        ' so Values ends up empty rather than Nothing.
        If count < 0 Then
            Values = Nothing
        Else
            Dim items(count - 1) As Long
            If count > 0 Then
                Dim byteCount As Integer = count * 8
                If BinaryIo.Buffer.Length < byteCount Then
                    ReDim Preserve BinaryIo.Buffer(byteCount - 1)
                End If
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, count * 8)
                Buffer.BlockCopy(BinaryIo.Buffer, 0, items, 0, count * 8)
            End If
            Values = items
        End If

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        SetTableOffset(BitConverter.ToInt64(BinaryIo.Buffer, 0))
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        SetRootCluster(BitConverter.ToInt64(BinaryIo.Buffer, 0))
    End Sub

    Friend Overrides Function GetName() As String
        ' For one specific looked-up format, the name depends on bit depth: 16 and 32 pick their
        ' own names, 0 keeps the format's name, and any other depth throws EngineException; every
        ' other format is returned as its own name.
        If Me.Format = StringResolver.Lookup(-2108079322) Then
            Select Case GetBitDepth()
                Case 16
                    Return StringResolver.Lookup(-2108078169)
                Case 32
                    Return StringResolver.Lookup(-2108078165)
                Case 0
                    Return StringResolver.Lookup(-2108079322)
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        Else
            Return Me.Format
        End If
    End Function

    Friend Function GetElementSize() As Long
        ' Only a depth of 16 gives 2 bytes; every other depth, including 0 and 32, gives 4.
        If GetBitDepth() = 16 Then
            Return 2
        Else
            Return 4
        End If
    End Function

    Public Overrides Function ToString() As String
        ' Fills a looked-up pattern with five values, among them the table offset, the root
        ' cluster and BaseOffset.
        Return String.Format(StringResolver.Lookup(-2108078145), GetBytesPerSector(), GetClusterSize(), GetTableOffset(), GetRootCluster(), BaseOffset)
    End Function

End Class
