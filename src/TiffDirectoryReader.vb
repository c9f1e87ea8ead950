Partial Friend MustInherit Class TiffDirectoryReader
    Inherits CodecBase

    ''' <summary>
    ''' Defaults to little endian. ParseIfds switches it to big endian when the first byte of the
    ''' data is 0x4D ('M'), and every instance reader below uses it.
    ''' </summary>
    Protected ByteOrder As ByteWriter.Endianness = ByteWriter.Endianness.LittleEndian

#Region "TIFF related data structures"

    ''' <summary> Abstraction for TIFF variables that provide an address/size pair.</summary>
    Friend NotInheritable Class ImageRun

        ''' <summary>
        ''' This is the absolute byte position of the run in the file data. ParseIfd only stores
        ''' runs whose offset and length are both positive.
        ''' </summary>
        Friend Offset As Long
        Friend Length As Long
        ''' <summary>
        ''' Only runs built from JPEGInterchangeFormat pairs fill this, from the directory's
        ''' Compression tag when that tag has 1 to 9 values. Runs built from StripOffsets keep 0.
        ''' </summary>
        Friend Compression As Integer

        ''' <summary>
        ''' Overwrites the three fields of an existing run, so ImageDirectory.CopyTo can reuse
        ''' target objects instead of allocating new ones.
        ''' </summary>
        Friend Sub CopyTo(ByVal target As ImageRun)

            target.Offset = Offset
            target.Length = Length
            target.Compression = Compression

        End Sub

        ''' <summary>
        ''' Returns an independent copy, so later edits to either run do not affect the other.
        ''' </summary>
        Friend Function Clone() As ImageRun
            Clone = New ImageRun()
            CopyTo(Clone)
        End Function
    End Class

    ''' <summary>
    ''' Store basic information about a TIFF directory.
    ''' </summary>
    ''' <remarks>
    ''' It is a class due to collections needing a reference.
    ''' </remarks>
    Friend NotInheritable Class ImageDirectory
        Implements IComparable(Of ImageDirectory)

        ''' <summary>The offset/address of the directory in the data.</summary>
        Friend DefaultOffset As Long

        ''' <summary>
        ''' Width and length are set only from an ImageWidth/ImageLength entry with 1 to 9 values
        ''' whose data is exactly 2 or 4 bytes. They stay 0 when missing, which Decode uses to skip
        ''' a directory that also has no strips.
        ''' </summary>
        Friend ImageWidth As Integer
        Friend ImageLength As Integer

        ''' <summary>
        ''' Keeps 8 unless a BitsPerSample entry is read, and then only the first sample's value is
        ''' taken.
        ''' </summary>
        Friend BitsPerSample As Integer = 8

        ''' <summary>
        ''' Keyed by tag number. It holds each entry's raw value field, which is either the inline
        ''' value or a file offset, and a repeated tag overwrites the earlier one.
        ''' </summary>
        Friend TagOffsets As New Dictionary(Of Integer, Long)
        ''' <summary>
        ''' Holds the byte size of each tag's data, which is the count times the element size.
        ''' </summary>
        Friend TagLengths As New Dictionary(Of Integer, Long)

        ''' <summary>
        ''' Strips receives runs from JPEGInterchangeFormat/Length pairs, and Tiles receives runs
        ''' from StripOffsets/StripByteCounts pairs. Decode prefers Tiles when both exist, while
        ''' GetFirstOffset prefers Strips.
        ''' </summary>
        Friend Strips As New List(Of ImageRun)
        Friend Tiles As New List(Of ImageRun)

        ''' <summary>
        ''' Declares a 0-by-0 array, so Length is 0 until a CFARepeatPatternDim entry resizes it.
        ''' Decode and ContinueDecode only pass the pattern on when Length is greater than 0.
        ''' </summary>
        Friend Cells(,) As Frame.CfaCell = New Frame.CfaCell(-1, -1) {}

        ''' <summary>
        ''' -1 means no Compression tag was read for this directory.
        ''' </summary>
        Friend Compression As Integer = -1
        Friend HasCr2Slices As Boolean = False
        Friend HasPlanarConfig As Boolean = False
        Friend HasExif As Boolean = False

        ''' <summary>
        ''' Never returns less than 1, so a directory without CFA dimensions reports one row. A 2x2
        ''' pattern returns 2.
        ''' </summary>
        Friend Function GetRowCount() As Integer
            Return Math.Max(1, Cells.GetLength(0))
        End Function

        ''' <summary>
        ''' Lowest known offset in the TIFF.
        ''' </summary>
        Friend Function GetMinOffset() As Long

            ' Scans strips and tiles for the smallest Offset, e.g. strips at 5000 and 7000 plus a
            ' tile at 300 give 300. Long.MaxValue marks "no runs", and in that case DefaultOffset
            ' is returned.
            GetMinOffset = Long.MaxValue
            For index As Integer = 0 To Strips.Count - 1
                GetMinOffset = Math.Min(Strips(index).Offset, GetMinOffset)
            Next
            For index As Integer = 0 To Tiles.Count - 1
                GetMinOffset = Math.Min(Tiles(index).Offset, GetMinOffset)
            Next

            If GetMinOffset = Long.MaxValue Then GetMinOffset = DefaultOffset

        End Function

        ''' <summary>
        ''' Overwrites target with this directory's values. The dictionaries are cleared and
        ''' refilled. Each run list either has target's existing ImageRun objects updated in place
        ''' when the counts match, or is rebuilt from clones.
        ''' </summary>
        Friend Sub CopyTo(ByVal target As ImageDirectory)

            target.DefaultOffset = DefaultOffset
            target.ImageWidth = ImageWidth
            target.ImageLength = ImageLength
            target.BitsPerSample = BitsPerSample
            target.Compression = Compression
            target.HasCr2Slices = HasCr2Slices
            target.HasPlanarConfig = HasPlanarConfig
            target.HasExif = HasExif

            target.TagOffsets.Clear()
            For Each pair As KeyValuePair(Of Integer, Long) In TagOffsets
                target.TagOffsets.Add(pair.Key, pair.Value)
            Next

            target.TagLengths.Clear()
            For Each pair As KeyValuePair(Of Integer, Long) In TagLengths
                target.TagLengths.Add(pair.Key, pair.Value)
            Next

            If target.Strips.Count = Strips.Count Then
                For index As Integer = 0 To Strips.Count - 1
                    Strips(index).CopyTo(target.Strips(index))
                Next
            Else
                target.Strips.Clear()
                For index As Integer = 0 To Strips.Count - 1
                    target.Strips.Add(Strips(index).Clone())
                Next
            End If

            If target.Tiles.Count = Tiles.Count Then
                For index As Integer = 0 To Tiles.Count - 1
                    Tiles(index).CopyTo(target.Tiles(index))
                Next
            Else
                target.Tiles.Clear()
                For index As Integer = 0 To Tiles.Count - 1
                    target.Tiles.Add(Tiles(index).Clone())
                Next
            End If

        End Sub

        ''' <summary>
        ''' Orders directories by their lowest data offset, so Ifds.Sort in ParseIfds puts them in
        ''' file order of their image data. Directories without runs sort by DefaultOffset.
        ''' </summary>
        Public Function CompareTo(ByVal other As ImageDirectory) As Integer Implements IComparable(Of ImageDirectory).CompareTo

            Return GetMinOffset().CompareTo(other.GetMinOffset())

        End Function

        Friend Function Clone() As ImageDirectory

            Clone = New ImageDirectory
            CopyTo(Clone)

        End Function

        ''' <summary>
        ''' Throws ArgumentException when the directory has neither strips nor tiles, so callers
        ''' must only use it on directories that have a run.
        ''' </summary>
        Friend Function GetFirstOffset() As Long

            If Strips.Count > 0 Then
                Return Strips(0).Offset
            ElseIf Tiles.Count > 0 Then
                Return Tiles(0).Offset
            Else
                Throw New ArgumentException()
            End If

        End Function

        ''' <summary>
        ''' Returns the end of the first run, Offset + Length, e.g. a strip at 4096 of 1000 bytes
        ''' gives 5096. It throws like GetFirstOffset when there are no runs.
        ''' </summary>
        Friend Function GetFirstEndOffset() As Long

            If Strips.Count > 0 Then
                Return Strips(0).Offset + Strips(0).Length
            ElseIf Tiles.Count > 0 Then
                Return Tiles(0).Offset + Tiles(0).Length
            Else
                Throw New ArgumentException()
            End If

        End Function

    End Class

#End Region

    ''' <summary>
    ''' This is the downstream codec that reads a directory's image data. The AdvanceState override
    ''' may replace it, and ContinueDecode swaps it for its own checkpoint.
    ''' </summary>
    Protected [Next] As CodecBase
    ''' <summary>
    ''' Holds the ReadState last produced by AdvanceState in Decode or ContinueDecode.
    ''' ReadState.None means the directory is not handled.
    ''' </summary>
    Protected State As ReadState
    ''' <summary>
    ''' Index into Ifds of the directory being decoded. ReadHeaders uses it directly as its loop
    ''' variable, and ContinueDecode advances it.
    ''' </summary>
    Protected CurrentIndex As Integer = 0

    ''' <summary>
    ''' Offset of the maker note data.
    ''' </summary>
    Protected MakerNoteOffset As Long = 0
    ''' <summary>
    ''' Length of the maker note data.
    ''' </summary>
    Protected MakerNoteLength As Long = 0
    ''' <summary>
    ''' Holds the highest byte position seen while parsing: directory starts, the end of each tag's
    ''' data and the end of each run. For example, a tag whose 16 bytes sit at 2000 raises it to
    ''' 2016. GetMaxOffset returns this value.
    ''' </summary>
    Protected MaxOffset As Long = 0

    ''' <summary>
    ''' Collects the start offset of every directory ParseIfd has begun, including EXIF and
    ''' sub-directories. It is checked before following EXIF, SubIFD and extra offsets, so no
    ''' directory is parsed twice through those paths.
    ''' </summary>
    Protected VisitedOffsets As New HashSet(Of Long)
    ''' <summary>
    ''' Store whether the body of each directory was decoded completely.
    ''' </summary>
    Protected VisitedFlags As New List(Of Boolean)
    ''' <summary>
    ''' Store the state reached for each directory.
    ''' </summary>
    Protected States As New List(Of ReadState)

    ''' <summary>
    ''' Receives EXIF directories found by ParseIfd. It is never added to Ifds, and it keeps
    ''' accumulating tags across calls.
    ''' </summary>
    Protected ScratchIfd As New ImageDirectory
    ''' <summary>
    ''' ReadHeaders and Decode set this to the buffer being parsed.
    ''' </summary>
    Protected Data() As Byte

    ''' <summary>
    ''' Holds one entry per parsed directory, sorted by lowest data offset at the end of ParseIfds.
    ''' After Decode fills them, States and VisitedFlags are indexed in parallel with this list.
    ''' </summary>
    Friend Ifds As New List(Of ImageDirectory)

    ''' <summary>
    ''' Subclasses implement this to decide how a directory will be read. It updates the state and
    ''' may replace the codec, and every caller treats ReadState.None as "skip this directory".
    ''' </summary>
    Protected MustOverride Sub AdvanceState(ByVal directory As ImageDirectory, ByRef state As ReadState, ByRef codec As CodecBase)

    ''' <summary>
    ''' Copies this reader's parse and decode progress into another TiffDirectoryReader; the cast
    ''' throws if other is of a different type. Collections are cleared and refilled rather than
    ''' shared, and Ifds entries are updated in place when the counts match.
    ''' </summary>
    Friend Overrides Sub CopyStateTo(ByVal other As CodecBase)

        Dim target As TiffDirectoryReader = CType(other, TiffDirectoryReader)

        target.MaxOffset = MaxOffset
        target.ByteOrder = ByteOrder

        target.VisitedOffsets.Clear()
        For Each visited As Long In VisitedOffsets
            target.VisitedOffsets.Add(visited)
        Next
        target.CurrentIndex = CurrentIndex
        ScratchIfd.CopyTo(target.ScratchIfd)
        target.MakerNoteOffset = MakerNoteOffset
        target.MakerNoteLength = MakerNoteLength
        target.VisitedFlags.Clear()
        For index As Integer = 0 To VisitedFlags.Count - 1
            target.VisitedFlags.Add(VisitedFlags(index))
        Next
        target.States.Clear()
        For index As Integer = 0 To States.Count - 1
            target.States.Add(States(index))
        Next
        If target.Ifds.Count = Ifds.Count Then
            For index As Integer = 0 To Ifds.Count - 1
                Ifds(index).CopyTo(target.Ifds(index))
            Next
        Else
            target.Ifds.Clear()
            For index As Integer = 0 To Ifds.Count - 1
                target.Ifds.Add(Ifds(index).Clone())
            Next
        End If

        target.State = State
        ' Mirrors Next onto target: Next is cloned when target has none, copied into target's
        ' codec otherwise, and a missing Next clears target's codec.
        If [Next] Is Nothing = False Then
            If target.Next Is Nothing Then
                target.Next = [Next].Clone()
            Else
                [Next].CopyStateTo(target.Next)
            End If
        Else
            target.Next = Nothing
        End If

    End Sub

#Region "ByteOrder-dependent conversion"

    ''' <summary>
    ''' Reads a signed 16-bit value at index in ByteOrder. For big endian it reads with
    ''' BitConverter, recovers the bytes with GetBytes and reinterprets them reversed. For example,
    ''' bytes 01 02 read as 0x0201 in little endian and as 0x0102 (258) in big endian.
    ''' </summary>
    Protected Function ReadInt16(ByVal data() As Byte,
                       ByVal index As Integer) As Short

        If ByteOrder = ByteWriter.Endianness.LittleEndian Then
            ReadInt16 = BitConverter.ToInt16(data, index)
        Else
            Dim value As Short = BitConverter.ToInt16(data, index)
            Dim bytes() As Byte = BitConverter.GetBytes(value)
            ReadInt16 = BitConverter.ToInt16(New Byte() {bytes(1), bytes(0)}, 0)
        End If

    End Function

    ''' <summary>
    ''' In big endian the first byte becomes the high byte, e.g. bytes 12 34 give 0x1234.
    ''' </summary>
    Protected Function ReadUInt16(ByVal data() As Byte,
                       ByVal index As Integer) As UShort

        If ByteOrder = ByteWriter.Endianness.LittleEndian Then
            ReadUInt16 = BitConverter.ToUInt16(data, index)
        Else
            ' Big endian
            Dim high As Byte = data(index)
            Dim low As UShort = data(index + 1)
            ReadUInt16 = CUShort(high) << 8 Or low
        End If

    End Function

    ''' <summary>
    ''' In big endian the four bytes are shifted into place from most to least significant, e.g. 00
    ''' 00 01 00 gives 256.
    ''' </summary>
    Protected Function ReadUInt32(ByVal data() As Byte,
                       ByVal index As Integer) As UInteger

        If ByteOrder = ByteWriter.Endianness.LittleEndian Then
            ReadUInt32 = BitConverter.ToUInt32(data, index)
        Else
            Dim byte0 As Byte = data(index)
            Dim byte1 As UInteger = data(index + 1)
            Dim byte2 As UInteger = data(index + 2)
            Dim byte3 As UInteger = data(index + 3)
            ReadUInt32 = CUInt(byte0) << 24 Or byte1 << 16 Or byte2 << 8 Or byte3
        End If

    End Function

    ''' <summary>
    ''' Uses the same reversal as ReadInt16, over four bytes. It throws when fewer than four bytes
    ''' remain at index.
    ''' </summary>
    Protected Function ReadInt32(ByVal data() As Byte,
                       ByVal index As Integer) As Integer

        If ByteOrder = ByteWriter.Endianness.LittleEndian Then
            ReadInt32 = BitConverter.ToInt32(data, index)
        Else
            Dim value As Integer = BitConverter.ToInt32(data, index)
            Dim bytes() As Byte = BitConverter.GetBytes(value)
            ReadInt32 = BitConverter.ToInt32(New Byte() {bytes(3), bytes(2), bytes(1), bytes(0)}, 0)
        End If

    End Function

    ''' <summary>
    ''' These shared variants take the byte order as an argument, so GetSubIfdOffsets can read a
    ''' file without an instance. They give the same results as the instance readers above.
    ''' </summary>
    Protected Shared Function ReadInt16(ByVal order As ByteWriter.Endianness,
                       ByVal data() As Byte,
                       ByVal index As Integer) As Short

        If order = ByteWriter.Endianness.LittleEndian Then
            ReadInt16 = BitConverter.ToInt16(data, index)
        Else
            Dim value As Short = BitConverter.ToInt16(data, index)
            Dim bytes() As Byte = BitConverter.GetBytes(value)
            ReadInt16 = BitConverter.ToInt16(New Byte() {bytes(1), bytes(0)}, 0)
        End If

    End Function

    Protected Shared Function ReadUInt16(ByVal order As ByteWriter.Endianness,
                       ByVal data() As Byte,
                       ByVal index As Integer) As UShort

        If order = ByteWriter.Endianness.LittleEndian Then
            ReadUInt16 = BitConverter.ToUInt16(data, index)
        Else
            ' Big endian
            Dim high As Byte = data(index)
            Dim low As UShort = data(index + 1)
            ReadUInt16 = CUShort(high) << 8 Or low
        End If

    End Function

    Protected Shared Function ReadUInt32(ByVal order As ByteWriter.Endianness,
                       ByVal data() As Byte,
                       ByVal index As Integer) As UInteger

        If order = ByteWriter.Endianness.LittleEndian Then
            ReadUInt32 = BitConverter.ToUInt32(data, index)
        Else
            Dim byte0 As Byte = data(index)
            Dim byte1 As UInteger = data(index + 1)
            Dim byte2 As UInteger = data(index + 2)
            Dim byte3 As UInteger = data(index + 3)
            ReadUInt32 = CUInt(byte0) << 24 Or byte1 << 16 Or byte2 << 8 Or byte3
        End If

    End Function

    Protected Shared Function ReadInt32(ByVal order As ByteWriter.Endianness,
                       ByVal data() As Byte,
                       ByVal index As Integer) As Integer

        If order = ByteWriter.Endianness.LittleEndian Then
            ReadInt32 = BitConverter.ToInt32(data, index)
        Else
            Dim value As Integer = BitConverter.ToInt32(data, index)
            Dim bytes() As Byte = BitConverter.GetBytes(value)
            ReadInt32 = BitConverter.ToInt32(New Byte() {bytes(3), bytes(2), bytes(1), bytes(0)}, 0)
        End If

    End Function

#End Region

    ''' <summary>
    ''' Iterate over a directory, reading variables from it.
    ''' </summary>
    ''' <param name="data">File data.</param>
    ''' <param name="offset">Location of TIFF directory start.</param>
    ''' <param name="directory">Directory that receives the values.</param>
    ''' <returns>Next-link for subsequent directories, 0 on error.</returns>
    Protected Function ParseIfd(ByVal data() As Byte, ByVal offset As Long, ByVal directory As ImageDirectory) As Long

        ' Zero, negative and past-the-end offsets all return 0, the same value that ends a chain.
        If offset = 0 Then
            Return 0
        ElseIf offset < 0 Then
            Return 0
        ElseIf offset >= data.Length Then
            Return 0
        End If

        ' The offset is recorded before parsing, so a directory that points back to itself through
        ' EXIF or SubIFDs is not entered again.
        VisitedOffsets.Add(offset)

        ' JPEG interchange format offsets and lengths
        Dim jpegOffsets() As Long = {}
        Dim jpegLengths() As Long = {}

        ' Strip offsets and byte counts
        Dim stripOffsets() As Long = {}
        Dim stripByteCounts() As Long = {}

        Dim compression As Integer = 0      ' Compression
        Dim subIfds As New List(Of Long)

        Try

            ' A directory is a 16-bit entry count, followed by 12-byte entries, followed by a
            ' 32-bit link to the next directory.
            Dim entryCount As Integer = ReadUInt16(data, CInt(offset))
            If entryCount > 1000 Then
                ' Happens if another format which also uses 32-bit jumps
                ' into the data between two directories (e.g. RIFF in
                ' AVIs).
                Return 0
            End If

            MaxOffset = Math.Max(MaxOffset, offset)

            For entry As Integer = 0 To entryCount - 1
                ' Each entry is tag (2 bytes), type (2), count (4) and value field (4). For
                ' example, entry 3 of a directory at offset 8 starts at 8 + 2 + 36 = 46.
                Dim position As Integer = CInt(offset + 2 + entry * 12)
                Dim tag As UShort = ReadUInt16(data, position + 0)
                Dim typeCode As UShort = ReadUInt16(data, position + 2)
                Dim count As UInteger = ReadUInt32(data, position + 4)
                Dim value As UInteger = ReadUInt32(data, position + 8)

                ' This is the byte size of the entry's data, e.g. 3 SHORT values take 6 bytes.
                Dim size As Long = count * TagNameLookup.GetTypeSize(CType(typeCode, TagNameLookup.FieldType))

                ' 268435456 bytes is 256 MiB. A larger size stops reading the remaining entries,
                ' but the runs and SubIFDs gathered so far are still processed and the next link
                ' is still returned.
                If size > 268435456 Then Exit For

                ' These are stored before the data is copied, so an entry whose data lies outside
                ' the buffer still has its offset and size recorded.
                directory.TagOffsets.Item(tag) = value
                directory.TagLengths.Item(tag) = size

                Dim textValue As String = String.Empty

                Dim buffer As Byte() = New Byte(CInt(size - 1)) {}
                Try
                    ' Values of up to 4 bytes sit in the entry's own value field, and larger ones
                    ' lie at the file offset held in that field. A copy outside the buffer throws
                    ' an ArgumentException, which skips only this entry.
                    If size <= 4 Then
                        MaxOffset = Math.Max(MaxOffset, position + 8 + size)
                        Array.Copy(data, position + 8, buffer, 0, size)
                    Else
                        MaxOffset = Math.Max(MaxOffset, value + size)
                        Array.Copy(data, value, buffer, 0, size)
                    End If
                Catch ex As ArgumentException

                    ' We cannot carve this file safely.
                    Continue For

                End Try

                Dim fieldType As TagNameLookup.FieldType = CType(typeCode, TagNameLookup.FieldType)

                Select Case fieldType
                    Case TagNameLookup.FieldType.Ascii
                        textValue = TagNameLookup.CleanText(Text.Encoding.ASCII.GetString(buffer))
                    Case TagNameLookup.FieldType.Byte
                        textValue = BitConverter.ToString(buffer).Replace("-"c, " "c)
                    Case TagNameLookup.FieldType.Long
                        For item As Integer = 0 To Math.Min(count, 256) - 1
                            textValue += CStr(ReadUInt32(buffer, item * 4))
                            If item <> count - 1 Then textValue += StringResolver.Lookup(-2108072402)
                        Next
                    Case TagNameLookup.FieldType.Rational
                        textValue = CStr(ReadUInt32(buffer, 0)) + StringResolver.Lookup(-2108087127) + CStr(ReadUInt32(buffer, 4))
                    Case TagNameLookup.FieldType.Short
                        For item As Integer = 0 To count - 1
                            textValue += CStr(ReadUInt16(buffer, item * 2))
                            If item <> count - 1 Then textValue += StringResolver.Lookup(-2108072402)
                        Next
                End Select
                TagNameLookup.GetTagName(tag)

                Select Case tag

                    ' These directory flags are set whenever the tag is present, whatever its
                    ' count.
                    Case &H11C ' PlanarConfiguration
                        directory.HasPlanarConfig = True

                    Case &H103 ' Compression
                        ' Reads the first SHORT of the Compression entry into the directory, with
                        ' no limit on the count.
                        directory.Compression = CInt(ReadUInt16(buffer, 0))

                    Case &H8769 ' EXIF directory
                        directory.HasExif = True

                    Case &HC640 ' CR2 slices
                        directory.HasCr2Slices = True

                End Select

                Left(textValue, 40)

                Try

                    Select Case tag

                        Case &H828D                             ' CFARepeatPatternDim
                            ' CFARepeatPatternDim holds rows then columns. The array is resized
                            ' only when rows × columns does not exceed the file size, e.g. 2 and 2
                            ' give a 2x2 Cells.
                            Dim rows As Integer = ReadUInt16(buffer, 0)
                            Dim columns As Integer = ReadUInt16(buffer, 2)
                            If CLng(rows) * CLng(columns) <= data.Length Then
                                directory.Cells = New Frame.CfaCell(rows - 1, columns - 1) {}
                            End If

                        Case &H828E                             ' CFAPattern
                            ' Maps one byte per cell in row-major order: 0 sets Red, 1 sets Green,
                            ' 2 sets Blue, and other values or cells past the buffer are left
                            ' untouched. There are cells to fill only if CFARepeatPatternDim was
                            ' read earlier in the same directory.
                            For row As Integer = 0 To directory.Cells.GetLength(0) - 1
                                For column As Integer = 0 To directory.Cells.GetLength(1) - 1
                                    ' For example, in a 2x2 pattern, row 1 column 0 reads byte 2.
                                    Dim cellIndex As Integer = row * directory.Cells.GetLength(1) + column
                                    If cellIndex >= buffer.Length Then Continue For
                                    Select Case buffer(cellIndex)
                                        Case 0 : directory.Cells(row, column).Red = Frame.CellFlag.Red
                                        Case 1 : directory.Cells(row, column).Green = Frame.CellFlag.Green
                                        Case 2 : directory.Cells(row, column).Blue = Frame.CellFlag.Blue
                                    End Select
                                Next
                            Next

                        Case &H927C                             ' MakerNote

                            ' Accepted only with type code 7, where count equals the byte length
                            ' and value is the file offset.
                            If typeCode = 7 Then
                                MakerNoteOffset = value
                                MakerNoteLength = count
                            End If

                        Case &HA302                             ' CFAPattern (EXIF)

                        Case &HC68D                             ' ActiveArea

                    End Select

                    ' Cache arrays for strips and JPEG data
                    If count < 10 AndAlso count > 0 Then
                        ' Only tags with 1 to 9 values reach this Select. A directory with ten or
                        ' more strips therefore gets no runs from these tags, and a SubIFDs list
                        ' of that size is not followed.
                        Select Case tag

                            Case &H201 ' JPEGInterchangeFormat
                                ReDim jpegOffsets(count - 1)
                                For item As Integer = 0 To count - 1
                                    jpegOffsets(item) = ReadUInt32(buffer, item * 4)
                                Next

                            Case &H202 ' JPEGInterchangeFormatLength
                                ReDim jpegLengths(count - 1)
                                For item As Integer = 0 To count - 1
                                    jpegLengths(item) = ReadUInt32(buffer, item * 4)
                                Next

                            Case &H103 ' Compression
                                ' Unlike directory.Compression above, this local value is set only
                                ' when the count is under 10, and it feeds only the JPEG runs.
                                compression = ReadUInt16(buffer, 0)

                            Case &H111 ' StripOffsets
                                ReDim stripOffsets(count - 1)
                                For item As Integer = 0 To count - 1
                                    stripOffsets(item) = ReadUInt32(buffer, item * 4)
                                Next

                            Case &H117 ' StripByteCounts
                                ReDim stripByteCounts(count - 1)
                                For item As Integer = 0 To count - 1
                                    stripByteCounts(item) = ReadUInt32(buffer, item * 4)
                                Next

                            Case &H100 ' ImageWidth
                                ' Accepts a 2-byte SHORT or a 4-byte LONG. Any other size leaves
                                ' the width unchanged, and the same applies to the length below.
                                If buffer.Length = 2 Then
                                    directory.ImageWidth = ReadUInt16(buffer, 0)
                                ElseIf buffer.Length = 4 Then
                                    directory.ImageWidth = CInt(ReadUInt32(buffer, 0))
                                End If

                            Case &H101 ' ImageLength
                                If buffer.Length = 2 Then
                                    directory.ImageLength = ReadUInt16(buffer, 0)
                                ElseIf buffer.Length = 4 Then
                                    directory.ImageLength = CInt(ReadUInt32(buffer, 0))
                                End If

                            Case &H102 ' BitsPerSample
                                ' Dividing buffer.Length by count gives the size of one value,
                                ' e.g. three SHORTs give 6 \ 3 = 2. Only the first value is used.
                                Select Case buffer.Length \ count

                                    Case 2
                                        directory.BitsPerSample = ReadUInt16(buffer, 0)

                                    Case 4
                                        directory.BitsPerSample = CInt(ReadUInt32(buffer, 0))

                                End Select

                            Case &H14A ' SubIFDs
                                ' SubIFD offsets are collected now and parsed after all entries,
                                ' so sub-directories are appended to Ifds after this one.
                                For item As Integer = 0 To count - 1
                                    subIfds.Add(ReadUInt32(buffer, item * 4))
                                Next

                            Case &H8769 ' EXIF Directory
                                ' The EXIF directory is parsed immediately into ScratchIfd, and
                                ' its next link is ignored.
                                Dim exifOffset As Long = ReadUInt32(buffer, 0)
                                If VisitedOffsets.Contains(exifOffset) = False Then
                                    ParseIfd(data, exifOffset, ScratchIfd)
                                End If

                        End Select

                    End If

                Catch ex As InvalidCastException

                End Try

            Next

            ' Pairs JPEGInterchangeFormat offsets with their lengths up to the shorter of the two
            ' lists. Only pairs with both values positive become runs.
            For item As Integer = 0 To Math.Min(jpegOffsets.Length, jpegLengths.Length) - 1
                Dim run = New ImageRun

                If jpegOffsets(item) > 0 AndAlso jpegLengths(item) > 0 Then
                    run.Offset = jpegOffsets(item)
                    run.Length = jpegLengths(item)
                    MaxOffset = Math.Max(MaxOffset, run.Offset + run.Length)
                    run.Compression = compression
                    directory.Strips.Add(run)
                End If

            Next

            ' StripOffsets/StripByteCounts pairs become entries in Tiles, using the same pairing
            ' rule.
            For item As Integer = 0 To Math.Min(stripOffsets.Length, stripByteCounts.Length) - 1
                Dim run As New ImageRun

                If stripOffsets(item) > 0 AndAlso stripByteCounts(item) > 0 Then
                    run.Offset = stripOffsets(item)
                    run.Length = stripByteCounts(item)
                    MaxOffset = Math.Max(MaxOffset, run.Offset + run.Length)
                    directory.Tiles.Add(run)
                End If

            Next

            Dim subIndex As Integer = 0
            ' subIfds works as a queue: each sub-directory's next link is appended, so a chain of
            ' sub-directories is followed until a zero link or an already visited offset.
            Do While subIndex < subIfds.Count
                Try
                    Dim subOffset As Long = subIfds.Item(subIndex)
                    If VisitedOffsets.Contains(subOffset) = False Then
                        Dim subDirectory As New ImageDirectory
                        ' The directory is added before parsing, so it stays in Ifds even when
                        ' parsing stops early.
                        Ifds.Add(subDirectory)
                        Dim nextOffset As Long = ParseIfd(data, subOffset, subDirectory)
                        If nextOffset > 0 Then subIfds.Add(nextOffset)
                    End If
                Finally
                    subIndex += 1
                End Try
            Loop

            ' This is the 32-bit link after the last entry. For example, 10 entries at offset 8
            ' put it at 8 + 2 + 120 = 130.
            Return ReadUInt32(data, CInt(offset + 2 + entryCount * 12))

        Catch ex As IndexOutOfRangeException

            ' A read past the end of the buffer ends the chain with 0, and the fields already set
            ' on directory stay set.
            Return 0

        Catch ex As ArgumentOutOfRangeException

            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Reads the header (byte order mark, the value 42, the first directory offset) and walks the
    ''' main chain. It then parses any extra offsets and finally sorts Ifds.
    ''' </summary>
    Friend Sub ParseIfds(ByVal data() As Byte,
                    ByVal extraOffsets As List(Of Long))

        If data(0) = &H4D Then
            ByteOrder = ByteWriter.Endianness.BigEndian
        End If

        ' Data without 42 after the byte order mark leaves Ifds untouched.
        If ReadInt16(data, 2) <> 42 Then Return

        Dim offset As Long = ReadInt32(data, 4)

        Dim seen As New HashSet(Of Long)

        ' The walk stops on a zero link, after 100 directories, or when a link repeats. The local
        ' seen set catches loops in the main chain, while VisitedOffsets guards nested parsing.
        While offset <> 0 AndAlso Ifds.Count < 100 _
                And seen.Contains(offset) = False

            seen.Add(offset)

            Dim directory As New ImageDirectory
            Ifds.Add(directory)

            offset = ParseIfd(data, offset, directory)

        End While

        If extraOffsets IsNot Nothing Then
            For index As Integer = 0 To extraOffsets.Count - 1
                ' Extra offsets already parsed are skipped. Only the directory itself is read, and
                ' its next link is discarded.
                If VisitedOffsets.Contains(extraOffsets(index)) = False Then
                    Dim extraDirectory As New ImageDirectory
                    Ifds.Add(extraDirectory)
                    ParseIfd(data, extraOffsets(index), extraDirectory)
                End If
            Next
        End If

        ' Sorting happens after every directory, including sub-directories added inside ParseIfd,
        ' is in the list.
        Ifds.Sort()

    End Sub

    ''' <summary>
    ''' Scans a file without an instance and returns offsets taken from directory entries. It
    ''' returns Nothing when the version is neither 42 nor 85, and offsets found before a read error
    ''' are still returned.
    ''' </summary>
    Friend Shared Function GetSubIfdOffsets(ByVal data() As Byte, ByVal offset As Long) As List(Of Long)

        Dim offsets As New List(Of Long)

        Dim order As ByteWriter.Endianness = ByteWriter.Endianness.LittleEndian

        If data(0) = &H4D Then
            order = ByteWriter.Endianness.BigEndian
        End If

        Dim version As Short = ReadInt16(order, data, 2)

        Select Case version

            Case 42, 85

            Case Else

                Return Nothing

        End Select

        ' Version 85 turns on the tag 46 handling below.
        Dim isRw2 As Boolean = version = 85

        Dim ifdOffset As Long = ReadInt32(order, data, 4)

        Try

            ' Get Directory
            Dim seen As New HashSet(Of Long)
            ' Follows the chain while the offset lies inside the data and has not been seen.
            ' HashSet.Add returns False on a repeat, which ends the loop.
            While ifdOffset > 0 AndAlso ifdOffset < data.Length AndAlso seen.Add(ifdOffset)

                Dim entryCount As Integer = ReadUInt16(order, data, CInt(ifdOffset))
                ' This limit of 100 entries is stricter than ParseIfd's limit of 1000.
                If entryCount > 100 Then Exit While

                For entry As Integer = 0 To entryCount - 1

                    Dim position As Integer = CInt(ifdOffset + 2 + entry * 12)

                    Dim tag As UShort = ReadUInt16(order, data, position + 0)
                    Dim typeCode As UShort = ReadUInt16(order, data, position + 2)
                    Dim count As UInteger = ReadUInt32(order, data, position + 4)
                    Dim value As UInteger = ReadUInt32(order, data, position + 8)

                    ' For version 85, tag 46 contributes its raw value field. When that value
                    ' equals 0x1200, the two fixed offsets 0x8800 and 0xD800 are added as well.
                    If isRw2 And tag = 46 Then
                        offsets.Add(value)
                        If value = &H1200 Then
                            offsets.Add(&H8800)
                            offsets.Add(&HD800)
                        End If
                    ElseIf count <= 100 Then

                        Dim size As UInteger = CUInt(count * TagNameLookup.GetTypeSize(CType(typeCode, TagNameLookup.FieldType)))

                        Dim buffer As Byte() = New Byte(CInt(size - 1)) {}

                        Try
                            If size <= 4 Then
                                Array.Copy(data, position + 8, buffer, 0, size)
                            Else
                                Array.Copy(data, value, buffer, 0, size)
                            End If
                        Catch ex As ArgumentException

                            Continue For

                        End Try

                        Dim fieldType As TagNameLookup.FieldType = CType(typeCode, TagNameLookup.FieldType)

                        ' Only LONG entries are considered, and only their first value. The Select
                        ' lets tags 0x111 and 0x201 through and skips every other tag, 0x118
                        ' included.
                        If fieldType = TagNameLookup.FieldType.Long Then
                            Dim imageOffset As Long = ReadUInt32(order, buffer, 0)
                            Select Case tag
                                Case &H111, &H201
                                Case &H118
                                    Continue For
                                Case Else
                                    Continue For
                            End Select
                            ' Values of 0x80000000 or more are dropped.
                            If imageOffset < &H80000000& Then
                                offsets.Add(imageOffset)
                            End If
                        End If

                    End If

                Next

                ifdOffset = ReadUInt32(order, data, CInt(ifdOffset + 2 + entryCount * 12))

            End While

        Catch ex As IndexOutOfRangeException

            ' A read error is logged and ends the scan, keeping the offsets collected so far.
            TraceLog.WriteToFile(StringResolver.Lookup(-2108053244), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Catch ex As ArgumentOutOfRangeException

            TraceLog.WriteToFile(StringResolver.Lookup(-2108053226), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        End Try

        Return offsets

    End Function

    Friend Overrides Function GetStatus() As CodecBase.DecodeStatus
        Trace.Assert(Me Is Nothing = False, StringResolver.Lookup(-2108053018))
        Trace.Assert([Next] Is Nothing = False, StringResolver.Lookup(-2108053009))
        ' Delegates to the downstream codec, which must be set.
        Return [Next].GetStatus()
    End Function

    ''' <summary>
    ''' Resumes a decode that Decode started. Next continues first; if the current directory is then
    ''' finished, the method moves to the next directory that AdvanceState accepts and starts Next
    ''' on it. States and VisitedFlags must already hold an entry at CurrentIndex.
    ''' </summary>
    Friend Overrides Function ContinueDecode(ByVal data() As Byte,
                                      ByVal outputFrame As Frame,
                                      ByVal limit As Long,
                                      ByVal saveSnapshot As Boolean,
                                      ByVal level As Integer,
                                      ByVal flags As CodecBase.DecodeFlags) As Boolean

        Trace.Assert([Next] Is Nothing = False)
        ' A negative limit means no limit.
        If limit < 0 Then limit = Long.MaxValue

        ' When Next reports False, the method returns here without updating used ranges or
        ' checkpoints.
        If [Next].ContinueDecode(data, outputFrame, limit, saveSnapshot, level, flags) = False Then
            Return False
        End If

        ' Store this decision in the steps
        States.Item(CurrentIndex) = State

        Me._endPosition = [Next]._endPosition

        If [Next].IsDecodable() Then
            VisitedFlags.Item(CurrentIndex) = True

            ' Continue with the next directory
            If CurrentIndex < Ifds.Count - 1 Then

                ' Skips directories for which AdvanceState returns ReadState.None. Running past
                ' the last directory returns True without recording used ranges or a checkpoint.
                Do

                    CurrentIndex += 1

                    If CurrentIndex = Ifds.Count Then
                        Return True
                    Else
                        AdvanceState(Ifds.Item(CurrentIndex), State, [Next])
                    End If
                Loop While State = ReadState.None
                Dim directory As ImageDirectory = Ifds.Item(CurrentIndex)
                If outputFrame IsNot Nothing Then

                    ' The frame is sized from the newly selected directory before its data is
                    ' decoded.
                    outputFrame.Allocate(directory.ImageWidth, directory.ImageLength, directory.BitsPerSample)
                    If directory.Cells.Length > 0 Then
                        outputFrame.SetCfaPattern(directory.Cells)
                    End If

                End If
                ' Decoding starts at the first strip, or the first tile when there are no strips.
                ' This throws if the directory has no runs.
                Dim startOffset As Long = directory.GetFirstOffset()
                [Next].Decode(data, startOffset, outputFrame, limit, saveSnapshot, flags)
            End If
        End If

        Dim reader As TiffDirectoryReader = Me
        Dim ranges As New IntervalSet()
        ' Copies the downstream codec's used byte ranges into this reader's own IntervalSet.
        For Each range As IntervalSet.Interval In [Next].UsedRanges
            ranges.AddRange(range.Start(), range.Length)
        Next
        reader.UsedRanges = ranges
        ' Next is rolled to its own checkpoint, then this reader's checkpoint is created or
        ' refreshed, so the next call resumes from the saved state.
        [Next] = [Next]._checkpoint
        If Me._checkpoint Is Nothing = False Then
            CopyStateTo(Me._checkpoint)
        Else
            Me._checkpoint = Clone()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Parses all directories and probes each accepted one with a decode of its first run, passing
    ''' no frame and using the end of that run as the limit. Only offset 0 is supported.
    ''' </summary>
    Friend Overrides Function ReadHeaders(ByVal data() As Byte, ByVal offset As Long) As Long

        Dim stepState As ReadState

        Trace.Assert(offset = 0)
        Me.Data = data

        ParseIfds(data, GetExtraIfdOffsets(data))

        With Me

            ' CurrentIndex itself is the loop variable, so after an early return it still names
            ' the directory that was handled.
            For CurrentIndex = 0 To Ifds.Count - 1
                Dim directory As ImageDirectory = Ifds.Item(CurrentIndex)

                ' stepState is local, so this pass never updates State or States.
                AdvanceState(directory, stepState, [Next])

                If stepState = ReadState.None OrElse [Next] Is Nothing _
                Then Continue For

                ' Try to parse the main data set.
                If [Next].Decode(data, directory.GetFirstOffset(), Nothing,
                                        directory.GetFirstEndOffset(), False, CodecBase.DecodeFlags.None) = False _
                Then
                    ' A failed probe returns 0.
                    Return 0
                End If

                If [Next].IsDecodable() = False Then
                    ' When the probe shows that Next cannot finish the directory, the state is
                    ' advanced once more and Next's own ReadHeaders supplies the return value.
                    AdvanceState(directory, stepState, [Next])
                    Return [Next].ReadHeaders(data, directory.GetFirstOffset())
                End If

            Next

        End With

        ' Returns 0 when no directory needed further header parsing.
        Return 0

    End Function

    ''' <summary>
    ''' Subclasses may return offsets of directories outside the main chain. Nothing means there are
    ''' none.
    ''' </summary>
    Protected Overridable Function GetExtraIfdOffsets(ByVal data() As Byte) As List(Of Long)

        Return Nothing

    End Function

    ''' <summary>
    ''' Parses the file, then goes through the sorted directories: AdvanceState decides how to read
    ''' each one and Next decodes its first run. The loop stops at the first directory Next cannot
    ''' finish. Returns False when there are no directories, when Next fails, or when no directory
    ''' reached Next.
    ''' </summary>
    Friend Overrides Function Decode(ByVal data() As Byte, ByVal offset As Long, ByVal outputFrame As Frame, ByVal limit As Long, ByVal saveSnapshot As Boolean, ByVal flags As CodecBase.DecodeFlags) As Boolean

        Me.Data = data

        ParseIfds(data, GetExtraIfdOffsets(data))

        If Ifds.Count = 0 Then Return False

        ' Adds one NotProcessed entry and one False flag per directory. These lists are appended
        ' to, not reset.
        For index As Integer = 0 To Ifds.Count - 1
            States.Add(ReadState.NotProcessed)
            VisitedFlags.Add(False)
        Next

        Try

            Dim decoded As Boolean = False

            For index As Integer = 0 To Ifds.Count - 1

                ' Each directory is marked None up front, so any directory skipped below keeps
                ' that state.
                States.Item(index) = ReadState.None
                Dim directory As ImageDirectory = Ifds.Item(index)

                ' A directory is skipped only when a dimension is missing and it has no Strips.
                ' For example, width 0 with two tiles and no strips still goes on to AdvanceState.
                If (directory.ImageWidth = 0 Or directory.ImageLength = 0) _
                            AndAlso directory.Strips.Count = 0 _
                Then
                    ' Skip directories without dimensions or image data.
                    Continue For
                End If

                AdvanceState(directory, State, [Next])

                States.Item(index) = State

                If State = ReadState.None OrElse [Next] Is Nothing Then Continue For

                If directory.ImageWidth <> 0 AndAlso directory.ImageLength <> 0 _
                Then
                    ' outputFrame must not be Nothing for any directory that reaches this point.
                    outputFrame.Allocate(directory.ImageWidth,
                             directory.ImageLength,
                             directory.BitsPerSample)
                End If

                If directory.Cells.Length > 0 Then
                    outputFrame.SetCfaPattern(directory.Cells)
                End If

                Dim startOffset As Long = 0

                Dim endOffset As Long = 0

                ' Tiles win over Strips here, the opposite order to GetFirstOffset, and only the
                ' first run is decoded.
                If directory.Tiles.Count > 0 Then
                    endOffset = directory.Tiles.Item(0).Offset + directory.Tiles.Item(0).Length
                    startOffset = directory.Tiles.Item(0).Offset
                ElseIf directory.Strips.Count > 0 Then
                    endOffset = directory.Strips.Item(0).Offset + directory.Strips.Item(0).Length
                    startOffset = directory.Strips.Item(0).Offset
                Else
                    Continue For
                End If

                ' A positive limit caps the end. For example, a tile at 1000 of 500 bytes with a
                ' limit of 1200 is decoded up to 1200.
                If limit > 0 Then
                    endOffset = Math.Min(endOffset, limit)
                End If

                If [Next].Decode(data, startOffset, outputFrame,
                                 endOffset, saveSnapshot, flags) = False _
                Then
                    ' Error in a part, thus in the entire file.
                    Return False
                End If

                Me._endPosition = [Next]._endPosition
                VisitedFlags.Item(index) = [Next].IsDecodable()

                decoded = True

                ' A directory that Next cannot finish ends the loop with True, and the directories
                ' after it stay NotProcessed.
                If [Next].IsDecodable() = False Then
                    Return True
                End If

            Next

            Return decoded

        Finally

            ' This runs in Finally, so the checkpoint is taken or refreshed even after an early
            ' return or an exception.
            If saveSnapshot Then
                If Me._checkpoint Is Nothing Then
                    Me._checkpoint = Clone()
                Else
                    CopyStateTo(Me._checkpoint)
                End If
            End If

        End Try

    End Function

    ''' <summary>
    ''' Runs a fresh HeaderParser over the data with no extra offsets and returns the highest offset
    ''' it reached. Any exception is swallowed, so the result covers whatever was parsed before the
    ''' failure.
    ''' </summary>
    Friend Shared Function GetMaxOffset(ByVal data() As Byte) As Long

        Dim parser As New HeaderParser

        Try
            parser.ParseIfds(data, Nothing)
        Catch
        End Try

        Return parser.MaxOffset

    End Function

    Friend Overrides Function GetDepth() As Integer

        ' The depth comes from the downstream codec, or -1 when there is none.
        If [Next] Is Nothing = False Then
            Return [Next].GetDepth()
        Else
            Return -1
        End If

    End Function

End Class
