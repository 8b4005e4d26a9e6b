Public Class SearchTests
    <Fact>
    Public Sub S02_SearchFramesetHandsItsKeysToBothFrames()
        Dim html = New WebApp().Get("Search.aspx?tp=LSPicker.aspx&bp=LSResult.aspx&tid=txt1")
        Assert.Contains("name=""SearchBar""", html)
        Assert.Contains("name=""SearchResult""", html)
        Assert.Contains("frmTop", html)
    End Sub

    <Fact>
    Public Sub S01_PleaseWaitServesThroughTheHost()
        Dim app As New WebApp()
        Assert.Contains("Please wait", app.Get("PleaseWait.aspx"))
        Assert.Contains("Please wait", app.PostBack(Nothing))
    End Sub
End Class
