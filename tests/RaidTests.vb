Public Class RaidTests

    Friend Const Stripe As Integer = 4096

    ' Left-symmetric RAID 5 over three members, one cycle of three stripe rows: the cell is the
    ' data block of the cycle that the member holds in that row, -1 its parity block.
    Private Shared ReadOnly LeftSymmetric As Integer(,) = {{0, 1, -1}, {3, -1, 2}, {-1, 4, 5}}

    ' Cuts members from data by a layout grid that repeats every grid row count; each member is
    ' given extra zero sectors after its data.
    Friend Shared Function Cut(data As Byte(), grid As Integer(,), extraSectors As Integer) As Byte()()
        Dim rowsPerCycle As Integer = grid.GetLength(0)
        Dim memberCount As Integer = grid.GetLength(1)
        Dim blocksPerCycle As Integer = 0
        For Each cell As Integer In grid
            If cell >= 0 Then blocksPerCycle += 1
        Next
        Dim cycles As Integer = data.Length \ (blocksPerCycle * Stripe)
        Dim members(memberCount - 1)() As Byte
        For m As Integer = 0 To memberCount - 1
            members(m) = New Byte(cycles * rowsPerCycle * Stripe + extraSectors * 512 - 1) {}
        Next
        For c As Integer = 0 To cycles - 1
            For r As Integer = 0 To rowsPerCycle - 1
                Dim at As Integer = (c * rowsPerCycle + r) * Stripe
                For m As Integer = 0 To memberCount - 1
                    If grid(r, m) >= 0 Then Array.Copy(data, (c * blocksPerCycle + grid(r, m)) * Stripe, members(m), at, Stripe)
                Next
                For m As Integer = 0 To memberCount - 1
                    If grid(r, m) < 0 Then
                        For other As Integer = 0 To memberCount - 1
                            If other <> m Then
                                For b As Integer = at To at + Stripe - 1
                                    members(m)(b) = members(m)(b) Xor members(other)(b)
                                Next
                            End If
                        Next
                    End If
                Next
            Next
        Next
        Return members
    End Function

    ' Writes each member to an image file and opens it as the program opens images.
    Friend Shared Function Open(members As Byte()()) As List(Of StorageDevice2)
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim devices As New List(Of StorageDevice2)
        For i As Integer = 0 To members.Length - 1
            Dim name As String = Path.Combine(folder, "member" & i & ".img")
            File.WriteAllBytes(name, members(i))
            devices.Add(FillPattern.OpenImage(name))
        Next
        Return devices
    End Function

    Friend Shared Sub AssertReadsBack(expected As Byte(), volume As StorageDevice2)
        Assert.Equal(CLng(expected.Length), volume.GetSize())
        Dim actual(expected.Length - 1) As Byte
        ' An odd piece first, so reads that cross stripe boundaries are taken too.
        Assert.True(volume.TryReadCached(0, actual, 5000, 0, 0))
        Assert.True(volume.TryReadCached(5000, actual, expected.Length - 5000, 5000, 0))
        Assert.Equal(expected, actual)
    End Sub

    ' The members in block order, as the layout page joins them for RAID 0: member files in
    ' the order 1, 2, 0 hold blocks 0, 1, 2 of each row.
    <Fact>
    Public Sub Raid0ReadsBackOriginal()
        Dim data As Byte() = ScanEngineTests.Data(12, 9 * Stripe)
        Dim files As List(Of StorageDevice2) = Open(Cut(data, {{2, 0, 1}}, 0))
        Dim volume As New Raid0Volume()
        volume.SetBlockSize(Stripe)
        volume.Members.AddRange({files(1), files(2), files(0)})
        AssertReadsBack(data, volume)
    End Sub

    ' Left-symmetric RAID 5 as the layout page builds it; then with member 1 missing, once as
    ' the missing-disk placeholder and once as the XOR of the other members (the layout page's
    ' stand-in for a missing column).
    <Fact>
    Public Sub Raid5ReadsBackOriginalWithAndWithoutMissingMember()
        Dim data As Byte() = ScanEngineTests.Data(12, 12 * Stripe)
        Dim files As List(Of StorageDevice2) = Open(Cut(data, LeftSymmetric, 0))
        Dim memberSize As Long = files(0).GetSize()
        For Each missing As StorageDevice2 In New StorageDevice2() {Nothing, New DiskSegment(memberSize), New ParityStripeSet(New List(Of StorageDevice2) From {files(0), files(2)})}
            Dim volume As New Raid5Array()
            volume.SetBlockSize(Stripe)
            volume.ParityLayout = Layouts.ParityMode.Symmetric
            volume.ParityStart = 2
            volume.ParityStep = 2
            volume.Members.AddRange({files(0), If(missing, files(1)), files(2)})
            AssertReadsBack(data, volume)
        Next
    End Sub

    ' RAID 6 with P and Q rotating back one member a row and data starting after Q, as the
    ' scanner sets it up for rotating parity N with data continuation.
    <Fact>
    Public Sub Raid6ReadsBackOriginal()
        Dim data As Byte() = ScanEngineTests.Data(12, 16 * Stripe)
        Dim files As List(Of StorageDevice2) = Open(Cut(data, {{0, 1, -1, -1}, {3, -1, -1, 2}, {-1, -1, 4, 5}, {-1, 6, 7, -1}}, 0))
        Dim volume As New Raid6Volume()
        volume.SetBlockSize(Stripe)
        volume.ParityLayout = Layouts.ParityMode.Symmetric
        volume.ParityStart = 2
        volume.ParityStep = 3
        volume.Members.AddRange(files)
        AssertReadsBack(data, volume)
    End Sub

    ' RAID 1E, adjacent copies: the member chunks counted row by row hold block 0, block 0,
    ' block 1, block 1, ... With member 0 missing, the blocks whose first copy it held are read
    ' from their second copy.
    <Fact>
    Public Sub Raid1EReadsSecondCopyOfMissingMember()
        Dim data As Byte() = ScanEngineTests.Data(12, 6 * Stripe)
        Dim members As Byte()() = {New Byte(4 * Stripe - 1) {}, New Byte(4 * Stripe - 1) {}, New Byte(4 * Stripe - 1) {}}
        For chunk As Integer = 0 To 11
            Array.Copy(data, (chunk \ 2) * Stripe, members(chunk Mod 3), (chunk \ 3) * Stripe, Stripe)
        Next
        Dim files As List(Of StorageDevice2) = Open(members)
        Dim volume As New Raid1EVolume()
        volume.SetBlockSize(Stripe)
        volume.Members.AddRange({New DiskSegment(files(0).GetSize()), files(1), files(2)})
        AssertReadsBack(data, volume)
    End Sub

    ' A RAID set saved with the session comes back with its layout and members.
    <Fact>
    Public Sub Raid5SurvivesSaveAndLoad()
        Dim saved As New Raid5Array()
        saved.SetBlockSize(Stripe)
        saved.ParityLayout = Layouts.ParityMode.Symmetric
        saved.ParityStart = 2
        saved.ParityStep = 1
        For i As Integer = 1 To 3
            saved.Members.Add(New DiskSegment(i * 65536L))
        Next
        Dim loaded As Raid5Array
        BinaryIo.Output = New MemoryStream()
        saved.WriteHeader()
        BinaryIo.Output.Position = 0
        loaded = Assert.IsType(Of Raid5Array)(StorageDevice2.ReadDisk())
        Assert.Equal(CLng(Stripe), loaded.GetBlockSize())
        Assert.Equal(Layouts.ParityMode.Symmetric, loaded.ParityLayout)
        Assert.Equal(2L, loaded.ParityStart)
        Assert.Equal(1L, loaded.ParityStep)
        Assert.Equal(saved.Members.Select(Function(m) m.GetSize()), loaded.Members.Select(Function(m) m.GetSize()))
    End Sub

    ' Member images carrying DDF-style metadata as RaidScanner reads it (big-endian): the anchor
    ' header in the last sector, and after the data the primary header followed by the member's
    ' own record, the name table and the configuration record.
    Private Shared Function WithMetadata(members As Byte()(), dataSectors As Integer) As Byte()()
        Dim guid(23) As Byte
        Call New Random(3).NextBytes(guid)
        For m As Integer = 0 To members.Length - 1
            Dim image As Byte() = members(m)
            Dim header As Integer = dataSectors * 512
            ' Anchor: signature, primary header sector, limits and section offsets and lengths.
            Dim anchor As Integer = image.Length - 512
            PutBig(image, anchor, &HDE11DE11UI, 4)
            PutBig(image, anchor + 96, dataSectors, 8)
            PutBig(image, anchor + 132, 3, 2)
            PutBig(image, anchor + 134, 3, 2)
            Dim sections As Integer() = {2, 1, 3, 3, 1, 1}
            For i As Integer = 0 To 5
                PutBig(image, anchor + 208 + 4 * i, sections(i), 4)
            Next
            ' The member's own record: its id at 32.
            PutBig(image, header + 512, &H33333333UI, 4)
            BitConverter.GetBytes(CUInt(100 + m)).CopyTo(image, header + 512 + 32)
            ' Name table with one entry: the set's id and its name.
            PutBig(image, header + 1024, &HDDDDDDDDUI, 4)
            PutBig(image, header + 1024 + 8, 1, 2)
            guid.CopyTo(image, header + 1024 + 64)
            Text.Encoding.ASCII.GetBytes("Vault").CopyTo(image, header + 1024 + 64 + 48)
            ' Configuration: id, member count, stripe of 2^3 sectors, RAID 5 rotating parity N
            ' with data continuation, member size, member ids and start sectors.
            Dim config As Integer = header + 1536
            PutBig(image, config, &HEEEEEEEEUI, 4)
            guid.CopyTo(image, config + 8)
            PutBig(image, config + 64, members.Length, 2)
            image(config + 66) = 3
            image(config + 67) = 5
            image(config + 68) = 3
            PutBig(image, config + 72, dataSectors, 8)
            For i As Integer = 0 To members.Length - 1
                BitConverter.GetBytes(CUInt(100 + i)).CopyTo(image, config + 512 + 4 * i)
                PutBig(image, config + 1024 + 8 * i, 0, 8)
            Next
        Next
        Return members
    End Function

    Private Shared Sub PutBig(image As Byte(), offset As Integer, value As Long, size As Integer)
        For i As Integer = 0 To size - 1
            image(offset + i) = CByte((value >> (8 * (size - 1 - i))) And 255)
        Next
    End Sub

    Private Shared Function NewPages(before As Integer) As List(Of StorageDevice2)
        Return PageGroups.OpenedPages.Skip(before).ToList()
    End Function

    ' The Analyze button's chain, stage by stage as RunAnalysis runs it, opens the one RAID 5
    ' set that the members' metadata describe, under the name its table gives.
    <Fact>
    Public Sub AnalyzeChainAssemblesDetectedMembers()
        Dim data As Byte() = ScanEngineTests.Data(12, 12 * Stripe)
        Dim items As New List(Of Object)(Open(WithMetadata(Cut(data, LeftSymmetric, 7), 48)))
        Dim before As Integer = PageGroups.OpenedPages.Count
        RaidScanner.TraceList(items)
        CacheScanner.SendLog(items)
        SectorScanner.SendToHost(items)
        BootSectorWriter.Scan(items)
        PartitionTableWriter.Scan(items)
        ImageFinalizer.Scan(items)
        Dim found As StorageDevice2 = Assert.Single(NewPages(before))
        Assert.IsType(Of Raid5Array)(found)
        Assert.Equal("Vault", found.DisplayName)
        AssertReadsBack(data, found)
    End Sub

    ' A member whose anchor signature is wrong is not taken: its slot gets the missing-disk
    ' placeholder, and the set still reads back through parity.
    <Fact>
    Public Sub MemberWithWrongMagicIsNotTaken()
        Dim data As Byte() = ScanEngineTests.Data(12, 12 * Stripe)
        Dim members As Byte()() = WithMetadata(Cut(data, LeftSymmetric, 7), 48)
        members(1)(members(1).Length - 512) = &HDF
        Dim devices As List(Of StorageDevice2) = Open(members)
        Dim before As Integer = PageGroups.OpenedPages.Count
        RaidScanner.TraceList(New List(Of Object)(devices))
        Dim volume As Raid5Array = Assert.IsType(Of Raid5Array)(Assert.Single(NewPages(before)))
        Assert.Same(devices(0), DirectCast(volume.Members(0), CombinedPartition).Members(0))
        Assert.IsType(Of DiskSegment)(DirectCast(volume.Members(1), CombinedPartition).Members(0))
        AssertReadsBack(data, volume)
    End Sub
End Class
