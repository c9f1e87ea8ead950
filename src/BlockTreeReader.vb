' Fills per-size lookup tables once for the type: each size from 0 to 4096 gets a class of 12
' minus the halvings needed to bring it below 16, and a limit of two to that class minus one.
Partial Class BlockTreeReader

    Private Shared clusterSizes() As Long = New Long() {512L, 1024L, 2048L, 4096L, 8192L, 16384L, 32768L, 65536L, 131072L, 262144L, 524288L, 1048576L, 2097152L}

    Private Shared epoch As New DateTime(1601, 1, 1)

    Private Shared powers() As Integer = New Integer() {1, 2, 4, 8, 16, 32, 64, 128, 256,
                                                         512, 1024, 2048, 4096, 8192, 16384, 32768}

    Private Shared sizeIndexLimits() As Integer = New Integer(4096) {}

    Private Shared sizeClasses() As Integer = New Integer(4096) {}

    Private Shared utcOffset As TimeSpan = DateTimeOffset.Now.Offset

    Shared Sub New()
        For size = 0 To 4096
            Dim ls As Integer = size
            Dim lb As Integer = 12
            ' Size 100 halves to 50, 25 and 12, giving class 9 and limit 511; sizes below 16 keep
            ' class 12 and limit 4095.
            While ls >= 16
                ls = ls \ 2
                lb -= 1
            End While

            sizeIndexLimits(size) = powers(lb) - 1
            sizeClasses(size) = lb
        Next
    End Sub

End Class
