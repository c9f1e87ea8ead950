''' <summary>
''' Rows reached by the image decode running on this thread: the decoders report each row they
''' write and reset the count when a decode starts.
''' </summary>
Friend NotInheritable Class ProgressReporter
    <ThreadStatic> Private Shared _rowsDone As Long

    Friend Shared Sub Reset()
        _rowsDone = 0
    End Sub

    Friend Shared Sub Report(row As Long)
        Report(row, 1)
    End Sub

    Friend Shared Sub Report(row As Long, count As Long)
        _rowsDone = Math.Max(_rowsDone, row + count)
    End Sub
End Class
