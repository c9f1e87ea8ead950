Imports System.Text

Public Class NativeTests

    ' Adler-32("Wikipedia") = 11e60398 (the pack archive's table checksums).
    <Fact>
    Public Sub Adler32GivesPublishedChecksum()
        Assert.Equal(&H11E60398UL, Adler32Checksum.ComputeAdler32(Encoding.ASCII.GetBytes("-Wikipedia"), 1L, 9L))
    End Sub
End Class
