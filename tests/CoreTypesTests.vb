' The session stream is one shared stream, so tests that use it must not run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CoreTypesTests

    ' Keys saved to the session stream come back equal, in order, and the stream ends after them.
    <Fact>
    Public Sub SessionStreamReadsBackKeys()
        Dim first As New CacheKey(1UL, ULong.MaxValue)
        Dim second As CacheKey = CType(513UL, CacheKey)
        BinaryIo.Output = New MemoryStream()
        first.Write()
        second.Write()
        BinaryIo.Output.Position = 0
        Assert.Equal(first, CacheKey.Read())
        Assert.Equal(second, CacheKey.Read())
        Assert.True(first.CompareTo(second) > 0)
        Assert.Throws(Of EndOfStreamException)(Sub() CacheKey.Read())
    End Sub

End Class
