Public Class RaidPagesTests

    ' RAID 5 over four members with parity moving forward one member a row and data starting at
    ' member 0: the grid the RAID pages pass to ShapeResolver for this layout, -1 for parity.
    Private Shared ReadOnly ForwardAsymmetric As Integer(,) = {{-1, 0, 1, 2}, {3, -1, 4, 5}, {6, 7, -1, 8}, {9, 10, 11, -1}}

    ' Members cut from a known image, each behind two sectors that come before the array, and
    ' opened in the order 2, 0, 3, 1. The volume is put together as ShapeResolver.BuildRaid5 and
    ' AddMembers do for that grid once the columns are ordered, with the start offset and stripe
    ' size of the pages' ribbon; then once more with member 3 left out, its column being the
    ' missing-disk column that AddMembers fills with the XOR of all devices.
    <Fact>
    Public Sub Raid5LayoutFromPagesReadsBackImage()
        Const Lead As Integer = 1024
        Dim data As Byte() = ScanEngineTests.Data(12, 24 * RaidTests.Stripe)
        Dim cut As Byte()() = RaidTests.Cut(data, ForwardAsymmetric, 0)
        Dim junk As Byte() = ScanEngineTests.Data(12, Lead)
        Dim shuffled As New List(Of Byte())
        For Each member As Integer In {2, 0, 3, 1}
            Dim image(Lead + cut(member).Length - 1) As Byte
            junk.CopyTo(image, 0)
            cut(member).CopyTo(image, Lead)
            shuffled.Add(image)
        Next
        Dim items As List(Of StorageDevice2) = RaidTests.Open(shuffled.ToArray())
        ' Column c holds the device ItemIndices(c) points at; -1 marks the missing disk.
        For Each itemIndices As Integer() In {New Integer() {1, 3, 0, 2}, New Integer() {1, 3, 0, -1}}
            Dim present As List(Of StorageDevice2) = items.Where(Function(item, index) itemIndices.Contains(index)).ToList()
            Dim volume As New Raid5Array()
            volume.SetBlockSize(RaidTests.Stripe)
            volume.ParityLayout = Layouts.ParityMode.Asymmetric
            For Each index As Integer In itemIndices
                volume.Members.Add(New CombinedPartition(If(index < 0, New ParityStripeSet(present), items(index)), Lead))
            Next
            volume.ParityStart = 0
            volume.ParityStep = 1
            RaidTests.AssertReadsBack(data, volume)
        Next
    End Sub
End Class
