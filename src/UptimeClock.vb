''' <summary>
''' Measures elapsed wall-clock time by subtracting the UTC instant recorded at construction from
''' the current UTC time whenever a property is read.
''' </summary>
Friend NotInheritable Class UptimeClock

    Friend StartedUtc As DateTime

    Friend Sub New()

        With Me

            .StartedUtc = DateTime.UtcNow

        End With

    End Sub

    ''' <summary>
    ''' Each read samples UtcNow again, so two reads give different values, and using UTC keeps
    ''' local offset changes out of the difference.
    ''' </summary>
    Friend ReadOnly Property ElapsedSeconds As Double
        Get
            Return DateTime.UtcNow.Subtract(StartedUtc).TotalSeconds
        End Get
    End Property

    Friend ReadOnly Property ElapsedMinutes As Double
        Get
            Return DateTime.UtcNow.Subtract(StartedUtc).TotalMinutes
        End Get
    End Property

    Friend ReadOnly Property Elapsed As TimeSpan
        Get
            Return DateTime.UtcNow.Subtract(StartedUtc)
        End Get
    End Property

End Class
