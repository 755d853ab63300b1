Imports System.IO
Imports Mz = VelreDex.MarionetteCOM

''' <summary>MarionetteCOM against Debian's firefox-esr (headless, Marionette on 2828) on local pages the
''' test writes (file://); jQuery is Debian's libjs-jquery copy beside them, not the CDN.</summary>
Public Class FirefoxTests
    Implements IDisposable

    ''' <summary>
    ''' PAGE holds everything the tests touch: form f1 with uname, city, agree and a button that
    ''' writes "clicked" into #out; table tb1 with one header row and two body rows, so three tr in
    ''' all; and a link to b.html. The declared utf-8 charset matches the BOM-less UTF-8 write in
    ''' BaseUrl, which keeps the non-ASCII option labels intact.
    ''' </summary>
    Private Const PAGE As String =
        "<html><head><meta charset=""utf-8""><title>FF Test</title><script src=""jquery.min.js""></script></head><body>" &
        "<h1 id=""t1"">Hello</h1><span id=""out""></span>" &
        "<form id=""f1""><input name=""uname"" value=""old""><select name=""city""><option value=""CQ"">重庆</option><option value=""CD"">成都</option></select>" &
        "<input type=""checkbox"" name=""agree""><button type=""button"" id=""btn"" onclick=""document.getElementById('out').textContent='clicked'"">Go</button></form>" &
        "<table id=""tb1"" style=""width:100%""><thead><tr><th data-field=""name"">name</th><th data-field=""qty"">qty</th></tr></thead>" &
        "<tbody><tr><td>apple</td><td>5</td></tr><tr><td>pear</td><td>8</td></tr></tbody></table><a href=""b.html"">next</a></body></html>"

    ''' <summary>
    ''' Shared cache of the folder URL, so every test in the run reuses one set of written pages;
    ''' Nothing means the pages are not written yet.
    ''' </summary>
    Private Shared _base As String

    ''' <summary>Writes (once) the test pages into a temp folder beside Debian's libjs-jquery copy and
    ''' returns its file:// URL: "index.html" is PAGE, "b.html" a second page.</summary>
    Private Shared Function BaseUrl() As String
        If _base IsNot Nothing Then Return _base
        ' A fresh GUID folder keeps this run's pages apart from folders left by earlier runs.
        Dim dir = Path.Combine(Path.GetTempPath(), "FirefoxTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "index.html"), PAGE, New Text.UTF8Encoding(False))
        File.WriteAllText(Path.Combine(dir, "b.html"), "<html><head><title>Page B</title></head><body>B</body></html>")
        ' PAGE loads jquery.min.js by a relative src, so the copy must sit beside index.html;
        ' File.Copy throws if the Debian file is absent, and Start then fails for every test that
        ' opens the page.
        File.Copy("/usr/share/javascript/jquery/jquery.min.js", Path.Combine(dir, "jquery.min.js"))
        _base = New Uri(dir & "/").AbsoluteUri
        Return _base
    End Function

    ''' <summary>Launches headless firefox-esr (or attaches) and opens the local page.</summary>
    Private Shared Function Start(Optional openPage As Boolean = True) As Mz.MarionetteCOM
        Dim ff As New Mz.MarionetteCOM()
        ' Port 2828 is the same one Dispose polls; the reply is JSON text, and r doubles as the
        ' failure message.
        Dim r = ff.EnsureFirefoxRunning("", "", 2828, "", True)
        Assert.True(r.Contains("""ok"":true"), r)
        ' Passing openPage False only connects, as TestMarionetteSelfCheck needs.
        If openPage Then Assert.Contains("""ok"":true", ff.Navigate(BaseUrl() & "index.html"))
        Return ff
    End Function

    ''' <summary>Ends the Firefox a test launched (Disconnect kills only a process it started).</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit creates a new instance of the class per test and disposes it afterwards, so this
        ' runs after each test.
        Call New Mz.MarionetteCOM().Disconnect()
        ' The kill is asynchronous: wait (up to 10 s) until port 2828 is closed, so the next test
        ' does not find the dying browser there and launch beside it.
        For i = 1 To 50
            Try
                ' A successful connect means something still listens on 2828; the loop then sleeps
                ' 200 ms and tries again.
                Using c As New Net.Sockets.TcpClient("127.0.0.1", 2828)
                End Using
                Threading.Thread.Sleep(200)
            Catch
                ' A refused connection means the port is closed, so the wait ends early.
                Exit For
            End Try
        Next
    End Sub

    <Fact>
    Public Sub LaunchesFirefoxThenAttaches()
        Dim ff As New Mz.MarionetteCOM()
        ' This must report "launched" because the previous test's Dispose waited for port 2828 to
        ' close.
        Dim r1 = ff.EnsureFirefoxRunning("", "", 2828, "", True)
        Assert.Contains("""mode"":""launched""", r1)
        ' A second, separate instance finds the browser already listening and attaches to it
        ' instead of starting another.
        Dim r2 = New Mz.MarionetteCOM().EnsureFirefoxRunning("", "", 2828, "", True)
        Assert.Contains("""mode"":""attached""", r2)
        Assert.Contains("""session"":true", ff.ConnectionInfo())
    End Sub

    <Fact>
    Public Sub NavigatesAndGoesBack()
        Dim ff = Start()
        Assert.Equal("FF Test", ff.Title())
        Assert.Contains("""ok"":true", ff.Navigate(BaseUrl() & "b.html"))
        Assert.Equal(BaseUrl() & "b.html", ff.Url())
        Assert.True(ff.GoBack())
        Assert.Equal(BaseUrl() & "index.html", ff.Url())
    End Sub

    <Fact>
    Public Sub RunsScripts()
        Dim ff = Start()
        Assert.Equal("3", ff.ExecuteScript("return 1 + 2;"))
        ' ExecuteScript returns the result as JSON text: the number 3 comes back as "3", and a
        ' string comes back with its quotes.
        Assert.Equal("""Hello""", ff.ExecuteScript("return document.getElementById('t1').textContent;"))
        Assert.True(ff.WaitForCondition("document.title === 'FF Test'", 3))
    End Sub

    <Fact>
    Public Sub FindsElementsAndActsOnThem()
        Dim ff = Start()
        Dim inp = ff.FindElementByName("uname")
        ' SetText returns the same element, so GetValue reads back the typed value.
        Assert.Equal("typed", inp.SetText("typed").GetValue())
        ff.FindElementByCss("#btn").Click()
        Assert.Equal("clicked", ff.FindElementByCss("#out").Text())
        ' The count of 3 is the thead row plus the two tbody rows.
        Assert.Equal(3, ff.FindElementsByCss("#tb1 tr").Count())
        Assert.Equal("next", ff.FindElementByLinkText("next").Text())
    End Sub

    <Fact>
    Public Sub ReadsAndFillsFormByDefaultJQuerySelector()
        Dim ff = Start()
        Dim f = ff.QF()
        Assert.Equal("old", f.GetField("uname"))
        ' PickOption chooses by the visible label, and GetField then returns that option's value,
        ' "CD".
        Assert.True(f.PickOption("city", "成都"))
        Assert.Equal("CD", f.GetField("city"))
        ' The return value is the number of fields filled, here uname and agree; true ticks the
        ' checkbox.
        Assert.Equal(2, f.FillFromJson("{""uname"":""bob"",""agree"":true}"))
        Dim j = Newtonsoft.Json.Linq.JObject.Parse(f.ToJson())
        Assert.Equal("bob", CStr(j("uname")))
        Assert.True(CBool(j("agree")))
        ' Clear empties the fields but keeps hidden tokens and button labels
        ff.ExecuteScript("$('#f1').append('<input type=hidden name=tok value=T><input type=submit value=Send>'); return 1;")
        ' The count of 3 does not include the hidden tok or the submit button appended just
        ' before.
        Assert.Equal(3, f.Clear())
        Assert.Equal("T", f.GetField("tok"))
        Assert.True(f.ClickButton("Send"))
    End Sub

    <Fact>
    Public Sub ReadsTableByDefaultJQuerySelector()
        Dim ff = Start()
        Dim t = ff.QT()
        Assert.Equal(3, t.RowCount())
        ' Index 0 is the header row, so GetRow(1) is the first body row; Text joins its cells with
        ' a space.
        Dim row = t.GetRow(1)
        Assert.True(row IsNot Nothing, t.LastError())
        Assert.Equal("apple 5", row.Text())
        ' The column also has 3 cells, which means the header cell is counted.
        Assert.Equal(3, t.GetCol(1).Count())
        Dim rows = Newtonsoft.Json.Linq.JArray.Parse(t.ToJSON())
        ' ToJSON keys each body row by its header's data-field; rows(1) is the second body row,
        ' since the JArray is 0-based.
        Assert.Equal("pear", CStr(rows(1)("name")))
        ' ToArray holds only the body rows and is 1-based: a(1,1) is apple and a(2,2) is pear's
        ' qty 8.
        Dim a = CType(t.ToArray(), Object(,))
        Assert.Equal("apple", CStr(a(1, 1)))
        Assert.Equal("8", CStr(a(2, 2)))
    End Sub

    <Fact>
    Public Sub TestMarionetteSelfCheck()
        ' Start(False) leaves a browser on 2828 with no page loaded for the library's own
        ' Marionette check.
        Start(False)
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf VelreDex.TestMode.TestMarionette.Main))
    End Sub

    <Fact>
    Public Sub ReportsMissingFirefox()
        Dim ff As New Mz.MarionetteCOM()
        ff.Disconnect()
        ' Port 2899 keeps this test away from the browser on 2828; a nonexistent binary yields
        ' "ok":false instead of an exception.
        Dim r = ff.EnsureFirefoxRunning("/nonexistent/firefox", "", 2899, "", True)
        Assert.Contains("""ok"":false", r)
        Assert.Contains("""ok"":false", ff.Connect("127.0.0.1", 2899, 1, True))
        ' Without a connection ExecuteScript returns "", and the reason is read from GetLastError.
        Assert.Equal("", ff.ExecuteScript("return 1;"))
        Assert.Contains("未连接", ff.GetLastError())
    End Sub

    <Fact>
    Public Sub ReportsElementNotFound()
        Dim ff = Start()
        ' A missing element yields Nothing rather than an exception, and the browser's "no such
        ' element" text is kept.
        Assert.Null(ff.FindElementByCss("#nope"))
        Assert.Contains("no such element", ff.GetLastError())
        Assert.Contains("""ok"":false", ff.ClickByCss("#nope"))
        Assert.False(ff.WaitForElement("#nope", 0.5F))
        Dim t = ff.QT("#nope")
        ' A missing table gives "" from ToJSON and a message in LastError instead of throwing.
        Assert.Equal("", t.ToJSON())
        Assert.Contains("表格未找到", t.LastError())
        Dim f = ff.QF("#nope")
        Assert.False(f.SetField("uname", "x"))
        Assert.Contains("表单未找到", f.LastError())
    End Sub

    <Fact>
    Public Sub FillsFormFromJsonWithKeyThatIsNoCssIdentifier()
        Dim f = Start().QF()
        ' "2nd" starts with a digit, so it is no CSS identifier; it is skipped without failing the
        ' fill, and the count is 1.
        Assert.Equal(1, f.FillFromJson("{""uname"":""bob"",""2nd"":""x""}"))
        Assert.Equal("bob", f.GetField("uname"))
    End Sub

    <Fact>
    Public Sub ChecksJQueryAgainAfterNavigating()
        Dim ff = Start()
        Assert.Equal(3, ff.QT().RowCount())
        Assert.Contains("""ok"":true", ff.Navigate(BaseUrl() & "b.html"))
        ' b.html loads no jQuery, so this passes only if the library checks the new page afresh
        ' instead of relying on what it found on index.html.
        Assert.True(ff.ElementExists("head:has(title)"), ff.GetLastError())
    End Sub
End Class
