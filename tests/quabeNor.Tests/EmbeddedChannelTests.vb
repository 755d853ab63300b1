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

''' <summary>The business functions on the embedded channel (通道：内嵌浏览器), against the customs site stand-in: its
''' fixture starts before any test here opens the embedded browser, whose Chromium takes the stand-in's host rules
''' (start.sh's env.sh) when it starts; it is part of <see cref="ProgramFixture"/> and stops with it. The class runs
''' alone: the fixture's Chrome login and the embedded channel's DevTools connection share the library's per-process
''' state with CustomsSiteTests' own.</summary>
<Collection("Run alone")>
Partial Public Class ProgramTests

    Friend Shared Function StartSite() As CustomsSiteFixture
        Dim s As New CustomsSiteFixture()
        Dim env = IO.File.ReadAllText(IO.Path.Combine(s.Dir, "env.sh"))
        Dim arg = Text.RegularExpressions.Regex.Match(env, "WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS=(.*)").Groups(1).Value
        Environment.SetEnvironmentVariable("WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS", Text.RegularExpressions.Regex.Replace(arg, "\\(.)", "$1"))
        Return s
    End Function

    ''' <summary>Runs a business function's handler as its list entry does, with the parameter box set; gives the status.</summary>
    Private Function Biz(handler As String, params As String, ParamArray args As Object()) As String
        UiDo(Sub() CType(F.Field("txtBizIn"), System.Windows.Forms.TextBox).Text = "通道：内嵌浏览器" & vbCrLf & params)
        UiCall(handler, args)
        Return Status()
    End Function

    Private Function StoreDecNos(fromDay As String, toDay As String, keep As Func(Of Newtonsoft.Json.Linq.JToken, Boolean)) As List(Of String)
        Return F.Site.Store()("declarations").Where(Function(d) String.CompareOrdinal(CStr(d("updateTime")), fromDay) >= 0 AndAlso String.CompareOrdinal(CStr(d("updateTime")).Substring(0, 10), toDay) <= 0 AndAlso keep(d)) _
                   .Select(Function(d) CStr(d("cusCiqNo"))).OrderBy(Function(x) x).ToList()
    End Function

    <Fact>
    Public Sub EmbeddedLogicCheck_ChecksEachNumberInTheEmbeddedBrowser()
        Assert.Contains("成功", Biz("Biz_SwLogin", "版块序号/网址：1"))
        Assert.StartsWith("查询已执行", Biz("Biz_DecQueryExecute", "日期区间：20261209-20261215", True))
        Dim c = quabeNor.BusinessRunner.GetSWController()
        For Each no In {"I20260000000000002", "E20260000000000003"}
            ' the detail page of the number opens in the embedded browser; the check's field definitions come from the
            ' licence server behind it, which refuses here
            Dim st = Biz("Biz_DecLogicCheck", "编号清单：" & no, True)
            c.SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])", Nothing)
            Assert.Equal(no, c.ExecuteJS("(document.querySelector('#decHeadForm #cusCiqNo')||{}).value"))
            Assert.Contains("逻辑校验取数失败", st)
        Next
    End Sub

    <Fact>
    Public Sub EmbeddedDecQuery_WithOneConditionGivenListsEveryMatchingDeclaration()
        Assert.Contains("成功", Biz("Biz_SwLogin", "版块序号/网址：1"))
        ' 进口 alone over more than 7 days (the advanced form), 否 alone within 7 days (the basic form)
        For Each q In {({"进出口标志：进口", "20260720", "20261206", "I", ""}), ({"是否结关：否", "20261209", "20261215", "", "否"})}
            Assert.StartsWith("查询已执行", Biz("Biz_DecQueryExecute", q(0) & vbCrLf & "日期区间：" & q(1) & "-" & q(2), True))
            Dim got = Newtonsoft.Json.Linq.JArray.Parse(quabeNor.BusinessRunner.SwSerializeTable()).Select(Function(r) CStr(r("cusCiqNo"))).OrderBy(Function(x) x).ToList()
            Dim fromDay = q(1).Insert(6, "-").Insert(4, "-"), toDay = q(2).Insert(6, "-").Insert(4, "-")
            Assert.Equal(StoreDecNos(fromDay, toDay, Function(d) (q(3) = "" OrElse CStr(d("cusIEFlag")) = q(3)) AndAlso (q(4) = "" OrElse CStr(d("closed")) = q(4))), got)
        Next
    End Sub

    <Fact>
    Public Sub EmbeddedTransitUpload_AfterTheLoginIntoModule2SendsTheTemplate()
        Dim xlsx = IO.Path.Combine(F.Dir, "转关单数据导入模板.xlsx")
        Dim app As Object = New HostStubs.Excel.Application()
        Dim wb = app.Workbooks.Add()
        wb.Worksheets(1).Range("A1:C1").Value2 = New Object(,) {{"转关单表头", "提运单号", "COSU6312345671"}}
        wb.SaveAs(xlsx)
        wb.Close(False)
        Assert.StartsWith("error:授权验证未通过", CStr(quabeNor.BusinessRunner.SwTransitUploadRun("2", xlsx, True)("status")))
        ' behind the check, as SwTransitUploadRun goes on: the embedded login into module 2, its DevTools connection, the upload
        Assert.True(quabeNor.BusinessRunner.SwLoginEmbed("2", ""))
        Dim cdp = CType(GetType(quabeNor.BusinessRunner).GetMethod("GetEmbedCdp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing), VelreDex.CDPWebSocket.CDPWebSocket)
        Dim res = CType(cdp.SwTransitUploadTemplate(xlsx, 30.0F), VelreDex.DictionaryCOM.DictionaryCOM)
        cdp.Disconnect()
        Assert.Equal("ok", CStr(res("status")))
        Assert.StartsWith("T2026", CStr(res("统一编号")))
        Assert.Equal("COSU6312345671", CStr(F.Site.Store()("transits").Last()("firstRow")(2)))
    End Sub

    <Fact>
    Public Sub EmbeddedQueryList_OnAnEmptyRangeHasNoRows()
        Assert.Contains("成功", Biz("Biz_SwLogin", "版块序号/网址：1"))
        Assert.StartsWith("查询已执行", Biz("Biz_DecQueryExecute", "日期区间：20200106-20200110", True))
        Assert.StartsWith("error:授权验证未通过", CStr(quabeNor.BusinessRunner.SwGetQueryList(True, True)("status")))
        ' behind the check (the library checks it for a named app): one page, and all pages as 遍历查询提取 reads them
        For Each full In {False, True}
            Dim d = quabeNor.BusinessRunner.GetSWController().swGetQueryList("", "", 1, full)
            Assert.Equal(0, CInt(d("count")))
            Assert.All(CType(d("rows"), Array).Cast(Of Object)(), Sub(v) Assert.Equal("", CStr(v)))
        Next
    End Sub

    <Fact>
    Public Sub EmbeddedDecQuery_NextAfterAMonthQueriesTheWholeNextMonth()
        Assert.Contains("成功", Biz("Biz_SwLogin", "版块序号/网址：1"))
        Assert.StartsWith("查询已执行", Biz("Biz_DecQueryExecute", "日期区间：20260401-20260430", True))
        Assert.Contains("next → 20260501-20260531；", Biz("Biz_DecQueryExecute", "日期区间：上月 next", True))
    End Sub
End Class
