''' <summary>
''' How IntervalSet marks a point: None for no mark, Single for a run of one point, Start and End
''' for the first and last points of a longer run.
''' </summary>
Friend Enum RunMark As Byte
    None
    [Single]
    Start
    [End]
End Enum
