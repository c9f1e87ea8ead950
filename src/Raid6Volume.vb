''' <summary>
''' RAID 6 view over Members with two parity disks per stripe row, so only Members.Count - 2 disks
''' hold data in each row.
''' </summary>
Friend NotInheritable Class Raid6Volume
	Inherits Layouts

	Private _model As StorageDevice2.DiskKind = StorageDevice2.DiskKind.Raid6
	Friend ParityOffset As ParityOrder
	Friend OtherParityOffset As ParityOrder
	Private _displayModel As String

	Public Sub New()
		MyBase.New()
		DisplayModel = StringResolver.Lookup(-2108146353)
	End Sub

	Friend Enum ParityOrder As Byte
		One = 0
		Two = 1
	End Enum

	Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
		Return _model
	End Function

	Friend Overrides Sub WriteHeader()
		MyBase.WriteHeader()
		' Two one-byte parity order values follow the base header; LoadID must read them back
		' in this same order.
		Dim val As Byte = CByte(ParityOffset)
		BinaryIo.Buffer(0) = val
		BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
		val = CByte(OtherParityOffset)
		BinaryIo.Buffer(0) = val
		BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
	End Sub

	Friend Overrides Sub LoadID()
		MyBase.LoadID()
		' Order mirrors WriteHeader: ParityOffset first, then OtherParityOffset.
		BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
		ParityOffset = CType(BinaryIo.Buffer(0), ParityOrder)
		BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
		OtherParityOffset = CType(BinaryIo.Buffer(0), ParityOrder)
	End Sub

	Public Overrides Property DisplayModel() As String
		Get
			Return _displayModel
		End Get
		Set(ByVal Value As String)
			_displayModel = Value
		End Set
	End Property

	Friend Overrides Function GetDetectionKey() As String
		Dim returnString As String = StringResolver.Lookup(-2108146349)

		Dim memberKeys As String = StringResolver.Lookup(-2108082850)
		For memberIndex As Integer = 0 To Members.Count - 1
			memberKeys = memberKeys & Members(memberIndex).GetDetectionKey() & StringResolver.Lookup(-2108082850)
		Next

		returnString = String.Format(returnString, New Object() {GetBlockSize(), ParityStart, ParityStep, memberKeys})
		Return returnString
	End Function

	''' <summary> Returns the minimum of the size of the Member Disks * (n-2) 
	''' </summary>
	Friend Overrides Function GetSize() As Long
		' Exactly two members also gives 0, since no data disks remain after the two parity disks.
		If Members.Count < 2 Then Return 0

		Dim smallest_member As Long = Long.MaxValue
		For member_count As Integer = 0 To Members.Count - 1
			smallest_member = Math.Min(Members(member_count).GetSize(), smallest_member)
		Next

		' Capacity is limited by the smallest member, e.g. 6 members with the smallest at 1000
		' gives 1000 * 4 = 4000.
		Return smallest_member * (Members.Count - 2)
	End Function

	Protected Overrides Function TryReadAt(ByVal Start As Long, ByVal buffer() As Byte, ByVal Length As Long, ByVal BufferOffset As Integer, ByVal Priority As Integer) As Boolean
		Dim returnValue As Boolean = True

		If Length = 0 Then Return True
		If TryReadFull(Start, buffer, Length, BufferOffset, StorageDevice2.AccessMode.Normal) = False Then Return False

		Dim calc_len As Long                                                                                    ' Total length for this processing run
		Dim total_disks As Long                                                                                 ' Total # disks
		Dim sector_offset As Long                                                                               ' Current sector for this pass
		Dim disk_number As Long                                                                                 ' Member Disk to process
		Dim stripe_number As Long                                                                               ' Stripe row
		Dim stripe_member As Long
		Dim sector_seek As Long
		Dim stripe_parity As Long                                                                               ' Member Disk holding parity
		total_disks = Me.Members.Count

		Do While Length > 0
			sector_offset = Start >> _blockShift
			sector_seek = Start And _blockMask

			'Limited by the space available in the disk after the starting sector and the sector count to process
			calc_len = Math.Min(Length, (GetBlockSize() - sector_seek))

			'Determine the Disk Number to process by dividing the sector by the number of non-parity disks
			stripe_number = sector_offset \ (total_disks - 2)
			' Example with 6 disks: sector_offset 9 gives stripe row 9 \ 4 = 2 and data disk 9 Mod
			' 4 = 1.
			disk_number = sector_offset Mod (total_disks - 2)

			'Determine the stripe location of parity
			stripe_parity = (ParityStart + (ParityStep * stripe_number)) Mod total_disks

			Select Case ParityLayout
				Case Layouts.ParityMode.Symmetric
					' Data starts two places after the parity disk and wraps, e.g. parity 4, disk
					' 1, 6 disks gives (4 + 2 + 1) Mod 6 = 1.
					stripe_member = (stripe_parity + 2 + disk_number) Mod total_disks
				Case Layouts.ParityMode.Asymmetric
					'Parity values start AFTER stripe_parity
					Dim parity2 As Long = (stripe_parity + 1) Mod total_disks
					'For the parity 1 drive, as long as it is after the second parity
					'drive, order doesn't matter
					If disk_number >= stripe_parity Then disk_number += 1
					'Now the second parity drive will be skipped only if it in the right
					'position for the seek to have found it prior to this check
					If disk_number >= parity2 Then disk_number += 1
					stripe_member = disk_number
				Case Else
					' Any parity mode other than Symmetric or Asymmetric stops the read with an
					' exception.
					Throw New Helpers.EngineException
			End Select

			' Each stripe row takes one unit of GetBlockSize() on every member, so the member offset is row
			' times unit plus the offset inside the unit.
			Dim member_sector As Long = (stripe_number * GetBlockSize()) + sector_seek
			'Perform the READ on the proper Member Drive
			If Me.Members(CInt(stripe_member)).TryReadCached(member_sector, buffer, calc_len, BufferOffset, Priority) = False Then
				' A failed member read marks the result False, but the loop still reads the
				' remaining chunks.
				returnValue = False
			End If

			' calc_len never runs past the end of the current unit, so each pass stays on a single
			' member.
			Start += calc_len
			BufferOffset += calc_len
			Length -= calc_len
		Loop
		Return returnValue
	End Function
End Class
