Public Class SmokeTests
    <Fact>
    Public Sub Loads()
        Assert.Equal("1", "1")
    End Sub
End Class
