''' <summary>
''' Striped set rebuilt from its member disks. Stripes gives the order of chunks within one strip. A
''' chunk whose member read fails is rebuilt from the chunks its unit lists in MemberOffsets, or
''' else filled with FillPattern.
''' </summary>
Friend NotInheritable Class StripedVolume
    Inherits RaidArray

    Private _diskKind As StorageDevice2.DiskKind = StorageDevice2.DiskKind.CustomRaid
    Friend Stripes As New List(Of StripeUnit)
    Friend TotalSize As Long
    Private _displayModel As String
    Private _lock As SizeFormatter.LockHandle
    Private _buffer As Byte()

    Public Sub New()
        DisplayModel = StringResolver.Lookup(-2108069509)
        _lock = New SizeFormatter.LockHandle()
        _buffer = New Byte() {}
    End Sub

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return _diskKind
    End Function

    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        Throw New NotImplementedException()
    End Sub

    Friend Overrides Sub LoadID()
        MyBase.LoadID()
        Throw New NotImplementedException()
    End Sub

    Private ReadOnly Property MemberCount As Long
        Get
            Return Members.Count
        End Get
    End Property

    Private ReadOnly Property SizePerMember As Long
        Get
            ' Integer division. An empty Members list throws DivideByZeroException here and in
            ' every read that uses it.
            Return TotalSize \ MemberCount
        End Get
    End Property

    Private ReadOnly Property StripeCount As Long
        Get
            Return Stripes.Count
        End Get
    End Property

    Public Overrides Property DisplayModel As String
        Get
            Return _displayModel
        End Get
        Set(value As String)
            _displayModel = value
        End Set
    End Property

    Friend Overrides Function GetDetectionKey() As String
        Dim format As String = StringResolver.Lookup(-2108069547)
        Dim blockSize As Object = GetBlockSize()
        Dim stripeText As String = String.Join(StringResolver.Lookup(-2108069572), Stripes)
        Dim memberText As String = Nothing
        With Me
            ' Every member key is followed by the separator and the text also starts with one, so
            ' two members give sep+k1+sep+k2+sep. Member order changes the key.
            memberText = StringResolver.Lookup(-2108082850)
            For i As Integer = 0 To .Members.Count - 1
                memberText = memberText & .Members(i).GetDetectionKey() & StringResolver.Lookup(-2108082850)
            Next
        End With
        Return String.Format(format, blockSize, stripeText, memberText)
    End Function

    Friend Overrides Function GetSize() As Long
        ' Guards the division below against a zero TotalSize.
        If TotalSize = 0 Then Return 0
        Return MinimumOrder * Members.Count * StripeCount \ TotalSize
    End Function

    Friend Overrides Sub AttachChild(name As String, mode As StorageDevice2.AccessMode, mode2 As StorageDevice2.AccessMode2, size As Long, parent As StorageDevice2)
        Throw New InvalidOperationException()
    End Sub

    Friend Overrides Sub Initialize()
    End Sub

    ''' <summary>
    ''' Example with block size 512, 3 stripe units, 3 members and TotalSize 6 (SizePerMember 2):
    ''' offset 2000 gives strip 1, remainder 464, stripeIndex 0, chunkOffset 464. If that unit's
    ''' StripeIndex is 4, extent 1 on member 1 gives chunk (1*2+1)=3 and memberOffset
    ''' 3*512+464=2000.
    ''' </summary>
    Private Sub Locate(offset As Long, ByRef stripNumber As Long, ByRef stripeIndex As Long, ByRef memberIndex As Long, ByRef chunkOffset As Long, ByRef memberOffset As Long)
        Dim stripSize As Long = StripeCount * GetBlockSize()
        stripNumber = offset \ stripSize
        Dim remainder As Long = offset Mod stripSize
        stripeIndex = remainder \ GetBlockSize()
        chunkOffset = remainder Mod GetBlockSize()

        ' remainder is below stripSize, so stripeIndex is always below StripeCount.
        Dim unit As StripeUnit = Stripes(CInt(stripeIndex))
        Dim extentNumber As Long = unit.StripeIndex \ MemberCount
        memberIndex = unit.StripeIndex Mod MemberCount
        Dim chunkIndex As Long = stripNumber * SizePerMember + extentNumber
        memberOffset = chunkIndex * GetBlockSize() + chunkOffset
    End Sub

    ''' <summary>
    ''' Uses the same mapping as Locate but takes a stripe index directly. Values in MemberOffsets
    ''' are therefore numbered like StripeUnit.StripeIndex.
    ''' </summary>
    Private Sub LocateParity(stripNumber As Long, stripeIndex As Long, chunkOffset As Long, ByRef memberIndex As Long, ByRef memberOffset As Long)
        Dim extentNumber As Long = stripeIndex \ MemberCount
        memberIndex = stripeIndex Mod MemberCount
        memberOffset = (stripNumber * SizePerMember + extentNumber) * GetBlockSize() + chunkOffset
    End Sub

    Protected Overrides Function TryReadAt(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        If Not TryReadFull(offset, buffer, count, bufferOffset, StorageDevice2.AccessMode.ReadWriteOnly) Then Return False

        ' _buffer is one scratch block per volume, so parity reads on this instance must not
        ' overlap.
        SyncLock _lock
            Dim allOk As Boolean = True
            Do While count > 0
                Dim ok As Boolean = True
                Dim stripNumber As Long
                Dim stripeIndex As Long
                Dim memberIndex As Long
                Dim chunkOffset As Long
                Dim memberOffset As Long
                Locate(offset, stripNumber, stripeIndex, memberIndex, chunkOffset, memberOffset)

                ' A pass never crosses a chunk boundary, so each pass reads from exactly one
                ' member.
                Dim n As Long = Math.Min(count, GetBlockSize() - chunkOffset)

                If Not Members(CInt(memberIndex)).TryReadCached(memberOffset, buffer, n, bufferOffset, flags) Then
                    Dim unit As StripeUnit = Stripes(CInt(stripeIndex))
                    ' A unit with nothing listed cannot be rebuilt and goes straight to the fill.
                    If unit.MemberOffsets.Count = 0 Then
                        ok = False
                    Else
                        ' Reallocated only when the block size changes. n never exceeds the block
                        ' size, so the scratch always fits.
                        If _buffer.Length <> GetBlockSize() Then ReDim _buffer(CInt(GetBlockSize() - 1))
                        ' The target is cleared before each listed chunk is combined into it.
                        Array.Clear(buffer, bufferOffset, CInt(n))

                        For i As Integer = 0 To unit.MemberOffsets.Count - 1
                            Dim parityMember As Long
                            Dim parityOffset As Long

                            LocateParity(stripNumber, unit.MemberOffsets(i), chunkOffset, parityMember, parityOffset)

                            ' One unreadable listed chunk abandons the rebuild. The fill below
                            ' then overwrites the partial result.
                            If Not Members(CInt(parityMember)).TryReadCached(parityOffset, _buffer, n, 0, flags) Then
                                ok = False
                                Exit For
                            End If

                            NativeCrypto.RX(buffer, _buffer, bufferOffset, 0, CInt(n))
                        Next
                    End If
                End If

                ' A failed chunk makes the whole call return False, but the remaining chunks are
                ' still read.
                allOk = allOk And ok

                If Not ok Then
                    ' The pattern restarts at its first byte for each failed chunk. A 3-byte
                    ' pattern over n=5 gives p0 p1 p2 p0 p1.
                    If FillPattern.Pattern.Length = 0 Then
                        NativeCrypto.Zerofill(buffer, bufferOffset, CInt(n))
                    Else
                        Dim patternIndex As Integer = 0
                        For j As Long = bufferOffset To bufferOffset + n - 1
                            buffer(CInt(j)) = FillPattern.Pattern(patternIndex)
                            patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                        Next
                    End If
                End If

                count -= n
                offset += n
                bufferOffset = CInt(bufferOffset + n)
            Loop
            Return allOk
        End SyncLock
    End Function

    Friend Overrides Function TryReadRaw(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        Throw New InvalidOperationException()
    End Function

    ''' <summary>
    ''' One entry of the strip layout. StripeIndex \ member count picks the extent and StripeIndex
    ''' Mod member count picks the member.
    ''' </summary>
    Friend NotInheritable Class StripeUnit
        Friend Handle As Views.ArrowBoard.CellState
        Friend StripeIndex As Long
        Friend MemberOffsets As New List(Of Long)

        Public Sub New(unitHandle As Views.ArrowBoard.CellState, index As Long)
            Handle = unitHandle
            StripeIndex = index
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108069521), Handle, StripeIndex, String.Join(StringResolver.Lookup(-2108083508), MemberOffsets))
        End Function
    End Class
End Class
