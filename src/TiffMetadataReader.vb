''' <summary>
''' Extracts TIFF metadata and an embedded preview from a file held in a byte array. TiffReader sets
''' the byte order from the header, follows the chain of image file directories through
''' readImageHeader, and afterwards copies the preview into _thumbnail. readImageHeader stores each
''' entry's value as text in _tags and records the preview offset, preview length and compression in
''' fields that TiffReader then checks. Every multi-byte read goes through the getFromBytes helpers,
''' which depend on byteOrderType being set first. convertToImage separately locates an Exif block,
''' and Publish hands this reader and the bytes to the script dispatcher.
''' </summary>
Friend NotInheritable Class TiffMetadataReader
    '/* For more information
    ' * Reference url here.
    ' * http://www.awaresystems.be/imaging/tiff/tifftags/baseline.html
    ' */

    '/* Initialize value for offset table for quick acess */
    Private hexOffsetDecimalValue As Long = -1
    ''' <summary>
    ''' Both preview fields stay -1 unless tags 513 and 514 hold numeric values; a preview is copied
    ''' only when both are positive.
    ''' </summary>
    Private hexByteCountDecimalValue As Long = -1
    '/* byte order of the file. */
    Private byteOrderType As ByteWriter.Endianness

    ''' <summary>
    ''' Keyed by the name TagNameLookup gives the tag code, so a tag seen again, even in a later
    ''' directory, replaces the earlier text.
    ''' </summary>
    Friend _tags As New Dictionary(Of String, String)
    ''' <summary>
    ''' Set from tag 259; the preview is extracted only when this is above 0.
    ''' </summary>
    Friend _compression As Integer = -1

    '/* a global bytes for preview Image. */
    Friend _thumbnail As Byte()

    Public Sub New()
        MyBase.New()
    End Sub

    '/* Below are a function to cast from 1 bytes to another bytes. */
    Private Function getFromBytes_ConvertToShort(ByVal aFileReadBytes() As Byte, ByVal startIndex As Integer) As Short
        ' On a little-endian host the big-endian branch reads the two bytes reversed and swaps
        ' them back; e.g. 00 2A reads as &H2A00, then becomes 42.
        Dim resultByte As Byte()
        Dim output As Short
        Dim temp As Short
        Dim temp2 As Byte()
        If byteOrderType = ByteWriter.Endianness.LittleEndian Then
            output = BitConverter.ToInt16(aFileReadBytes, startIndex)
        Else
            temp = BitConverter.ToInt16(aFileReadBytes, startIndex)
            temp2 = BitConverter.GetBytes(temp)
            resultByte = {temp2(1), temp2(0)}
            output = BitConverter.ToInt16(resultByte, 0)
        End If
        Return output
    End Function
    '/* Unsigned extension for getFromBytes_ConvertToShort. */
    Private Function getFromBytes_ConvertToUnsignedShort(ByVal aFileReadBytes() As Byte, ByVal startIndex As Integer) As UShort
        ' Big-endian values are assembled by hand, first byte high; e.g. 01 02 gives 258.
        Dim output As UShort
        Dim temp As UShort
        Dim resultByte1 As Byte
        Dim resultByte2 As Byte
        If byteOrderType = ByteWriter.Endianness.LittleEndian Then
            output = BitConverter.ToUInt16(aFileReadBytes, startIndex)
        Else
            temp = 0
            resultByte1 = aFileReadBytes(startIndex)
            resultByte2 = aFileReadBytes(startIndex + 1)
            output = (CUShort(resultByte1) << 8 Or resultByte2)
        End If
        Return output
    End Function
    '/* Function to cast a standart getFromBytes()*/
    Private Function getFromBytes_ConvertToUnsignedInt(ByVal aFileReadBytes() As Byte, ByVal startIndex As Integer) As UInteger
        ' First byte is most significant in the big-endian branch; e.g. 00 00 01 00 gives 256.
        Dim output As UInteger
        Dim tempResultByte1 As UInteger
        Dim tempResultByte2 As UInteger
        Dim tempResultByte3 As UInteger
        Dim tempResultByte4 As UInteger
        If byteOrderType = ByteWriter.Endianness.LittleEndian Then
            output = BitConverter.ToUInt32(aFileReadBytes, startIndex)
        Else
            tempResultByte2 = 0
            tempResultByte3 = 0
            tempResultByte4 = 0
            tempResultByte1 = aFileReadBytes(startIndex)
            tempResultByte2 = aFileReadBytes(startIndex + 1)
            tempResultByte3 = aFileReadBytes(startIndex + 2)
            tempResultByte4 = aFileReadBytes(startIndex + 3)
            output = (tempResultByte1 << 24 Or (tempResultByte2 << 16) Or (tempResultByte3 << 8) Or tempResultByte4)
        End If
        Return output
    End Function
    Private Function getFromBytes_ConvertToInt(ByVal aFileReadBytes() As Byte, ByVal startIndex As Integer) As Integer
        Dim resultByte As Byte()
        Dim output As Integer
        Dim temp As Integer
        Dim temp2 As Byte()
        If byteOrderType = ByteWriter.Endianness.LittleEndian Then
            output = BitConverter.ToInt32(aFileReadBytes, startIndex)
        Else
            temp = BitConverter.ToInt32(aFileReadBytes, startIndex)
            temp2 = BitConverter.GetBytes(temp)
            resultByte = {temp2(3), temp2(2), temp2(1), temp2(0)}
            output = BitConverter.ToInt32(resultByte, 0)
        End If
        Return output
    End Function


    ''' <summary>
    ''' Parses one directory at startOffsetIndex: a 2-byte entry count, 12-byte entries, then the
    ''' 4-byte offset of the next directory, which is returned. Returning 0 for any rejected or
    ''' unreadable directory makes TiffReader stop following the chain.
    ''' </summary>
    Private Function readImageHeader(ByVal aFileReadBytes() As Byte, ByVal startOffsetIndex As Long) As Long

        Try
            Dim dataFormatImage As TagNameLookup.FieldType
            Dim imageHeaderRawData As String
            Dim nextIDF_TagCounter As Integer
            Dim setOfFileDirectory As Integer

            Dim tagCode As UShort
            Dim byteCount As UInteger
            Dim totalbyteCountByDataFormatImage As UInteger
            Dim byteCountDataPosition As UInteger
            Dim dataFormatImageHexValue As UShort

            '/* Tiff cannot have 100 entries. */
            setOfFileDirectory = getFromBytes_ConvertToUnsignedShort(aFileReadBytes, CInt(startOffsetIndex))
            ' A larger count is treated as a broken directory and ends the chain.
            If setOfFileDirectory > 100 Then
                Return 0
            End If
            For entry As Integer = 0 To setOfFileDirectory - 1
                '/* Standart tagEntry Field Tiff 6.0 specification. */

                '/* 2 bytes code start.
                ' * 2 Bytes Data Image Format code.
                ' * 4 Bytes Count Data.
                ' * 4 bytes Offset/Value.
                ' */
                nextIDF_TagCounter = CInt(startOffsetIndex + 2 + (entry * 12))
                ' Entry n starts 2 + 12 × n bytes into the directory; e.g. a directory at 8 has
                ' entry 3 at 46.
                tagCode = getFromBytes_ConvertToUnsignedShort(aFileReadBytes, nextIDF_TagCounter + 0)
                dataFormatImageHexValue = getFromBytes_ConvertToUnsignedShort(aFileReadBytes, nextIDF_TagCounter + 2)
                byteCount = getFromBytes_ConvertToUnsignedInt(aFileReadBytes, nextIDF_TagCounter + 4)

                '/* A tag should not hold more than 16 MB of values. */
                If byteCount > 16777216 Then
                    Return 0
                End If
                ' Read before the size is known, but used only when the value needs more than 4
                ' bytes.
                byteCountDataPosition = getFromBytes_ConvertToUnsignedInt(aFileReadBytes, nextIDF_TagCounter + 8)

                '/* Initialize data */
                imageHeaderRawData = String.Empty

                '/* Get datalength of Data Format Image. */
                totalbyteCountByDataFormatImage = CUInt(byteCount * TagNameLookup.GetTypeSize(CType(dataFormatImageHexValue, TagNameLookup.FieldType)))

                ' Size is count × type size; e.g. with a type size of 2, a count of 2 gives 4
                ' bytes read inline, a count of 3 gives 6 read at the offset, and a count of 0
                ' gives an empty array.
                Dim byteData(CInt(CLng(totalbyteCountByDataFormatImage) - 1)) As Byte

                '/* Values up to 4 bytes are stored inside the entry itself. */
                '/* If value more. then read from the offset. */
                Try
                    ' A copy that runs past the input is ignored, leaving byteData all zeros, and
                    ' the tag is still recorded from those zeros.
                    If totalbyteCountByDataFormatImage <= 4 Then
                        Array.Copy(aFileReadBytes, CLng(nextIDF_TagCounter + 8), byteData, 0L, CLng(totalbyteCountByDataFormatImage))
                    Else
                        Array.Copy(aFileReadBytes, CLng(byteCountDataPosition), byteData, 0L, CLng(totalbyteCountByDataFormatImage))
                    End If
                Catch ex As IndexOutOfRangeException
                Catch ex As ArgumentException
                End Try

                '/* Read and write all DataFormatImage */
                dataFormatImage = CType(dataFormatImageHexValue, TagNameLookup.FieldType)
                ' Only ASCII, BYTE, LONG, RATIONAL and SHORT produce text, and LONG and SHORT show
                ' the first value only; any other type is stored as an empty string.
                Select Case dataFormatImage
                    Case TagNameLookup.FieldType.ASCII
                        imageHeaderRawData = TagNameLookup.CleanText(System.Text.Encoding.ASCII.GetString(byteData))
                    Case TagNameLookup.FieldType.[BYTE]
                        ' e.g. bytes 01 0A become the text 01 0A.
                        imageHeaderRawData = BitConverter.ToString(byteData).Replace("-"c, " "c)
                    Case TagNameLookup.FieldType.[LONG]
                        imageHeaderRawData = CStr(getFromBytes_ConvertToUnsignedInt(byteData, 0))
                    Case TagNameLookup.FieldType.RATIONAL
                        imageHeaderRawData = CStr(getFromBytes_ConvertToUnsignedInt(byteData, 0)) & StringResolver.Lookup(-2108087127) & CStr(getFromBytes_ConvertToUnsignedInt(byteData, 4))
                    Case TagNameLookup.FieldType.[SHORT]
                        imageHeaderRawData = CStr(CUInt(getFromBytes_ConvertToUnsignedShort(byteData, 0)))

                End Select

                '/* Update dictionary.
                Dim tagCodeHexValueInString As String = TagNameLookup.GetTagName(tagCode)
                _tags(tagCodeHexValueInString) = imageHeaderRawData

                '/* Please refer to reference.
                '// Check for the JPEG preview offset.
                '// Check for the JPEG preview byte count.
                '// Check for Compression.
                Try
                    ' Values are parsed back from the text; an empty or non-numeric string raises
                    ' InvalidCastException, which is ignored so the field keeps its previous
                    ' value.
                    Select Case tagCode
                        Case 513
                            hexOffsetDecimalValue = CLng(imageHeaderRawData)
                        Case 514
                            hexByteCountDecimalValue = CLng(imageHeaderRawData)
                        Case 259
                            _compression = CInt(imageHeaderRawData)
                    End Select
                Catch ex As InvalidCastException
                Catch ex As OverflowException
                End Try

            Next
            ' The next-directory offset follows the last entry; e.g. 2 entries at 8 put it at 34.
            ' An offset above Integer.MaxValue overflows in CInt and returns 0.
            Return CInt(getFromBytes_ConvertToUnsignedInt(aFileReadBytes, CInt(startOffsetIndex + 2 + (setOfFileDirectory * 12))))
        Catch ex As IndexOutOfRangeException
            Return 0
        Catch ex As ArgumentOutOfRangeException
            Return 0
        Catch ex As OverflowException
            Return 0
        End Try

    End Function
    Private Sub TiffReader(ByVal aFileReadBytes() As Byte)
        Dim startOffsetTiffMetadata As Long
        Dim tiffHeader As Short

        Try
            ' 'I' selects little-endian and 'M' big-endian; any other first byte stops with
            ' nothing read.
            If aFileReadBytes(0) <> CByte(Asc("I")) And aFileReadBytes(0) <> CByte(Asc("M")) Then
                Return
            End If
            If aFileReadBytes(0) = CByte(Asc("I")) Then
                byteOrderType = ByteWriter.Endianness.LittleEndian
            Else
                byteOrderType = ByteWriter.Endianness.BigEndian
            End If

            tiffHeader = getFromBytes_ConvertToShort(aFileReadBytes, 2)
            ' The magic number 42, read in the chosen order, must follow; e.g. 49 49 2A 00 passes.
            If tiffHeader <> 42 Then
                Return
            End If

            startOffsetTiffMetadata = getFromBytes_ConvertToInt(aFileReadBytes, 4)

            '/* Read each directory until the offset of the next one is 0 or names one already read. */
            Dim seen As New HashSet(Of Long)
            ' e.g. a directory whose next offset is its own is read once, and the loop then stops.
            While startOffsetTiffMetadata <> 0 AndAlso seen.Add(startOffsetTiffMetadata)
                startOffsetTiffMetadata = readImageHeader(aFileReadBytes, startOffsetTiffMetadata)
            End While

            If _compression > 0 Then

                ' Comparing the count with the bytes left after the offset keeps offset + count
                ' inside the input without computing a sum that could overflow.
                If hexOffsetDecimalValue > 0 AndAlso hexByteCountDecimalValue > 0 AndAlso hexOffsetDecimalValue > 0 AndAlso
                   hexOffsetDecimalValue <= aFileReadBytes.LongLength AndAlso
                   hexByteCountDecimalValue <= aFileReadBytes.LongLength - hexOffsetDecimalValue Then

                    _thumbnail = New Byte(CInt(hexByteCountDecimalValue - 1)) {}
                    Array.Copy(aFileReadBytes, hexOffsetDecimalValue, _thumbnail, 0L, hexByteCountDecimalValue)
                End If
            End If
        Catch ex As ArgumentException
            '/* reading by offset failed at something. probably error */
            Return
        Catch ex As OverflowException
            '/* reading loop input such as integer is out of bounds */
            Return
        End Try
    End Sub

    Private Function convertToImage(ByVal aFileReadBytes() As Byte) As Byte()
        Dim index As Integer
        Dim exifLength As Integer
        Dim exifHeaderData() As Byte
        ' Starts at 2 so index - 2 is valid and stops 100 bytes before the end so index + 5 stays
        ' inside; inputs under 102 bytes are not scanned.
        For index = 2 To aFileReadBytes.Length - 100
            If aFileReadBytes(index + 0) = CByte(Asc("E")) AndAlso
               aFileReadBytes(index + 1) = CByte(Asc("x")) AndAlso
               aFileReadBytes(index + 2) = CByte(Asc("i")) AndAlso
               aFileReadBytes(index + 3) = CByte(Asc("f")) AndAlso
               aFileReadBytes(index + 4) = CByte(0) AndAlso
               aFileReadBytes(index + 5) = CByte(0) Then

                ' Length comes from the two bytes before the marker, high byte first, minus 6;
                ' e.g. 01 00 gives 250. The first usable match is returned.
                exifLength = (aFileReadBytes(index - 2) * 256) + (aFileReadBytes(index - 1) - 6)
                ' A negative length or a block reaching the last byte of the input is skipped, and
                ' the scan continues.
                If exifLength >= 0 AndAlso index + 6 + exifLength < aFileReadBytes.Length Then
                    exifHeaderData = New Byte(exifLength - 1) {}
                    Array.Copy(aFileReadBytes, index + 6, exifHeaderData, 0, exifHeaderData.Length)
                    Return exifHeaderData
                End If

            End If
        Next
        Return Nothing
    End Function

    Friend Sub Publish(ByVal aFileReadBytes As Byte())
        Dim args(1) As Object
        args(0) = Me
        args(1) = aFileReadBytes
        ' The argument array holds this reader first and the input bytes second for the
        ' dispatcher's csh call.
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "esi(pT:VSo", args)
    End Sub
End Class
