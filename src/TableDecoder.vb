Option Strict Off
Option Explicit On

''' <summary>
''' Decodes compressed raw image rows using Huffman coded differences and a lookup table
''' </summary>
Friend NotInheritable Class TableDecoder
    Inherits CodecBase

    Private _data() As Byte
    Private _bitDepth As Integer
    Private _columnCount As Integer
    Private _rowCount As Integer
    Friend _byteOrder As ByteWriter.Endianness
    Private _lookupTable(-1 + 65536) As UShort
    Private _headerType As UShort
    Private _headerSubtype As UShort
    Private _rowPredictors(1, 1) As UShort
    Private _predictors(1) As UShort
    Private _pointCount As UShort
    Private _decoder As HuffmanDecoder
    Private _rankBias As Integer
    Private _tableSize As Integer
    Private _segmentLength As Integer
    Private _tableIndex As Integer
    Private _splitRow As Integer
    Private _row As Integer
    Private _column As Integer
    Private _length As Integer
    Private _shift As Integer
    Private _difference As Integer
    Private _blockSize As Integer = 2I
    Private _resume As Boolean = True
    Private Shared _huffmanTables As Byte(,) = {
        {0, 1, 5, 1, 1, 1, 1, 1, 1, 2, 0, 0, 0, 0, 0, 0, 5, 4, 3, 6, 2, 7, 1, 0, 8, 9, 11, 10, 12, 0, 0, 0},
        {0, 1, 5, 1, 1, 1, 1, 1, 1, 2, 0, 0, 0, 0, 0, 0, 57, 90, 56, 39, 22, 5, 4, 3, 2, 1, 0, 11, 12, 12, 0, 0},
        {0, 1, 4, 2, 3, 1, 2, 0, 0, 0, 0, 0, 0, 0, 0, 0, 5, 4, 6, 3, 7, 2, 8, 1, 9, 0, 10, 11, 12, 0, 0, 0},
        {0, 1, 4, 3, 1, 1, 1, 1, 1, 2, 0, 0, 0, 0, 0, 0, 5, 6, 4, 7, 8, 3, 9, 2, 1, 0, 10, 11, 12, 13, 14, 0},
        {0, 1, 5, 1, 1, 1, 1, 1, 1, 1, 2, 0, 0, 0, 0, 0, 8, 92, 75, 58, 41, 7, 6, 5, 4, 3, 2, 1, 0, 13, 14, 0},
        {0, 1, 4, 2, 2, 3, 1, 2, 0, 0, 0, 0, 0, 0, 0, 0, 7, 6, 8, 5, 9, 4, 10, 3, 11, 12, 2, 0, 1, 13, 14, 0}}

    Friend Sub New(ByVal data() As Byte, ByVal rowCount As Integer, ByVal columnCount As Integer, ByVal bitDepth As Integer, ByVal blockSize As Integer)
        _data = data
        _bitDepth = bitDepth
        _rowCount = rowCount
        _columnCount = columnCount
        _blockSize = blockSize
    End Sub

    Friend Overrides Function CloneState() As CodecBase
        Dim copy As TableDecoder = New TableDecoder(Nothing, _rowCount, _columnCount, _bitDepth, _blockSize)
        CopyStateTo(copy)
        Return copy
    End Function

    ''' <summary>
    ''' Copy all class member values into the target instance
    ''' </summary>
    Friend Overrides Sub CopyStateTo(ByVal target As CodecBase)

        'Call the base class copy method
        MyBase.CopyStateTo(target)

        'Convert the input object the the proper data type of this class
        Dim copy As TableDecoder = DirectCast(target, TableDecoder)

        copy._columnCount = _columnCount
        copy._rowCount = _rowCount
        copy._bitDepth = _bitDepth
        copy._byteOrder = _byteOrder
        System.Array.Copy(_lookupTable, copy._lookupTable, _lookupTable.Length)
        copy._headerType = _headerType
        copy._headerSubtype = _headerSubtype
        System.Array.Copy(_rowPredictors, copy._rowPredictors, _rowPredictors.Length)
        System.Array.Copy(_predictors, copy._predictors, _predictors.Length)
        copy._pointCount = _pointCount
        copy._decoder = _decoder
        copy._rankBias = _rankBias
        copy._tableSize = _tableSize
        copy._tableIndex = _tableIndex
        copy._splitRow = _splitRow
        copy._row = _row
        copy._column = _column
        copy._length = _length
        copy._shift = _shift
        copy._difference = _difference
        copy._blockSize = _blockSize
    End Sub

    ''' <summary>
    ''' Reads the encoded data value from the byte array
    ''' </summary>
    Protected Function ReadInt16(ByVal data() As Byte, ByVal index As Integer) As Short
        'Read the requested integer value from the byte array
        If _byteOrder = ByteWriter.Endianness.LittleEndian Then
            Return BitConverter.ToInt16(data, index)
        Else
            Dim value As Short = 0
            Dim bytes() As Byte = Nothing
            value = BitConverter.ToInt16(data, index)
            bytes = BitConverter.GetBytes(value)
            Return BitConverter.ToInt16(New Byte() {bytes(1), bytes(0)}, 0)
        End If
    End Function

    ''' <summary>
    ''' Reads the encoded data value from the byte array
    ''' </summary>
    Protected Function ReadUInt16(ByVal data() As Byte, ByVal index As Integer) As UShort
        'Read the requested integer value from the byte array
        If _byteOrder = ByteWriter.Endianness.LittleEndian Then
            Return BitConverter.ToUInt16(data, index)
        Else
            Dim high As Byte = data(index)
            Dim low As UShort = data(index + 1)
            Return (CUShort(CUShort(high) << 8) Or low)
        End If
    End Function

    ''' <summary>
    ''' Reads the encoded data value from the byte array
    ''' </summary>
    Protected Function ReadUInt32(ByVal data() As Byte, ByVal index As Integer) As UInteger
        'Read the requested integer value from the byte array
        If _byteOrder = ByteWriter.Endianness.LittleEndian Then
            Return BitConverter.ToUInt32(data, index)
        Else
            Dim first As Byte = data(index)
            Dim second As UInteger = data(index + 1)
            Dim third As UInteger = data(index + 2)
            Dim fourth As UInteger = data(index + 3)
            Return (CUInt(first) << 24 Or second << 16 Or third << 8 Or fourth)
        End If
    End Function

    ''' <summary>
    ''' Reads the encoded data value from the byte array
    ''' </summary>
    Protected Function ReadInt32(ByVal data() As Byte, ByVal index As Integer) As Integer
        'Read the requested integer value from the byte array
        If _byteOrder = ByteWriter.Endianness.LittleEndian Then
            Return BitConverter.ToInt32(data, index)
        Else
            Dim value As Integer = 0
            Dim bytes() As Byte = Nothing
            value = BitConverter.ToInt32(data, index)
            bytes = BitConverter.GetBytes(value)
            Return BitConverter.ToInt32(New Byte() {bytes(3), bytes(2), bytes(1), bytes(0)}, 0)
        End If
    End Function

    Friend Overrides Function DecodeBlock(ByVal data() As Byte, ByVal target As Frame, ByVal length As Long, ByVal saveState As Boolean, ByVal count As Integer, ByVal flags As CodecBase.DecodeFlags) As Boolean
        _resume = False
        MyBase.InputData = data
        ProgressReporter.Reset()
        Return DecodeRows(target, length, CInt(SizeFormatter.Scale(count, _blockSize)), saveState)
    End Function

    'Gets whether processing is complete and no more data is to be read
    Friend Overrides Function AtEnd() As Boolean
        Return If(_row = _rowCount Or (_row = (_rowCount - 1) AndAlso _column = _columnCount), True, False)
    End Function

    'Decompress the data and return the input position reached
    Friend Overrides Function Decompress(ByVal data() As Byte, ByVal position As Long) As Long
        If Not ParseHeader() Then Return 0L
        _decoder = BuildTable(_tableIndex)
        MyBase.InputData = data
        MyBase.InputPosition = CInt(position)
        _rankBias = 0
        _row = 0
        _column = 0
        DecodeRows(Nothing, -1, _blockSize, False)
        Return MyBase.InputPosition
    End Function

    Private Sub ReadValues(ByVal data() As Byte, ByRef position As Integer, ByVal values() As UShort, ByVal count As Integer)
        Dim index As Integer = 0
        For index = 0 To count - 1
            values(index) = ReadUInt16(data, position)
            position += 2
        Next index
    End Sub

    Private Function ReadValue(ByVal data() As Byte, ByRef position As Integer) As UShort
        ReadValue = ReadUInt16(data, position)
        position += 2
    End Function

    ''' <summary>
    ''' Reads the header, the predictors and the lookup table
    ''' </summary>
    Protected Function ParseHeader() As Boolean
        If _data Is Nothing OrElse _data.Length <= 10 Then Return False
        If _data(0) <> &H4EUS Then Return False
        If _data(1) <> &H69US Then Return False
        If _data(2) <> &H6BUS Then Return False

        'Shift over the file signature
        Dim i, point As Integer
        Dim parser As HeaderParser = New HeaderParser()
        System.Array.Copy(_data, 10, _data, 0, _data.Length - 10)
        ReDim Preserve _data(_data.Length - 10 - 1)
        parser.ParseIfds(_data, Nothing)
        If parser.Ifds.Count = 0 Then Return False

        'Read the offset of the compressed data from the first directory
        Dim directory As TiffDirectoryReader.ImageDirectory = parser.Ifds(0)
        If Not directory.TagOffsets.ContainsKey(150) Then Return False
        Dim dataOffset As Integer = CInt(directory.TagOffsets(150))
        If dataOffset < 0 OrElse dataOffset > _data.Length - 2 Then Return False
        Dim dataLength As Integer = _data.Length - dataOffset
        Dim buffer(dataLength - 1) As Byte
        System.Array.Copy(_data, dataOffset, buffer, 0, dataLength)
        _data = buffer

        'Initialize the lookup table
        Dim index As Integer = 0
        For index = 0 To _lookupTable.Length - 1
            _lookupTable(index) = CUShort(index)
        Next index

        'Read the header type
        Dim position As Integer = 0
        _headerType = _data(position)
        position += 1
        _headerSubtype = _data(position)
        position += 1
        If _headerType = &H49US Or _headerSubtype = &H58US Then position += 2110

        'Select the Huffman table
        If _headerType = &H46US Then _tableIndex = 2
        If _bitDepth = 14 Then _tableIndex += 3

        'Read the row predictors
        If position + 10 > _data.Length Then Return False
        _rowPredictors(0, 0) = ReadValue(_data, position)
        _rowPredictors(0, 1) = ReadValue(_data, position)
        _rowPredictors(1, 0) = ReadValue(_data, position)
        _rowPredictors(1, 1) = ReadValue(_data, position)

        'Calculate the table size
        _tableSize = CInt(CLng(System.Math.Pow(2R, CDbl(_bitDepth))) And 32767L)

        'Read the number of table points
        _pointCount = ReadValue(_data, position)

        'Interpolate the table between its points, or read it whole
        If _pointCount > 1US Then _segmentLength = CInt(_tableSize \ (_pointCount - 1US))
        If _headerType = 68US And _headerSubtype = 32US And _segmentLength > 0 Then
            If position + 2 * CInt(_pointCount) > _data.Length OrElse _data.Length < 564 Then Return False
            For point = 0 To _pointCount - 1
                _lookupTable(point * _segmentLength) = ReadValue(_data, position)
            Next

            For i = 0 To _tableSize - 1
                _lookupTable(i) = CUShort(((_lookupTable(i - (i Mod _segmentLength)) * (_segmentLength - (i Mod _segmentLength))) + (_lookupTable(i - (i Mod _segmentLength) + _segmentLength) * (i Mod _segmentLength))) / _segmentLength)
            Next i

            'Read the row at which the second Huffman table starts
            position = 562
            _splitRow = CInt(ReadUInt16(_data, position))

            position += 2I
        ElseIf (_headerType <> 70US) And (_pointCount <= &H4001US) Then
            If position + 2 * CInt(_pointCount) > _data.Length Then Return False
            _tableSize = _pointCount
            ReadValues(_data, position, _lookupTable, _pointCount)
        End If

        'Drop repeated entries at the end of the table
        Do While (_tableSize > 2) AndAlso (_lookupTable(_tableSize - 2) = _lookupTable(_tableSize - 1))
            _tableSize -= 1
        Loop

        Return True
    End Function

    Private Function BuildTable(ByVal tableIndex As Integer) As HuffmanDecoder
        Dim table(31) As Byte
        For index As Integer = 0 To 31
            table(index) = _huffmanTables(tableIndex, index)
        Next index

        Return HuffmanDecoder.BuildDecoder(table, 0)
    End Function

    'Decode the whole image into the frame
    Friend Overrides Function DecodeFrame(ByVal data() As Byte, ByVal position As Long, ByVal target As Frame, ByVal length As Long, ByVal saveState As Boolean, ByVal flags As CodecBase.DecodeFlags) As Boolean
        ProgressReporter.Reset()

        If target IsNot Nothing Then
            target.ColorMode = Frame.ColorSpace.Grayscale
            target.IsPrepared = True
        End If
        If Not ParseHeader() Then Return False
        _decoder = BuildTable(_tableIndex)
        MyBase.InputData = data
        MyBase.InputPosition = CInt(position)
        _rankBias = 0
        _row = 0
        _column = 0
        Return DecodeRows(target, length, &H186A0I, saveState)
    End Function

    Private Function DecodeRows(ByVal target As Frame, ByVal length As Long, ByVal rows As Integer, ByVal saveState As Boolean) As Boolean

        Dim symbol As Integer = 0
        Dim stopped As Boolean = False
        Dim limit As Long = 0
        Dim first As Boolean = True
        Dim level As Long = 0
        Dim adjust As Integer = 0I
        Dim lastRow As Integer = _row + rows
        limit = MyBase.InputData.Length - 1

        'Limit output to the requested length
        If length < 0L Then length = Long.MaxValue
        limit = Math.Min(length, limit)

        'Read the rows
        For _row = _row To _rowCount - 1
            If _row > lastRow Then Exit For
            If _splitRow <> 0I AndAlso _row = _splitRow Then
                _decoder = BuildTable(_tableIndex + 1)
                _tableSize += 32I
                _rankBias = 16I
            End If

            'Continue from the current column on the first row only
            If first Then
                first = False
            Else
                _column = 0I
            End If

            'Read the pixels within a row
            For _column = _column To _columnCount - 1
                If saveState Then
                    If MyBase.SavedState Is Nothing Then
                        MyBase.SavedState = CloneState()
                    Else
                        CopyStateTo(MyBase.SavedState)
                    End If
                End If
                Try

                    'Check range of source
                    If Not MyBase.InputPosition < limit Then Exit For
                    Dim symbolStart As Integer = MyBase.InputPosition

                    'Decode the length and shift of the difference
                    symbol = HuffmanDecoder.DecodeSymbol(_decoder, Me, stopped)
                    If stopped Then Exit For
                    _length = symbol And 15I
                    _shift = symbol >> 4I
                    '  Read the difference bits
                    _difference = CInt((((ReadBits(_length - _shift, stopped) << 1) + 1L) << _shift) >> 1)
                    If stopped Then Exit For

                    'Make the difference negative if its top bit is clear
                    If (_difference And (1I << (_length - 1I))) = 0 Then
                        adjust = 0
                        If _shift = 0I Then adjust = 1
                        _difference -= (1 << _length) - adjust
                    End If

                    'Add the difference to the predictor
                    If _column < 2 Then
                        _rowPredictors(_row And 1, _column) = CUShort(_rowPredictors(_row And 1, _column) + _difference)
                        _predictors(_column) = _rowPredictors(_row And 1, _column)
                    Else
                        _predictors(_column And 1) = CUShort(_predictors(_column And 1) + _difference)
                    End If

                    'Stop upon values beyond the table
                    If ((_predictors(_column And 1) + _rankBias) >= _tableSize) Then
                        stopped = True
                        Exit For
                    End If

                    'Look up the value and scale it to eight bits
                    Dim rank As Long = Math.Max(0L, Math.Min(CLng(_predictors(_column And 1)), 16383L))
                    level = Math.Max(0L, Math.Min(CLng(_lookupTable(CInt(rank)) >> (_bitDepth - 8)), 255L))
                    If target IsNot Nothing Then
                        target.Pixels(_row)(_column).Red = CUShort(level)
                        target.Pixels(_row)(_column).Green = CUShort(level)
                        target.Pixels(_row)(_column).Blue = CUShort(level)
                        target.PixelOffsets(_row)(_column) = symbolStart
                    End If
                    ProgressReporter.Report(_row)

                Catch ex As OverflowException
                    Return False
                End Try
            Next _column

            If stopped OrElse MyBase.InputPosition >= limit Then Exit For
        Next _row

        'Save decoder position
        MyBase.EndPosition = MyBase.InputPosition
        Return Not stopped
    End Function

    Friend Overrides ReadOnly Property Status As CodecBase.DecodeStatus
        Get
            Return CodecBase.DecodeStatus.Ready
        End Get
    End Property

End Class
