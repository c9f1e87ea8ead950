' Paints a block map of one file entry into a WriteableBitmap sized to DrawCanvas. The canvas is
' split into 4×4-pixel cells, each standing for an equal run of 512-byte sectors. Each cell's
' color comes from the entry's bad-block marks or, when it has none, from its validation result.
' NotifyImageChanged stores the folder and index that resizes and SetCurrentModel redraw from.
' OnRefreshRequested clears these and the image, so nothing is drawn until another entry is shown.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace Views
Partial Public NotInheritable Class PixelGridView
	Inherits UserControl

#Region "Fields"

	Friend _containerWindow As ExtractWindow
	Private _primaryModel As GridModel
	Private _secondaryModel As GridModel
	Private _group As ArchiveFolder
	Private _groupIndex As Integer
	''' <summary>
	''' Set to every marking mode by NotifyImageChanged and to None on refresh; read only through
	''' GetCurrentModel.
	''' </summary>
	Private _currentModel As GridModel

	Private Shared _labels As String() = New String() {
		StringResolver.Lookup(-2108045421),
		StringResolver.Lookup(-2108045723),
		StringResolver.Lookup(-2108045717),
		StringResolver.Lookup(-2108045755),
		StringResolver.Lookup(-2108045752),
		StringResolver.Lookup(-2108045741),
		StringResolver.Lookup(-2108045790),
		StringResolver.Lookup(-2108045771),
		StringResolver.Lookup(-2108045761),
		StringResolver.Lookup(-2108045822),
		StringResolver.Lookup(-2108045804),
		StringResolver.Lookup(-2108045793),
		StringResolver.Lookup(-2108045598)
	}

#End Region 'Fields

#Region "Constructors"

	Public Sub New()
		InitializeComponent()
	End Sub

#End Region 'Constructors

#Region "Methods"

	Public Function GetPrimaryModel() As GridModel
		Return _primaryModel
	End Function

	''' <summary>
	''' Copies the two theme brush colors, channel by channel, into InputBox's System.Drawing
	''' colors; a resource that is missing or not a SolidColorBrush leaves that color as it was.
	''' </summary>
	Private Sub ApplyThemeColors()
		Dim backBrush As SolidColorBrush = TryCast(Me.TryFindResource(StringResolver.Lookup(-2108045620)), SolidColorBrush)
		Dim foreBrush As SolidColorBrush = TryCast(Me.TryFindResource(StringResolver.Lookup(-2108045663)), SolidColorBrush)
		If backBrush IsNot Nothing Then
			InputBox.BackColor = System.Drawing.Color.FromArgb(backBrush.Color.A, backBrush.Color.R, backBrush.Color.G, backBrush.Color.B)
		End If
		If foreBrush IsNot Nothing Then
			InputBox.ForeColor = System.Drawing.Color.FromArgb(foreBrush.Color.A, foreBrush.Color.R, foreBrush.Color.G, foreBrush.Color.B)
		End If
	End Sub

	Public Function GetCurrentModel() As GridModel
		Return _currentModel
	End Function

	Private Sub DrawMap(selection As ArchiveFolder, index As Integer)
		Dim bitmap As WriteableBitmap
		Dim cellIndex As Long
		Dim colors As Integer()
		Dim cellColor As Integer
		Dim file As FileEntry = selection.GetEntry(index)
		Dim markIndex, pixelIndex As Integer
		Dim cellCount As Long
		Dim currentColor As Integer
		Dim columns As Long
		Dim i As Integer
		Dim firstSector, markSector As Long
		Dim x As Integer
		Dim rowStart0, rowStart1 As IntPtr
		' Sizes are taken one pixel under the canvas and then split into 4-pixel cells: a canvas
		' 801 wide and 401 high gives 800×400 pixels, 200 columns, 100 rows and 20000 cells.
		Dim mapHeight As Integer = CInt(DrawCanvas.ActualHeight - 1)
		Dim mapWidth As Integer = CInt(DrawCanvas.ActualWidth - 1)
		Dim rows As Long = mapHeight \ 4
		columns = mapWidth \ 4
		Dim sectorCount, sectorsPerCell As Long
		Dim lastSector As Long
		Dim markState As BitSymbol
		Dim column, row, offset0, offset1, offset2 As Integer
		Dim dpiX, dpiY As Double

		' When either count is zero nothing is drawn and the previous image stays.
		If Not (rows = 0 Or columns = 0) Then
			cellCount = rows * columns
			colors = New Integer(CInt(cellCount - 1)) {}
			' sectorCount is the entry size in 512-byte sectors, and sectorsPerCell shares them
			' over the cells; cells starting past the last sector get ForegroundColor below.
			sectorCount = SizeFormatter.AlignUp(file.GetSize(), 512L) \ 512L
			sectorsPerCell = SizeFormatter.AlignUp(sectorCount, cellCount) \ cellCount

			' Without marks every cell gets one color: BorderColor for a Good validation result,
			' HeaderColor otherwise.
			If file.BadBlocks Is Nothing Then
				For i = 0 To colors.Length - 1
					colors(i) = If(file.GetValidationState() = MediaFileChecker.CheckResult.Good, ThemeColors.BorderColor, ThemeColors.HeaderColor)
				Next
			Else
				' Marks are walked once in step with the cells. Each mark sets the state in force
				' from its sector on, so currentColor carries into later cells until the next
				' mark. The Trace.Assert expects the marks in ascending sector order.
				currentColor = ThemeColors.BorderColor
				markIndex = 0
				For cellIndex = 0 To cellCount - 1
					firstSector = cellIndex * sectorsPerCell
					lastSector = firstSector + sectorsPerCell - 1
					If firstSector >= sectorCount Then
						colors(CInt(cellIndex)) = ThemeColors.ForegroundColor
					ElseIf markIndex >= file.BadBlocks.Length Then
						colors(CInt(cellIndex)) = currentColor
					Else
						colors(CInt(cellIndex)) = currentColor
						Do
							' Each value holds the sector above bit 0 and the state in bit 0, so a
							' value of 5 means sector 2, Bad.
							markSector = file.BadBlocks(markIndex) >> 1
							markState = CType(file.BadBlocks(markIndex) And 1, BitSymbol)
							If markSector > lastSector Then
								Exit Do
							End If
							Trace.Assert(markSector >= firstSector)
							currentColor = If(markState = BitSymbol.Good, ThemeColors.BorderColor, ThemeColors.HeaderColor)
							' A mark on the cell's first sector sets its color outright, while a
							' later mark inside the cell only replaces BorderColor, so any Bad
							' state in a cell wins. With 4 sectors per cell and marks 0 (sector 0,
							' Good) and 5 (sector 2, Bad), cell 0 ends HeaderColor and cell 1
							' starts HeaderColor.
							If markSector = firstSector Then
								colors(CInt(cellIndex)) = currentColor
							ElseIf colors(CInt(cellIndex)) = ThemeColors.BorderColor Then
								colors(CInt(cellIndex)) = currentColor
							End If
							markIndex += 1
						Loop While markIndex < file.BadBlocks.Length
					End If
				Next
			End If

			SizeFormatter.GetDpi(dpiX, dpiY)
			' Bgr32 uses 4 bytes per pixel, which is why the byte offsets below use x * 4.
			bitmap = New WriteableBitmap(mapWidth, mapHeight, dpiX, dpiY, PixelFormats.Bgr32, Nothing)
			OutputImage.Source = bitmap
			' The back buffer is written only between Lock and Unlock, and the whole area is
			' marked dirty before Unlock so that the new pixels are shown.
			bitmap.Lock()
			' Each cell fills the top-left 3×3 pixels of its 4×4 block, leaving a one-pixel gap to
			' its right and below. With 200 columns, cell 205 is column 5, row 1, so it starts at
			' pixel (20, 4), which is byte 4 × stride + 80.
			For pixelIndex = 0 To CInt(cellCount - 1)
				column = CInt(pixelIndex Mod columns)
				row = CInt(pixelIndex \ columns)
				cellColor = colors(pixelIndex)
				Dim top As Integer = 4 * row
				offset0 = (top + 0) * bitmap.BackBufferStride
				offset1 = (top + 1) * bitmap.BackBufferStride
				offset2 = (top + 2) * bitmap.BackBufferStride
				x = 4 * column
				rowStart0 = IntPtr.Add(bitmap.BackBuffer, offset0 + x * 4)
				rowStart1 = IntPtr.Add(bitmap.BackBuffer, offset1 + x * 4)
				Dim rowStart2 As IntPtr = IntPtr.Add(bitmap.BackBuffer, offset2 + x * 4)
				Marshal.WriteInt32(rowStart0 + 0, cellColor)
				Marshal.WriteInt32(rowStart0 + 4, cellColor)
				Marshal.WriteInt32(rowStart0 + 8, cellColor)
				Marshal.WriteInt32(rowStart1 + 0, cellColor)
				Marshal.WriteInt32(rowStart1 + 4, cellColor)
				Marshal.WriteInt32(rowStart1 + 8, cellColor)
				Marshal.WriteInt32(rowStart2 + 0, cellColor)
				Marshal.WriteInt32(rowStart2 + 4, cellColor)
				Marshal.WriteInt32(rowStart2 + 8, cellColor)
			Next
			bitmap.AddDirtyRect(New Int32Rect(0, 0, CInt(bitmap.Width), CInt(bitmap.Height)))
			bitmap.Unlock()
		End If
	End Sub

	Private Sub DrawCanvas_SizeChanged(sender As Object, e As SizeChangedEventArgs)
		' The other methods also call this with Nothing arguments. It skips drawing until an entry
		' is set and while the canvas has no size.
		If _group IsNot Nothing AndAlso DrawCanvas.ActualHeight <> 0 AndAlso DrawCanvas.ActualWidth <> 0 Then
			DrawMap(_group, _groupIndex)
		End If
	End Sub

	''' <summary>
	''' The marking mode a ribbon toggle picked; the map is drawn again.
	''' </summary>
	Public Sub SetCurrentModel(model As GridModel)
		_primaryModel = model
		DrawCanvas_SizeChanged(Nothing, Nothing)
	End Sub

	''' <summary>
	''' Shows a version's map; every marking mode can be picked for it.
	''' </summary>
	Friend Sub NotifyImageChanged(group As ArchiveFolder, index As Integer)
		_group = group
		_groupIndex = index
		' The Or gives 15; MarkFiltered is left out.
		_currentModel = GridModel.MarkNone Or GridModel.MarkAll Or GridModel.MarkNotUsed Or GridModel.MarkJustUsed
		DrawCanvas_SizeChanged(Nothing, Nothing)
	End Sub

	''' <summary>
	''' Clears the map until the next version is shown.
	''' </summary>
	Public Sub OnRefreshRequested()
		_group = Nothing
		_currentModel = GridModel.None
		OutputImage.Source = Nothing
	End Sub

#End Region 'Methods

	<Flags>
	Public Enum GridModel
		None = 0
		MarkNone = 1
		MarkAll = 2
		MarkNotUsed = 4
		MarkJustUsed = 8
		MarkFiltered = 16
	End Enum

	''' <summary>
	''' The state a bad-block mark starts: bit 0 of each BadBlocks value, the sector in the bits above.
	''' </summary>
	Friend Enum BitSymbol
		Good = 0
		Bad = 1
	End Enum

End Class
End Namespace
