' Sets up per-device scan state, then provides two groups of helpers: one grows or shifts block
' extents into free space next to them, and one rebuilds a striped layout (which device and offset
' serve each column) from observed runs. For extents, BuildFreeMaps gathers the occupancy of every
' other block, ComputeForwardGap and ComputeBackwardGap measure free space before the start or
' after the end, rounded down to whole units from ComputeStripeGeometry, and MoveNodeBackward,
' MoveNodeForward and CompactNodes apply those amounts. For layouts, PlanLayout gives each column
' a first run, EnumerateLayouts expands every distinct-device assignment, and ScoreCandidate
' measures how far each one keeps predicting later runs. Positions advance 16 per data column and
' device offsets 128 per stripe row.
Option Explicit On
Option Strict On
Option Compare Binary

Imports System.Buffers
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Security
Imports Microsoft.Win32.SafeHandles

Partial Public NotInheritable Class BlockMerger
	Inherits Base
	Implements IScanner
	
	''' <summary>
	''' Besides setting shared defaults, asserts that the low 32 bits of four hash and checksum
	''' routines, run over a zero-filled and a 0xFF-filled 4096-byte buffer, equal fixed constants,
	''' so a broken native routine trips an assertion when the type is first used.
	''' </summary>
	Shared Sub New()
		DefaultOptions = New ScanOptions
		SectorSizes = New Long() {512L, 1024L, 2048L, 4096L, 8192L, 16384L, 32768L, 65536L, 131072L, 262144L, 524288L, 1048576L}
		
		Dim newBuffer1 As Byte() = New Byte(4095) {}
		Dim newBuffer2 As Byte() = New Byte(4095) {}
		For a As Integer = 0 To 4095
			newBuffer2(a) = &HFF
		Next
		' The mask, shift left by 32 and arithmetic shift right by 32 keep the low 32 bits of the
		' 64-bit result as a signed value, so it can be compared to a negative Integer constant.
		Trace.Assert(853064667 = CInt((CLng(NativeCrypto.Xxh64(newBuffer1, 0, newBuffer1.Length, 0UL) And &HFFFFFFFFUL) << 32) >> 32))
		Trace.Assert(1115828767 = CInt((CLng(NativeCrypto.Xxh64(newBuffer2, 0, newBuffer2.Length, 0UL) And &HFFFFFFFFUL) << 32) >> 32))
		Trace.Assert(-1297317971 = CInt((CLng(Sha256Native.SHA256LoLe(newBuffer1, CUInt(0), CUInt(newBuffer1.Length)) And &HFFFFFFFFUL) << 32) >> 32))
		Trace.Assert(-1014072588 = CInt((CLng(Sha256Native.SHA256LoLe(newBuffer2, CUInt(0), CUInt(newBuffer2.Length)) And &HFFFFFFFFUL) << 32) >> 32))
		Trace.Assert(-1830916504 = CInt((CLng(Checksum64.Compute(newBuffer1, 0, newBuffer1.Length) And &HFFFFFFFFUL) << 32) >> 32))
		Trace.Assert(-1798167778 = CInt((CLng(Checksum64.Compute(newBuffer2, 0, newBuffer2.Length) And &HFFFFFFFFUL) << 32) >> 32))
		Trace.Assert(-1728495223 = CInt((CLng(NativeCrc.Crc32cAppend(0UI, newBuffer1, 0, newBuffer1.Length) And &HFFFFFFFFUL) << 32) >> 32))
		Trace.Assert(633470483 = CInt((CLng(NativeCrc.Crc32cAppend(0UI, newBuffer2, 0, newBuffer2.Length) And &HFFFFFFFFUL) << 32) >> 32))
	End Sub
	
	Public Sub New(ByVal host As HostContext, ByVal drives As StorageDevice2())
		MyBase.New(host, drives)
		
		_checksumRecords = New PagedSwapArray(Of ChecksumRecord)(-1) {}
		_headerCache = New BlockHeader(1048575) {}
		_pendingOffsets = New List(Of Long)
		_listPool = New ObjectPool(Of CountedList(Of Long))(StringResolver.Lookup(-2108091225))
		_geometries = New ConcurrentDictionary(Of Guid, ArrayGeometry)
		
		Dim sectionName As String = StringResolver.Lookup(-2108090962)
		Dim keyName As String = StringResolver.Lookup(-2108091223)
		Dim defaultText As String = StringResolver.Lookup(-2108067374)
		Dim settingText As String = defaultText
		' The settings dictionaries are read under the cache's SyncRoot lock; a missing section or
		' key leaves the default text in place.
		SyncLock SettingsCache.SyncRoot
			Dim section As Dictionary(Of String, String) = Nothing
			Dim value As String = Nothing
			If SettingsCache.Sections.TryGetValue(sectionName, section) AndAlso section.TryGetValue(keyName, value) Then
				settingText = value
			End If
		End SyncLock
		' True only when the stored text equals this one resolved string; any other text leaves
		' strict mode off.
		_strictMode = (settingText = StringResolver.Lookup(-2108067366))
		
		sectionName = StringResolver.Lookup(-2108090962)
		keyName = StringResolver.Lookup(-2108091207)
		defaultText = StringResolver.Lookup(-2108067374)
		settingText = defaultText
		SyncLock SettingsCache.SyncRoot
			Dim section As Dictionary(Of String, String) = Nothing
			Dim value As String = Nothing
			If SettingsCache.Sections.TryGetValue(sectionName, section) AndAlso section.TryGetValue(keyName, value) Then
				settingText = value
			End If
		End SyncLock
		' Same lookup pattern as above, in the same section under a different key, and it decides
		' whether per-device checksum records are allocated below.
		_trackChecksums = (settingText = StringResolver.Lookup(-2108067366))
		
		' Diagnostics come on when the configuration flag is set or the action file loader
		' reported a load failure.
		_diagnostics = Configuration2.IsSet(StringResolver.Lookup(-2108091250)) Or ActionFileLoader._loadFailed
		Dim rootFolder As New Views.FolderNode(Me)
		rootFolder.SetName(StringResolver.Lookup(-2108085272))
		_rootFolder = rootFolder
		_chunkMapLevel = Levels.ChunkMap.Detailed
		_fileSystemType = TimeConversion.FileSystemType.BTRFS
		_sectionName = StringResolver.Lookup(-2108090962)
		_started = False
		_completed = False
		_lockHandle = New SizeFormatter.LockHandle
		_occupancy = New OccupancyMap(-1) {}
		_scanMode = ScanMode.None
		_extentTree = New ExtentTree
		_runTable = New RunTable
		_itemHeaders = New List(Of ItemHeader)
		_dirIndexHeader = New DirIndexHeader
		_blockLayout = New BlockLayout
		_extentItemHeader = New ExtentItemHeader
		_extentRecordSets = New HashSet(Of List(Of ExtentRecord))
		_chunkItemHeader = New ChunkItemHeader
		_moveStats = New MoveStats
		_allocator = New Allocator
		_blockHeaders = New BlockHeader(-1) {}
		_deviceIds = New List(Of Guid)
		_levelFlags = New Boolean(128) {}
		_scratch = New Byte(-1) {}
		_validMask = New Boolean(-1) {}
		_pageBuffer = New Byte(65535) {}
		_bytesProcessed = 0
		_bytesTotal = 0
		
		Dim deviceCount As Integer = drives.Length
		' Replaces the empty map from above with one OccupancyMap per device, indexed like the
		' drives array.
		_occupancy = New OccupancyMap(deviceCount - 1) {}
		For deviceIndex As Integer = 0 To deviceCount - 1
			_occupancy(deviceIndex) = New OccupancyMap
			For page As Integer = 0 To 262143
				' Of the 262144 page slots, only those whose index is a multiple of 8 get an
				' eight-element ULong array here, which is 32768 arrays per device; the other
				' slots stay as the OccupancyMap created them.
				If (page And 7) = 0 Then _occupancy(deviceIndex).Pages(page) = New ULong(7) {}
			Next
		Next
		
		' Without checksum tracking, _checksumRecords stays the empty array created at the start
		' of the constructor.
		If _trackChecksums Then
			_checksumRecords = New PagedSwapArray(Of ChecksumRecord)(drives.Length - 1) {}
			For deviceIndex As Integer = 0 To drives.Length - 1
				_checksumRecords(deviceIndex) = New PagedSwapArray(Of ChecksumRecord)
			Next
		End If
	End Sub
	
	
	''' <summary>
	''' Collects the ranges occupied by every block except the target, both logically in usedRanges
	''' and per device in deviceRanges, and records each device's size. The target is skipped by
	''' Equals so its own extent never counts as an obstacle; extraBlocks is optional.
	''' </summary>
	Private Sub BuildFreeMaps(ByVal block As Block, ByVal blocks As List(Of Block), ByVal extraBlocks As List(Of Block), ByRef usedRanges As IntervalSet2, ByRef deviceRanges As IntervalSet2(), ByRef deviceSizes As Long())
		Dim deviceCount As Integer = Devices.Length
		usedRanges = New IntervalSet2
		deviceRanges = New IntervalSet2(deviceCount - 1) {}
		deviceSizes = New Long(deviceCount - 1) {}
		For deviceIndex As Integer = 0 To deviceCount - 1
			deviceRanges(deviceIndex) = New IntervalSet2
			deviceSizes(deviceIndex) = Devices(deviceIndex).GetSize()
		Next
		
		For index As Integer = 0 To blocks.Count - 1
			If Not blocks(index).Equals(block) Then
				blocks(index).AddTo(deviceRanges)
				usedRanges.AddInterval(blocks(index).Begin2, blocks(index).Length)
			End If
		Next
		If extraBlocks IsNot Nothing Then
			For index As Integer = 0 To extraBlocks.Count - 1
				If Not extraBlocks(index).Equals(block) Then
					extraBlocks(index).AddTo(deviceRanges)
					usedRanges.AddInterval(extraBlocks(index).Begin2, extraBlocks(index).Length)
				End If
			Next
		End If
	End Sub
	
	
	''' <summary>
	''' Measures how far the block's start can move down. Each side's free distance is rounded down
	''' to whole geometry units, and the smaller step count drives both shifts. Example: device unit
	''' 64K, logical unit 128K, device gap 200K gives 3 steps and logical gap 300K gives 2, so the
	''' logical shift is 256K and the device shift 128K.
	''' </summary>
	Private Sub ComputeForwardGap(ByVal limit As Long, ByVal block As Block, ByVal blocks As List(Of Block), ByVal extraBlocks As List(Of Block), ByRef logicalShift As Long, ByRef deviceShift As Long)
		logicalShift = 0L
		deviceShift = 0L
		
		Dim usedRanges As IntervalSet2 = Nothing
		Dim deviceRanges As IntervalSet2() = Nothing
		Dim deviceSizes As Long() = Nothing
		BuildFreeMaps(block, blocks, extraBlocks, usedRanges, deviceRanges, deviceSizes)
		Dim deviceUnit As Long
		Dim logicalUnit As Long
		Dim deviceLength As Long
		ComputeStripeGeometry(block, deviceUnit, logicalUnit, deviceLength, True)
		
		Dim deviceGap As Long = Long.MaxValue
		For stripeIndex As Integer = 0 To block.Stripes.Length - 1
			Dim deviceIndex As Integer = block.Stripes(stripeIndex).DeviceIndex
			If deviceIndex >= 0 Then
				Dim deviceOffset As Long = block.Stripes(stripeIndex).Offset
				' Starting from the stripe's own offset caps the gap at the distance to offset
				' zero of the device.
				deviceGap = Math.Min(deviceGap, deviceOffset)
				' Only ranges that start at or before the stripe's offset matter. One that reaches
				' the offset, even by just touching it, makes the gap zero; otherwise the distance
				' from its end to the offset is a candidate.
				For Each range As KeyValuePair(Of Long, Long) In deviceRanges(deviceIndex)
					Dim rangeStart As Long = range.Key
					Dim rangeEnd As Long = range.Key + range.Value
					If rangeStart <= deviceOffset Then
						If rangeEnd >= deviceOffset Then
							deviceGap = 0L
						Else
							deviceGap = Math.Min(deviceGap, deviceOffset - rangeEnd)
						End If
					End If
				Next
			End If
		Next
		
		' The logical gap is capped both by the caller's limit and by the distance to logical
		' zero.
		Dim logicalGap As Long = Math.Min(limit, block.Begin2)
		For Each range As KeyValuePair(Of Long, Long) In usedRanges
			Dim rangeStart As Long = range.Key
			Dim rangeEnd As Long = range.Key + range.Value
			If rangeStart <= block.Begin2 Then
				If rangeEnd >= block.Begin2 Then
					logicalGap = 0L
				Else
					logicalGap = Math.Min(logicalGap, block.Begin2 - rangeEnd)
				End If
			End If
		Next
		
		' With no free space on either axis, both shifts stay zero.
		If deviceGap >= 0L AndAlso logicalGap >= 0L Then
			Dim deviceSteps As Long = deviceGap \ deviceUnit
			Dim logicalSteps As Long = logicalGap \ logicalUnit
			Dim steps As Long = Math.Min(deviceSteps, logicalSteps)
			If steps <> 0L Then
				logicalShift = steps * logicalUnit
				deviceShift = steps * deviceUnit
			End If
		End If
	End Sub
	
	
	''' <summary>
	''' Measures how far the block's end can grow. Each stripe's device gap starts at the room left
	''' before the end of its device. A range ending at or past the stripe end blocks it fully if it
	''' also starts at or before that end; otherwise the gap runs up to its start. Only the logical
	''' growth is returned, because the stripe offsets do not move when an extent grows at its end.
	''' </summary>
	Private Sub ComputeBackwardGap(ByVal limit As Long, ByVal block As Block, ByVal blocks As List(Of Block), ByVal extraBlocks As List(Of Block), ByRef growth As Long)
		growth = 0L
		
		Dim usedRanges As IntervalSet2 = Nothing
		Dim deviceRanges As IntervalSet2() = Nothing
		Dim deviceSizes As Long() = Nothing
		BuildFreeMaps(block, blocks, extraBlocks, usedRanges, deviceRanges, deviceSizes)
		Dim deviceUnit As Long
		Dim logicalUnit As Long
		Dim deviceLength As Long
		ComputeStripeGeometry(block, deviceUnit, logicalUnit, deviceLength, True)
		
		Dim deviceGap As Long = Long.MaxValue
		For stripeIndex As Integer = 0 To block.Stripes.Length - 1
			Dim deviceIndex As Integer = block.Stripes(stripeIndex).DeviceIndex
			If deviceIndex >= 0 Then
				Dim stripeEnd As Long = block.Stripes(stripeIndex).Offset + deviceLength
				deviceGap = Math.Min(deviceGap, deviceSizes(deviceIndex) - stripeEnd)
				For Each range As KeyValuePair(Of Long, Long) In deviceRanges(deviceIndex)
					Dim rangeStart As Long = range.Key
					If range.Key + range.Value >= stripeEnd Then
						If rangeStart <= stripeEnd Then
							deviceGap = 0L
						Else
							deviceGap = Math.Min(deviceGap, rangeStart - stripeEnd)
						End If
					End If
				Next
			End If
		Next
		
		' Subtracting End2 from Long.MaxValue keeps the starting value from overflowing when the
		' caller passes Long.MaxValue as the limit.
		Dim logicalGap As Long = Math.Min(limit, Long.MaxValue - block.End2)
		For Each range As KeyValuePair(Of Long, Long) In usedRanges
			Dim rangeStart As Long = range.Key
			If range.Key + range.Value >= block.End2 Then
				If rangeStart <= block.End2 Then
					logicalGap = 0L
				Else
					logicalGap = Math.Min(logicalGap, rangeStart - block.End2)
				End If
			End If
		Next
		
		If deviceGap >= 0L AndAlso logicalGap >= 0L Then
			Dim deviceSteps As Long = deviceGap \ deviceUnit
			Dim logicalSteps As Long = logicalGap \ logicalUnit
			Dim steps As Long = Math.Min(deviceSteps, logicalSteps)
			If steps <> 0L Then
				growth = steps * logicalUnit
			End If
		End If
	End Sub
	
	
	''' <summary>
	''' Extends the block downward: Begin2 drops and Length grows by the same logical shift, so End2
	''' stays put. Every stripe offset drops by the matching device shift.
	''' </summary>
	Private Sub MoveNodeBackward(ByVal block As Block, ByVal limit As Long, ByVal blocks As List(Of Block), ByVal extraBlocks As List(Of Block))
		TraceLog.WriteToFile(StringResolver.Lookup(-2108090525), block, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		TraceLog.WriteToFile(StringResolver.Lookup(-2108090554), limit, SizeFormatter.FormatSize(limit), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		
		Dim logicalShift As Long
		Dim deviceShift As Long
		ComputeForwardGap(limit, block, blocks, extraBlocks, logicalShift, deviceShift)
		
		block.Begin2 -= logicalShift
		block.Length += logicalShift
		
		For stripeIndex As Integer = 0 To block.Stripes.Length - 1
			block.Stripes(stripeIndex).Offset -= deviceShift
		Next
		TraceLog.WriteToFile(StringResolver.Lookup(-2108090566), logicalShift, SizeFormatter.FormatSize(logicalShift), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		TraceLog.WriteToFile(StringResolver.Lookup(-2108090598), block, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
	End Sub
	
	
	''' <summary>
	''' Extends the block upward by lengthening it. When no whole unit fits, it logs that and leaves
	''' the block unchanged.
	''' </summary>
	Private Sub MoveNodeForward(ByVal block As Block, ByVal limit As Long, ByVal blocks As List(Of Block), ByVal extraBlocks As List(Of Block))
		TraceLog.WriteToFile(StringResolver.Lookup(-2108090525), block, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		TraceLog.WriteToFile(StringResolver.Lookup(-2108090379), limit, SizeFormatter.FormatSize(limit), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		
		Dim growth As Long
		ComputeBackwardGap(limit, block, blocks, extraBlocks, growth)
		If growth = 0L Then
			TraceLog.WriteToFile(StringResolver.Lookup(-2108090449), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
			Return
		End If
		
		block.Length += growth
		TraceLog.WriteToFile(StringResolver.Lookup(-2108090782), growth, SizeFormatter.FormatSize(growth), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		TraceLog.WriteToFile(StringResolver.Lookup(-2108090598), block, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
	End Sub
	
	
	''' <summary>
	''' Sorts the blocks, pushes the outermost ones as far out as free space allows, then closes the
	''' gap between each neighbouring pair. Blocks whose owner is the filesystem are never moved.
	''' </summary>
	Private Sub CompactNodes(ByVal blocks As List(Of Block))
		If blocks.Count = 0 Then Return
		
		' The sort relies on Block's own ordering, and first, last and the neighbour pairs below
		' are read from that sorted order.
		blocks.Sort()
		Dim first As Block = blocks(0)
		Dim last As Block = blocks(blocks.Count - 1)
		
		Dim deviceCount As Integer = Devices.Length
		Dim deviceRanges As IntervalSet2() = New IntervalSet2(deviceCount - 1) {}
		Dim deviceSizes As Long() = New Long(deviceCount - 1) {}
		For deviceIndex As Integer = 0 To deviceCount - 1
			deviceRanges(deviceIndex) = New IntervalSet2
			deviceSizes(deviceIndex) = Devices(deviceIndex).GetSize()
		Next
		
		If first.OwnerKind <> Block.ChunkOwnerKind.Filesystem Then MoveNodeBackward(first, Long.MaxValue, blocks, Nothing)
		If last.OwnerKind <> Block.ChunkOwnerKind.Filesystem Then MoveNodeForward(last, Long.MaxValue, blocks, Nothing)
		
		Dim currentDeviceUnit As Long
		Dim currentLogicalUnit As Long
		Dim currentDeviceLength As Long
		Dim nextDeviceUnit As Long
		Dim nextLogicalUnit As Long
		Dim nextDeviceLength As Long
		Dim growth As Long
		Dim logicalShift As Long
		Dim deviceShift As Long
		For index As Integer = 0 To blocks.Count - 2
			Dim current As Block = blocks(index)
			Dim following As Block = blocks(index + 1)
			TraceLog.WriteToFile(StringResolver.Lookup(-2108090810), current, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
			TraceLog.WriteToFile(StringResolver.Lookup(-2108090791), following, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
			
			ComputeStripeGeometry(current, currentDeviceUnit, currentLogicalUnit, currentDeviceLength, True)
			ComputeStripeGeometry(following, nextDeviceUnit, nextLogicalUnit, nextDeviceLength, True)
			
			Dim currentLength As Long = current.Length
			Dim nextLength As Long = following.Length
			Dim changed As Boolean
			' Each pass grows the current block by one logical unit at its end, then extends the
			' following block by one unit at its start, so the two share the gap between them.
			' Example: with a four-unit gap and equal units, the first pass leaves two units free
			' and the second closes it, so each block gains two units. Gaps are recomputed every
			' pass because the previous step changed them.
			Do
				changed = False
				
				ComputeBackwardGap(Long.MaxValue, current, blocks, Nothing, growth)
				If current.OwnerKind <> Block.ChunkOwnerKind.Filesystem And growth > 0L Then
					' Growth is a whole number of units, so any positive amount covers at least
					' one.
					Trace.Assert(growth >= currentLogicalUnit)
					current.Length += currentLogicalUnit
					changed = True
				End If
				
				ComputeForwardGap(Long.MaxValue, following, blocks, Nothing, logicalShift, deviceShift)
				If following.OwnerKind <> Block.ChunkOwnerKind.Filesystem And logicalShift > 0L Then
					Trace.Assert(logicalShift >= nextLogicalUnit)
					' Uses the block's own geometry for a single step. The device shift returned
					' by ComputeForwardGap is not applied here.
					following.Begin2 -= nextLogicalUnit
					following.Length += nextLogicalUnit
					For stripeIndex As Integer = 0 To following.Stripes.Length - 1
						following.Stripes(stripeIndex).Offset -= nextDeviceUnit
					Next
					changed = True
				End If
			Loop While changed
			
			TraceLog.WriteToFile(StringResolver.Lookup(-2108090820), current, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
			TraceLog.WriteToFile(StringResolver.Lookup(-2108090857), following, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
			' Logs how much each block of the pair gained during this loop.
			TraceLog.WriteToFile(StringResolver.Lookup(-2108090646), current.Length - currentLength, following.Length - nextLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Next
	End Sub
	
	
	''' <summary>
	''' Recursive backtracking over columns. Each column with a run is tried on every location of
	''' that run whose device is not yet used by an earlier column. Columns without a run get -1 for
	''' both device and offset. Each full assignment is copied into results, because the candidate
	''' object is reused and changed as the search goes on.
	''' </summary>
	Private Sub EnumerateLayouts(ByVal basePosition As Long, ByVal plan As CandidatePlan, ByVal runs As List(Of CandidateRun), ByVal columnRuns As Integer(), ByVal usedDevices As Boolean(), ByVal candidate As LayoutCandidate, ByVal column As Integer, ByVal results As List(Of LayoutCandidate))
		If column = columnRuns.Length Then
			results.Add(New LayoutCandidate(candidate))
			Return
		End If
		If columnRuns(column) < 0 Then
			candidate.DeviceIndexes(column) = -1
			candidate.Offsets(column) = -1L
			EnumerateLayouts(basePosition, plan, runs, columnRuns, usedDevices, candidate, column + 1, results)
			Return
		End If
		
		Dim run As CandidateRun = runs(columnRuns(column))
		For locationIndex As Integer = 0 To run.Locations.Count - 1
			Dim deviceIndex As Integer = CInt(run.Locations.Keys(locationIndex).DeviceIndex)
			If Not usedDevices(deviceIndex) Then
				usedDevices(deviceIndex) = True
				Dim deviceOffset As Long = run.Locations.Keys(locationIndex).Offset
				candidate.DeviceIndexes(column) = deviceIndex
				' Normalises the offset to stripe row zero. Example: with the run 160 past the
				' base and 3 data columns, the block index is 10 and the stripe row is 3, so a
				' device offset of 1000 is stored as 1000 − 384 = 616.
				Dim rowCount As Long = (run.Position - basePosition) \ 16L
				Dim dataColumns As Long = plan.Width - plan.ParityCount
				Dim stripeRow As Long = rowCount \ dataColumns
				candidate.Offsets(column) = deviceOffset - stripeRow * 128L
				EnumerateLayouts(basePosition, plan, runs, columnRuns, usedDevices, candidate, column + 1, results)
				' Clearing the flag after recursing lets later alternatives for this column reuse
				' the device.
				usedDevices(deviceIndex) = False
			End If
		Next
	End Sub
	
	
	''' <summary>
	''' Walks the runs from firstRun, predicting each run's column and checking that the candidate's
	''' device holds it at the expected normalised offset. The walk stops at the first mismatch, at
	''' a jump of more than 256 stripe spans, or when the runs are used up. Only whole stripe spans
	''' completed before the stop count, and the score is the matched runs minus the skipped ones.
	''' </summary>
	Private Sub ScoreCandidate(ByVal basePosition As Long, ByVal plan As CandidatePlan, ByVal runs As List(Of CandidateRun), ByVal firstRun As Integer, ByVal candidate As LayoutCandidate, ByRef score As Integer, ByRef matched As Integer, ByRef endPosition As Long)
		score = 0
		matched = 0
		endPosition = basePosition
		
		If firstRun >= runs.Count Or basePosition < 0L Then Return
		
		Dim runIndex As Integer = firstRun
		Dim dataColumns As Long = plan.Width - plan.ParityCount
		Dim stripeSpan As Long = 16L * dataColumns
		' With parity, the column rotation repeats only after Width rows, so a span covers the
		' whole rotation. Example: width 4 with one parity column gives 16 × 3 × 4 = 192.
		If plan.ParityCount > 0L Then stripeSpan *= plan.Width
		Dim previousOffset As Long = -1L
		Dim previousRun As Long = -1L
		Dim currentOffset As Long = -1L
		Dim currentRun As Long = -1L
		
		' Moves the base up in whole spans until it reaches or passes the first run, keeping the
		' stripe phase.
		While basePosition < runs(firstRun).Position
			basePosition += stripeSpan
		End While
		Dim skipped As Integer = 0
		
		While runIndex < runs.Count
			Dim run As CandidateRun = runs(runIndex)
			' Runs that fall before the adjusted base are skipped and each one lowers the score.
			If run.Position < basePosition Then
				skipped += 1
				runIndex += 1
				Continue While
			End If
			
			Dim column As Long = 0L
			Dim row As Long = 0L
			Dim columnCount As Long = plan.Width - plan.ParityCount
			Dim blockIndex As Long = (run.Position - basePosition) \ 16L
			Dim remainder As Long = blockIndex Mod columnCount
			row = blockIndex \ columnCount
			Select Case plan.ParityCount
				Case 0L
					column = remainder
				Case 1L, 2L
					' Parity layouts rotate the column by the row. Example: width 4, one parity
					' column, block index 7 gives remainder 1 and row 2, so the column is (2 + 1)
					' Mod 4 = 3.
					column = (row + remainder) Mod plan.Width
				Case Else
					Throw New Helpers.EngineException()
			End Select
			
			Dim device As Long = candidate.DeviceIndexes(CInt(column))
			Dim matches As Boolean = False
			' A column with no device accepts any run, but it is still counted as skipped.
			If device < 0L Then
				skipped += 1
				matches = True
			Else
				Dim expectedOffset As Long = candidate.Offsets(CInt(column))
				For locationIndex As Integer = 0 To run.Locations.Count - 1
					If CInt(run.Locations.Keys(locationIndex).DeviceIndex) = device Then
						Dim deviceOffset As Long = run.Locations.Keys(locationIndex).Offset
						Dim rowCount As Long = (run.Position - basePosition) \ 16L
						Dim runColumns As Long = plan.Width - plan.ParityCount
						Dim stripeRow As Long = rowCount \ runColumns
						If deviceOffset - stripeRow * 128L = expectedOffset Then
							matches = True
							Exit For
						End If
					End If
				Next
			End If
			
			Dim alignedOffset As Long = SizeFormatter.AlignDown(run.Position - basePosition, stripeSpan)
			' On entering a new span group, the group just left becomes the last complete one.
			' previousOffset only becomes valid on the second group change, so a walk that never
			' leaves its first group scores zero.
			If alignedOffset <> currentOffset Then
				Dim tooFar As Boolean = (alignedOffset - currentOffset) \ stripeSpan > 256L
				previousOffset = currentOffset
				previousRun = currentRun
				currentOffset = alignedOffset
				If tooFar Then Exit While
			End If
			currentRun = runIndex
			If Not matches Then Exit While
			runIndex += 1
		End While
		
		' The end position is the end of the last complete span group, and matched counts the runs
		' from firstRun up to the last run of that group.
		If previousOffset >= 0L Then
			endPosition = basePosition + previousOffset + stripeSpan
			TraceLog.WriteToFile(StringResolver.Lookup(-2108094329), (basePosition + previousOffset) << 12, stripeSpan << 12, endPosition << 12, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
			matched = CInt(previousRun - firstRun)
			score = matched - skipped
		End If
	End Sub
	
	
	''' <summary>
	''' Anchors the plan LeadBlocks × 16 below the first run and assigns runs to columns in order
	''' until at most MaxMissing columns are still unassigned. It then scores every device
	''' assignment and copies the best one into the plan. If too many columns stay unassigned, the
	''' plan keeps a zero match count and a device map of all -1.
	''' </summary>
	Private Sub PlanLayout(ByVal plan As CandidatePlan, ByVal runs As List(Of CandidateRun), ByVal firstRun As Integer)
		Dim score As Integer
		Dim matched As Integer
		Dim endPosition As Long
		
		plan.MatchCount = 0
		
		Dim run As CandidateRun = runs(firstRun)
		Dim basePosition As Long = run.Position - 16L * plan.LeadBlocks
		plan.BasePosition = basePosition
		
		For column As Integer = 0 To CInt(plan.Width - 1L)
			plan.DeviceMap(column) = -1L
		Next
		
		Dim columnRuns As Integer() = New Integer(CInt(plan.Width - 1L)) {}
		For column As Integer = 0 To CInt(plan.Width - 1L)
			columnRuns(column) = -1
		Next
		Dim missing As Integer = CInt(plan.Width)
		
		Dim runIndex As Integer = firstRun
		Dim combinations As Integer = 1
		While missing > plan.MaxMissing AndAlso runIndex < runs.Count
			run = runs(runIndex)
			Dim column As Long = 0L
			Dim row As Long = 0L
			Dim columnCount As Long = plan.Width - plan.ParityCount
			Dim blockIndex As Long = (run.Position - basePosition) \ 16L
			Dim remainder As Long = blockIndex Mod columnCount
			row = blockIndex \ columnCount
			Select Case plan.ParityCount
				Case 0L
					column = remainder
				Case 1L, 2L
					column = (row + remainder) Mod plan.Width
				Case Else
					Throw New Helpers.EngineException()
			End Select
			
			' Only the first run that maps to a column represents it; later runs for that column
			' serve only for scoring.
			If columnRuns(CInt(column)) < 0 Then
				columnRuns(CInt(column)) = runIndex
				combinations *= run.Locations.Count
				missing -= 1
			End If
			runIndex += 1
		End While
		
		If missing <= plan.MaxMissing Then
			Dim candidates As New List(Of LayoutCandidate)
			Dim candidate As New LayoutCandidate(CInt(plan.Width))
			Dim usedDevices As Boolean() = New Boolean(Devices.Length - 1) {}
			EnumerateLayouts(basePosition, plan, runs, columnRuns, usedDevices, candidate, 0, candidates)
			
			If candidates.Count <> 0 Then
				Dim bestScore As Integer = 0
				Dim bestMatched As Integer = 0
				Dim bestIndex As Integer = 0
				Dim bestEnd As Long = 0L
				For candidateIndex As Integer = 0 To candidates.Count - 1
					ScoreCandidate(basePosition, plan, runs, firstRun, candidates(candidateIndex), score, matched, endPosition)
					' A candidate replaces the current best only with a strictly higher score, so
					' ties keep the earlier one. If no candidate scores above zero, the first
					' candidate's maps are copied with a score of zero.
					If score > bestScore Then
						bestScore = score
						bestMatched = matched
						bestIndex = candidateIndex
						bestEnd = endPosition
					End If
				Next
				
				plan.Score = bestScore
				plan.MatchCount = bestMatched
				plan.EndPosition = bestEnd
				Array.Copy(candidates(bestIndex).DeviceIndexes, plan.DeviceMap, plan.DeviceMap.Length)
				' The copy length is taken from DeviceMap, so OffsetMap receives exactly Width
				' entries.
				Array.Copy(candidates(bestIndex).Offsets, plan.OffsetMap, plan.DeviceMap.Length)
			End If
		End If
	End Sub
End Class
