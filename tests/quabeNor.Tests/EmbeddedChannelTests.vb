''' <summary>The program's embedded browser (内嵌浏览器 button → BusinessRunner.SwToggleWindow → SWWebView2Controller on the
''' WebView2 stand-in), on the main window of <see cref="ProgramFixture"/> (one main window per test process).</summary>
Partial Public Class ProgramTests

    <Fact>
    Public Sub EmbeddedBrowserButton_OpensTheWindowWithAPage()
        ' The button toggles: a window left open by another test is hidden first.
        If quabeNor.BusinessRunner.SwWindowLightVisible() Then UiCall("BtnSwWin_Click", Nothing, EventArgs.Empty)
        UiCall("BtnSwWin_Click", Nothing, EventArgs.Empty)
        Assert.Equal("内嵌浏览器窗口已唤起", Status())
        Assert.True(quabeNor.BusinessRunner.SwWindowLightVisible())
        Dim c = quabeNor.BusinessRunner.GetSWController()
        ' The program opens the customs site's desk page: here it is that site's stand-in or Chromium's error page for it.
        Dim text As String = ""
        For i = 1 To 100
            text = c.ExecuteJS("document.body.innerText")
            If text <> "" Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.NotEqual("", text)
    End Sub
End Class
