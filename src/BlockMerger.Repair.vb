' Rebuilds a storage array's block-to-disk mapping from scanned metadata and rescans parity blocks
' that are missing a member. BuildRepairPlan has each physical disk vote, from its extent items,
' on which device id it holds and at what offset. It then fills the device-to-disk index that the
' closure's ResolveDevices applies. RemoveDamagedChunks drops blocks whose stored header checksums
' mostly fail to match the checksum records of their stripes. ComputeStripeGeometry turns a RAID
' level and member count into stripe sizes. RepairParityChunks allocates the shared _scratch and
' _validMask buffers, then walks each degraded RAID5/RAID6 block through ScanChunk and
' ScanStripeBlocks in 16 MiB windows; those two must not run without the buffers.
Partial Public NotInheritable Class BlockMerger
	Inherits Base
	Implements IScanner


	''' <summary>
	''' Outputs diskIndexes, mapping each winning device id to its position in targetDisks, and
	''' targetDisks itself, which is Devices followed by any offset partitions this method creates.
	''' </summary>
	Private Sub BuildRepairPlan(geometry As ArrayGeometry, blocks As List(Of Block), extents As Dictionary(Of Long, List(Of ExtentItem)), ByRef diskIndexes As Dictionary(Of Guid, Integer), ByRef targetDisks As List(Of StorageDevice2))

		Dim table As FrequencyTable(Of DeviceExtent)
		Dim closure As New ScanClosure(Nothing)
		closure.Tree = geometry
		closure.Blocks = blocks

		closure.SuperblockOffsets = closure.Tree.Visited.ToArray
		' The visited offsets are sorted before CollectExtents runs in parallel over the blocks.
		Array.Sort(closure.SuperblockOffsets)


		Parallel.For(0, closure.Blocks.Count, AddressOf closure.CollectExtents)


		Dim tables() As FrequencyTable(Of DeviceExtent)
		' One vote table per entry of Devices. Every item's DeviceNumber must index into Devices.
		ReDim tables(Devices.Length - 1)
		For index = 0 To tables.Length - 1
			tables(index) = New FrequencyTable(Of DeviceExtent)
		Next

		Dim deviceIds = New List(Of Guid)
		Dim deviceNumbers = New List(Of Integer)
		Dim stripeOffsets = New List(Of Long)

		For chunkIndex = 0 To closure.Blocks.Count - 1
			Dim chunk = closure.Blocks(chunkIndex)

			If chunk.Stripes Is Nothing Then Continue For
			If chunk.ExtentStarts.Count = 0 Then Continue For

			For offsetIndex = 0 To chunk.ExtentStarts.Count - 1
				Dim key = chunk.ExtentStarts(offsetIndex)

				' Every extent start of a block with stripes must be a key in extents; a missing
				' key throws here.
				Dim items = extents(key)

				' Build up list of stripes and their offsets on each data disk.
				deviceIds.Clear()
				deviceNumbers.Clear()
				stripeOffsets.Clear()
				chunk.Resolve(key, deviceIds, deviceNumbers, stripeOffsets)

				' Add to mapping disks to lists of stripes they belong
				For stripeIndex = 0 To stripeOffsets.Count - 1
					For itemIndex = 0 To items.Count - 1

						' Example: an item at device offset 5,242,880 against a stripe offset of
						' 1,048,576 votes that this stripe's device starts 4,194,304 bytes into
						' the item's disk.
						Dim relativeOffset = items(itemIndex).DeviceOffset - stripeOffsets(stripeIndex)
						' A device cannot start before its disk does: a mirror copy placed lower on
						' another member gives no vote.
						If relativeOffset < 0 Then Continue For

						tables(items(itemIndex).DeviceNumber).Add(New DeviceExtent(deviceIds(stripeIndex), relativeOffset))

					Next
				Next

			Next

		Next

		Dim eligibleDisks = New Dictionary(Of Guid, StorageDevice2)
		Dim eligibleCounts = New Dictionary(Of Guid, Long)

		For diskIndex = 0 To tables.Length - 1
			table = tables(diskIndex)


			' FirstKey and FirstCount are treated as the leading vote for this disk; they drive
			' every decision below.
			TraceLog.LogMessage(StringResolver.Lookup(-2108095068), diskIndex, table.FirstKey, table.FirstCount, table.LastKey, table.LastCount)

			' A disk with no votes is left out of the plan and keeps only its place from Devices.
			If table.FirstCount = 0 Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108095077))
				Continue For
			End If

			Dim deviceId = table.FirstKey.DeviceId
			Dim eligible As StorageDevice2 = Nothing
			Dim candidate As StorageDevice2
			' A device that starts at byte 0 uses the disk directly; any other offset wraps the
			' disk so that reads begin at that offset.
			If table.FirstKey.Offset = 0 Then
				candidate = Devices(diskIndex)
			Else
				candidate = New CombinedPartition(Devices(diskIndex), table.FirstKey.Offset)
			End If

			If Not eligibleCounts.ContainsKey(deviceId) Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108095363), deviceId, diskIndex, table.FirstKey.Offset, table.FirstCount)
				eligible = candidate
			ElseIf eligibleCounts(deviceId) < table.FirstCount Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108095484), deviceId, diskIndex, table.FirstKey.Offset, table.FirstCount)
				eligible = candidate
			Else
				TraceLog.WriteToFile(StringResolver.Lookup(-2108095283), deviceId, diskIndex, table.FirstKey.Offset, table.FirstCount)
			End If

			If eligible IsNot Nothing Then
				eligibleDisks(deviceId) = eligible
				eligibleCounts(deviceId) = table.FirstCount
			End If

		Next

		diskIndexes = New Dictionary(Of Guid, Integer)

		' Copying Devices first keeps every existing disk at its original index; wrapped
		' partitions are appended after them.
		targetDisks = New List(Of StorageDevice2)(Devices)

		' Assign index to each disk that will be written
		For Each entry In eligibleDisks
			If Not targetDisks.Contains(entry.Value) Then
				targetDisks.Add(entry.Value)
			End If
			diskIndexes.Add(entry.Key, targetDisks.IndexOf(entry.Value))
		Next
		closure.DeviceNumbers = diskIndexes

		' ResolveDevices runs only after DeviceNumbers holds the final mapping.
		Parallel.For(0, closure.Blocks.Count, AddressOf closure.ResolveDevices)

	End Sub


	''' <summary>
	''' A block is removed when fewer than 90% of its checked headers match a checksum record.
	''' Example: 89 matches out of 100 gives 0.89, so the block is dropped. With fewer than 3
	''' checked headers, the ratio is forced to 1 and the block is kept.
	''' </summary>
	Private Sub RemoveDamagedChunks(geometry As ArrayGeometry, blocks As List(Of Block), ranges As IntervalSet2)

		Dim damaged = New HashSet(Of Block)
		Dim clock = New UptimeClock
		For Each chunk In blocks   ' Remove corrupted stripes
			Dim header As BlockHeader = Nothing
			Dim found As Boolean = False
			Dim checkedBlocks As Long = 0
			Dim matchedBlocks As Long = 0
			Dim record As ChecksumRecord = Nothing
			Dim ratio As Double

			TraceLog.WriteToFile(StringResolver.Lookup(-2108090705), chunk)
			' Shifting by 12 turns byte addresses into 4096-byte block numbers, the unit used by
			' ranges and HeaderStore.
			Dim firstBlock As Long = chunk.Begin2 >> 12
			Dim lastBlock As Long = chunk.End2 >> 12

			For Each range In ranges
				Dim rangeStart As Long = range.Key
				Dim rangeEnd As Long = range.Key + range.Value
				If rangeEnd <= firstBlock Then
					Continue For
				End If
				' The early exit assumes ranges come in ascending order of start.
				If rangeStart >= lastBlock Then
					Exit For
				End If
				Dim position As Long = Math.Max(rangeStart, firstBlock)
				' The +1 includes lastBlock itself. Example: range start 10, length 10, block span
				' 15 to 30 gives position 15 and remaining min(20, 30) - 15 + 1 = 6.
				Dim remaining As Long = Math.Min(rangeEnd, lastBlock) - position + 1
				While remaining > 0
					' Reads are capped at 1,048,576 headers, so _headerCache must hold at least
					' that many entries.
					Dim batch As Long = Math.Min(remaining, 1048576L)
					geometry.HeaderStore.ReadRange(position, _headerCache, batch)
					Dim baseAddress = position << 12
					For index As Long = 0 To batch - 1   ' For each block in sequence
						Dim skip As Boolean
						With _headerCache(CInt(index))
							' Headers with no generation set, or whose active sum equals zero or
							' one of the listed values, are neither checked nor counted.
							If .Gen4 = 0 AndAlso .Gen8 = 0 AndAlso .Gen32 = 0 Then
								skip = True
							ElseIf .Gen4 > 0 AndAlso (.Sum4 = 0UI OrElse .Sum4 = 2566472073UI OrElse .Sum4 = 633470483UI) Then
								skip = True
							ElseIf .Gen8 > 0 AndAlso (.Sum8 = 0UI OrElse .Sum8 = 853064667UI OrElse .Sum8 = 1115828767UI) Then
								skip = True
							ElseIf .Gen32 > 0 AndAlso (.Sum32 = 0UI OrElse .Sum32 = 2464050792UI OrElse .Sum32 = 2496799518UI OrElse .Sum32 = 2997649325UI OrElse .Sum32 = 3280894708UI) Then
								skip = True
							Else
								skip = False
							End If
						End With
						If skip Then
							Continue For
						End If
						header = _headerCache(CInt(index))
						checkedBlocks += 1
						Dim address As Long = baseAddress + (index << 12)
						found = False
						' Collect all relevant stripes that contain block
						_pendingOffsets.Clear()
						' Only the stripe offsets are needed here, so the id and number lists are
						' passed as Nothing.
						chunk.Resolve(address, Nothing, Nothing, _pendingOffsets)

						For tableIndex = 0 To _checksumRecords.Length - 1
							For stripeIndex = 0 To _pendingOffsets.Count - 1   ' Check every stripe
								' The stripe byte offset is shifted by 9 to index the checksum
								' records in 512-byte units.
								_checksumRecords(tableIndex).ReadElement(_pendingOffsets(stripeIndex) >> 9, record)
								Dim invalid As Boolean
								With record
									' A record holding zero or a listed value in any field cannot
									' vouch for the block.
									If .Crc32c = 0UI OrElse .Crc32c = 2566472073UI OrElse .Crc32c = 633470483UI OrElse
									   .XxHash = 0UI OrElse .XxHash = 853064667UI OrElse .XxHash = 1115828767UI OrElse
									   .Hash64 = 0UI OrElse .Hash64 = 2464050792UI OrElse .Hash64 = 2496799518UI OrElse
									   .Sha256 = 0UI OrElse .Sha256 = 2997649325UI OrElse .Sha256 = 3280894708UI Then
										invalid = True
									Else
										invalid = False
									End If
								End With

								If Not invalid Then
									' The generations are tested in order, and the first one
									' present decides which field is compared. A header with Gen4
									' set is therefore never compared on the other sums.
									If header.Gen4 > 0 AndAlso record.Crc32c = header.Sum4 Then
										found = True
									ElseIf header.Gen8 > 0 AndAlso record.XxHash = header.Sum8 Then
										found = True
									ElseIf header.Gen32 > 0 Then
										If record.Hash64 = header.Sum32 Then
											found = True
										End If
										If record.Sha256 = header.Sum32 Then
											found = True
										End If
									End If
									If found Then Exit For
								End If
							Next
							If found Then Exit For
						Next
						If found Then
							matchedBlocks += 1
						End If
					Next
					position += batch
					remaining -= batch
				End While
			Next

			If checkedBlocks < 3 Then
				TraceLog.WriteToFile(StringResolver.Lookup(-2108090744))
				ratio = 1
			Else
				Dim matchRatio As Double = matchedBlocks / checkedBlocks
				TraceLog.WriteToFile(StringResolver.Lookup(-2108094083), matchRatio, matchedBlocks, checkedBlocks)
				ratio = matchRatio
			End If
			If ratio < 0.9 Then
				damaged.Add(chunk)
			End If

		Next

		' blocks.Count is the divisor, so an empty list logs a NaN fraction.
		TraceLog.LogMessage(StringResolver.Lookup(-2108095331), clock.ElapsedSeconds, damaged.Count, blocks.Count, damaged.Count / blocks.Count)

		Dim kept = New List(Of Block)(blocks.Count)
		For index = 0 To blocks.Count - 1
			Dim candidate = blocks(index)
			If Not damaged.Contains(candidate) Then
				kept.Add(candidate)
			End If
		Next
		' The surviving blocks keep their original order and are copied back into the caller's
		' list.
		Helpers.CopyListContents(kept, blocks)

	End Sub


	''' <summary>
	''' Example for RAID5 with 4 members: the unit is 262,144 and the stripe size is 786,432. A
	''' length of 3,145,728 then yields 4 full stripes and a totalSize of 1,048,576. An unsupported
	''' level throws.
	''' </summary>
	Private Shared Sub ComputeStripeGeometry(chunk As Block, ByRef stripeUnit As Long, ByRef stripeSize As Long,
	                                         ByRef totalSize As Long, warn As Boolean)

		Dim deviceCount = CLng(chunk.Stripes.Length)

		Select Case chunk.Raid
			Case RaidLevel.Simple, RaidLevel.RAID1, RaidLevel.Dup, RaidLevel.RAID1C3, RaidLevel.RAID1C4
				stripeUnit = 65536
				stripeSize = 65536
				Exit Select
			Case RaidLevel.RAID0
				stripeUnit = 65536
				stripeSize = deviceCount * 65536
				Exit Select
			Case RaidLevel.RAID5
				stripeUnit = deviceCount * 65536
				stripeSize = deviceCount * (deviceCount - 1) * 65536
				Exit Select
			Case RaidLevel.RAID6
				stripeUnit = deviceCount * 65536
				stripeSize = deviceCount * (deviceCount - 2) * 65536
				Exit Select
			Case RaidLevel.RAID10
				stripeUnit = (deviceCount \ chunk.SubStripes) * 65536
				stripeSize = deviceCount * 65536
				Exit Select
			Case Else
				Throw New Helpers.EngineException
		End Select

		' Integer division drops a trailing partial stripe; when warn is set, that case is logged.
		Dim stripeCount = chunk.Length \ stripeSize

		If warn AndAlso chunk.Length Mod stripeSize <> 0 Then
			TraceLog.WriteToFile(StringResolver.Lookup(-2108094667))
			TraceLog.WriteToFile(StringResolver.Lookup(-2108094485), chunk)
		End If

		totalSize = stripeCount * stripeUnit

	End Sub

	''' <summary>
	''' length must not exceed the 16 MiB that _scratch and _validMask cover.
	''' </summary>
	Private Sub ScanStripeBlocks(geometry As ArrayGeometry, baseOffset As Long, length As Long)

		Dim index As Long, relative As Long, sectorCount As Long = length >> 9

		Parallel.For(0L, sectorCount,
		             Sub(sector As Long)
			             ' Runs in parallel over 512-byte sectors. Each iteration reads the shared
			             ' _scratch and writes only its own _validMask slot, so no lock is
			             ' taken.
			             _validMask(CInt(sector)) = IsLeafSector(_scratch, CInt(sector << 9))
		             End Sub)

		' Sequential pass: only flagged sectors not already in Visited are parsed. The set
		' is locked per hash slot.
		For index = 0 To sectorCount - 1
			If _validMask(CInt(index)) Then
				relative = index << 9
				Dim address = baseOffset + relative

				Dim known = geometry.Visited
				' The same masked hash picks the partition lock and the set that may hold the
				' address.
				Dim slot = CInt(address.GetHashCode() And CLng(ThreadSlot.SlotMask))
				Dim found As Boolean
				SyncLock known._partitions(slot)
					found = known._partitions(slot).Contains(address)
				End SyncLock

				If Not found Then
					' Clearing first leaves zeros in any part of _pageBuffer that the copy does
					' not reach.
					Array.Clear(_pageBuffer, 0, _pageBuffer.Length)
					' The copy length is clipped so a sector near the end of the window never
					' reads past the 16 MiB _scratch.
					Array.Copy(_scratch, relative, _pageBuffer, 0L, Math.Min(65536L, 16777216L - relative))
					ParseItems(-1, address, _pageBuffer)
				End If
			End If
		Next

		If _extentRecordSets.Count > 0 Then

			Parallel.ForEach(_extentRecordSets, Sub(pending As List(Of ExtentRecord)) MergeRanges(pending))

			' Clearing after the merge starts the next window with no pending sets.
			_extentRecordSets.Clear()
		End If
	End Sub

	Private Sub ScanChunk(geometry As ArrayGeometry, chunk As Block)

		Dim position As Long = chunk.Begin2
		Dim remaining As Long = chunk.Length
		Dim size As Long
		Do While remaining > 0
			' 16 MiB windows match the sizes of _scratch and of _validMask (32768 sectors). The
			' last window may be shorter.
			size = Math.Min(16777216L, remaining)
			' Each window overwrites _scratch from offset 0, so ScanStripeBlocks sees
			' window-relative positions.
			geometry.Table.TryReadCached(position, _scratch, size, 0, 0)
			ScanStripeBlocks(geometry, position, size)
			position += size
			remaining -= size
		Loop

	End Sub


	''' <summary>
	''' Only active RAID5 or RAID6 blocks with a stripe whose DeviceIndex is negative are rescanned;
	''' their lengths are summed for the log.
	''' </summary>
	Private Sub RepairParityChunks(geometry As ArrayGeometry, blocks As List(Of Block))

		Dim chunk As Block, degraded = New List(Of Block)(), deviceIndex As Integer
		Dim totalSize As Long = 0, missing As Boolean
		For Each chunk In blocks
			If chunk.IsActive AndAlso (chunk.Raid = RaidLevel.RAID5 Or chunk.Raid = RaidLevel.RAID6) Then
				missing = False
				For deviceIndex = 0 To chunk.Stripes.Length - 1
					If chunk.Stripes(deviceIndex).DeviceIndex < 0 Then missing = True
				Next
				If missing Then
					degraded.Add(chunk)
					totalSize += chunk.Length
				End If
			End If
		Next

		TraceLog.LogMessage(StringResolver.Lookup(-2108094522), degraded.Count, SizeFormatter.FormatSize(totalSize))

		If degraded.Count <> 0 Then
			' The large buffers exist only while degraded blocks are scanned and are replaced with
			' empty arrays afterwards.
			_scratch = New Byte(16 * 1024 * 1024 - 1) {}

			_validMask = New Boolean(32768 - 1) {}
			For Each chunk In degraded
				ScanChunk(geometry, chunk)
			Next
			_scratch = New Byte() {}

			_validMask = New Boolean() {}
		End If
	End Sub


End Class
