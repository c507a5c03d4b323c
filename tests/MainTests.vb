Public Class MainTests
    <Fact>
    Public Sub VersionAnswersThroughTheProgId()
        Dim Main As Object = CreateObject("NorleVio.Hex.Main")
        Main.Go()
        Assert.Equal("v1.1.2 22nd January 2006", Main.Version())
    End Sub
End Class
