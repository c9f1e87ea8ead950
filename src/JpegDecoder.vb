Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' JPEG decoder (baseline and lossless)
''' </summary>
Partial Friend NotInheritable Class JpegDecoder
	Inherits CodecBase

	''' <summary>
	''' Single-bit masks for bit positions 0 through 7.
	''' </summary>
	Private _bitMasks As UInteger() = New UInteger() {1UI, 2UI, 4UI, 8UI, 16UI, 32UI, 64UI, 128UI}
	''' <summary>
	''' A permutation of the 64 coefficient positions of an 8x8 block, one entry per position.
	''' </summary>
	Private _zigZag As Integer() = New Integer() {0, 1, 5, 6, 14, 15, 27, 28, 2, 4, 7, 13, 16, 26, 29, 42, 3, 8, 12, 17, 25, 30, 41, 43, 9, 11, 18, 24, 31, 40, 44, 53, 10, 19, 23, 32, 39, 45, 52, 54, 20, 22, 33, 38, 46, 51, 55, 60, 21, 34, 37, 47, 50, 56, 59, 61, 35, 36, 48, 49, 57, 58, 62, 63}
	''' <summary>
	''' Transformed mode makes Decode switch the frame to the extended color space. It also makes
	''' WriteLosslessPixels remix the three samples when the sampling is 2x2.
	''' </summary>
	Private _mode As DecodeMode = DecodeMode.Standard
	''' <summary>
	''' Set to Huffman by a baseline frame header and to Lossless by a lossless one. While it is
	''' None, DecodeScan decodes nothing and reports failure.
	''' </summary>
	Private _entropyMode As EntropyMode = EntropyMode.None
	Private _setting As Integer = 1
	''' <summary>
	''' Pixel coordinates of the top-left corner of the current MCU. The decode loops step them by
	''' the MCU size and keep them between calls, so a later call resumes at the MCU where the
	''' previous one stopped.
	''' </summary>
	Friend _mcuX As Integer
	Friend _mcuY As Integer
	''' <summary>
	''' Frame size taken from the last frame header parsed.
	''' </summary>
	Private _width As UInteger
	Private _height As UInteger
	''' <summary>
	''' Components
	''' </summary>
	Private _components As Component() = New Component(4) {}
	''' <summary>
	''' Quantization tables
	''' </summary>
	Private _quantTables As Double()() = New Double(4)() {}
	''' <summary>
	''' Huffman tables: class 0
	''' </summary>
	Private _class0Tables As HuffmanDecoder() = New HuffmanDecoder(3) {}
	''' <summary>
	''' Huffman tables: class 1
	''' </summary>
	Private _class1Tables As HuffmanDecoder() = New HuffmanDecoder(3) {}
	''' <summary>
	''' One sample plane per component id, each rented at 256 entries so it can hold a 16x16 MCU at
	''' the largest 2x2 sampling. TransformBlock fills them; the pixel writers read planes 1, 2 and
	''' 3.
	''' </summary>
	Private _planes As Integer()() = New Integer(4)() {}
	''' <summary>
	''' Number of MCUs between restart markers, from the DRI segment; 0 means no restart markers.
	''' _restartCountdown counts down to the next expected marker, and _restartMarkerIndex is that
	''' marker's expected number, 0 to 7.
	''' </summary>
	Friend _restartInterval As Integer = 0
	Friend _mcuCount As Integer = 0
	Private _restartCountdown As Integer = 0
	''' <summary>
	''' Offset of the SOS length field, recorded by ParseMarkers.
	''' </summary>
	Private _scanStart As Integer = 0
	''' <summary>
	''' Starts at the SOS length field and is then moved by SkipEntropyData to the marker that ends
	''' the entropy-coded data.
	''' </summary>
	Private _scanDataStart As Integer
	''' <summary>
	''' Set only when a decode pass stops on the byte pair FF D9. IsDecodable requires it.
	''' </summary>
	Private _endOfImage As Boolean = False
	Friend _hasError As Boolean = False
	Friend _restartMarkerIndex As Integer = 0
	''' <summary>
	''' Set when a decode pass ends with _position equal to _scanDataStart.
	''' </summary>
	Private _noData As Boolean = False
	''' <summary>
	''' Set when the bytes found at a restart point are not the expected restart marker.
	''' </summary>
	Private _restartMismatch As Boolean = False

	''' <summary>
	''' Called once per 8x8 block with the block's coefficients, the component's quantization table,
	''' the component's plane, the block's start offset within the plane, the plane's row stride and
	''' the DecodeFlags value as the mode.
	''' </summary>
	<DllImport("Native", EntryPoint:="DSB", CallingConvention:=CallingConvention.Cdecl)>
	Private Shared Sub TransformBlock(<[In], Out> ByVal coefficients As Short(), <[In], Out> ByVal quantTable As Double(), <[In], Out> ByVal output As Integer(), ByVal offset As Integer, ByVal stride As Integer, ByVal mode As Integer)
	End Sub

	''' <summary>
	''' Shared pools. Planes are rented in the constructor and returned in Release. Coefficient sets
	''' are rented for each baseline decode pass and returned under _cacheKey.
	''' </summary>
	Private Shared _arrayPool As SizedArrayPool(Of Integer) = New SizedArrayPool(Of Integer)()
	Private Shared _coefficientCache As CoefficientCache(Of Short(,)()) = New CoefficientCache(Of Short(,)())(-1)

	''' <summary>
	''' Rents five 256-entry planes and five pooled components, clearing each component so that
	''' stale sampling factors from an earlier use do not count as present.
	''' </summary>
	Friend Sub New(ByVal mode As DecodeMode, ByVal setting As Integer)
		HasEscape = True
		_setting = setting
		For i As Integer = 0 To 4
			_planes(i) = _arrayPool.Rent(256)
		Next
		_mode = mode
		For j As Integer = 0 To 4
			_components(j) = Component._componentPool.Rent()
			_components(j).ResetState()
		Next
	End Sub

	''' <summary>
	''' Copies everything needed to resume decoding from the current MCU: position, MCU coordinates,
	''' frame size, component state, quantization tables and restart state. Component coefficient
	''' buffers are not part of the component copy.
	''' </summary>
	Friend Overrides Sub CopyStateTo(ByVal target As CodecBase)
		MyBase.CopyStateTo(target)
		Dim other As JpegDecoder = CType(target, JpegDecoder)
		other._entropyMode = _entropyMode
		other._mode = _mode
		other._mcuX = _mcuX
		other._mcuY = _mcuY
		other._width = _width
		other._height = _height
		other._position = _position
		other._setting = _setting
		Dim i, j As Integer
		For k As Integer = 0 To 4
			_components(k).CopyStateTo(other._components(k))
		Next
		' Quantization tables are copied by value, reusing the target's array when the lengths
		' match, so later table loads on either decoder do not show through in the other.
		For i = 0 To _quantTables.Length - 1
			If _quantTables(i) Is Nothing Then
				other._quantTables(i) = Nothing
			Else
				If other._quantTables(i) Is Nothing OrElse other._quantTables(i).Length <> _quantTables(i).Length Then
					other._quantTables(i) = New Double(_quantTables(i).Length - 1) {}
				End If
				Array.Copy(_quantTables(i), other._quantTables(i), _quantTables(i).Length)
			End If
		Next
		' Huffman decoders are shared by reference rather than copied.
		For j = 0 To 3
			other._class1Tables(j) = _class1Tables(j)
			other._class0Tables(j) = _class0Tables(j)
		Next
		other._scanDataStart = _scanDataStart
		' The target starts with no error and no restart mismatch, so a checkpoint restored from
		' it can retry the MCU cleanly.
		other._hasError = False
		other._restartMismatch = False
		other._restartCountdown = _restartCountdown
		other._restartInterval = _restartInterval
		other._restartMarkerIndex = _restartMarkerIndex
	End Sub

	''' <summary>
	''' A fresh decoder, with its own rented planes and components, that takes on this decoder's
	''' state; DecodeBaseline and DecodeLossless use it as the first checkpoint.
	''' </summary>
	Friend Overrides Function Clone() As CodecBase
		Dim copy As New JpegDecoder(_mode, _setting)
		CopyStateTo(copy)
		Return copy
	End Function

	''' <summary>
	''' True only when end of image was reached with no entropy error and no restart mismatch.
	''' </summary>
	Friend Overrides Function IsDecodable() As Boolean
		If Not _endOfImage Then
			Return False
		ElseIf _hasError Then
			Return False
		ElseIf _restartMismatch Then
			Return False
		End If
		Return True
	End Function

	Friend Function HasRestartInterval() As Boolean
		Return _restartInterval > 0
	End Function

	''' <summary>
	''' Copies 64 values row by row into an 8x8 matrix; the asserts enforce both sizes.
	''' </summary>
	Private Sub FillMatrix(ByVal matrix As Integer(,), ByVal values As Integer())
		Trace.Assert(matrix.GetLength(0) = 8)
		Trace.Assert(matrix.GetLength(1) = 8)
		Trace.Assert(values.Length = 64)
		Dim index As Integer = 0
		For row As Integer = 0 To 7
			For column As Integer = 0 To 7
				matrix(row, column) = values(index)
				index += 1
			Next
		Next
	End Sub

	''' <summary>
	''' Big-endian 16-bit value
	''' </summary>
	Private Shared Function ReadWord(ByVal data As Byte(), ByVal offset As Integer) As Integer
		' Reads a big-endian value; for example, bytes 01 2C give 1 * 256 + 44 = 300.
		Return data(offset) * 256 + data(offset + 1)
	End Function

	''' <summary>
	''' Lossless frame header (SOF3)
	''' </summary>
	Private Function ParseLosslessFrame(ByVal data As Byte(), ByVal offset As Integer) As Boolean
		' offset points at the segment length. Precision is at +2, height at +3, width at +5 and
		' the component count at +7, followed by one 3-byte entry per component; the third byte of
		' each entry is not read here.
		Dim index As Integer
		Dim horizontal, vertical As Integer
		Dim precision As Integer = data(offset + 2)
		_height = CUInt(ReadWord(data, offset + 3)) '+3 height, +5 width
		_width = CUInt(ReadWord(data, offset + 5))
		Dim count As Byte = data(offset + 7)

		offset += 8
		For i As Integer = 0 To count - 1
			'Component index
			index = data(offset)
			' The component id indexes _components directly, so only ids 0 to 4 are accepted.
			If index >= _components.Length Then Return False
			horizontal = data(offset + 1) >> 4
			vertical = data(offset + 1) And 15
			' Factors are limited to 1 or 2, which keeps an MCU within the 256-entry planes and
			' the four coefficient blocks per component.
			If vertical = 0 Or vertical > 2 Then Return False
			If horizontal = 0 Or horizontal > 2 Then Return False
			_components(index)._verticalFactor = CUInt(vertical)
			_components(index)._horizontalFactor = CUInt(horizontal)
			_components(index)._precision = precision

			'Skip to the next entry
			offset += 3
		Next

		_entropyMode = EntropyMode.Lossless

		Return True
	End Function

	''' <summary>
	''' Baseline frame header (SOF0)
	''' </summary>
	Private Function ParseBaselineFrame(ByVal data As Byte(), ByVal offset As Integer) As Boolean
		Dim comp As Component
		Dim index, sampling, quantIndex As Integer

		' Same layout as the lossless header, but here the third byte of each component entry is
		' the quantization table index.
		Dim precision As Integer = data(offset + 2)
		Dim height As Integer = ReadWord(data, offset + 3) '+3 height, +5 width
		Dim width As Integer = ReadWord(data, offset + 5)
		Dim count As Byte = data(offset + 7)

		offset += 8
		For i As Integer = 0 To count - 1
			'Component index
			index = data(offset)
			If index >= _components.Length Then
				Return False
			End If
			offset += 1
			'Sampling factors
			sampling = data(offset)
			offset += 1
			'Quantization table index
			quantIndex = data(offset)
			offset += 1
			' A fresh Component replaces whatever was in that slot, dropping predictor and table
			' state left by an earlier header.
			comp = New Component()

			_components(index) = comp
			comp._verticalFactor = CUInt(sampling And 15)
			comp._horizontalFactor = CUInt(sampling >> 4)
			If comp._verticalFactor = 0 OrElse comp._verticalFactor > 2 Then
				Return False
			End If
			If comp._horizontalFactor = 0 OrElse comp._horizontalFactor > 2 Then
				Return False
			End If
			' The index must name one of the five table slots. The table itself may still be
			' absent; DecodeMcu and DecodeBaseline check for that before using it.
			If quantIndex < 0 OrElse quantIndex >= _quantTables.Length Then
				Return False
			End If
			comp._quantTableIndex = quantIndex
			comp._precision = precision
		Next
		' The frame size is stored only after every component entry has passed its checks.
		_width = CUInt(width)
		_height = CUInt(height)

		_entropyMode = EntropyMode.Huffman

		Return True
	End Function

	''' <summary>
	''' Copies 64 byte-sized values into the table in the order they appear in the segment.
	''' </summary>
	Private Sub LoadQuantTable(ByVal table As Double(), ByVal data As Byte(), ByVal offset As Integer)
		Dim index As Integer = 0

		For row As Integer = 0 To 7
			For column As Integer = 0 To 7
				Dim value As Byte = data(offset + index)
				table(index) = value
				index += 1
			Next
		Next
	End Sub

	''' <summary>
	''' Quantization tables (DQT)
	''' </summary>
	Private Function ParseQuantTables(ByVal data As Byte(), ByVal offset As Integer) As Boolean
		Dim i As Integer
		'Length
		Dim remaining As Integer = ReadWord(data, offset) - 2
		offset += 2
		Dim tableIndex As Integer
		While remaining > 0
			Dim info As Byte = data(offset)
			offset += 1
			Dim table As Double()
			'Precision: 8, 16
			Dim precision As Integer = info >> 4
			tableIndex = info And 15
			' Only 8-bit tables are accepted, so each table costs exactly 65 bytes (one info byte
			' plus 64 values). For example, a length field of 132 leaves 130 bytes, which is two
			' tables.
			If precision <> 0 Then Return False
			If tableIndex > 4 Then
				Return False
			End If

			table = New Double(63) {}
			LoadQuantTable(table, data, offset)
			_quantTables(tableIndex) = New Double(63) {}
			For i = 0 To 63
				_quantTables(tableIndex)(i) = table(i)
			Next
			offset += 64
			remaining -= 65
		End While

		Return True
	End Function

	''' <summary>
	''' Start of scan
	''' </summary>
	Private Function ParseScanHeader(ByVal data As Byte(), ByVal offset As Integer) As Boolean
		' At least 16 bytes must remain from the length field before any entry is read.
		If offset + 16 > data.Length Then
			Return False
		End If
		'Entries count
		Dim count As Byte = data(offset + 2)
		' Skips the two length bytes and the count byte, landing on the first component entry.
		offset += 3
		Dim tables, componentIndex As UInteger
		For i As UInteger = 0UI To CUInt(count - 1)
			componentIndex = data(offset)
			offset += 1
			tables = data(offset)
			offset += 1

			' The low nibble selects a class 1 decoder, which is stored as _dcTable; the high
			' nibble selects a class 0 decoder, stored as _acTable. Both selectors must be 0 to 3.
			If (tables And 15UI) >= 4 Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108057369), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
				Return False
			End If
			If (tables >> 4) >= 4 Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108057436), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
				Return False
			End If
			' The component id is not range-checked here. An id past the end throws, and the SOS
			' branch of ParseMarkers catches the exception and fails the parse.
			_components(CInt(componentIndex))._dcTable = _class1Tables(CInt(tables And 15UI))
			_components(CInt(componentIndex))._acTable = _class0Tables(CInt(tables >> 4))
		Next

		' Skips the three bytes that follow the component entries in a JPEG scan header, so
		' _position lands on the first entropy-coded byte.
		_position = offset + 3

		Return True
	End Function

	''' <summary>
	''' Huffman tables (DHT)
	''' </summary>
	Private Function ParseHuffmanTables(ByVal data As Byte(), ByVal offset As Integer) As Boolean
		' The end offset is computed from the segment length minus the two length bytes.
		Dim length As Integer = ReadWord(data, offset) - 2
		offset += 2

		Dim endOffset As Long = offset + length
		Dim info As Integer 'Tc:Th
		While offset < endOffset
			info = data(offset)
			offset += 1

			' The low nibble picks one of four slots; larger values fail the parse.
			If (info And 15) >= 4 Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108057447), info, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
				Return False
			End If

			' A nonzero high nibble stores the decoder in _class1Tables; zero stores it in
			' _class0Tables.
			If (info And 240) <> 0 Then
				_class1Tables(info And 15) = HuffmanDecoder.BuildDecoder(data, offset)
			Else
				_class0Tables(info And 15) = HuffmanDecoder.BuildDecoder(data, offset)
			End If
		End While

		Return True
	End Function

	''' <summary>
	''' Walks the marker segments from SOI up to and including the first SOS, filling frame, table
	''' and restart state. It stops early on EOI, on a byte that is not a marker, or at the end of
	''' the data. Truncated headers end in IndexOutOfRangeException, which is turned into a failed
	''' parse.
	''' </summary>
	Private Function ParseMarkers(ByVal data As Byte(), ByVal offset As Integer, ByVal length As Integer) As Boolean
		Try
			' The data must start with the SOI pair FF D8.
			If data(offset + 0) <> &HFF Or data(offset + 1) <> &HD8 Then Return False

			offset += 2
			Dim scanFound As Boolean = False
			Dim marker, segmentLength As Integer
			Dim huffmanFound As Boolean = False
			Dim quantFound As Boolean = False
			Dim baselineFrame As Boolean = False
			Dim fillCount As Integer = 0
			Do
				If offset >= data.Length Then
					Exit Do
				End If
				If data(offset) <> &HFF Then
					Exit Do
				End If
				' Any run of FF fill bytes before the marker code is skipped.
				Do While data(offset) = &HFF
					fillCount += 1
					offset += 1
				Loop
				marker = data(offset)
				offset += 1

				' Every handler receives offset at this length field. The length includes its own
				' two bytes, so adding it moves to the next marker.
				segmentLength = ReadWord(data, offset)

				Select Case marker
					Case &HC0
						If Not ParseBaselineFrame(data, offset) Then Return False
						baselineFrame = True
					Case &HC2
						TraceLog.WriteToFile(StringResolver.Lookup(-2108056757), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
						Return False
					Case &HC3
						If Not ParseLosslessFrame(data, offset) Then Return False
					Case &HDB 'Quantization table
						If Not ParseQuantTables(data, offset) Then Return False
						quantFound = True
					Case &HDA 'SOS
						' For SOS, the header is parsed and the segment length is set to 0 so that
						' the loop ends without stepping over the scan data.
						_scanStart = offset
						Try
							If Not ParseScanHeader(data, offset) Then Return False
						Catch ex As Exception
							TraceLog.WriteToFile(StringResolver.Lookup(-2108056797) & ex.Message & StringResolver.Lookup(-2108056825) & ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
							Return False
						End Try
						scanFound = True
						segmentLength = 0
						_scanDataStart = offset
						' _scanDataStart is passed by reference and moved to the marker that ends
						' the entropy-coded data; offset itself is not advanced.
						SkipEntropyData(data, _scanDataStart, _restartInterval)
					Case &HC4 'Huffman table
						If Not ParseHuffmanTables(data, offset) Then Return False
						huffmanFound = True
					' SOI and EOI have no length field, so no bytes are skipped; EOI also ends the
					' walk.
					Case &HD8, &HD9
						segmentLength = 0
						If marker = &HD9 Then 'End of image
							Exit Do
						End If
					Case &HDD 'Restart interval
						' The interval value follows the two length bytes.
						_restartInterval = ReadWord(data, offset + 2)
						_restartCountdown = _restartInterval
						TraceLog.WriteToFile(StringResolver.Lookup(-2108056812), _restartInterval, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
					' These markers, and any marker not listed, are skipped by their segment
					' length.
					Case &HC1
					Case &HDC
					Case &HDE
					Case &HDF
					Case &HE0
				End Select

				offset += segmentLength
			Loop While Not scanFound

			' After the walk, a Huffman table is always required, a quantization table only when
			' the frame was baseline, and a scan in every case.
			If Not huffmanFound Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108056587), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
				Return False
			End If
			If Not quantFound Then
				If baselineFrame Then
					TraceLog.WriteToFile(StringResolver.Lookup(-2108056622), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
					Return False
				End If
			End If

			If Not scanFound Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108056647), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
				Return False
			End If

			' Component id 1 must have been declared, because WriteYCbCrPixels uses its factors as
			' the luma sampling.
			If _components(1)._horizontalFactor = 0 Or _components(1)._verticalFactor = 0 Then Return False

			Return True
		Catch ex As IndexOutOfRangeException
			Return False
		End Try
	End Function

	''' <summary>
	''' Parses the headers and then runs one FirstLine pass with no target frame. This advances
	''' through the entropy data without drawing and returns the resulting position.
	''' </summary>
	Friend Overrides Function ReadHeaders(ByVal data As Byte(), ByVal offset As Long) As Long
		_data = data
		_position = CInt(offset)

		If Not ParseMarkers(data, CInt(offset), data.Length) Then Return 0L

		' A limit of -1 means no byte limit, and rows = 1 bounds how far the pass goes.
		DecodeScan(Nothing, -1L, 1, False, False, CodecBase.DecodeFlags.FirstLine)

		Return _position
	End Function

	''' <summary>
	''' Turns a raw magnitude of a given bit size into a signed value. Codes below half the range
	''' are negative: with bits = 3 and value = 2, the result is 2 - 8 + 1 = -5, while value = 5
	''' stays 5.
	''' </summary>
	Private Function ExtendSign(ByVal value As Integer, ByVal bits As Integer) As Integer
		If value < 1 << (bits - 1) Then
			value = value + (-1 << bits) + 1
		End If
		Return value
	End Function

	''' <summary>
	''' Convert YCbCr planes to RGB
	''' With subsampling
	''' </summary>
	Private Sub WriteYCbCrPixels(ByVal hFactor As Integer, ByVal vFactor As Integer, ByVal mcuX As Integer, ByVal mcuY As Integer, ByVal width As Integer, ByVal height As Integer, ByVal image As Frame, ByVal sourceOffset As Long, ByVal flags As CodecBase.DecodeFlags)
		Dim value As Long
		Dim row, column, blockHeight, cropY As Integer
		' Converts one MCU from planes 1 (luma), 2 (Cb) and 3 (Cr) into RGB pixels. The MCU is
		' bhFactor * 8 by vFactor * 8 pixels, and chroma is read at one sample per factor step.
		Dim blockWidth As Integer = 8 * hFactor
		blockHeight = 8 * vFactor
		Dim y, x As Integer
		Dim draw As Boolean
		Dim cropX As Integer = 0
		' Crops MCUs that overhang the right or bottom edge. With width 100, an MCU at x = 96 and
		' a 16-wide block, cropX = 96 + 16 - 100 = 12, so only columns 0 to 3 are written.
		If mcuX > width - blockWidth Then
			cropX = mcuX + blockWidth - width
		End If
		cropY = 0
		If mcuY > height - blockHeight Then
			cropY = mcuY + blockHeight - height
		End If

		Dim chromaIndex, cr, cb As Integer
		Dim lumaPlane As Integer() = _planes(1)
		Dim crPlane As Integer() = _planes(3)
		Dim cbPlane As Integer() = _planes(2)

		' The progress report is given the MCU's top row and the number of rows about to be
		' written.
		ProgressReporter.Report(CLng(mcuY), CLng(blockHeight - cropY))
		For row = 0 To blockHeight - cropY - 1
			y = mcuY + row
			If y >= height Then Exit For
			Dim pixels As Frame.Pixel() = image.Pixels(y)
			Dim offsets As Integer() = image.Offsets(y)

			' Chroma planes are 8 samples wide. With factors 2x2, pixel row 5, column 9 reads luma
			' index 9 + 5 * 16 = 89 and chroma index 9 \ 2 + (5 \ 2) * 8 = 20.
			Dim chromaRow As Integer = (row \ vFactor) * 8
			Dim lumaRow As Integer = row * blockWidth

			For column = 0 To blockWidth - cropX - 1
				x = mcuX + column
				If x < width Then
					draw = True
					' FirstLine draws only the MCU's top row, Edges its top and bottom visible
					' rows, and Full every row. Any other flag throws.
					Select Case flags
						Case CodecBase.DecodeFlags.FirstLine
							draw = (row = 0)
						Case CodecBase.DecodeFlags.Edges
							draw = (row = 0 OrElse row = blockHeight - cropY - 1)
						Case CodecBase.DecodeFlags.Full
						Case Else
							Throw New Helpers.EngineException()
					End Select
					If draw Then
						' Luma is scaled by 8192 so that the integer chroma weights act as 13-bit
						' fixed-point factors. For example, luma 100 and Cr 140 (cr = 12) give
						' (819200 + 137820) >> 13 = 116 for red. Results are clamped to 0 to 255.
						Dim luma As Integer = lumaPlane(column + lumaRow) << 13
						chromaIndex = column \ hFactor + chromaRow
						cr = crPlane(chromaIndex) - 128
						cb = cbPlane(chromaIndex) - 128
						value = (luma + 11485 * cr) >> 13
						Dim pixel As Frame.Pixel
						If value < 0 Then
							pixel.Red = 0
						ElseIf value > 255 Then
							pixel.Red = 255
						Else
							pixel.Red = CUShort(value)
						End If
						value = (luma - 2818 * cb - 5850 * cr) >> 13
						If value < 0 Then
							pixel.Green = 0
						ElseIf value > 255 Then
							pixel.Green = 255
						Else
							pixel.Green = CUShort(value)
						End If
						value = (luma + 14516 * cb) >> 13
						If value < 0 Then
							pixel.Blue = 0
						ElseIf value > 255 Then
							pixel.Blue = 255
						Else
							pixel.Blue = CUShort(value)
						End If
						pixels(x) = pixel
					End If
					' The source offset is recorded for every visible pixel, including pixels that
					' the flags leave undrawn.
					offsets(x) = CInt(sourceOffset)
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Write lossless samples
	''' </summary>
	Private Sub WriteLosslessPixels(ByVal hFactor As Integer, ByVal vFactor As Integer, ByVal mcuX As Integer, ByVal mcuY As Integer, ByVal width As Integer, ByVal height As Integer, ByVal image As Frame, ByVal sourceOffset As Long)
		' Writes the single predicted sample held in slot 0 of planes 1, 2 and 3 to every pixel of
		' the hFactor by vFactor area, skipping pixels past the frame edges.
		Dim sample1 As Integer = _planes(1)(0)
		Dim column, row As Integer
		Dim sample2 As Integer = _planes(2)(0)
		Dim sample3 As Integer = _planes(3)(0)
		Dim i As Integer
		Dim maxPrecision, maxValue As Long
		Dim pixels As Frame.Pixel()
		' In Transformed mode with 2x2 factors, samples 2 and 3 are re-centered by 16384 and then
		' mixed with sample 1. The sign of sample 1 is dropped first.
		If _mode = DecodeMode.Transformed AndAlso hFactor = 2 AndAlso vFactor = 2 Then
			If sample1 < 0 Then
				sample1 = 0 - sample1
			End If
			sample2 -= 16384
			sample3 -= 16384

			' Both sums use sample 1 before it is rewritten. For example, 1000, 100 and -100 give
			' sum3 = 900, sum2 = 1100 and sample1 = (4096000 - 77800 + 204800) >> 12 = 1031.
			Dim sum3 As Integer = sample1 + sample3
			Dim sum2 As Integer = sample1 + sample2
			sample1 = ((sample1 << 12) - sample2 * 778 - (sample3 << 11)) >> 12
			sample3 = sum3
			sample2 = sum2
		End If

		' The clamp ceiling comes from the largest component precision: 8 bits gives 255 and 12
		' bits gives 4095.
		maxPrecision = 0
		For i = 0 To 4
			maxPrecision = Math.Max(maxPrecision, CLng(_components(i)._precision))
		Next
		maxValue = CLng(Math.Pow(2, maxPrecision) - 1)

		For row = 0 To vFactor - 1
			If mcuY + row < height Then
				ProgressReporter.Report(CLng(mcuY + row))
				pixels = image.Pixels(mcuY + row)

				For column = 0 To hFactor - 1
					If mcuX + column < width Then
						Dim clamped As Long
						clamped = 0
						If sample3 > maxValue Then
							clamped = maxValue
						ElseIf sample3 < 0 Then
							clamped = 0
						Else
							clamped = sample3
						End If
						' Sample 3 goes to red, sample 1 to green and sample 2 to blue.
						pixels(mcuX + column).Red = CUShort(clamped)
						clamped = 0
						If sample1 > maxValue Then
							clamped = maxValue
						ElseIf sample1 < 0 Then
							clamped = 0
						Else
							clamped = sample1
						End If
						pixels(mcuX + column).Green = CUShort(clamped)
						clamped = 0
						If sample2 > maxValue Then
							clamped = maxValue
						ElseIf sample2 < 0 Then
							clamped = 0
						Else
							clamped = sample2
						End If
						pixels(mcuX + column).Blue = CUShort(clamped)
						image.Offsets(mcuY + row)(mcuX + column) = CInt(sourceOffset)
					End If
				Next
			End If
		Next
	End Sub

	''' <summary>
	''' Decode one 8x8 block
	''' </summary>
	Private Sub DecodeBlock(ByVal index As Integer)
		' Huffman-decodes one 8x8 block for a component into its _coefficients buffer. The DC
		' value is predicted from the component's previous DC value, and the AC values are
		' run-length coded. Any bit-read failure, overflow or run past position 63 sets _hasError
		' and leaves the buffer partly written.
		Dim comp As Component = _components(index)
		Dim position As Integer
		Dim failed As Boolean = False
		Dim i, j As Integer
		Dim run As Byte
		Dim k As Integer

		' The first symbol, decoded with the component's _acTable, is the bit size of the DC
		' difference.
		Dim symbol As Integer = HuffmanDecoder.DecodeSymbol(comp._acTable, Me, failed)
		If failed Then
			_hasError = True
			Return
		End If
		Dim dcSize As Integer = symbol
		' A size of 0 means no difference, so the predictor is reused unchanged.
		If dcSize = 0 Then
			comp._coefficients(0) = CShort(comp._dcPredictor)
		Else
			Dim difference As Integer = CInt(ReadBits(dcSize, failed))
			If failed Then
				_hasError = True
				Return
			End If
			difference = ExtendSign(difference, dcSize)

			Try
				' CShort throws on overflow, so a DC value outside the Short range becomes a
				' decode error rather than a wrapped value.
				comp._coefficients(0) = CShort(CShort(difference) + comp._dcPredictor)
			Catch ex As OverflowException
				_hasError = True
				Return
			End Try

			comp._dcPredictor = comp._coefficients(0)
		End If

		If failed Then
			_hasError = True
			Return
		End If

		position = 1
		' Each symbol from _dcTable holds a zero run in its high nibble and a value size in its
		' low nibble; for example, 0x32 means three zeros and then a 2-bit value.
		While position <= 63
			symbol = HuffmanDecoder.DecodeSymbol(comp._dcTable, Me, failed)
			If failed Then
				_hasError = True
				Return
			End If
			Dim code As Integer = symbol
			Dim acSize As Byte = CByte(code And 15)
			run = CByte(code >> 4)
			Dim value As Short

			' A size of 0 with a run of 0 ends the block early. A size of 0 with a run of 15
			' writes 16 zeros.
			If acSize = 0 Then
				If run = 0 Then
					Exit While
				End If
				If run = 15 Then
					'Run of 16 zeros
					Dim start As Integer = position
					For i = start To position + 15
						If i >= comp._coefficients.Length Then Exit For
						comp._coefficients(i) = 0
					Next
					position += 16
				End If
			Else
				Dim first As Integer = position
				For j = first To position + run - 1
					If j >= comp._coefficients.Length Then Exit For
					comp._coefficients(j) = 0
				Next
				position += run
				' For example, a run of 5 at position 60 reaches 65, which is past the last
				' coefficient and is treated as an error.
				If position > 63 Then
					_hasError = True
					Return
				End If

				value = CShort(ReadBits(acSize, failed))
				If failed Then
					_hasError = True
					Return
				End If
				value = CShort(ExtendSign(value, acSize))

				comp._coefficients(position) = value
				position += 1
			End If
		End While
		' Positions after the last value written are zeroed, so the buffer never keeps
		' coefficients from an earlier block.
		Dim last As Integer = position
		For k = last To comp._coefficients.Length - 1
			comp._coefficients(k) = 0
		Next
	End Sub

	''' <summary>
	''' Decode one lossless sample
	''' </summary>
	Private Sub DecodeLosslessSample(ByVal index As Integer)
		' Decodes one lossless difference, adds it to the component's running predictor, and
		' leaves the result both as the new predictor and in slot 0 of the component's plane.
		Dim comp As Component = _components(index)
		Dim failed As Boolean = False
		Dim value As Integer = HuffmanDecoder.DecodeSymbol(comp._acTable, Me, failed)
		If failed Then
			_hasError = True
			Return
		End If
		Dim size As Integer = value
		If size = 0 Then
			value = 0
		Else
			Dim bits As Integer = CInt(ReadBits(size, failed))
			If failed Then
				_hasError = True
				Return
			End If
			value = ExtendSign(bits, size)
		End If
		' Each sample predicts the next, so samples must be decoded in stream order.
		value += comp._dcPredictor
		comp._dcPredictor = value
		_planes(index)(0) = value
	End Sub

	''' <summary>
	''' Decodes every block of one MCU for every present component. Blocks are taken row by row
	''' within a component and copied into coefficients(component, block), where block runs from 0
	''' to h*v-1.
	''' </summary>
	Private Sub DecodeMcu(ByVal coefficients As Short(,)())
		For index As Integer = 0 To 4
			If _components(index)._horizontalFactor <> 0 Then
				Dim block, row, column As Integer
				Dim hCount As Integer = CInt(_components(index)._horizontalFactor)
				Dim vCount As Integer = CInt(_components(index)._verticalFactor)
				block = 0
				For row = 0 To vCount - 1
					For column = 0 To hCount - 1
						DecodeBlock(index)
						If _hasError Then
							Return
						End If
						' Decoding stops when the component's quantization table was never loaded,
						' because TransformBlock would need it.
						If _quantTables(_components(index)._quantTableIndex) Is Nothing Then
							_hasError = True
							Return
						End If
						Array.Copy(_components(index)._coefficients, coefficients(index, block), 64)
						block += 1
					Next
				Next
			End If
		Next
	End Sub

	''' <summary>
	''' Decodes baseline MCUs row by row from the stored MCU position until rows is used up, the
	''' byte limit or end of data is reached, an error occurs, or a restart marker mismatches. It
	''' returns False on a restart mismatch, a stop-on-error, or a missing table. After an entropy
	''' error it returns whether _position is still within the limit.
	''' </summary>
	Private Function DecodeBaseline(ByVal image As Frame, ByVal limit As Long, ByVal rows As Integer, ByVal keepCheckpoint As Boolean, ByVal stopOnError As Boolean, ByVal flags As CodecBase.DecodeFlags) As Boolean
		Dim index, hFactor, i, vFactor, mcuHeight, mcuWidth, row, column As Integer
		Dim coefficients As Short(,)() = RentCoefficients(CInt(_cacheKey))
		Dim result As Boolean
		Dim block As Integer
		Try
			Dim blockSize As Integer = 8
			hFactor = 1
			vFactor = 1
			' The MCU size comes from the largest sampling factors among the components.
			For i = 0 To 4
				If _components(i) IsNot Nothing Then
					hFactor = CInt(Math.Max(CLng(_components(i)._horizontalFactor), CLng(hFactor)))
					vFactor = CInt(Math.Max(CLng(_components(i)._verticalFactor), CLng(vFactor)))
				End If
			Next
			mcuWidth = blockSize * hFactor
			mcuHeight = blockSize * vFactor

			' Partial MCUs are dropped by the integer division. For example, 100x50 with 16x16
			' MCUs gives (50 \ 16) * (100 \ 16) = 3 * 6 = 18.
			_mcuCount = CInt((CLng(_height) \ mcuHeight) * (CLng(_width) \ mcuWidth))

			' The row loop exits only once _mcuY passes lastRow. For example, starting at 0 with
			' rows = 1 and 16-row MCUs, rows 0 and 16 are decoded and 32 stops.
			Dim lastRow As Integer = _mcuY + rows * mcuHeight
			' The checkpoint is refreshed before every MCU, so it always holds the state from just
			' before the MCU being decoded.
			If keepCheckpoint Then
				If _checkpoint Is Nothing Then
					_checkpoint = Clone()
				Else
					CopyStateTo(_checkpoint)
				End If
			End If

			' Only the first row resumes at the stored _mcuX; later rows start at column 0.
			Dim first As Boolean = True
			result = True
			For _mcuY = _mcuY To CInt(_height - 1) Step mcuHeight
				If first Then
					first = False
				Else
					_mcuX = 0
				End If
				If keepCheckpoint Then
					CopyStateTo(_checkpoint)
				End If
				If _mcuY > lastRow OrElse _position >= _data.Length Then
					Exit For
				End If
				For _mcuX = _mcuX To CInt(_width - 1) Step mcuWidth
					' The offset where this MCU's data begins, stored per pixel by
					' WriteYCbCrPixels.
					Dim sourceOffset As Integer = _position
					Try
						If keepCheckpoint Then
							CopyStateTo(_checkpoint)
						End If
						DecodeMcu(coefficients)
						' No restart marker is expected after the final MCU of the image.
						Dim isLastMcu As Boolean = _mcuX + mcuWidth >= _width AndAlso Not (_mcuY + mcuHeight < _height)
						If _restartInterval > 0 AndAlso Not isLastMcu Then
							_restartCountdown -= 1
							If _restartCountdown = 0 Then
								' At a restart point, a byte other than FF within the data and the
								' limit is a mismatch. Reaching the end of the data just stops the
								' row.
								If _position < _data.Length AndAlso _position < limit AndAlso _data(_position) <> &HFF Then
									_restartMismatch = True
									result = False
									Exit For
								End If
								If _position >= _data.Length Then
									Exit For
								End If
								If _position + 1 >= _data.Length Then
									Exit For
								End If
								' Restart markers are D0 to D7. With _restartMarkerIndex = 3, only
								' FF D3 is accepted; the index then moves to 4, wrapping from 7
								' back to 0.
								If _data(_position + 1) - 208 <> _restartMarkerIndex Then
									_restartMismatch = True
									Exit For
								End If
								_position += 2
								_restartCountdown = _restartInterval
								_restartMarkerIndex = (_restartMarkerIndex + 1) Mod 8
								' After a restart marker, the base reader is reset and all DC
								' predictors return to 0.
								Reset()
								For Each item As Component In _components
									If item IsNot Nothing Then
										item._dcPredictor = 0
									End If
								Next
							End If
						End If
					Catch ex As DecodeException
						_hasError = True
					End Try

					' An error raised at or past the limit or the data end is cleared, so
					' truncated input is not reported as corrupt.
					If _position >= limit Or _position >= _data.Length Then
						_hasError = False
					End If

					' Each block is turned into samples at its place in the plane. With hFactor =
					' 2, the block at row 1, column 1 starts at 8 + 128 = 136, with a stride of
					' 16.
					If image IsNot Nothing Then
						For index = 0 To 4
							If _components(index)._horizontalFactor <> 0 Then
								hFactor = CInt(_components(index)._horizontalFactor)
								vFactor = CInt(_components(index)._verticalFactor)
								block = 0
								For row = 0 To vFactor - 1
									For column = 0 To hFactor - 1
										Dim stride As Integer = hFactor * 8
										Dim offset As Integer = column * 8 + row * 64 * hFactor
										If _quantTables(_components(index)._quantTableIndex) Is Nothing Then
											Return False
										End If
										TransformBlock(coefficients(index, block), _quantTables(_components(index)._quantTableIndex), _planes(index), offset, stride, CInt(flags))
										block += 1
									Next
								Next
							End If
						Next
						' Component 1's factors define the luma layout for the color conversion.
						WriteYCbCrPixels(CInt(_components(1)._horizontalFactor), CInt(_components(1)._verticalFactor), _mcuX, _mcuY, CInt(_width), CInt(_height), image, sourceOffset, flags)
					End If

					' With stopOnError, any error or mismatch ends the pass with False before the
					' error handling below runs.
					If stopOnError And (_hasError Or _restartMismatch) Then
						Return False
					End If
					If _hasError Then
						result = _position <= limit
						Exit For
					End If
					If _restartMismatch OrElse _position >= limit Then
						Exit For
					End If
				Next
				If _position >= limit OrElse _hasError OrElse _restartMismatch Then
					Exit For
				End If
			Next

			' _noData is set when the pass stops exactly at _scanDataStart.
			If _scanDataStart - _position = 0 Then
				_noData = True
			End If
		Finally
			' The coefficient set goes back to the cache even when the pass returns early or
			' throws.
			ReturnCoefficients(coefficients, CInt(_cacheKey))
		End Try
		Return result
	End Function

	''' <summary>
	''' Decodes one lossless MCU: h*v samples for every present component, in component order. Only
	''' the last sample of each component stays in its plane.
	''' </summary>
	Private Sub DecodeLosslessMcu()
		For index As Integer = 0 To 4
			If _components(index)._horizontalFactor <> 0 Then
				Dim row, column As Integer
				Dim hCount As Integer = CInt(_components(index)._horizontalFactor)
				For row = 0 To CInt(_components(index)._verticalFactor) - 1
					For column = 0 To hCount - 1
						DecodeLosslessSample(index)
						If _hasError Then
							Return
						End If
					Next
				Next
			End If
		Next
	End Sub

	''' <summary>
	''' Lossless counterpart of DecodeBaseline, with one sample per MCU cell rather than 8x8 blocks.
	''' Restart handling and checkpoints follow the same pattern, but failures return at once
	''' instead of ending a row.
	''' </summary>
	Private Function DecodeLossless(ByVal image As Frame, ByVal limit As Long, ByVal rows As Integer, ByVal keepCheckpoint As Boolean) As Boolean
		Dim i As Integer
		Dim comp As Component
		Dim hFactor, vFactor, mcuWidth, mcuHeight, j, k As Integer
		Dim sampleSize As Integer = 1
		hFactor = 1
		vFactor = 1
		For i = 0 To 4
			If _components(i) IsNot Nothing Then
				hFactor = CInt(Math.Max(CLng(_components(i)._horizontalFactor), CLng(hFactor)))
				vFactor = CInt(Math.Max(CLng(_components(i)._verticalFactor), CLng(vFactor)))
			End If
		Next
		' The MCU step is the largest sampling factor in pixels, so a 2x2 frame advances two
		' pixels each way.
		mcuWidth = sampleSize * hFactor
		mcuHeight = sampleSize * vFactor

		_mcuCount = CInt((CLng(_height) \ mcuHeight) * (CLng(_width) \ mcuWidth))

		Dim lastRow As Integer = _mcuY + rows * mcuHeight
		If keepCheckpoint Then
			If _checkpoint Is Nothing Then
				_checkpoint = Clone()
			Else
				CopyStateTo(_checkpoint)
			End If
		End If

		Dim first As Boolean = True
		For _mcuY = _mcuY To CInt(_height - 1) Step mcuHeight
			If first Then
				first = False
			Else
				_mcuX = 0
			End If
			If keepCheckpoint Then
				CopyStateTo(_checkpoint)
			End If
			If _mcuY > lastRow Then
				Exit For
			End If
			For _mcuX = _mcuX To CInt(_width - 1) Step mcuWidth
				Dim sourceOffset As Long = _position
				Try
					If keepCheckpoint Then
						CopyStateTo(_checkpoint)
					End If
					' At the start of each MCU row the predictor is reset: on row 0 to
					' 2^(precision - 1), which is 128 for 8 bits, and on later rows to the value
					' saved after the first MCU of the row above.
					If _mcuX = 0 Then
						For j = 0 To 4
							comp = _components(j)
							If comp._horizontalFactor <> 0 Then
								If _mcuY = 0 Then
									comp._dcPredictor = CInt(Math.Pow(2, comp._precision - 1))
								Else
									comp._dcPredictor = comp._savedDcPredictor
								End If
							End If
						Next
					End If
					DecodeLosslessMcu()
					' The predictor left by the row's first MCU is kept as the starting value for
					' the next row.
					If _mcuX = 0 Then
						For k = 0 To 4
							comp = _components(k)
							If comp._horizontalFactor <> 0 Then
								comp._savedDcPredictor = comp._dcPredictor
							End If
						Next
					End If
					Dim isLastMcu As Boolean = _mcuX + mcuWidth >= _width AndAlso Not (_mcuY + mcuHeight < _height)
					If _restartInterval > 0 AndAlso Not isLastMcu Then
						_restartCountdown -= 1
						If _restartCountdown = 0 Then
							' A non-FF byte within the limit fails the pass. Running out of data,
							' or missing the marker pair, returns True so that decoding can
							' continue when more data arrives.
							If _position < _data.Length AndAlso _position < limit AndAlso _data(_position) <> &HFF Then
								Return False
							End If
							If _position >= _data.Length OrElse _data(_position) <> &HFF Then
								Return True
							End If
							If _position + 1 >= _data.Length Then
								Return True
							End If
							If _data(_position + 1) - 208 <> _restartMarkerIndex Then
								_restartMismatch = True
								Return False
							End If
							_position += 2
							_restartCountdown = _restartInterval
							_restartMarkerIndex = (_restartMarkerIndex + 1) Mod 8
							Reset()
							For Each item As Component In _components
								If item IsNot Nothing Then
									' After a restart, the predictors return to the same
									' 2^(precision - 1) start value used on row 0.
									item._dcPredictor = CInt(Math.Pow(2, item._precision - 1))
								End If
							Next
						End If
					End If
				Catch ex As DecodeException
					' A DecodeException is an error only once the limit is reached; earlier, the
					' pass simply returns True.
					If _position >= limit Then
						_hasError = True
						Return False
					End If
					Return True
				End Try

				' After an entropy error, the pass returns True only if the position has reached
				' the limit.
				If _hasError Then
					Return _position >= limit
				End If
				If _restartMismatch Then
					Return False
				End If
				' The maximum factors across all components are passed as the pixel block size.
				If image IsNot Nothing Then
					WriteLosslessPixels(hFactor, vFactor, _mcuX, _mcuY, CInt(_width), CInt(_height), image, sourceOffset)
				End If
				If _position >= limit Then
					Exit For
				End If
			Next
			If _position >= limit Then
				Exit For
			End If
		Next

		If _scanDataStart - _position = 0 Then
			_noData = True
		End If
		Return True
	End Function

	''' <summary>
	''' Routes to the baseline or lossless loop according to the frame header. A negative limit
	''' means no limit, and the lossless loop ignores stopOnError and flags.
	''' </summary>
	Private Function DecodeScan(ByVal image As Frame, ByVal limit As Long, ByVal rows As Integer, ByVal keepCheckpoint As Boolean, ByVal stopOnError As Boolean, ByVal flags As CodecBase.DecodeFlags) As Boolean
		If limit < 0L Then
			limit = Long.MaxValue
		End If
		Dim result As Boolean
		If _entropyMode = EntropyMode.None Then
			result = False
		Else
			Select Case _entropyMode
				Case EntropyMode.Huffman
					result = DecodeBaseline(image, limit, rows, keepCheckpoint, stopOnError, flags)
				Case EntropyMode.Lossless
					result = DecodeLossless(image, limit, rows, keepCheckpoint)
				Case Else
					Throw New Helpers.EngineException()
			End Select
		End If
		Return result
	End Function

	''' <summary>
	''' Parses the headers, sizes the frame to the largest component precision and decodes up to
	''' 100000 MCU rows. It returns True once the headers parse; completeness is read through
	''' IsDecodable afterward.
	''' </summary>
	Friend Overrides Function Decode(ByVal data As Byte(), ByVal offset As Long, ByVal image As Frame, ByVal limit As Long, ByVal keepCheckpoint As Boolean, ByVal flags As CodecBase.DecodeFlags) As Boolean
		If _mode = DecodeMode.Transformed AndAlso image IsNot Nothing Then
			image.ColorMode = Frame.ColorSpace.Extended
		End If
		_data = data
		_position = CInt(offset)

		If Not ParseMarkers(data, _position, data.Length) Then Return False

		Dim precision As Integer = 0
		For index As Integer = 0 To 4
			precision = Math.Max(precision, _components(index)._precision)
		Next
		If image IsNot Nothing Then
			image.Allocate(CInt(_width), CInt(_height), precision)
		End If

		' The decode result is not checked here; failures show up in _hasError and
		' _restartMismatch.
		DecodeScan(image, limit, 100000, keepCheckpoint, False, flags)

		' The end position assumes a two-byte EOI at _position, which is confirmed just below.
		_endPosition = _position + 2
		If _position + 1 < _data.Length AndAlso _data(_position) = &HFF AndAlso _data(_position + 1) = &HD9 Then
			_endOfImage = True
		End If

		Return True
	End Function

	''' <summary>
	''' Resumes from the stored position and MCU coordinates over a possibly longer buffer. It stops
	''' at the first error, and the end of image is checked the same way as in Decode.
	''' </summary>
	Friend Overrides Function ContinueDecode(ByVal data As Byte(), ByVal image As Frame, ByVal limit As Long, ByVal keepCheckpoint As Boolean, ByVal rows As Integer, ByVal flags As CodecBase.DecodeFlags) As Boolean
		ProgressReporter.Reset()
		_data = data

		If Not DecodeScan(image, limit, rows, keepCheckpoint, True, flags) Then Return False

		_endPosition = _position + 2
		If _position + 1 < _data.Length AndAlso _data(_position) = &HFF AndAlso _data(_position + 1) = &HD9 Then
			_endOfImage = True
		End If

		Return True
	End Function

	''' <summary>
	''' Returns the planes and components to their pools. A decoder cannot decode again afterward,
	''' since its planes are cleared.
	''' </summary>
	Friend Overrides Sub Release()
		MyBase.Release()
		For index As Integer = 0 To 4
			_arrayPool.[Return](_planes(index), _cacheKey <> 0L)
			_planes(index) = Nothing
			Component._componentPool.[Return](_components(index))
		Next
	End Sub

	''' <summary>
	''' Skip entropy-coded data up to the next marker
	''' </summary>
	Private Shared Sub SkipEntropyData(ByVal data As Byte(), ByRef position As Integer, ByVal restartInterval As Integer)
		' Advances position to the first marker that is not FF 00 byte stuffing and not, when a
		' restart interval is set, a restart marker D0 to D7. It stops at the last byte when no
		' such marker exists.
		Do
			Do While position < data.Length AndAlso data(position) <> &HFF
				position += 1
			Loop
			If position + 1 >= data.Length Then
				Exit Do
			End If
			' FF 00 is a stuffed data byte, not a marker.
			If data(position + 1) = 0 Then
				position += 2
			Else
				If restartInterval <= 0 OrElse data(position + 1) < &HD0 OrElse data(position + 1) > &HD7 Then
					Exit Do
				End If
				position += 2
			End If
		Loop
	End Sub

	''' <summary>
	''' Walks the markers from the start of data and returns the JPEG's byte length. It returns 0
	''' for input that is not a JPEG, for a progressive frame, or when the needed tables are
	''' missing. The data must hold at least three bytes.
	''' </summary>
	Friend Shared Function GetEmbeddedLength(ByVal data As Byte()) As Long
		Dim markerStart As Long
		Dim position As Integer
		Dim result As Long
		If data(0) <> &HFF Then
			result = 0L
		ElseIf data(1) <> &HD8 Then
			result = 0L
		ElseIf data(2) <> &HFF Then
			result = 0L
		Else
			result = 1024L
			Dim segmentLength As Integer
			Dim hasHuffman, hasQuant, hasLossless As Boolean
			Dim restartInterval, marker As Integer
			Dim done As Boolean = False
			hasHuffman = False
			hasQuant = False
			hasLossless = False
			position = 0
			restartInterval = -1
			' The walk ends at EOI, at a non-marker byte, or at the end of the data.
			While Not done AndAlso position < data.Length
				' A byte that is not FF where a marker should be returns the offset of the last
				' marker seen.
				If data(position) <> &HFF Then
					Return markerStart
				End If
				Do While position < data.Length AndAlso data(position) = &HFF
					position += 1
				Loop
				If position >= data.Length Then
					Return position
				End If
				' markerStart is the last FF before the marker code.
				markerStart = position - 1
				marker = data(position)
				position += 1
				If position >= data.Length Then
					Return position
				End If
				segmentLength = ReadWord(data, position)
				Select Case marker
					Case &HC2
						Return 0L
					Case &HC3
						hasLossless = True
					Case &HDB
						hasQuant = True
					Case &HDA
						SkipEntropyData(data, position, restartInterval)
						segmentLength = 0
					Case &HC4
						hasHuffman = True
					Case &HD8
						segmentLength = 0
					' EOI returns the offset just past the D9 byte; for example, FF D9 at 500 and
					' 501 gives 502.
					Case &HD9
						Return position
					Case &HDD
						restartInterval = ReadWord(data, position + 2)
					Case &HC0
					Case &HC1
					Case &HDC
					Case &HDE
					Case &HDF
					Case &HE0
					Case &HE1
				End Select
				position += segmentLength
			End While
			' Valid data needs a quantization table plus either a Huffman table or a lossless
			' frame; otherwise 0 is returned.
			If (Not hasHuffman And Not hasLossless) Or Not hasQuant Then
				result = 0L
			Else
				result = Math.Min(position, data.Length)
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' Same walk as GetEmbeddedLength, started at offset, with every length measured from offset.
	''' </summary>
	Friend Shared Function GetImageLength(ByVal data As Byte(), ByVal offset As Long) As Long
		Dim position As Integer
		Dim result As Long
		If data(CInt(offset)) <> &HFF Then
			result = 0L
		ElseIf data(CInt(offset + 1)) <> &HD8 Then
			result = 0L
		ElseIf data(CInt(offset + 2)) <> &HFF Then
			result = 0L
		Else
			Dim segmentLength As Integer
			Dim hasHuffman, hasQuant, hasLossless As Boolean
			Dim restartInterval As Integer
			Dim markerStart As Long
			Dim marker As Integer
			Dim done As Boolean = False
			hasHuffman = False
			hasQuant = False
			hasLossless = False
			position = CInt(offset)
			restartInterval = -1
			markerStart = position
			While Not done AndAlso position < data.Length
				If data(position) <> &HFF Then
					' A stray byte ends the image at the last marker seen, relative to offset.
					Return markerStart - offset
				End If
				Do While position < data.Length AndAlso data(position) = &HFF
					position += 1
				Loop
				If position >= data.Length Then
					Return position - offset
				End If
				markerStart = position - 1
				marker = data(position)
				position += 1
				If position >= data.Length Then
					Return position - offset
				End If
				segmentLength = ReadWord(data, position)
				Select Case marker
					Case &HC2
						Return 0L
					Case &HC3
						hasLossless = True
					Case &HDB
						hasQuant = True
					Case &HDA
						SkipEntropyData(data, position, restartInterval)
						segmentLength = 0
					Case &HC4
						hasHuffman = True
					Case &HD8
						segmentLength = 0
					Case &HD9
						Return position - offset
					Case &HDD
						restartInterval = ReadWord(data, position + 2)
					Case &HC0
					Case &HC1
					Case &HDC
					Case &HDE
					Case &HDF
					Case &HE0
					Case &HE1
				End Select
				position += segmentLength
			End While
			If (Not hasHuffman And Not hasLossless) Or Not hasQuant Then
				result = 0L
			Else
				' The result is capped at the bytes available after offset.
				result = Math.Min(position - offset, data.Length - offset)
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' Gives the expected next restart marker number, 0 to 7, or -1 when no interval is set.
	''' </summary>
	Friend Overrides ReadOnly Property CurrentRestartMarker As Integer
		Get
			If _restartInterval < 1 Then
				Return -1
			End If
			Return _restartMarkerIndex
		End Get
	End Property

	''' <summary>
	''' Rents one coefficient set of five components by four blocks by 64 values from the keyed
	''' cache, or builds a new one. Four blocks is the most a 2x2 component needs.
	''' </summary>
	Private Shared Function RentCoefficients(ByVal key As Integer) As Short(,)()
		Dim i, j As Integer
		Dim result, blocks As Short(,)()
		Dim cached As Short(,)() = Nothing
		If _coefficientCache.TryTake(cached, key) Then
			result = cached
		Else
			blocks = New Short(4, 3)() {}
			For i = 0 To 4
				For j = 0 To 3
					blocks(i, j) = New Short(63) {}
				Next
			Next
			result = blocks
		End If
		Return result
	End Function

	''' <summary>
	''' Hands the set back to the cache under the same key it was rented with.
	''' </summary>
	Private Shared Sub ReturnCoefficients(ByVal blocks As Short(,)(), ByVal key As Integer)
		_coefficientCache.Add(blocks, key)
	End Sub

	''' <summary>
	''' Always reports None.
	''' </summary>
	Friend Overrides ReadOnly Property Status As CodecBase.DecodeStatus
		Get
			Return CodecBase.DecodeStatus.None
		End Get
	End Property

	''' <summary>
	''' Image component
	''' </summary>
	Friend NotInheritable Class Component
		Implements IResettable, CacheItem

		''' <summary>
		''' Sampling factors, 1 or 2 once a frame header is parsed. A horizontal factor of 0 marks a
		''' component absent from the frame.
		''' </summary>
		Friend _horizontalFactor As UInteger
		Friend _verticalFactor As UInteger
		''' <summary>
		''' Slot in _quantTables used by this component.
		''' </summary>
		Friend _quantTableIndex As Integer
		''' <summary>
		''' _dcTable and _acTable are set by ParseScanHeader from the class 1 and class 0 arrays
		''' respectively.
		''' </summary>
		Friend _dcTable As HuffmanDecoder
		Friend _acTable As HuffmanDecoder
		''' <summary>
		''' A 64-entry buffer reused for each block the component decodes.
		''' </summary>
		Friend _coefficients As Short()
		''' <summary>
		''' Running DC value for baseline, or the running sample value for lossless.
		''' </summary>
		Friend _dcPredictor As Integer
		''' <summary>
		''' Lossless only: the predictor after a row's first MCU, used to start the next row.
		''' </summary>
		Friend _savedDcPredictor As Integer
		Friend _precision As Integer
		''' <summary>
		''' Pool shared by all decoders; the constructor rents from it and Release returns to it.
		''' </summary>
		Friend Shared _componentPool As ObjectPool(Of Component) = New ObjectPool(Of Component)(StringResolver.Lookup(-2108057533))

		''' <summary>
		''' The coefficient buffer is made once and kept across resets.
		''' </summary>
		Public Sub New()
			_coefficients = New Short(63) {}
		End Sub

		''' <summary>
		''' Clears every field except the coefficient buffer, which returns the component to the
		''' absent state.
		''' </summary>
		Friend Sub ResetState()
			_horizontalFactor = 0UI
			_verticalFactor = 0UI
			_quantTableIndex = 0
			_dcTable = Nothing
			_acTable = Nothing
			_dcPredictor = 0
			_savedDcPredictor = 0
			_precision = 0
		End Sub

		''' <summary>
		''' Copies decode state but not the coefficient buffer; the Huffman decoders are shared by
		''' reference.
		''' </summary>
		Friend Sub CopyStateTo(ByVal target As Component)
			target._horizontalFactor = _horizontalFactor
			target._verticalFactor = _verticalFactor
			target._quantTableIndex = _quantTableIndex
			target._dcTable = _dcTable
			target._acTable = _acTable
			target._dcPredictor = _dcPredictor
			target._savedDcPredictor = _savedDcPredictor
			target._precision = _precision
		End Sub

		''' <summary>
		''' A new component with this component's state and its own empty coefficient buffer.
		''' </summary>
		Friend Function CloneComponent() As Component
			Dim copy As New Component()
			CopyStateTo(copy)
			Return copy
		End Function

		''' <summary>
		''' Writes the table values separated by hyphens, or a placeholder text when the table is
		''' Nothing.
		''' </summary>
		Private Sub AppendTable(ByVal table As UShort(), ByVal builder As StringBuilder)
			If table Is Nothing Then
				builder.Append(StringResolver.Lookup(-2108057514))
				Return
			End If
			For i As Integer = 0 To table.Length - 1
				If i <> 0 Then
					builder.Append("-"c)
				End If
				builder.AppendFormat(StringResolver.Lookup(-2108057511), table(i))
			Next
		End Sub

		''' <summary>
		''' Lists precision, sampling factors and table index, then both code tables. Both Huffman
		''' decoders must be set.
		''' </summary>
		Public Overrides Function ToString() As String
			Dim builder As New StringBuilder(2048)
			builder.AppendLine()
			builder.AppendFormat(StringResolver.Lookup(-2108057554), New Object() {_precision, _horizontalFactor, _verticalFactor, _quantTableIndex})
			builder.AppendLine()
			AppendTable(_dcTable._codeTable, builder)
			builder.AppendLine()
			AppendTable(_acTable._codeTable, builder)
			builder.AppendLine()
			Return builder.ToString()
		End Function

		''' <summary>
		''' Called through IResettable, for example by the pool, to clear the state.
		''' </summary>
		Private Sub Reset() Implements IResettable.Reset
			ResetState()
		End Sub

		Private Sub Prepare() Implements IResettable.RefreshFromPool
		End Sub

		''' <summary>
		''' Fixed size reported through CacheItem.
		''' </summary>
		Private Function EstimatedSize() As Long Implements CacheItem.GetByteSize
			Return 184L
		End Function
	End Class

	''' <summary>
	''' Caught by the decode loops at the MCU level and turned into _hasError or an early return.
	''' </summary>
	<Serializable>
	Private NotInheritable Class DecodeException
		Inherits Exception

		Public Sub New()
		End Sub
	End Class
End Class
