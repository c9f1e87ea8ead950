''' <summary>
''' The scan detail a stage reports, and this copy's licence level. No key is made or read here:
''' the program answers as unlicensed, and unlocking is left to the script host.
''' </summary>
Friend NotInheritable Class Levels

    Friend Enum ChunkMap
        Basic = 1
        Files = 2
        Ready = 3
        Detailed = 4
    End Enum

    ''' <summary>
    ''' The licence level; 0 is unlicensed.
    ''' </summary>
    Friend Shared Function GetLevel() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The code shown in the unlock dialog, taken from this machine and user, as eight hex digits.
    ''' </summary>
    Friend Shared Function GetLockCode() As String
        Return StringHasher.ComputeFnvHash(Environment.MachineName & "\" & Environment.UserName).ToString("X8")
    End Function
End Class
