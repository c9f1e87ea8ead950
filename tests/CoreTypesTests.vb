' The session stream is one shared stream, so tests that use it must not run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CoreTypesTests

    Private Shared Function RunText(target As IntervalSet) As String
        Return String.Join(" ", target.ToList().Select(Function(run) run.Start() & "-" & run.End()))
    End Function

    ' Scan state saved to the session stream (a key, the runs of a set, a table of pairs with its
    ' name) reads back equal, in order, and the stream ends after it.
    <Fact>
    Public Sub SessionStreamReadsBackScanState()
        Dim key As New CacheKey(1UL, ULong.MaxValue)
        Dim runs As New IntervalSet()
        runs.AddRange(4, 4)
        runs.AddRange(100, 1)
        Dim table As New Helpers.MapSerializer("Ä/table")
        table._entries.Add(-5, 1L << 40)
        table.Flags = 3
        BinaryIo.Output = New MemoryStream()
        BinaryIo.Sequence = 7
        key.Write()
        runs.Serialize()
        Dim tableStart As Long = BinaryIo.Output.Position
        table.SaveEntries()
        Dim saved As Byte() = DirectCast(BinaryIo.Output, MemoryStream).ToArray()

        BinaryIo.Output.Position = 0
        BinaryIo.Sequence = 7
        Assert.Equal(key, CacheKey.Read())
        Dim restoredRuns As New IntervalSet()
        restoredRuns.Add(50)
        restoredRuns.Deserialize()
        Assert.Equal("4-7 100-100", RunText(restoredRuns))
        Dim restoredTable As New Helpers.MapSerializer()
        restoredTable.LoadEntries()
        Assert.Equal(1L << 40, restoredTable._entries(-5))
        Assert.Equal(3L, restoredTable.GetFlags())
        Assert.Throws(Of EndOfStreamException)(Sub() CacheKey.Read())

        ' Saved again, the restored table gives the same bytes, name included.
        BinaryIo.Output = New MemoryStream()
        restoredTable.SaveEntries()
        Assert.Equal(saved.Skip(CInt(tableStart)), DirectCast(BinaryIo.Output, MemoryStream).ToArray())
    End Sub

    ' A record read out of step with the writer's sequence number is refused.
    <Fact>
    Public Sub SessionStreamRefusesRecordOutOfStep()
        BinaryIo.Output = New MemoryStream()
        BinaryIo.Sequence = 0
        Call New IntervalSet().Serialize()
        BinaryIo.Output.Position = 0
        Assert.Throws(Of InvalidOperationException)(Sub() Call New IntervalSet().Deserialize())
    End Sub

    ' Overlapping and touching ranges merge into one run; removing from the middle splits it.
    <Fact>
    Public Sub IntervalSetMergesAndSplitsRuns()
        Dim target As New IntervalSet()
        Assert.True(target.IsEmpty())
        Assert.Equal("", RunText(target))
        target.AddRange(10, 5)
        target.AddRange(12, 6)
        Assert.Equal("10-17", RunText(target))
        target.AddRange(18, 2)
        target.AddRange(30, 1)
        Assert.Equal("10-19 30-30", RunText(target))
        Assert.Equal(11L, target.GetElementCount())
        target.RemoveRange(12, 3)
        target.Remove(30)
        Assert.Equal("10-11 15-19", RunText(target))
        target.RemoveRange(0, 100)
        Assert.True(target.IsEmpty())

        ' Widened to the grid 2 + 8k, a one-point run on a grid point and a run ending on one keep
        ' their last point.
        target.AddRange(2, 1)
        target.AddRange(35, 8)
        target.AlignToStride(2, 8)
        Assert.Equal("2-9 34-49", RunText(target))
    End Sub

End Class
