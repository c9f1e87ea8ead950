''' <summary>
''' Tests PagedSwapArray(Of Record) against a plain array of one million records whose Value equals
''' their index, checking every read with Trace.Assert. A fresh store is expected to read zero
''' everywhere. It then gets 1,001 random write-then-read round trips and a full sequential write,
''' after which 100,001 random reads and 10,001 runs of 51 consecutive reads must match the array.
''' </summary>
Friend NotInheritable Class StoreStressTest

    Friend Shared Sub RunStressTest()
        Dim records(999999) As Record
        For i As Integer = 0 To records.Length - 1
            records(i).Value = i
        Next

        Dim store As New PagedSwapArray(Of Record)()
        Dim current As New Record

        For i As Integer = 0 To 999999
            store.ReadElement(i, current)
            Trace.Assert(current.Value = 0L)
        Next

        For k As Integer = 0 To 1000
            Dim index As Integer = CInt(Helpers.NextRandomLong(1000000L))
            store.WriteElement(index, records(index))
            store.ReadElement(index, current)
            Trace.Assert(current.Value = records(index).Value, k.ToString())
        Next

        For i As Long = 0 To records.Length - 1
            store.WriteElement(i, records(CInt(i)))
        Next

        For k As Integer = 0 To 100000
            Dim index As Integer = CInt(Helpers.NextRandomLong(1000000L))
            store.ReadElement(index, current)
            Trace.Assert(current.Value = records(index).Value)
        Next

        For k As Integer = 0 To 10000
            ' The start is bounded 100 below the size, which leaves room for each run from start
            ' to start + 50.
            Dim start As Integer = CInt(Helpers.NextRandomLong(1000000L - 100L))
            For i As Integer = 0 To 50
                store.ReadElement(start + i, current)
                Trace.Assert(current.Value = records(start + i).Value)
            Next
        Next

    End Sub

    Private Structure Record
        Friend Value As Long
    End Structure
End Class
