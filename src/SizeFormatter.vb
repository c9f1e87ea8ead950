''' <summary>
''' Shared helpers for byte counts: size text, rounding to a multiple, lock objects, screen DPI
''' and array comparison.
''' </summary>
Friend NotInheritable Class SizeFormatter

    Private Shared ReadOnly Units As String() = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}

    ''' <summary>
    ''' An object that is only used with SyncLock.
    ''' </summary>
    Friend NotInheritable Class LockHandle
    End Class

    ''' <summary>
    ''' Byte counts below 1024 are shown whole ("512 B"), larger ones in the largest 1024-based
    ''' unit with up to two decimals ("1.5 KB" for 1536).
    ''' </summary>
    Friend Shared Function FormatSize(bytes As Long) As String
        Dim value As Double = bytes
        Dim unit As Integer = 0
        While Math.Abs(value) >= 1024.0 AndAlso unit < Units.Length - 1
            value /= 1024.0
            unit += 1
        End While
        If unit = 0 Then Return bytes.ToString() & " " & Units(0)
        Return value.ToString("0.##") & " " & Units(unit)
    End Function

    ''' <summary>
    ''' Rounds value up to the next multiple: AlignUp(10, 8) gives 16, AlignUp(16, 8) stays 16.
    ''' </summary>
    Friend Shared Function AlignUp(value As Long, multiple As Long) As Long
        Return AlignDown(value + multiple - 1, multiple)
    End Function

    ''' <summary>
    ''' Rounds value down to a multiple: AlignDown(10, 8) gives 8.
    ''' </summary>
    Friend Shared Function AlignDown(value As Long, multiple As Long) As Long
        Return value - value Mod multiple
    End Function

    Friend Shared Function Scale(count As Long, factor As Long) As Long
        Return count * factor
    End Function

    Friend Shared Sub GetDpi(ByRef dpiX As Double, ByRef dpiY As Double)
        Using screen = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            dpiX = screen.DpiX
            dpiY = screen.DpiY
        End Using
    End Sub

    ''' <summary>
    ''' Two Nothing arrays are equal; Nothing never equals an array.
    ''' </summary>
    Friend Shared Function ByteArraysEqual(first As Byte(), second As Byte()) As Boolean
        If first Is Nothing OrElse second Is Nothing Then Return first Is second
        If first.Length <> second.Length Then Return False
        For i As Integer = 0 To first.Length - 1
            If first(i) <> second(i) Then Return False
        Next
        Return True
    End Function

End Class
