Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports Cdp = VelreDex.CDPWebSocket

''' <summary>Headless Debian chromium on a free DevTools port (not 9222, which other test classes and tools use) with pages served from 127.0.0.1 by the
''' fixture. The code injects jQuery from cdn.jsdelivr.net: --host-resolver-rules maps that host to a
''' local HTTPS server (self-signed, openssl) serving Debian's libjs-jquery copy.</summary>
Public Class ChromeFixture
    Implements IDisposable

    ''' <summary>
    ''' Runs the CDPWebSocket tests against one headless chromium that xUnit creates once for the
    ''' class through ChromeFixture, so every test shares its tabs and cookies. The fixture serves
    ''' the test pages from an HttpListener and answers the CDN host over TLS on a second port,
    ''' which chromium's resolver rules substitute for it. Its constructor returns once the start
    ''' page reports complete or 30 seconds pass. Most tests go through Open, which connects on the
    ''' fixture's port and navigates; the rest drive the HostStubs Excel, shortcut and card-reader
    ''' hosts, the preferences file and the launcher.
    ''' </summary>
    Public Shared ReadOnly Port As Integer = FreePort()
    Public ReadOnly BaseUrl As String
    Private ReadOnly _http As HttpListener
    Private ReadOnly _tls As TcpListener
    Private ReadOnly _chrome As Process
    ''' <summary>
    ''' One folder per fixture holds the bootstrap-table package, the key and certificate files and
    ''' chromium's profile; Dispose deletes it whole.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "cdp_test_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _bootstrapTable As String

    ''' <summary>
    ''' Start page for most tests. jQuery comes from the CDN address the fixture maps locally, and
    ''' bootstrap-table fills #tb1 with apple/5 and pear/8. The two links differ only in their text
    ''' ("next" and "next page"), for exact and partial link searches, and the inner iframe loads
    ''' /frame. The Ask button calls confirm() from setTimeout, so the script that clicks it returns
    ''' before the dialog holds the page.
    ''' </summary>
    Public Const PAGE As String =
        "<html><head><meta charset=""utf-8""><title>CDP Test</title><script src=""https://cdn.jsdelivr.net/npm/jquery@3.6.0/dist/jquery.min.js""></script>" &
        "<script src=""/bootstrap-table.min.js""></script></head><body>" &
        "<h1 id=""t1"">Hello</h1><span id=""out""></span>" &
        "<form id=""f1""><input name=""uname"" id=""uname"" value=""old""><select name=""city"" id=""city""><option value=""CQ"">重庆</option><option value=""CD"">成都</option></select>" &
        "<input type=""checkbox"" name=""agree"" id=""agree""><button type=""button"" id=""btn"" onclick=""document.getElementById('out').textContent='clicked'"">Go</button>" &
        "<button type=""button"" id=""ask"" onclick=""setTimeout(function(){document.getElementById('out').textContent=confirm('sure?')?'yes':'no'},0)"">Ask</button></form>" &
        "<table id=""tb1"" style=""width:100%""></table><script>$('#tb1').bootstrapTable({columns:[{field:'name',title:'名称'},{field:'qty',title:'数量'}]," &
        "data:[{name:'apple',qty:'5'},{name:'pear',qty:'8'}]})</script>" &
        "<a href=""/b"">next</a><a href=""/b"">next page</a><iframe name=""inner"" src=""/frame""></iframe></body></html>"

    ''' <summary>A page without jQuery: SerializeForm injects it from the CDN address.</summary>
    Public Const PLAIN As String =
        "<html><head><meta charset=""utf-8""><title>Plain</title></head><body><form id=""f2""><input name=""k"" value=""v1""></form></body></html>"

    ''' <summary>A page laid out like the single window's shell: sidebar menu, top tab bar, one iframe per tab.</summary>
    Public Const SHELL As String =
        "<html><head><meta charset=""utf-8""><title>Shell</title></head><body>" &
        "<ul id=""menu_li""><li><a data-href=""/frame?m=dec"" menuid=""1""><span class=""nav-label"">报关数据查询</span></a></li>" &
        "<li><a data-href=""/frame?m=invt"" menuid=""2""><span class=""nav-label"">保税核注清单查询</span></a></li></ul>" &
        "<div class=""page-tabs-content""><a class=""J_menuTab active"" data-id=""/frame?m=home"">首页</a></div>" &
        "<div id=""frames""><iframe name=""iframe0"" data-id=""/frame?m=home"" src=""/frame?m=home""></iframe></div><script>" &
        "function show(u){document.querySelectorAll('a.J_menuTab').forEach(function(x){x.classList.toggle('active',x.getAttribute('data-id')==u)});" &
        "document.querySelectorAll('#frames iframe').forEach(function(f){f.style.display=f.getAttribute('data-id')==u?'':'none'})}" &
        "function openTab(u,n){var bar=document.querySelector('.page-tabs-content');var t=bar.querySelector('a[data-id=""'+u+'""]');" &
        "if(!t){t=document.createElement('a');t.className='J_menuTab';t.setAttribute('data-id',u);t.innerHTML=n+' <i class=""fa fa-times-circle""></i>';bar.appendChild(t);" &
        "var f=document.createElement('iframe');f.name='iframe'+bar.children.length;f.setAttribute('data-id',u);f.src=u;document.getElementById('frames').appendChild(f);" &
        "t.onclick=function(){show(u)};t.querySelector('i').onclick=function(e){e.stopPropagation();t.remove();f.remove();show('/frame?m=home')}}show(u)}" &
        "document.querySelectorAll('#menu_li a').forEach(function(a){a.onclick=function(){openTab(a.getAttribute('data-href'),a.textContent.trim())}});" &
        "document.querySelector('a.J_menuTab').onclick=function(){show('/frame?m=home')};</script></body></html>"

    ''' <summary>
    ''' The servers start before chromium, because chromium loads BaseUrl as soon as it runs and
    ''' that page then fetches jQuery from the TLS server.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_dir)
        ' the single window's list pages are bootstrap-table grids: the npm package supplies its script
        RunTool("npm", "pack bootstrap-table@1.27.3 --pack-destination " & _dir)
        RunTool("tar", "xzf " & Path.Combine(_dir, "bootstrap-table-1.27.3.tgz") & " -C " & _dir & " package/dist/bootstrap-table.min.js")
        _bootstrapTable = Path.Combine(_dir, "package", "dist", "bootstrap-table.min.js")
        ' HTTP pages
        Dim httpPort = FreePort()
        _http = New HttpListener()
        _http.Prefixes.Add("http://127.0.0.1:" & httpPort & "/")
        _http.Start()
        Dim t As New Threading.Thread(AddressOf ServeHttp) With {.IsBackground = True}
        t.Start()
        BaseUrl = "http://127.0.0.1:" & httpPort & "/"
        ' HTTPS stand-in for cdn.jsdelivr.net
        Dim tlsPort = FreePort()
        Dim cert = MakeCert()
        _tls = New TcpListener(IPAddress.Loopback, tlsPort)
        _tls.Start()
        Dim t2 As New Threading.Thread(Sub() ServeTls(cert)) With {.IsBackground = True}
        t2.Start()
        ' headless chromium
        Dim args = "--remote-debugging-port=" & Port & " --remote-allow-origins=* --user-data-dir=" & Path.Combine(_dir, "profile") &
            " --no-sandbox --headless --disable-gpu --no-first-run --disable-background-networking --disable-component-update --disable-sync" &
            " --ignore-certificate-errors ""--host-resolver-rules=MAP cdn.jsdelivr.net:443 127.0.0.1:" & tlsPort & """ " & BaseUrl
        _chrome = Process.Start(New ProcessStartInfo("/usr/bin/chromium", args) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        _chrome.BeginErrorReadLine() : _chrome.BeginOutputReadLine()
        ' ready once the start page has finished loading (scripts, frame)
        Dim deadline = DateTime.Now.AddSeconds(30)
        Do
            Try
                ' PageEval returns the raw reply text, so "complete" is looked for anywhere in the
                ' JSON rather than in a parsed value.
                If PageEval("document.readyState").Contains("complete") Then Exit Do
            Catch
            End Try
            Threading.Thread.Sleep(300)
        Loop While DateTime.Now < deadline
    End Sub

    ''' <summary>Evaluates an expression in the first page target over a separate DevTools socket.</summary>
    Private Shared Function PageEval(expr As String) As String
        Dim wsUrl As String = CStr(PageTargets().First()("webSocketDebuggerUrl"))
        Using ws As New WebSockets.ClientWebSocket()
            ws.ConnectAsync(New Uri(wsUrl), Threading.CancellationToken.None).Wait(3000)
            ' Only one request is sent per socket, so the fixed id 1 cannot collide.
            ' JsonConvert.ToString quotes and escapes the expression, and returnByValue puts the
            ' result's value inline in the reply.
            Dim msg = Text.Encoding.UTF8.GetBytes("{""id"":1,""method"":""Runtime.evaluate"",""params"":{""expression"":" & Newtonsoft.Json.JsonConvert.ToString(expr) & ",""returnByValue"":true}}")
            ws.SendAsync(New ArraySegment(Of Byte)(msg), WebSockets.WebSocketMessageType.Text, True, Threading.CancellationToken.None).Wait(3000)
            Dim buf(65535) As Byte
            Dim rt = ws.ReceiveAsync(New ArraySegment(Of Byte)(buf), Threading.CancellationToken.None)
            If Not rt.Wait(3000) Then Return ""
            ' The whole reply frame comes back unparsed, e.g.
            ' {"id":1,"result":{"result":{"type":"string","value":"complete"}}}. A single receive
            ' of at most 64 KiB is read, and "" is returned when nothing arrives within 3 s.
            Return Text.Encoding.UTF8.GetString(buf, 0, rt.Result.Count)
        End Using
    End Function

    ''' <summary>The page targets that the browser lists, in its order.</summary>
    Private Shared Function PageTargets() As List(Of Newtonsoft.Json.Linq.JToken)
        Using wc As New WebClient()
            Return Newtonsoft.Json.Linq.JArray.Parse(wc.DownloadString("http://127.0.0.1:" & Port & "/json/list")).Where(Function(t) CStr(t("type")) = "page").ToList()
        End Using
    End Function

    ''' <summary>Waits until a closed tab has left the target list: while it is listed first, the next test's Connect picks it and fails.</summary>
    Public Shared Sub WaitForOnePage()
        ' Polls every 100 ms for at most 5 s and returns quietly even if more than one page is
        ' still listed.
        Dim deadline = DateTime.Now.AddSeconds(5)
        Do While PageTargets().Count > 1 AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Binding port 0 lets the OS choose a free port, and the listener is stopped before returning
    ''' so the caller can bind that port itself. Port is taken once per test process, when the class
    ''' is first used.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim p = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return p
    End Function

    ''' <summary>
    ''' Handles one request at a time on this thread until Stop makes GetContext throw. Routing
    ''' looks only at the path, so /frame?m=dec reaches the /frame case, and only that case uses the
    ''' query.
    ''' </summary>
    Private Sub ServeHttp()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = _http.GetContext()
            Catch
                Return
            End Try
            Dim p = ctx.Request.Url.AbsolutePath
            Dim body As Byte()
            Select Case p
                Case "/b" : body = Text.Encoding.UTF8.GetBytes("<html><head><title>Page B</title></head><body>B</body></html>")
                Case "/shell" : body = Text.Encoding.UTF8.GetBytes(SHELL)
                Case "/plain" : body = Text.Encoding.UTF8.GetBytes(PLAIN)
                Case "/bootstrap-table.min.js"
                    body = If(File.Exists(_bootstrapTable), File.ReadAllBytes(_bootstrapTable), New Byte() {})
                    ctx.Response.ContentType = "application/javascript"
                ' The query is echoed raw, so /frame?m=dec puts ?m=dec into #q. Form fq (a=x, b=y)
                ' gives the form-id and form-reset tests a form inside a frame.
                Case "/frame" : body = Text.Encoding.UTF8.GetBytes("<html><body><input id=""fin"" value=""inside""><span id=""fs"">frame text</span><span id=""q"">" & ctx.Request.Url.Query & "</span>" &
                    "<form id=""fq""><input name=""a"" value=""x""><input name=""b"" value=""y""></form></body></html>")
                ' The form submits by GET to /b, so after typing x and y the browser lands on
                ' b?a=x&b=y.
                Case "/keys" : body = Text.Encoding.UTF8.GetBytes("<html><body><form action=""/b""><input id=""a"" name=""a""><input id=""b"" name=""b""><input type=""submit""></form></body></html>")
                Case "/doc.pdf"
                    ' A minimal PDF: the %PDF-1.4 header, a catalog with an empty page tree, and
                    ' the %%EOF trailer. /b is the HTML page that the download tests expect to be
                    ' rejected.
                    body = Text.Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf & "1 0 obj<</Type/Catalog/Pages 2 0 R>>endobj 2 0 obj<</Type/Pages/Kids[]/Count 0>>endobj" & vbLf & "trailer<</Root 1 0 R>>" & vbLf & "%%EOF" & vbLf)
                    ctx.Response.ContentType = "application/pdf"
                Case Else : body = Text.Encoding.UTF8.GetBytes(PAGE)
            End Select
            Try
                ' Only routes that set no type of their own get HTML. Write errors, such as a
                ' client that has gone, are swallowed so the loop keeps serving.
                If ctx.Response.ContentType Is Nothing Then ctx.Response.ContentType = "text/html; charset=utf-8"
                ctx.Response.OutputStream.Write(body, 0, body.Length)
                ctx.Response.Close()
            Catch
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Makes a two-day self-signed certificate for CN cdn.jsdelivr.net and bundles it with its key
    ''' into a PFX. The PFX password x is the one X509Certificate2 opens it with.
    ''' </summary>
    Private Function MakeCert() As X509Certificate2
        Dim key = Path.Combine(_dir, "k.pem"), crt = Path.Combine(_dir, "c.pem"), pfx = Path.Combine(_dir, "c.pfx")
        RunTool("openssl", $"req -x509 -newkey rsa:2048 -nodes -keyout {key} -out {crt} -days 2 -subj /CN=cdn.jsdelivr.net")
        RunTool("openssl", $"pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out {pfx} -inkey {key} -in {crt} -passout pass:x")
        Return New X509Certificate2(pfx, "x")
    End Function

    ''' <summary>
    ''' Drains standard output, then standard error, and returns when the tool exits whatever its
    ''' exit code. A tool that fails is noticed only through the files it did not write.
    ''' </summary>
    Private Shared Sub RunTool(exe As String, args As String)
        Using p = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
            p.StandardOutput.ReadToEnd()
            p.StandardError.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    Private Sub ServeTls(cert As X509Certificate2)
        Dim js = File.ReadAllBytes("/usr/share/javascript/jquery/jquery.min.js")
        Do
            Dim c As TcpClient
            Try
                c = _tls.AcceptTcpClient()
            Catch
                Return
            End Try
            Dim worker As New Threading.Thread(
                Sub()
                    Try
                        Using ssl As New SslStream(c.GetStream())
                            ' TLS 1.2 only, with no client certificate and no revocation check;
                            ' the request is read into one buffer and not parsed.
                            ssl.AuthenticateAsServer(cert, False, System.Security.Authentication.SslProtocols.Tls12, False)
                            Dim buf(8191) As Byte
                            ssl.Read(buf, 0, buf.Length)
                            ' Connection: close and the exact Content-Length let the browser take
                            ' the body and end the connection after one response. The CORS header
                            ' lets a page of any origin read the response.
                            Dim head = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/javascript" & vbCrLf &
                                "Access-Control-Allow-Origin: *" & vbCrLf & "Content-Length: " & js.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                            ssl.Write(head) : ssl.Write(js) : ssl.Flush()
                        End Using
                        c.Close()
                    Catch
                    End Try
                End Sub) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each step has its own Try so that one failure does not skip the rest. Chromium is killed
        ' first so that its profile under _dir is no longer in use when the folder is deleted.
        Try : _chrome.Kill() : _chrome.WaitForExit(5000) : Catch : End Try
        Try : _http.Stop() : Catch : End Try
        Try : _tls.Stop() : Catch : End Try
        Try : Directory.Delete(_dir, True) : Catch : End Try
    End Sub
End Class

''' <summary>CDPWebSocket jobs against the fixture's headless chromium, then the branches and error
''' paths they rest on; ChromeLauncher/ChromePreferences; SwFunctionCOM against the card-reader stand-in.</summary>
Public Class ChromeTests
    Implements IClassFixture(Of ChromeFixture)

    ''' <summary>
    ''' One fixture is shared by the class; xUnit builds a new ChromeTests for each test and passes
    ''' the same instance in.
    ''' </summary>
    Private ReadOnly _fx As ChromeFixture

    Public Sub New(fx As ChromeFixture)
        _fx = fx
    End Sub

    ''' <summary>Connects on the fixture's port and opens page (relative to the base URL).</summary>
    Private Function Open(Optional page As String = "") As Cdp.CDPWebSocket
        ' Each test gets a new CDPWebSocket, but every one attaches to the same browser.
        ' Navigate's third argument 1 loads the URL in the current tab, whereas OpensAndClosesATab
        ' uses 2 to open a new tab.
        Dim c As New Cdp.CDPWebSocket()
        Assert.True(c.Connect(True, ChromeFixture.Port, 0))
        Assert.True(c.Navigate(_fx.BaseUrl & page, 20, 1, ""))
        Return c
    End Function

    <Fact>
    Public Sub ConnectsNavigatesAndGoesBack()
        Dim c = Open()
        Assert.True(c.IsConnected(""))
        Assert.Equal("CDP Test", c.Title())
        Assert.True(c.Navigate(_fx.BaseUrl & "b", 20, 1, ""))
        Assert.Equal("Page B", c.Title())
        ' Going back from /b lands on BaseUrl exactly, trailing slash included.
        c.GoBack(True)
        Assert.Equal(_fx.BaseUrl, c.Url())
    End Sub

    <Fact>
    Public Sub FindsAChildOfAnElementAndCssPseudoClassesWithoutJQuery()
        Dim c = Open()
        ' #uname is looked up beneath the #f1 element rather than in the whole document.
        Assert.Equal("old", c.FindElementOnElement(CType(c.FE("#f1"), Cdp.WebElement), "#uname").GetValue())
        ' PLAIN loads no jQuery, so this :not() selector is matched on a page where jQuery is
        ' absent.
        c = Open("plain")
        Assert.NotNull(c.FE("input:not([type=checkbox])"))
    End Sub

    <Fact>
    Public Sub UpdatesAPlainTableRowWithZeroAndFalse()
        Dim c = Open()
        c.ExecuteScript("document.body.insertAdjacentHTML('beforeend', '<table id=""nt""><tbody><tr><td>a</td><td>b</td></tr></tbody></table>')", Nothing, 5000, False)
        ' One object fills one row: its values go into the row's cells in order. The falsy 0 and
        ' false are written as the text 0 and false, giving 0|false rather than blanks.
        Assert.Equal(1, c.UpdateTableRow("[{""q"":0,""ok"":false}]", "#nt"))
        Assert.Equal("0|false", c.ExecuteScript("[].map.call(document.querySelectorAll('#nt td'), function(d){ return d.textContent }).join('|')", Nothing, 5000, False))
    End Sub

    <Fact>
    Public Sub FindsTheElementsOfATopLayerFromInsideAFrame()
        Dim c = Open()
        ' The layui-layer is added to the main document, outside the frame the test then switches
        ' into.
        c.ExecuteScript("document.body.insertAdjacentHTML('beforeend', '<div class=""layui-layer"" times=""1""><div class=""layui-layer-content""><input></div></div>')", Nothing, 5000, False)
        Assert.True(c.SwitchToFrame(False, "iframe[name=inner]", Nothing))
        ' The layer's input is found from inside the frame. The next line shows that the frame is
        ' still the current document afterwards, since #fs exists only in /frame.
        Assert.Equal(1, c.FindElementsInLayer("input").Count)
        Assert.Equal("frame text", c.GetElementText("#fs"))
    End Sub

    <Fact>
    Public Sub GivesTheSelectorPathAndTheFormIdOfMatchedElements()
        Dim c = Open()
        ' Both links contain "next"; the returned selector is passed back to querySelector to show
        ' that it picks out the second one.
        Dim sel = c.FindSelectorBaseByText("a", "next page")
        Assert.Equal("next page", c.ExecuteScript("document.querySelector(" & Newtonsoft.Json.JsonConvert.ToString(sel) & ").textContent", Nothing, 5000, False))
        ' Form fq exists only in the /frame page of the inner iframe, not in PAGE itself.
        Assert.Equal("#fq", c.CurrentFormId("form[id='fq']"))
        ' an element without an id: its first class that is neither a state nor a number, under the nearest ancestor with an id
        c.ExecuteScript("document.body.insertAdjacentHTML('beforeend', '<div id=""gp""><i class=""active 12 x"">s</i></div>')", Nothing, 5000, False)
        ' Here active is passed over as a state and 12 as a number, leaving x. The i is the first
        ' child of #gp, hence nth-child(1).
        Assert.Equal("#gp > i.x:nth-child(1)", c.FE("#gp i").GetIdOrPath())
    End Sub

    <Fact>
    Public Sub RunsScripts()
        Dim c = Open()
        Assert.Equal("3", c.ExecuteScript("1 + 2", Nothing, 5000, False))
        Assert.Equal("Hello", c.ExecuteScript("document.getElementById('t1').textContent", Nothing, 5000, False))
        ' a function ending in a semicolon, one value argument, and text results
        Assert.Equal("5", c.ExecuteScript("(function(){ return 5; })();", Nothing, 5000, False))
        ' A script containing return runs as a function body with 41 as arguments[0], so 41 + 1
        ' gives "42".
        Assert.Equal("42", c.ExecuteScript("return arguments[0] + 1", 41, 5000, False))
        Assert.Equal("CDP Test", c.ExecToObject("document.title"))
        Assert.Equal("string", c.GetScriptType("document.title;"))
    End Sub

    <Fact>
    Public Sub FindsElementsAndActsOnThem()
        Dim c = Open()
        ' SetText returns the element, so GetValue in the same chain reads the new value.
        Assert.Equal("typed", c.FE("#uname").SetText("typed").GetValue())
        c.ClickElement("#btn", False)
        Assert.Equal("clicked", c.GetElementText("#out"))
        Assert.Equal(2, c.FEs("#tb1 tbody tr").Count)
        ' bootstrap-table renders the cells row by row as apple, 5, pear, 8, so index 3 is pear's
        ' quantity.
        Assert.Equal("8", c.FEs("#tb1 tbody td")(3)(False))
        Assert.NotNull(c.FindElementByLinkText("next"))
        ' :contains is jQuery syntax, not standard CSS; PAGE has jQuery loaded.
        Assert.Equal("pear", c.FE("#tb1 td:contains('pear')").Text(False))
        ' elements reached through a script can be waited on and indexed, and SetBool fires one change event
        Assert.True(c.FE("#f1").Find("#uname")(0).WaitForVisible(2))
        Assert.True(c.ExecuteScriptToElement("document.getElementById('uname')").WaitForVisible(2))
        Assert.True(c.FindElementByXpath("//input[@id='uname']").WaitForVisible(2))
        Assert.Equal(2, c.FE("#f1").Children()(1).GetIndex())
        ' The trailing 1 makes the script's value a number rather than the assigned handler
        ' function. window.changes then counts change events on #agree.
        c.ExecuteScript("window.changes=0;document.getElementById('agree').onchange=function(){changes++};1", Nothing, 5000, False)
        Assert.True(c.FE("#agree").SetBool())
        Assert.Equal("1", c.ExecuteScript("changes", Nothing, 5000, False))
    End Sub

    <Fact>
    Public Sub SerializesTheMainDocumentTableInVisibleAndDomModes()
        Dim c = Open()
        ' Both the shown-cell mode and the whole-DOM mode must reach the rows bootstrap-table
        ' rendered.
        Assert.Contains("pear", c.SerializeTable("#tb1", "", "body", "", False, "visible"))
        Assert.Contains("pear", c.SerializeTable("#tb1", "", "body", "", False, "alldom"))
    End Sub

    <Fact>
    Public Sub FindsEveryLinkByTextAndByPartOfIt()
        Dim c = Open()
        ' An exact text match finds only the "next" link, while a partial match also finds "next
        ' page", hence 1 and 2.
        Assert.Equal(1, c.FindElementsByLinkText("next").Count)
        Assert.Equal(2, c.FindElementsByPartialLinkText("next").Count)
    End Sub

    <Fact>
    Public Sub PicksASelectOptionByItsText()
        Dim c = Open()
        ' The option is chosen by its shown text 成都, and the select takes that option's value, CD.
        Assert.True(c.QF("#f1").PickOption("city", "成都"))
        Assert.Equal("CD", c.ExecuteScript("document.getElementById('city').value", Nothing, 5000, False))
    End Sub

    <Fact>
    Public Sub ReconnectsToTheBrowserOnThePortInUse()
        Dim c = Open()
        c.Disconnect()
        ' the next call reconnects by itself, to the fixture's browser (not one on 9222)
        Assert.StartsWith(_fx.BaseUrl, c.ExecuteScript("location.href", Nothing, 5000, False))
    End Sub

    <Fact>
    Public Sub TypesKeysIntoAField()
        Dim c = Open()
        ' The value is read back through the DOM, so the keys must have changed the field's value,
        ' not only fired events.
        c.FE("#uname").SendKeys("abc", 5, False, True)
        Assert.Equal("abc", c.ExecuteScript("document.getElementById('uname').value", Nothing, 5000, False))
        ' an Alt combination in KeysCOM's "%" prefix reaches the page as Alt with the key's code
        c.ExecuteScript("document.getElementById('uname').onkeydown=function(e){document.getElementById('out').textContent=e.altKey+' '+e.keyCode};1", Nothing, 5000, False)
        c.FE("#uname").SendKeys(New Cdp.KeysCOM().ALT_CHAR("a"), 5, False, False)
        ' 65 is the keyCode of the A key, which the page reports for the a in the combination, and
        ' altKey true shows that Alt was held.
        Assert.Equal("true 65", c.GetElementText("#out"))
    End Sub

    <Fact>
    Public Sub NamedKeysMoveTheFocusAndSubmitTheForm()
        Dim c = Open("keys")
        Dim k As New Cdp.KeysCOM()
        c.FE("#a").SendKeys("x" & k.TAB, 5, False, True)
        Assert.Equal("b", c.ExecuteScript("document.activeElement.id", Nothing, 5000, False))
        ' Enter in #b submits the GET form to /b with both values, so the URL becomes b?a=x&b=y.
        c.FE("#b").SendKeys("y" & k.ENTER, 5, True, True)
        Assert.Equal(_fx.BaseUrl & "b?a=x&b=y", c.Url())
    End Sub

    <Fact>
    Public Sub FormResetEmptiesTheTextBoxesOfTheBusinessFrame()
        Dim c = Open("shell")
        ' SHELL itself has no fields named a or b. The check reads them from form fq of the home
        ' tab's /frame page, where both were emptied, giving |.
        Assert.True(c.swFormReset())
        Assert.Equal("|", c.ExecuteScript("document.querySelector('[name=a]').value+'|'+document.querySelector('[name=b]').value", Nothing, 5000, False))
    End Sub

    <Fact>
    Public Sub SerializeFormInjectsJQueryFromTheMappedCdn()
        Dim c = Open("plain")
        ' PLAIN has no jQuery until SerializeForm adds it. The script URL resolves through
        ' chromium's host rule to the fixture's TLS server.
        Assert.Equal("undefined", c.ExecuteScript("typeof jQuery", Nothing, 5000, False))
        ' The form serializes to a JSON object mapping field names to values, here {"k":"v1"}.
        Assert.Equal("v1", CStr(Newtonsoft.Json.Linq.JObject.Parse(c.SerializeForm("#f2"))("k")))
        Assert.Equal("function", c.ExecuteScript("typeof jQuery", Nothing, 5000, False))
    End Sub

    <Fact>
    Public Sub ReadsAndFillsFormsAndTables()
        Dim c = Open()
        Dim form = Newtonsoft.Json.Linq.JObject.Parse(c.SerializeForm("#f1"))
        Assert.Equal("old", CStr(form("uname")))
        ' The first array row names the fields and the second gives their values, so uname becomes
        ' bob and the city select becomes CD.
        c.ImportToForm2DArray(New Object(,) {{"uname", "city"}, {"bob", "CD"}}, "#f1")
        Assert.Equal("bob", c.ExecuteScript("document.getElementById('uname').value", Nothing, 5000, False))
        Assert.Equal("CD", c.ExecuteScript("document.getElementById('city').value", Nothing, 5000, False))
        Dim table = c.SerializeTable("#tb1")
        Assert.Contains("pear", table)
        Assert.Contains("8", table)
        ' The table uses the same layout, headers then data. The kiwi row is added after apple and
        ' pear, giving 3 body rows.
        c.ImportToTable2DArray(New Object(,) {{"name", "qty"}, {"kiwi", "3"}}, "#tb1")
        Assert.Equal("3", c.ExecuteScript("document.querySelectorAll('#tb1 tbody tr').length", Nothing, 5000, False))
        ' a table without an id is read from its rows: the row count, then each row's cell count and cells
        c.ExecuteScript("document.body.insertAdjacentHTML('beforeend', '<table class=""noid""><tr><td>a</td><td>b</td></tr></table>')", Nothing, 5000, False)
        Assert.Equal("[1,[2,""a"",""b""]]", c.FE("table.noid").asTableToJSON())
    End Sub

    <Fact>
    Public Sub HandlesNativeAndPageDialogs()
        Dim c = Open()
        ' a native confirm() is answered over DevTools
        c.ExecuteScript("document.getElementById('ask').click()", Nothing, 5000, False)
        ' The pause lets the confirm() queued by setTimeout open before HandleDialog answers it,
        ' and the later pause lets the page's handler write the answer into #out.
        Threading.Thread.Sleep(300)
        Assert.True(c.HandleDialog(True, ""))
        Threading.Thread.Sleep(200)
        Assert.Equal("yes", c.GetElementText("#out"))
        c.ExecuteScript("document.getElementById('ask').click()", Nothing, 5000, False)
        Threading.Thread.Sleep(300)
        Assert.True(c.HandleDialog(False, ""))
        Threading.Thread.Sleep(200)
        Assert.Equal("no", c.GetElementText("#out"))
        ' a page-drawn dialog answers through the page's window._alertCallback
        c.ExecuteScript("window._alertCallback=function(ok){document.getElementById('out').textContent=ok?'page-yes':'page-no'};1", Nothing, 5000, False)
        ' AcceptAlert calls the page's callback with true and DismissAlert with false, giving
        ' page-yes and then page-no.
        Assert.True(c.AcceptAlert(""))
        Assert.Equal("page-yes", c.GetElementText("#out"))
        Assert.True(c.DismissAlert())
        Assert.Equal("page-no", c.GetElementText("#out"))
    End Sub

    <Fact>
    Public Sub AFailedDownloadKeepsTheFileItWouldReplace()
        Dim c = Open()
        Dim pdf = Path.Combine(Path.GetTempPath(), "cdp_keep_" & Guid.NewGuid().ToString("N") & ".pdf")
        ' A good download comes first, so a real PDF is in place for the failing downloads to
        ' leave alone.
        Assert.True(c.DownloadFileByHttp(_fx.BaseUrl & "doc.pdf", pdf, "", True, 10000))
        Dim good = File.ReadAllBytes(pdf)
        ' an error page for the same path fails, directly and as a background task, and the earlier file stays
        Assert.False(c.DownloadFileByHttp(_fx.BaseUrl & "b", pdf, "", True, 10000))
        Assert.Equal(good, File.ReadAllBytes(pdf))
        ' The background download returns an id at once. Its status is polled every 100 ms for up
        ' to 10 s until it reports failed.
        Dim id = c.DownloadFileByHttpAsync(_fx.BaseUrl & "b", pdf, "", True, 10000)
        For i = 1 To 100
            If c.GetDownloadStatus(id) = "failed" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("failed", c.GetDownloadStatus(id))
        Assert.Equal(good, File.ReadAllBytes(pdf))
        File.Delete(pdf)
    End Sub

    <Fact>
    Public Sub AFieldByItsLabelSkipsEmptyLabelsAndIgnoresCase()
        Dim c = Open("plain")
        ' The first label is empty and its input is named other, so the value must land in boxes,
        ' under the Box Count label, giving |7.
        c.ExecuteScript("document.body.insertAdjacentHTML('beforeend','<form id=""lf""><div class=""itswLable""><label></label></div><div class=""itswInput""><input name=""other""></div>" &
                        "<div class=""itswLable""><label>Box Count</label></div><div class=""itswInput""><input name=""boxes""></div></form>');1", Nothing, 5000, False)
        Assert.True(c.swFormField("Box Count", "7", False, "#lf"))
        Assert.Equal("|7", c.ExecuteScript("document.querySelector('[name=other]').value+'|'+document.querySelector('[name=boxes]').value", Nothing, 5000, False))
    End Sub

    ''' <summary>A new workbook in the (stand-in) Excel host with the transit template's five sheets.</summary>
    Private Shared Function NewTransitWorkbook() As Object
        ' Each new sheet is added after the current last one, so the five sheets follow the
        ' template's order, with 转关单表头信息 first.
        Dim wb As Object = HostStubs.Excel.Application.Running.Workbooks.Add()
        wb.Worksheets(1).Name = "转关单表头信息"
        For Each n In {"提运单信息", "集装箱信息", "商品信息", "集装箱商品关联信息"}
            wb.Worksheets.Add(Nothing, wb.Worksheets(wb.Worksheets.Count)).Name = n
        Next
        Return wb
    End Function

    <Fact>
    Public Sub TheTransitTemplateOpensInTheUsersExcelWithoutHidingIt()
        Dim dir = Path.Combine(Path.GetTempPath(), "cdp_tr_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim tpl = Path.Combine(dir, "转关模板.xlsx")
        Dim app As Object = HostStubs.Excel.Application.Running
        Dim wb As Object = NewTransitWorkbook()
        wb.SaveAs(tpl)
        wb.Close(False)
        Try
            ' the template is not open: it opens in the running Excel, which stays as the user has it
            Dim env = CType(New Cdp.CDPWebSocket().SwTransitWriteTemplate(New VelreDex.DictionaryCOM.DictionaryCOM(), Nothing, Nothing, Nothing, Nothing, tpl, ""), VelreDex.DictionaryCOM.DictionaryCOM)
            Assert.Equal("ok", CStr(env("status")))
            Assert.True(CBool(app.Visible) AndAlso CBool(app.DisplayAlerts))
        Finally
            ' Visible and DisplayAlerts are restored, and any workbook opened from tpl (matched by
            ' FullName) is closed, whether or not the assertions passed.
            app.Visible = True : app.DisplayAlerts = True
            For Each w In app.Workbooks
                If String.Equals(CStr(w.FullName), tpl) Then w.Close(False) : Exit For
            Next
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub OpensAndClosesATab()
        Dim c = Open()
        ' No=2 opens the page in a new tab; the connection stays until switched
        Assert.True(c.Navigate(_fx.BaseUrl & "b", 20, 2, ""))
        Assert.Equal("CDP Test", c.Title())
        ' Switching by the new tab's URL moves the connection there, as the title then shows.
        Assert.True(c.SwitchToWindow(_fx.BaseUrl & "b", 20, 1, True, ""))
        Assert.Equal("Page B", c.Title())
        Assert.True(c.CloseCurrentTab())
        ChromeFixture.WaitForOnePage()
    End Sub

    <Fact>
    Public Sub SetsReadsAndClearsCookies()
        Dim c = Open()
        Assert.True(c.SetCookie("k1", "v1"))
        Assert.Equal("v1", c.GetCookie("k1"))
        Assert.Contains("k1", c.GetCookiesJson())
        Assert.True(c.ClearCookies())
        ' After ClearCookies, a cookie that is no longer set reads as an empty string.
        Assert.Equal("", c.GetCookie("k1"))
    End Sub

    <Fact>
    Public Sub SwitchesIntoAFrameAndBack()
        Dim c = Open()
        Threading.Thread.Sleep(300)
        Assert.True(c.SwitchToFrame(False, "iframe[name=inner]", Nothing))
        Assert.Equal("frame text", c.GetElementText("#fs"))
        Assert.True(c.SwitchToDocument())
        ' #fs lives only in the frame, so after switching back it is not found.
        Assert.Null(c.FE("#fs"))
        ' a frame that is not there: the switch fails and the main document stays current
        Assert.False(c.SwitchToFrame(False, "iframe[name=missing]", Nothing))
        Assert.Equal("Hello", c.GetElementText("#t1"))
    End Sub

    <Fact>
    Public Sub ElementNotFoundGivesNothing()
        Dim c = Open()
        ' A missing element gives Nothing, False or an empty string rather than throwing.
        Assert.Null(c.FE("#nope"))
        Assert.False(c.ElementExists("#nope"))
        Assert.Equal("", c.GetElementText("#nope"))
    End Sub

    <Fact>
    Public Sub OpensSidebarMenuAndSwitchesTopTabs()
        Dim c = Open("shell")
        ' The menu click runs openTab, which adds a tab and a /frame?m=dec iframe. #q reading
        ' ?m=dec shows that the connection moved into the new frame.
        Assert.True(c.swSidebarTabClick("报关数据查询", 1, True, 10, ""))
        Assert.Equal("?m=dec", c.GetElementText("#q"))
        Dim tabs = c.swTopbarTabs(1, "")
        Assert.Equal(2, CInt(tabs.Count))
        ' The tab's text is the name followed by a space before its close icon, so matching the
        ' bare name shows that the text comes back trimmed.
        Assert.Equal("报关数据查询", c.swTopbarTabCurrent(0, ""))
        Assert.True(c.swTopbarTabClick("首页", 1, True, True, ""))
        Assert.Equal("?m=home", c.GetElementText("#q"))
        Assert.Equal(1, c.swTopbarTabClose("报关数据查询", "", True, ""))
        ' A menu name that is not in the sidebar makes the click return False rather than throw.
        Assert.False(c.swSidebarTabClick("没有这个菜单", 1, True, 1, ""))
    End Sub

    <Fact>
    Public Sub DownloadsFileOverHttpAndRejectsAnErrorPage()
        Dim c = Open()
        Dim dir = Path.Combine(Path.GetTempPath(), "cdp_dl_" & Guid.NewGuid().ToString("N"))
        ' The test never creates dir, so the successful download has to create it.
        Dim pdf = Path.Combine(dir, "a.pdf"), bad = Path.Combine(dir, "b.pdf")
        Assert.True(c.DownloadFileByHttp(_fx.BaseUrl & "doc.pdf", pdf, "", True, 10000))
        Assert.True(File.Exists(pdf))
        Assert.False(c.DownloadFileByHttp(_fx.BaseUrl & "b", bad, "", True, 10000))
        ' The failed download leaves no file behind at the new path.
        Assert.False(File.Exists(bad))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub LaunchesChromeThroughTheDebugShortcutWhenNoneRuns()
        Dim port = ChromeFixture.FreePort()
        Dim profile = Path.Combine(Path.GetTempPath(), "cdp_launch_" & Guid.NewGuid().ToString("N"))
        Dim c As New Cdp.CDPWebSocket()
        ' A fresh port and profile ensure that the browser started here cannot be the fixture's.
        Assert.True(c.EnsureChromeRunning(port, profile))
        Try
            Assert.True(c.Connect(True, port, 0))
            Assert.True(c.IsConnected(""))
        Finally
            ' end the browser this test started
            Using ws As New WebSockets.ClientWebSocket(), wc As New WebClient()
                ' The browser-level socket from /json/version takes Browser.close, which ends the
                ' whole browser rather than one tab. The pause lets it exit before its profile is
                ' deleted.
                Dim url = CStr(Newtonsoft.Json.Linq.JObject.Parse(wc.DownloadString("http://127.0.0.1:" & port & "/json/version"))("webSocketDebuggerUrl"))
                ws.ConnectAsync(New Uri(url), Threading.CancellationToken.None).Wait(3000)
                Dim msg = Text.Encoding.UTF8.GetBytes("{""id"":1,""method"":""Browser.close""}")
                ws.SendAsync(New ArraySegment(Of Byte)(msg), WebSockets.WebSocketMessageType.Text, True, Threading.CancellationToken.None).Wait(3000)
            End Using
            Threading.Thread.Sleep(1000)
            Try : Directory.Delete(profile, True) : Catch : End Try
        End Try
    End Sub

    <Fact>
    Public Sub ConnectFailsWhenNoChromeListens()
        Dim c As New Cdp.CDPWebSocket()
        Assert.False(c.Connect(True, ChromeFixture.FreePort(), 0))
        Assert.False(c.IsConnected(""))
    End Sub

    <Fact>
    Public Sub TransitProbeAndMissingTemplate()
        Dim c As New Cdp.CDPWebSocket()
        ' The 2D array comes back as JSON rows, with Nothing written as null.
        Assert.Equal("[[""1"",""TGHU1234567""],[""2"",null]]", c.SwTransitProbe(New Object(,) {{"1", "TGHU1234567"}, {"2", Nothing}}))
        Dim env = c.SwTransitWriteTemplate(New VelreDex.DictionaryCOM.DictionaryCOM(), Nothing, Nothing, Nothing, Nothing, Path.Combine(Path.GetTempPath(), "missing_tpl.xlsx"), "")
        ' A template path that does not exist gives a status starting with error: instead of
        ' throwing.
        Assert.StartsWith("error:", CStr(env("status")))
    End Sub

    <Fact>
    Public Sub WritesTheTransitTemplateIntoTheOpenWorkbook()
        ' the template workbook is open in the (stand-in) Excel host; its file exists on disk
        Dim dir = Path.Combine(Path.GetTempPath(), "cdp_tr_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim tpl = Path.Combine(dir, "转关模板.xlsx")
        File.WriteAllText(tpl, "")
        Dim wb As Object = NewTransitWorkbook()
        Dim hs As Object = wb.Worksheets("转关单表头信息")
        ' These are the labels as the template has them: a leading * in A3 and a full-width colon
        ' after the text in E4. Each value is written one cell to the right of its label, e.g. B3
        ' and F4.
        hs.Range("A3").Value = "*进出口标识" : hs.Range("C3").Value = "申报地海关" : hs.Range("E4").Value = "申报单位编码："
        wb.Worksheets("商品信息").Range("A3").Value = "旧数据"
        wb.SaveAs(tpl)
        Try
            Dim head As New VelreDex.DictionaryCOM.DictionaryCOM()
            ' 备注 has no label cell in the sheet, so only the other three keys are written, which
            ' 表头写入数 = 3 checks.
            head("进出口标识") = "I" : head("申报地海关") = "8003" : head("申报单位编码") = "5000000001" : head("备注") = "无此标签"
            ' One goods row fills columns A to H of 商品信息, starting at row 3, where 旧数据 was put.
            Dim goods(,) As Object = {{"1", "1", "6110300090", "半高领打底衫", "2", "5", "", "035"}}
            Dim env = CType(New Cdp.CDPWebSocket().SwTransitWriteTemplate(head, Nothing, Nothing, goods, Nothing, tpl, ""), VelreDex.DictionaryCOM.DictionaryCOM)
            Assert.Equal("ok", CStr(env("status")))
            Assert.Equal(3, CInt(env("表头写入数")))
            Assert.Equal("I", CStr(hs.Range("B3").Value))
            Assert.Equal("5000000001", CStr(hs.Range("F4").Value))
            Dim gs As Object = wb.Worksheets("商品信息")
            Assert.Equal("6110300090", CStr(gs.Range("C3").Value))
            Assert.Equal("035", CStr(gs.Range("H3").Value))
            ' H3 gets the text format @, which keeps 035 from becoming the number 35.
            Assert.Equal("@", CStr(gs.Range("H3").NumberFormat))
        Finally
            wb.Close(False)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AProtectedSheetIsCheckedInEachWorkbookThatHasIt()
        ' the fill's protection check of a sheet name already checked in a closed workbook, for a newer workbook with that sheet protected
        Dim app As Object = HostStubs.Excel.Application.Running
        ' SwFillEnsureUnprotect is private, so it is reached by reflection, and the same arguments
        ' go to both calls.
        Dim m = GetType(Cdp.CDPWebSocket).GetMethod("SwFillEnsureUnprotect", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim args As Object() = {New VelreDex.ExcelHelper.ExcelHelper(), "保护检查表!A1"}
        Dim a As Object = app.Workbooks.Add()
        a.Worksheets(1).Name = "保护检查表"
        m.Invoke(New Cdp.CDPWebSocket(), args)
        a.Close(False)
        Dim b As Object = app.Workbooks.Add()
        b.Worksheets(1).Name = "保护检查表" : b.Worksheets(1).ProtectContents = True
        Try
            ' The second call is for a newer workbook with the same sheet name. The cache is
            ' static and its entries carry the workbook's full name, so a's earlier entry does not
            ' stand in for b.
            m.Invoke(New Cdp.CDPWebSocket(), args)
            ' the stand-in has no Unprotect, so the attempt on the new workbook's sheet is kept as its failed entry
            Dim cache = CType(GetType(Cdp.CDPWebSocket).GetField("_swFillUnprotCache", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), HashSet(Of String))
            Assert.Contains(CStr(b.FullName) & "!保护检查表::failed", cache)
        Finally
            b.Close(False)
        End Try
    End Sub

    <Fact>
    Public Sub LauncherFindsChromiumAndWritesPreferencesAndShortcut()
        Dim dir = Path.Combine(Path.GetTempPath(), "cdp_pref_" & Guid.NewGuid().ToString("N"))
        Dim launcher As New VelreDex.ChromePreferences.ChromeLauncher(Path.Combine(dir, "profile"))
        Assert.True(launcher.IsChromeInstalled())
        Assert.Equal("/usr/bin/chromium", launcher.FindChromePath())
        ' The shortcut is written through the WSH shortcut classes and read back the same way, so
        ' the target and the debugging port can be checked.
        Dim lnk = launcher.CreateDebugShortcut(Path.Combine(dir, "dbg.lnk"), Path.Combine(dir, "profile"), 9333, "*")
        Dim sc = CType(New IWshRuntimeLibrary.WshShell().CreateShortcut(lnk), IWshRuntimeLibrary.IWshShortcut)
        Assert.Equal("/usr/bin/chromium", sc.TargetPath)
        Assert.Contains("--remote-debugging-port=9333", sc.Arguments)
        Dim dl = Path.Combine(dir, "downloads")
        Dim prefs As New VelreDex.ChromePreferences.ChromePreferences(Path.Combine(dir, "profile"))
        ' InitializeFull creates the download folder and sets it as the download path.
        prefs.InitializeFull(dl)
        Assert.Equal(dl, prefs.GetDownloadPath())
        Assert.True(Directory.Exists(dl))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub PreferencesSkipUnchangedSettingsAndDuplicateBookmarks()
        Dim dir = Path.Combine(Path.GetTempPath(), "cdp_pref_" & Guid.NewGuid().ToString("N"))
        Dim prefs As New VelreDex.ChromePreferences.ChromePreferences(dir)
        ' In a fresh profile both settings are new, so none are reported as not executed.
        Assert.Equal(0, prefs.SetSettingsBatch(New Object() {"translate.enabled", "download.prompt_for_download"}, New Object() {"false", "true"}).Count)
        ' setting the same values again writes nothing and returns both as not executed
        Assert.Equal(2, prefs.SetSettingsBatch(New Object() {"translate.enabled", "download.prompt_for_download"}, New Object() {"false", "true"}).Count)
        Assert.Equal(True, CBool(prefs.ConfigByMode(VelreDex.ChromePreferences.ChromeConfigMode.BlockPopups)))
        Dim json = Newtonsoft.Json.Linq.JObject.Parse(prefs.GetPreferencesJson())
        ' 2 is chromium's block value for the popups content setting.
        Assert.Equal(2, CInt(json.SelectToken("profile.default_content_setting_values.popups")))
        Assert.False(CBool(json.SelectToken("translate.enabled")))
        Assert.True(prefs.AddBookmarkToBar("单一窗口", "https://www.singlewindow.cn/", "报关"))
        ' A second identical bookmark is refused, and the batch below adds only the one that is
        ' not there yet.
        Assert.False(prefs.AddBookmarkToBar("单一窗口", "https://www.singlewindow.cn/", "报关"))
        Assert.Equal(1, prefs.AddBookmarksBatch(New Object(,) {{"单一窗口", "https://www.singlewindow.cn/"}, {"海关查询", "http://query.customs.gov.cn/"}}, "报关"))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub CardReaderCommandsAndServiceDown()
        ' The card is valid for 10 more days, which puts the expiry text into its warning form.
        Dim svc As New HostStubs.CardReader.CardReaderService(61232) With {.CardID = "C123", .EntName = "测试企业", .ValidEnd = Date.Today.AddDays(10)}
        svc.Start()
        Try
            Dim sw As VelreDex.SwFunctionCOM.ISwFunctionCOM = New VelreDex.SwFunctionCOM.SwFunctionCOM()
            Assert.Equal(1, sw.CardAlive())
            Dim info = sw.CardGetInfoText()
            Assert.Contains("【卡号】C123", info)
            Assert.Contains("【企业名称】测试企业", info)
            Assert.Contains("【预警】", info)
            ' The date, days left and warning are joined by |. The date is built from today, so
            ' the expectation holds on any day.
            Assert.Equal(Date.Today.AddDays(10).ToString("yyyy-MM-dd") & "|10天|【预警】即将到期", sw.CardValidTimeText())
            Dim f = Path.GetTempFileName()
            File.WriteAllText(f, "abc")
            ' This is the SHA-256 of the three bytes abc, in upper-case hex.
            Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", sw.FileHash(f, ""))
            ' printing: a PDF reaches the printer, other content is refused
            Assert.Contains("PDF Printer", sw.PrinterGetList())
            ' Content starting with %PDF gives "0" and one recorded print job, while the file
            ' holding abc is refused with error|.
            Assert.Equal("0", sw.PrinterPrintPdfBase64(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("%PDF-1.4 x")), "PDF Printer"))
            Assert.Single(svc.PrintJobs)
            Assert.StartsWith("error|", sw.PrinterPrintPdfFile(f, "PDF Printer"))
            File.Delete(f)
        Finally
            svc.Stop()
        End Try
        Dim down As VelreDex.SwFunctionCOM.ISwFunctionCOM = New VelreDex.SwFunctionCOM.SwFunctionCOM()
        ' After Stop nothing answers, so CardAlive gives 0 and CardOpen returns an error| text.
        Assert.Equal(0, down.CardAlive())
        Assert.StartsWith("error|", down.CardOpen())
    End Sub

    <Fact>
    Public Sub NewWindowGivesTheOpenedTabOnThePortInUse()
        Dim c = Open()
        ' the fixture's browser is not on 9222, and the new tab's title does not sort last
        Dim w = c.Windows.NewWindow(_fx.BaseUrl & "keys")
        Assert.NotNull(w)
        Assert.Equal(_fx.BaseUrl & "keys", w.Url)
        ' The tab opened for /keys is closed by the Id NewWindow returned, and the wait keeps it
        ' from being picked up by the next test.
        Assert.True(c.Windows.Close(w.Id))
        ChromeFixture.WaitForOnePage()
    End Sub

    <Fact>
    Public Sub TableQueryReadsTheShownPageOfAPagedTableAndQuotedFormSelectors()
        Dim c = Open()
        ' The table is paged one row per page and moved to page 2, so only the pear row is shown;
        ' the trailing 1 keeps the script's value a number.
        c.ExecuteScript("$('#tb1').bootstrapTable('refreshOptions',{pagination:true,pageSize:1}).bootstrapTable('selectPage',2);1", Nothing, 5000, False)
        Dim rows = CType(c.QT("#tb1").ToArray("visible", "1"), Object(,))
        Assert.Equal(2, rows.GetLength(1))
        Assert.Equal("pear", CStr(rows(1, 0)))
        ' A form selector with quotes inside its attribute value also works as PickOption's
        ' target.
        Assert.True(c.QF("form[id='f1']").PickOption("city", "成都"))
    End Sub
End Class
