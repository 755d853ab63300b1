Imports System.IO
Imports System.Net
Imports VelreDex.SWWebView2

''' <summary>One embedded-browser window (SWWebView2Controller on the WebView2 stand-in, Chromium on
''' port 9444) shared by the tests of EmbeddedBrowserTests; pages come from a small server on
''' 127.0.0.1. Needs a display (the CI runs under xvfb-run).</summary>
Public Class EmbeddedBrowserFixture
    Implements IDisposable

    ''' <summary>
    ''' Served for every path except /r, /b and /f, including the root, /login and /list. Tests
    ''' depend on its exact parts: #t1 reads Hello, form #f1 holds three controls, #tb1 has one
    ''' header row and two body rows (apple 5, pear 8), #f2 has radio A checked, the layui-layer div
    ''' holds .v with text lay, and the iframe loads /f. Its UTF-8 bytes are also compared whole
    ''' against HttpRequest's result, so any edit here changes that expectation too.
    ''' </summary>
    Public Const PAGE As String =
        "<html><head><meta charset=""utf-8""><title>Embed Test</title></head><body>" &
        "<h1 id=""t1"">Hello</h1>" &
        "<form id=""f1""><input name=""uname"" value=""old""><select name=""city""><option value=""CQ"">重庆</option><option value=""CD"">成都</option></select>" &
        "<input type=""checkbox"" name=""agree""></form>" &
        "<table id=""tb1"" style=""width:100%""><thead><tr><th>name</th><th>qty</th></tr></thead>" &
        "<tbody><tr><td>apple</td><td>5</td></tr><tr><td>pear</td><td>8</td></tr></tbody></table>" &
        "<form id=""f2""><input type=""radio"" name=""lvl"" value=""A"" checked><input type=""radio"" name=""lvl"" value=""B""></form>" &
        "<div id=""layui-layer1"" class=""layui-layer""><b class=""v"">lay</b></div>" &
        "<iframe name=""inner"" src=""/f"" style=""width:400px;height:80px""></iframe></body></html>"
    ''' <summary>
    ''' Served at /f, so it is the document inside PAGE's iframe; the iframe test reads #fin, and
    ''' the declaration-number test expects the cusCiqNo and entryId values exactly as written here.
    ''' </summary>
    Public Const FRAME As String = "<html><head><meta charset=""utf-8""><title>Frame F</title></head><body><input id=""fin"" value=""in-frame"">" &
        "<input id=""cusCiqNo"" value=""I20260000123""><input id=""entryId"" value=""530120260000045678"">" &
        "<table><tbody><tr><td>1</td></tr><tr><td>2</td></tr></tbody></table></body></html>"

    ''' <summary>
    ''' Loopback address with a trailing slash, so tests build other routes by appending a bare name
    ''' such as "b" or "r".
    ''' </summary>
    Public ReadOnly BaseUrl As String
    ''' <summary>
    ''' One controller shared by every test of EmbeddedBrowserTests; tests change its page and
    ''' frame, and the test class constructor resets the frame and, when the window is off PAGE, the
    ''' page.
    ''' </summary>
    Public ReadOnly Ctrl As SWWebView2Controller
    ''' <summary>
    ''' Kept instead of throwing, so each test can fail with the controller's last error text in its
    ''' message.
    ''' </summary>
    Public ReadOnly InitOk As Boolean
    Private ReadOnly _http As New HttpListener()

    Public Sub New()
        ' Set only when empty, so arguments already present in the environment win; it is set
        ' before the controller is created further down.
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS")) Then
            Environment.SetEnvironmentVariable("WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS", "--headless --no-sandbox --disable-gpu --disable-dev-shm-usage")
        End If
        BaseUrl = "http://127.0.0.1:" & ChromeFixture.FreePort() & "/"
        _http.Prefixes.Add(BaseUrl)
        _http.Start()
        ' A single background thread answers requests one at a time. Routing: /r echoes the
        ' Referer header, a bar and the request body, /b gives a small page titled Page B, /f
        ' gives FRAME, and anything else gives PAGE. Example: a POST to /r with Referer BaseUrl &
        ' "list" and body a=1&t=2024 returns BaseUrl & "list|a=1&t=2024".
        Dim t As New Threading.Thread(
            Sub()
                ' Dispose closes the listener, which makes the blocked GetContext throw; the empty
                ' Catch lets the loop end that way without an unhandled exception on this thread.
                Try
                    Do
                        Dim ctx = _http.GetContext()
                        Dim p = ctx.Request.Url.AbsolutePath
                        Dim body = Text.Encoding.UTF8.GetBytes(If(p = "/r", ctx.Request.Headers("Referer") & "|" & New StreamReader(ctx.Request.InputStream).ReadToEnd(), If(p = "/b", "<html><head><title>Page B</title></head><body>B</body></html>", If(p = "/f", FRAME, PAGE))))
                        ' The charset matters because PAGE carries Chinese option text, and tests
                        ' compare it after a round trip through the browser.
                        ctx.Response.ContentType = "text/html; charset=utf-8"
                        ctx.Response.OutputStream.Write(body, 0, body.Length)
                        ctx.Response.Close()
                    Loop
                Catch
                End Try
            End Sub)
        ' A background thread does not keep the test process alive if the listener is never
        ' closed.
        t.IsBackground = True
        t.Start()
        Ctrl = New SWWebView2Controller()
        ' Hidden at start, as the program opens it; ShowWindow reveals it.
        InitOk = Ctrl.InitializeAndWait(BaseUrl, "Tests", "#tb1", False, 60000, True, "内嵌浏览器（测试）", False)
    End Sub

    ''' <summary>
    ''' Controller first, then the listener, whose Close ends the serving loop above.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Ctrl.Dispose()
        _http.Close()
    End Sub
End Class

''' <summary>
''' xUnit builds one EmbeddedBrowserFixture for the class and a new instance of this class per test,
''' so the constructor below runs before every test against the same window.
''' </summary>
Public Class EmbeddedBrowserTests
    Implements IClassFixture(Of EmbeddedBrowserFixture)

    Private ReadOnly F As EmbeddedBrowserFixture
    Private ReadOnly C As SWWebView2Controller

    ''' <summary>
    ''' Resets what earlier tests may have left: a frame context, and a page other than PAGE.
    ''' Example: after NavigateToAnotherPage ends on /b, the next test starts by navigating back to
    ''' BaseUrl. A page still on BaseUrl is not reloaded, so DOM edits carry over; some tests
    ''' restore what they add themselves.
    ''' </summary>
    Public Sub New(fixture As EmbeddedBrowserFixture)
        F = fixture
        C = fixture.Ctrl
        Assert.True(F.InitOk, "InitializeAndWait: " & C.GetLastError())
        C.SwitchToDocument()
        If Not C.Url().StartsWith(F.BaseUrl) OrElse C.Url().EndsWith("/b") Then Assert.True(C.Navigate(F.BaseUrl), C.GetLastError())
    End Sub

    <Fact>
    Public Sub OpenShowAndHideWindow()
        Assert.True(C.IsReady())
        C.ShowWindow()
        C.BringToFront()
        Assert.True(C.IsWindowVisible())
        C.HideWindow()
        Assert.False(C.IsWindowVisible())
        C.ShowWindow()
        Assert.True(C.IsWindowVisible())
        Assert.Equal("Embed Test", C.Title())
    End Sub

    <Fact>
    Public Sub NavigateToAnotherPage()
        ' Route b gives the Page B document; nothing here navigates back, as the next constructor
        ' does that.
        Assert.True(C.Navigate(F.BaseUrl & "b"), C.GetLastError())
        Assert.EndsWith("/b", C.Url())
        Assert.Equal("Page B", C.Title())
    End Sub

    <Fact>
    Public Sub RunScripts()
        ' ExecuteJS gives the script result as text; a script that throws, as the undefined name
        ' does, gives an empty string rather than an exception.
        Assert.Equal("3", C.ExecuteJS("1+2"))
        Assert.Equal("Hello", C.ExecuteJS("document.getElementById('t1').textContent"))
        Assert.Equal("", C.ExecuteJS("undefinedName.x"))
        ' The script sees a variable layer from which .v yields lay, the text inside the
        ' layui-layer div.
        Assert.Equal("lay", OnCore(Function(k) k.ExecInLayer("return layer.querySelector('.v').textContent;")))
        Assert.Equal("Hello", OnCore(Function(k) k.ExecuteScriptToElement("return document.getElementById('t1');")).Text())
        ' The scripts below add elements and load jQuery into the page without changing its URL,
        ' so the Finally reloads PAGE itself.
        Try
            ' A plain body button with text OK and a layer anchor with text No are also added;
            ' only the layer's OK anchor has an onclick, which sets its title to 1, so reading
            ' that title back shows that anchor was clicked.
            C.ExecuteJS("document.body.insertAdjacentHTML('afterbegin','<button>OK</button>');document.getElementById('layui-layer1').insertAdjacentHTML('beforeend','<a>No</a><a id=ok onclick=""this.title=1"">OK</a>')")
            Assert.True(C.ClickLayerButton("OK"))
            Assert.Equal("1", C.ExecuteJS("document.getElementById('ok').title"))
            ' jQuery is loaded from the system's copy, then a layui-layer-title with text A is
            ' added to the layer; WaitLayerDialog then finds A and reports false for B, which is
            ' never present.
            C.ExecuteJS(File.ReadAllText("/usr/share/javascript/jquery/jquery.min.js") & ";document.getElementById('layui-layer1').insertAdjacentHTML('afterbegin','<div class=""layui-layer-title"">A</div>')")
            Assert.True(C.WaitLayerDialog(1, "A"))
            Assert.False(C.WaitLayerDialog(1, "B"))
        Finally
            C.Navigate(F.BaseUrl)
        End Try
    End Sub

    ''' <summary>Runs f on the window's browser core, for core methods the controller does not wrap.</summary>
    Private Function OnCore(Of T)(f As Func(Of SWWebView2Core, T)) As T
        ' Calls the controller's private generic SafeInvoke through reflection: T is bound with
        ' MakeGenericMethod, and the arguments are f, Nothing and 180000. Renaming SafeInvoke or
        ' changing its signature is caught only here at run time, not at compile time.
        Return CType(GetType(SWWebView2Controller).GetMethod("SafeInvoke", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).MakeGenericMethod(GetType(T)).Invoke(C, New Object() {f, Nothing, 180000}), T)
    End Function

    <Fact>
    Public Sub ReadAndFillForm()
        C.SetElementValue("input[name=uname]", "张三")
        Assert.Equal("张三", C.GetElementValue("input[name=uname]"))
        ' SelectOption picks by option value (CD), while GetSelectText returns that option's
        ' visible text.
        Assert.True(C.SelectOption("select[name=city]", "CD"))
        Assert.Equal("成都", C.GetSelectText("select[name=city]"))
        Assert.True(C.CheckCheckbox("input[name=agree]"))
        Assert.True(C.IsCheckboxChecked("input[name=agree]"))
        Dim json = C.SerializeForm("#f1")
        Assert.Contains("张三", json)
        Assert.Contains("CD", json)
        ' The radio group serializes as its checked value, A, as a JSON string pair.
        Assert.Contains("""lvl"":""A""", C.SerializeForm("#f2"))
        ' Three bytes are written, so the size read back through the file input's files list must
        ' be "3".
        Dim up = Path.GetTempFileName()
        File.WriteAllText(up, "abc")
        C.ExecuteJS("document.body.appendChild(document.createElement('input')).type='file'")
        Assert.True(C.SetFileInputFile("input[type=file]", up))
        Assert.Equal("3", C.ExecuteJS("document.querySelector('input[type=file]').files[0].size"))
        File.Delete(up)
    End Sub

    <Fact>
    Public Sub ListsSessionAndLocalStorage()
        ' Both storages are cleared first, so each holds exactly the two keys set here and the
        ' counts total 4.
        C.ExecuteJS("sessionStorage.clear();sessionStorage.setItem('s1','a');sessionStorage.setItem('s2','b');localStorage.clear();localStorage.setItem('l1','c');localStorage.setItem('l2','d');")
        ' Late-bound Object so the lists can be indexed by position and then by key; for example,
        ' ss(0)("s1") gives "a".
        Dim ss As Object = C.getSessionStorageComMapList(), ls As Object = C.getLocalStorageComMapList()
        Assert.Equal("a|b|c|d", ss(0)("s1") & "|" & ss(1)("s2") & "|" & ls(0)("l1") & "|" & ls(1)("l2"))
        Assert.Equal(4, CInt(ss.Count + ls.Count))
    End Sub

    <Fact>
    Public Sub ReadTable()
        ' Only body rows count, so the header row is excluded and the result is 2; row and column
        ' indices are zero-based, so (1, 0) is pear.
        Assert.Equal(2, C.GetTableRowCount("#tb1"))
        Assert.Equal("pear", C.GetTableCellText("#tb1", 1, 0))
        Assert.Contains("apple", C.SerializeTable("#tb1"))
        ' Saved so the Finally can put the two original body rows back for later tests on the same
        ' page.
        Dim rowsHtml = C.ExecuteJS("document.querySelector('#tb1 tbody').innerHTML")
        Try
            ' The two imports together turn the body rows apple, pear into a1, a2, fig, kiwi, as
            ' the next assertion reads back from the first cell of each row.
            Assert.Equal(2, C.ImportToTable("[{""col_0"":""fig""},{""col_0"":""kiwi""}]", "#tb1", False))
            Assert.Equal(2, C.ImportToTable("[{""col_0"":""a1""},{""col_0"":""a2""}]", "#tb1", True, Nothing, 1))
            Assert.Equal("a1,a2,fig,kiwi", C.ExecuteJS("[].map.call(document.querySelectorAll('#tb1 tbody tr'),function(r){return r.cells[0].textContent}).join()"))
            ' From a1, a2, fig, kiwi, the first call removes one row; the second, with count -2,
            ' reports two removed and leaves kiwi as row 0.
            Assert.Equal(1, C.DeleteTableRow("#tb1", 1, 1))
            Assert.Equal(2, C.DeleteTableRow("#tb1", 1, -2))
            Assert.Equal("kiwi", C.GetTableCellText("#tb1", 0, 0))
        Finally
            ' JsonConvert.ToString yields a quoted, escaped string literal, so the saved HTML can
            ' be placed into the script as is.
            C.ExecuteJS("document.querySelector('#tb1 tbody').innerHTML=" & Newtonsoft.Json.JsonConvert.ToString(rowsHtml))
        End Try
    End Sub

    <Fact>
    Public Sub FindByXPathAndSetCheckbox()
        Dim box = C.FindXPathFirst("//form[@id='f1']/input[@type='checkbox']")
        Assert.True(C.SetUnChecked(box))
        Assert.False(C.IsChecked(box))
        Assert.True(C.SetChecked(box))
        Assert.True(C.IsChecked(box))
        ' The DOM's checked property confirms that SetChecked changed the element the XPath found,
        ' read back as a lowercase JavaScript boolean.
        Assert.Equal("true", C.ExecuteJS("document.querySelector('input[name=agree]').checked"))
        C.ExecuteJS(File.ReadAllText("/usr/share/javascript/jquery/jquery.min.js"))
        C.ExecuteJS("document.body.insertAdjacentHTML('beforeend','<a href=""#np"">Next page</a><a href=""#n"">Next</a>')")
        ' Next page comes first in the document, yet the result is #n, so link text must match
        ' whole rather than as a prefix; GetAttribute returns href as written.
        Assert.Equal("#n", C.FindByLinkText("Next").GetAttribute("href"))
    End Sub

    <Fact>
    Public Sub WorkInsideAnIframe()
        ' The selector takes an iframe with a name whose style has no display: none, and PAGE's
        ' only iframe qualifies. The Finally returns to the top document even when an assertion
        ' fails.
        Assert.True(C.SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])"), C.GetLastError())
        Try
            Assert.True(C.IsInFrame())
            Assert.Equal("in-frame", C.GetElementValue("#fin"))
            Assert.NotNull(C.ClickElement("#fin"))
            ' SendKeys runs on the core; the value afterwards equals the typed text alone, so the
            ' earlier in-frame value does not remain.
            OnCore(Function(k) k.SendKeys("当前", "typed-in-frame"))
            Assert.Equal("typed-in-frame", C.GetElementValue("#fin"))
            Assert.NotNull(C.SetElementValue("#fin", "set-in-frame"))
            Assert.Equal("set-in-frame", C.GetElementValue("#fin"))
        Finally
            C.SwitchToDocument()
        End Try
        ' Back in the top document, scripts again see PAGE's own elements.
        Assert.Equal("Hello", C.ExecuteJS("document.getElementById('t1').textContent"))
    End Sub

    <Fact>
    Public Sub EmbeddedOperationReadsDeclarationNumbers()
        Assert.Equal("1|2", C.SwEmbedReadyCheck())
        ' The constructor left the top document current, yet the values come from inputs that
        ' exist only in FRAME.
        Dim d = C.swEmbedReadEntryNos()
        Assert.Equal("ok", CStr(d("status")))
        Assert.Equal("I20260000123", CStr(d("cusCiqNo")))
        Assert.Equal("530120260000045678", CStr(d("entryId")))
    End Sub

    <Fact>
    Public Sub ToolbarButtonsReachTheHost()
        C.ShowWindow()
        ' Earlier events are cleared, so each poll returns the click just made, named after the
        ' button plus _Click, such as btnLogicCheck_Click.
        C.UI.ClearEvents()
        For Each name In {"btnLogicCheck", "btnDownloadDoc", "btnExportDec"}
            Assert.True(C.UI.ClickButton(name))
            Assert.Equal(name & "_Click", C.UI.PollEventWait(3000))
        Next
    End Sub

    <Fact>
    Public Sub TypedTextEndingInPunctuationKeepsItsOrder()
        ' A value ending in a punctuation character must come back in the same order: 50% and not
        ' %50.
        C.SetElementValue("input[name=uname]", "50%", True)
        Assert.Equal("50%", C.GetElementValue("input[name=uname]"))
        C.ExecuteJS("document.querySelector('input[name=agree]').focus()")
        ' Keys go to the focused checkbox, not to the text input set above, as the combined check
        ' shows; SendKeysClear then empties only the checkbox value.
        C.SendKeys("当前", "v2")
        Assert.Equal("50%|v2", C.GetElementValue("input[name=uname]") & "|" & C.GetElementValue("input[name=agree]"))
        C.SendKeysClear()
        Assert.Equal("50%|", C.GetElementValue("input[name=uname]") & "|" & C.GetElementValue("input[name=agree]"))
    End Sub

    <Fact>
    Public Sub ElementWrapperSetsCheckboxAndWalksToParentAndChildren()
        Dim box = C.FE("input[name=agree]")
        Assert.True(box.SetBool("true"))
        Assert.True(C.IsCheckboxChecked("input[name=agree]"))
        Assert.True(box.SetBool(Nothing))
        Assert.False(C.IsCheckboxChecked("input[name=agree]"))
        ' The third argument is a zero-based index over all body cells (apple, 5, pear, 8), so 2
        ' is pear and its parent is the second row.
        Assert.Contains("pear", C.FE("#tb1 tbody td", "", 2).Parent().Text)
        ' The text input's parent is form #f1, whose children are the input, the select and the
        ' checkbox.
        Assert.Equal(3, C.FE("input[name=uname]").Parent().Children().Count)
        C.ExecuteJS(File.ReadAllText("/usr/share/javascript/jquery/jquery.min.js"))
        Dim pear = C.FE("#tb1 tbody td", "", 2), row2 = C.FE("#tb1 tbody tr", "", 1)
        ' Traced on the pear cell: its first sibling is 8 and it has one tr ancestor; cell 3's
        ' previous element and pear's next element are pear and 8; its row has one sibling row
        ' within tbody; and row 1's first child, found td and td count give pear, pear and 2.
        Assert.Equal("8|1|pear|8|1|pear|pear|2", pear.Siblings().First.Text & "|" & pear.Parents("tr").Count & "|" & C.FE("#tb1 tbody td", "", 3).PrevElement().Text & "|" & pear.NextElement().Text & "|" &
                     pear.Parent().Siblings().Count & "|" & row2.Children().First.Text & "|" & row2.Find("td").Text & "|" & row2.FindAll("td").Count)
    End Sub

    <Fact>
    Public Sub FilteredCollectionKeepsItsCountAfterWaiting()
        ' Only td cells match (apple, 5, pear, 8); the text filter leaves one, and the count must
        ' stay one after WaitForCountGE.
        Dim cells = C.FEs("#tb1 td").FilterByText("apple")
        Assert.True(cells.WaitForCountGE(1, 5))
        Assert.Equal(1, cells.Count)
        Assert.Equal("apple", cells.Last.Text)
        ' The paragraph appears 1500 ms after the script returns, so FE finds it only by waiting;
        ' the second case uses its own class so the first paragraph is not counted.
        C.ExecuteJS("setTimeout(function(){ document.body.insertAdjacentHTML('beforeend','<p class=""late"">L</p>') }, 1500)")
        Assert.Equal("L", C.FE("p.late", waitS:=10).Text)
        C.ExecuteJS("setTimeout(function(){ document.body.insertAdjacentHTML('beforeend','<p class=""late2"">L</p>') }, 1500)")
        Assert.Equal(1, C.FEs("p.late2", waitS:=10).Count)
    End Sub

    <Fact>
    Public Sub FastDownloadToBareFileNameAndWithTimeout()
        ' A file name with no folder, so FastDownload writes relative to the current directory;
        ' the Finally deletes it there.
        Dim name = "embed_dl_" & Guid.NewGuid().ToString("N") & ".html"
        ' Port 0 lets the system pick a free loopback port; the listener is started but never
        ' accepts or answers, so the second download can end only through its time limit, and the
        ' stopwatch bounds the whole wait.
        Dim silent As New Sockets.TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            ' An empty result means success here; a failed download returns non-empty text.
            Assert.Equal("", C.FastDownload(F.BaseUrl & "b", name))
            Assert.Contains("Page B", File.ReadAllText(name))
            Dim sw = Stopwatch.StartNew()
            Assert.NotEqual("", C.FastDownload("http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/slow", name, 2))
            Assert.True(sw.Elapsed.TotalSeconds < 20, "waited " & sw.Elapsed.TotalSeconds & " s")
        Finally
            silent.Stop()
            File.Delete(name)
        End Try
    End Sub

    <Fact>
    Public Sub FetchByXHRSendsTheRefererAndTheBodyFields()
        Dim fields As New Dictionary(Of String, String) From {{"t", "2024"}}
        ' The /r route echoes Referer and body, so the expected text shows the fourth argument
        ' sent as Referer and the fields appended to the body after an ampersand.
        Assert.Equal(F.BaseUrl & "list|a=1&t=2024", C.FetchByXHR(F.BaseUrl & "r", "POST", "a=1", F.BaseUrl & "list", fields))
    End Sub

    <Fact>
    Public Sub AutoLoginThatStaysOnTheLoginPageFails()
        ' /login serves PAGE, so the browser never leaves a login page and AutoLogin must report
        ' false.
        Assert.False(C.AutoLogin(F.BaseUrl & "login", "88888888", 5))
        C.ExecuteJS("document.body.innerHTML='<button onclick=""location.href=\'/b\'"">登录</button>'")
        Assert.False(C.getLauchFormId("", "88888888", "", False))
        ' The body was replaced and the button may have moved the page, so PAGE is loaded again
        ' explicitly.
        Assert.True(C.Navigate(F.BaseUrl), C.GetLastError())
    End Sub

    <Fact>
    Public Sub HttpRequestGivesTheBytesOfTheResponse()
        ' The root path serves PAGE encoded as UTF-8, so the bytes must equal those of the
        ' constant exactly; Assert.Equal compares the arrays element by element.
        Assert.Equal(Text.Encoding.UTF8.GetBytes(EmbeddedBrowserFixture.PAGE), CType(C.HttpRequest(F.BaseUrl, "GET", "", "", Nothing, 30000, True), Byte()))
    End Sub
End Class
