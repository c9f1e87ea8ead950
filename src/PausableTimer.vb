''' <summary>
''' Time that runs only between Start and Stop. The imaging page stops it while the copy is paused,
''' so its estimate counts running time alone.
''' </summary>
Friend NotInheritable Class PausableTimer

    Private ReadOnly _watch As New Stopwatch

    Friend Sub Start()
        _watch.Start()
    End Sub

    Friend Sub [Stop]()
        _watch.Stop()
    End Sub

    Friend Function ElapsedMinutes() As Double
        Return _watch.Elapsed.TotalMinutes
    End Function

    Friend Function ElapsedText() As String
        Return FormatMinutes(ElapsedMinutes())
    End Function

    ''' <summary>
    ''' Whole hours and minutes: 125.5 gives "2 hours, 5 minutes".
    ''' </summary>
    Friend Shared Function FormatMinutes(minutes As Double) As String
        Dim whole = CLng(Math.Floor(minutes))
        Dim text = String.Format(If(whole Mod 60 = 1, "{0} minute", "{0} minutes"), whole Mod 60)
        If whole < 60 Then Return text
        Return String.Format(If(whole < 120, "1 hour, {1}", "{0} hours, {1}"), whole \ 60, text)
    End Function

End Class
