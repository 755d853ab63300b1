Imports VelreDex.CDPWebSocket

''' <summary>
''' The customs site stand-in (stubs/CustomsSite, started by its own start.sh on free ports, with a Chromium on a free
''' DevTools port whose host rules send the customs hosts to it) and one logged-in CDPWebSocket on that browser.
''' A working copy of the data store lives in a temporary folder.
''' </summary>
Public Class CustomsSiteFixture
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder per fixture, named with a new GUID, so separate fixtures never share files.
    ''' start.sh gets it as CUSTOMS_RUN, Store reads data.json from it, and Dispose deletes it.
    ''' </summary>
    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "customsSite_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Chromium gets this DevTools port through CUSTOMS_CDP_PORT, and SwLogin gets it as its last
    ''' argument. Both must agree or the login cannot reach the browser.
    ''' </summary>
    Public ReadOnly CdpPort As Integer
    ''' <summary>
    ''' This is 443 only when 443 could be bound at start. Tests that need the code's own HTTPS
    ''' requests compare it with 443 and return early otherwise.
    ''' </summary>
    Public ReadOnly HttpsPort As Integer
    ''' <summary>
    ''' The one connection every test of the class works through (as C). Tests leave it on whatever
    ''' frame and page they ended in, so each helper first switches to the frame it needs.
    ''' </summary>
    Public ReadOnly Cdp As New CDPWebSocket()
    ''' <summary>
    ''' The constructor's login result, kept rather than thrown. Each test asserts it with
    ''' LastDebugTail as the message, so a failed login shows the library's own trace.
    ''' </summary>
    Public ReadOnly LoggedIn As Boolean
    ''' <summary>
    ''' The bash process running start.sh. Dispose sends TERM to its Id.
    ''' </summary>
    Private ReadOnly _start As Diagnostics.Process

    ''' <summary>
    ''' Binding port 0 makes the OS pick an unused loopback port. The listener is stopped at once so
    ''' the child process can take the port.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' Any failure to bind gives False, including a port that is taken and a low port the process
    ''' lacks the rights for. So on an unprivileged run 443 and 80 are replaced by free ports.
    ''' </summary>
    Public Shared Function PortFree(p As Integer) As Boolean
        Try
            Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, p)
            l.Start()
            l.Stop()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Climbs from the test output folder until a folder contains stubs/CustomsSite. Trimming the
    ''' trailing slash first makes GetDirectoryName step up a folder instead of only dropping the
    ''' slash.
    ''' </summary>
    Public Shared Function RepoDir() As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        While d IsNot Nothing AndAlso Not IO.Directory.Exists(IO.Path.Combine(d, "stubs", "CustomsSite"))
            d = IO.Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    ''' <summary>
    ''' xunit builds the class fixture through this constructor, so the DevTools port is always a
    ''' fresh free one here.
    ''' </summary>
    Public Sub New()
        Me.New(FreePort())
    End Sub

    ''' <summary>With Chromium on the given DevTools port (not public: xunit makes a class fixture through its one public constructor).</summary>
    Friend Sub New(cdpPort As Integer)
        ' The folder must exist before start.sh writes the data store into it.
        IO.Directory.CreateDirectory(Dir)
        Me.CdpPort = cdpPort
        ' The script path is quoted so a checkout path with spaces stays one argument. Both
        ' streams are redirected so the constructor can wait for the ready line and report errors.
        Dim psi As New Diagnostics.ProcessStartInfo("bash", """" & IO.Path.Combine(RepoDir(), "stubs", "CustomsSite", "start.sh") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' 443/80 when free, so the code's own HTTPS downloads (by the hosts entries start.sh makes) reach this stand-in
        HttpsPort = If(PortFree(443), 443, FreePort())
        ' start.sh learns every port and the run folder only through these environment variables.
        psi.EnvironmentVariables("CUSTOMS_HTTPS_PORT") = HttpsPort.ToString()
        ' HTTP follows the same rule as HTTPS, but its port is not kept because no test reads it.
        psi.EnvironmentVariables("CUSTOMS_HTTP_PORT") = If(PortFree(80), 80, FreePort()).ToString()
        psi.EnvironmentVariables("CUSTOMS_CDP_PORT") = CdpPort.ToString()
        psi.EnvironmentVariables("CUSTOMS_RUN") = Dir
        ' Process.Start returns at once, so the site and browser may still be starting when it
        ' returns.
        _start = Diagnostics.Process.Start(psi)
        Dim line As String
        ' Reads stdout until the line starting "environment:", which the script prints when it is
        ' ready. A Nothing line means stdout closed before that line came.
        Do
            line = _start.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line.StartsWith("environment:")
        ' A failing assert here fails the fixture, and with it every test of the class, with the
        ' script's stderr as the reason.
        If line Is Nothing Then Assert.True(False, "start.sh failed: " & _start.StandardError.ReadToEnd())
        Cdp.LogFileEnabled = False
        ' Logs in once to module "1", the declaration desk. Later tests may log in again through
        ' Login.
        LoggedIn = Login("1")
    End Sub

    ''' <summary>SwLogin as the program calls it. The code allows three automatic logins in five minutes per process; the
    ''' tests log in as several program runs within one process, so each login starts with an empty record.</summary>
    Public Function Login(moduleSel As String) As Boolean
        ' Clears the private static list of automatic login times. Because it is static, every
        ' CDPWebSocket in the process shares it, including the one in TestCdpOnCustomsSiteTests'
        ' own fixture.
        CType(GetType(CDPWebSocket).GetField("_autoLoginTimes", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), List(Of DateTime)).Clear()
        Return Cdp.SwLogin(moduleSel, True, "", "88888888", "", 2, False, 1, CdpPort)
    End Function

    ''' <summary>Runs a private member of CDPWebSocket (code that runs after a licence check) on the fixture's connection.</summary>
    Public Function CallPriv(name As String, ParamArray args As Object()) As Object
        ' Takes the first non-public method whose name and parameter count both match, so an
        ' overload with the same count would need a distinct name. First throws when nothing
        ' matches. Exceptions raised inside the method come back wrapped by Invoke.
        Dim m = GetType(CDPWebSocket).GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static) _
                .First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Return m.Invoke(Cdp, args)
    End Function

    ''' <summary>Opens (or activates) a desk tab the way the site's menu and list links do, and enters its frame.</summary>
    Public Sub OpenTab(name As String, url As String)
        ' swOpenTab is the page's function on the top document, so the call must run there and not
        ' inside a tab's frame.
        Cdp.SwitchToDocument()
        ' JsonConvert.ToString quotes and escapes each value, so a tab name or URL with quotes
        ' still gives a valid script.
        Cdp.ExecuteScript("swOpenTab(" & Newtonsoft.Json.JsonConvert.ToString(name) & "," & Newtonsoft.Json.JsonConvert.ToString(url) & ")", Nothing, 5000, False)
        ' A fixed wait for the tab's iframe to be created before it is entered.
        Threading.Thread.Sleep(1500)
        ' Enters the one iframe not hidden by display: none, which is the tab just shown.
        Cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
    End Sub

    ''' <summary>Runs a script in the current frame and waits until it gives a non-empty value.</summary>
    Public Function WaitValue(js As String, Optional seconds As Integer = 15) As String
        ' The deadline is set once. The loop below always tries at least once, even with seconds
        ' at 0.
        Dim t = Date.Now.AddSeconds(seconds)
        Dim v As String = ""
        Do
            v = Cdp.ExecuteScript(js, Nothing, 5000, False)
            ' ExecuteScript gives the result as text, so a JavaScript null or false arrives as
            ' "null" or "false" and counts as not ready. This lets callers write guards such as
            ' "el && el.value", which wait until the element exists.
            If Not String.IsNullOrEmpty(v) AndAlso v <> "null" AndAlso v <> "false" Then Return v
            ' Polls every 300 ms. A 15 s wait makes about fifty tries.
            Threading.Thread.Sleep(300)
        Loop While Date.Now < t
        ' A timeout returns the last value instead of throwing. Callers compare the result, so the
        ' failure shows as a mismatch.
        Return v
    End Function

    ''' <summary>The data store working copy as the site last saved it.</summary>
    Public Function Store() As Newtonsoft.Json.Linq.JObject
        ' Reads and parses the whole file on every call, so each call sees the latest save the
        ' site made and nothing is cached between assertions.
        Return Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(Dir, "data.json")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' A disconnect failure is ignored so the processes still get stopped.
            Cdp.Disconnect()
        Catch
        End Try
        ' start.sh stops the site and Chromium it started when it gets TERM
        Diagnostics.Process.Start("kill", "-TERM " & _start.Id).WaitForExit()
        ' Waits up to 15 s for the script to finish its cleanup after TERM.
        _start.WaitForExit(15000)
        Try
            ' A failed delete is ignored, for example while a process still holds a file.
            IO.Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' The thirteen business functions behind their licence check: the CDPWebSocket and BusinessRunner code that runs after
''' the check, driven against the customs site stand-in in the order the program runs it, then the rules they rest on.
''' </summary>
Public Class CustomsSiteTests
    Implements IClassFixture(Of CustomsSiteFixture)

    ''' <summary>
    ''' The shared fixture. Its store and helpers are read through F.
    ''' </summary>
    Private ReadOnly F As CustomsSiteFixture
    ''' <summary>
    ''' The fixture's connection, under a short name because nearly every line uses it.
    ''' </summary>
    Private ReadOnly C As CDPWebSocket

    ''' <summary>
    ''' xunit builds a new class instance for each test but passes the same fixture each time, so
    ''' login and browser state carry over between tests.
    ''' </summary>
    Public Sub New(fx As CustomsSiteFixture)
        F = fx
        C = fx.Cdp
    End Sub

    ''' <summary>
    ''' The pipe-separated field list given to SerializeTable and SubPageIterateAllPages for the
    ''' declaration list. Tests read cusCiqNo and consigneeCname from the rows it yields.
    ''' </summary>
    Private Const DecListFields As String = "''|cusCiqNo|entryId|consigneeCname|rcvgdTradeScc|billNo|iEDate|supvModeCddeName|contrNo|goodsNum|trafName|cusDecStatusName|agentName|cusIEFlagName|customMasterName|ciqEntyPortCodeName|cusTradeNationCode|contaCount|encryptString|dclTrnRelFlag|''|chktstFlagName|noteS"
    ''' <summary>
    ''' The field list for the inventory list. The tests check bondInvtNo and listStatName through
    ''' it.
    ''' </summary>
    Private Const InvtListFields As String = "''|''|''|''|seqNo|bondInvtNo|bondInvtTypeName|putrecNo|listStatName|dclTypecdName|vrfdedMarkcdName|etpsInnerInvtNo|bizopEtpsNM|rcvgdEtpsNM|impexpPortCDName|supvModeCDName|dclcusFlagName|dclcusTypeCDName|invtDclTime|decSeqNo|entryNo|rltEntryNo|impExpMarkCd|listStat"
    ''' <summary>
    ''' The prefix each refused business entry point must return when called without a licence.
    ''' </summary>
    Private Const Refused As String = "error:授权验证未通过"

    ''' <summary>Declarations of the data store whose last change lies in the range (and of the given direction, when given).</summary>
    Private Function StoreDecs(fromDay As String, toDay As String, Optional ie As String = "") As List(Of String)
        ' Keeps a declaration when the first ten characters of updateTime fall between fromDay and
        ' toDay, both inclusive. An ordinal comparison works because both sides are written as
        ' year-month-day with fixed widths, so each updateTime needs at least ten characters. An
        ' empty ie keeps both directions. The result is sorted so it can be compared with sorted
        ' table rows.
        Return F.Store()("declarations").Children().Where(Function(d) String.CompareOrdinal(CStr(d("updateTime")).Substring(0, 10), fromDay) >= 0 AndAlso
                                                   String.CompareOrdinal(CStr(d("updateTime")).Substring(0, 10), toDay) <= 0 AndAlso
                                                   (ie = "" OrElse CStr(d("cusIEFlag")) = ie)).Select(Function(d) CStr(d("cusCiqNo"))).OrderBy(Function(x) x).ToList()
    End Function

    Private Function Rows(json As String) As Newtonsoft.Json.Linq.JArray
        Return Newtonsoft.Json.Linq.JArray.Parse(json)
    End Function

    ''' <summary>
    ''' The visible tab frame, the same selector OpenTab uses.
    ''' </summary>
    Private Const Frame As String = "iframe[name]:not([style*=""display: none;""])"

    ''' <summary>The declaration query as swDecQueryExecute runs it after its check (keepUnset False: "" leaves a condition
    ''' open): the query page through its menu entry when the frame shows none, the form by the span, the conditions
    ''' cleared and filled, the dates, then 查询.</summary>
    Private Function QueryDecs(fromDay As String, toDay As String, ie As String, Optional closed As String = "") As Boolean
        ' Enters the visible frame first, since the query form lives inside it.
        C.SwitchToFrame(False, Frame, Nothing)
        ' A #cusBasicQuery element means the query page is already shown. Otherwise the page is
        ' opened from its menu entry and the new visible frame is entered.
        If C.ExecuteScript("document.querySelector('#cusBasicQuery') ? 'y' : ''", Nothing, 5000, False) <> "y" Then
            C.FE("31", "报关数据查询", 0, 1, 2, "", 0F, 0, "and或or", "", "").Click(True)
            Threading.Thread.Sleep(1500)
            C.SwitchToFrame(False, Frame, Nothing)
        End If
        ' A span of 7 days or more picks the advanced form. From the 9th to the 15th of a month is
        ' 6 days and gets the basic form; a 30-day span gets the advanced one.
        Dim adv = (Date.Parse(toDay) - Date.Parse(fromDay)).TotalDays >= 7
        ' Switching forms can reload the frame's content, so the frame is entered again after it.
        Dim ok = C.swFormUse(If(adv, "高级查询", "基本查询"), 15, "")
        C.SwitchToFrame(False, Frame, Nothing)
        ' Clears every condition a previous test may have left, so that test's filters cannot
        ' narrow this query. The status field differs between forms: 报关状态 on the advanced one,
        ' 是否结关 on the basic one.
        For Each fld In {"报关单号", "统一编号", If(adv, "报关状态", "是否结关"), "报关单类型", "进出口标志", "企业类别", "最近操作时间", "最近操作时间至"}
            C.swFormClear(fld, "")
        Next
        C.swFormField("报关单类型", "", False, "")
        ' An empty direction may report failure and still counts as success. And, not AndAlso, is
        ' used throughout, so every field is still filled after one fails.
        ok = ok And (C.swFormField("进出口标志", ie, False, "") OrElse ie = "")
        C.swFormField("企业类别", "", False, "")
        ' 是否结关 is filled only when a value is given, so other tests keep that condition open.
        If closed <> "" Then ok = ok And C.swFormField("是否结关", closed, False, "")
        ok = ok And C.swFormField("最近操作时间", fromDay, False, "") And C.swFormField("最近操作时间至", toDay, False, "")
        ' Clicks 查询 and waits on the result table and its pagination bar.
        Return ok And C.swFormQuery("查询", True, "table[id][style]", ".fixed-table-pagination")
    End Function

    ''' <summary>A declaration added to the store through the site's own save, as its edit page saves one; gives its unified number.</summary>
    Private Function AddDec(fields As String) As String
        ' The relative URL and the same-origin cookies of the top document let the request reach
        ' the site like a page save.
        C.SwitchToDocument()
        ' The third argument of open is false, so the request is synchronous and responseText is
        ' complete when the script returns its value.
        Dim r = C.ExecuteScript("(function(){var x=new XMLHttpRequest();x.open('POST','/decserver/sw/dec/merge/saveDec',false);x.setRequestHeader('Content-Type','application/json');x.send(" &
                                Newtonsoft.Json.JsonConvert.ToString(fields) & ");return x.responseText;})()", Nothing, 5000, False)
        ' The site answers with the saved record. Its cusCiqNo is the new declaration's unified
        ' number, now also in data.json.
        Return CStr(Newtonsoft.Json.Linq.JObject.Parse(r)("cusCiqNo"))
    End Function

    <Fact>
    Public Sub Login_FromTheCasPageAfterALogoutLogsInAgain()
        ' The fixture's login must have worked before logging out and in again.
        Assert.True(F.LoggedIn, C.LastDebugTail)
        C.SwitchToDocument()
        ' Navigating to the CAS logout ends the session, so the next login starts from the login
        ' page.
        C.ExecuteScript("location.href='https://app.singlewindow.cn/cas/logout'", Nothing, 5000, False)
        ' Waits until the login host shows a password field, that is, until the logout has landed.
        Assert.Equal("ok", F.WaitValue("location.host === 'app.singlewindow.cn' && document.querySelector('#password') ? 'ok' : ''"))
        ' Logs in through the fixture so the auto-login record is cleared first.
        Assert.True(F.Login("1"), C.LastDebugTail)
        C.SwitchToDocument()
        ' A successful login lands on the desk with the declaration menu selected.
        Assert.StartsWith("https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001", C.ExecuteScript("location.href", Nothing, 5000, False))
        Assert.Contains("报关数据查询", C.ExecuteScript("(function(){return Array.prototype.map.call(document.querySelectorAll('.page-tabs-content a.J_menuTab'),function(a){return a.textContent;}).join('|');})()", Nothing, 5000, False))
        ' The banner's user info must show the store's company, proving the session belongs to the
        ' logged-in account.
        Assert.Contains("重庆昕熙示例贸易有限公司", C.ExecuteScript("(function(){return document.querySelector('#userInfo').textContent;})()", Nothing, 5000, False))
    End Sub

    <Fact>
    Public Sub DecQuery_IsRefusedAndBehindItFillsTheBasicThenTheAdvancedFormsOwnFields()
        ' Called directly, the entry point stops at its licence check. The rest of the test runs
        ' the code behind that check.
        Assert.StartsWith(Refused, quabeNor.BusinessRunner.SwDecQueryExecute("", "进口", "", "", "20261201", "20261215"))
        ' Two queries, chosen to reach both forms: a 6-day export query takes the basic form and a
        ' 30-day import query the advanced one. The fourth item is the store's direction code for
        ' the label in the third.
        For Each q In {({"2026-12-09", "2026-12-15", "出口", "E"}), ({"2026-11-15", "2026-12-15", "进口", "I"})}
            Assert.True(QueryDecs(q(0), q(1), q(2)), C.PubInfo())
            ' Only the shown page is read, with just the unified number.
            Dim got = Rows(C.SerializeTable("table[id][style]", "", "body", "cusCiqNo", False, "alldata", 1, 0, "", "", "", ""))
            ' Both sides are sorted, so only the set of declarations is compared, not the site's
            ' order.
            Assert.Equal(StoreDecs(q(0), q(1), q(3)), got.Select(Function(r) CStr(r("cusCiqNo"))).OrderBy(Function(x) x).ToList())
        Next
    End Sub

    <Fact>
    Public Sub QueryList_IsRefusedAndBehindItReadsOnePageOrAllPages()
        ' SwGetQueryList reports refusal in its status entry rather than in a returned string.
        Assert.StartsWith(Refused, CStr(quabeNor.BusinessRunner.SwGetQueryList(False, True)("status")))
        ' No direction is given, so both import and export declarations of the range are listed.
        Assert.True(QueryDecs("2026-11-01", "2026-12-15", ""), C.PubInfo())
        Dim want = StoreDecs("2026-11-01", "2026-12-15")
        ' More than ten are required so the reads of one page and of all pages give different
        ' counts.
        Assert.True(want.Count > 10, "the store needs more than one page here")
        Dim page = Rows(C.SerializeTable("table[id][style]", "", "body", DecListFields, False, "alldata", 1, 0, "", "", "", ""))
        ' One page of the table holds ten rows.
        Assert.Equal(10, page.Count)
        ' newest first; an import test may have added a newer declaration to the store
        Dim newest = F.Store()("declarations").Children().Where(Function(d) want.Contains(CStr(d("cusCiqNo")))).OrderByDescending(Function(d) CStr(d("updateTime"))).First()
        ' The first row must be the declaration with the latest updateTime in the range.
        Assert.Equal(CStr(newest("cusCiqNo")), CStr(page(0)("cusCiqNo")))
        ' CStr of a JSON null gives Nothing, which the If turns into "" to match the table's empty
        ' cell.
        Assert.Equal(If(CStr(newest("consigneeCname")), ""), CStr(page(0)("consigneeCname")))
        ' Reads every page of the query's result, not just the first.
        Dim all = Rows(CStr(C.SubPageIterateAllPages(1, 0.5F, 100, ".fixed-table-pagination", "table[id][style]", DecListFields, True, "")))
        Assert.Equal(want, all.Select(Function(r) CStr(r("cusCiqNo"))).OrderBy(Function(x) x).ToList())
    End Sub

    <Fact>
    Public Sub Traverse_SplitsTheRangeAndItsSegmentQueriesCoverItOnce()
        ' TraverseSplitDateSegs fills this list with from/to pairs written as yyyyMMdd.
        Dim segs As New List(Of String())
        ' Creates a FormMain without running its constructor, so no window is built just to call
        ' the method.
        Dim fm = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(quabeNor.FormMain))
        Dim m = GetType(quabeNor.FormMain).GetMethod("TraverseSplitDateSegs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' An empty result means the split was accepted. A range of six and a half months split by
        ' three months gives two full segments and a last half-month segment that ends where the
        ' range ends.
        Assert.Equal("", m.Invoke(fm, New Object() {#6/1/2026#, #12/15/2026#, 3, segs}))
        Assert.Equal({"20260601-20260831", "20260901-20261130", "20261201-20261215"}, segs.Select(Function(x) x(0) & "-" & x(1)).ToArray())
        ' Each unified number may be added only once. A duplicate would mean two segments overlap.
        Dim seen As New HashSet(Of String)
        For Each sg In segs
            ' The segments use yyyyMMdd, but the form takes yyyy-MM-dd, hence the reformat.
            Assert.True(QueryDecs(Date.ParseExact(sg(0), "yyyyMMdd", Nothing).ToString("yyyy-MM-dd"), Date.ParseExact(sg(1), "yyyyMMdd", Nothing).ToString("yyyy-MM-dd"), ""), C.PubInfo())
            Dim json = CStr(C.SubPageIterateAllPages(1, 0.5F, 100, ".fixed-table-pagination", "table[id][style]", DecListFields, True, ""))
            ' A segment with no rows may give Nothing, which is read as an empty array.
            For Each r In Rows(If(json, "[]"))
                Assert.True(seen.Add(CStr(r("cusCiqNo"))), "a declaration came back in two segments")
            Next
        Next
        ' Together the segments must hold exactly the store's declarations of the whole range, so
        ' no day is lost at a segment boundary.
        Assert.Equal(StoreDecs("2026-06-01", "2026-12-15"), seen.OrderBy(Function(x) x).ToList())
    End Sub

    <Fact>
    Public Sub BatchExport_AfterAQueryWithOpenConditionsFindsEachNumber()
        ' An export declaration saved just now, so it falls within the last-days query below.
        Dim no = AddDec("{""cusIEFlag"":""E"",""cusIEFlagName"":""出口"",""entryId"":""500020260000000099"",""billType"":""备案清单"",""etpsRoles"":[""报关收发货人""],""billNo"":""EXPBILL0099"",""goods"":[{""gNo"":1,""codeTs"":""6109100010""}]}")
        ' Queries the last seven days (today and six before) with 是否结关 set to 否, so the batch
        ' starts from a query with its conditions left open.
        Assert.True(QueryDecs(Date.Today.AddDays(-6).ToString("yyyy-MM-dd"), Date.Today.ToString("yyyy-MM-dd"), "", "否"), C.PubInfo())
        Assert.Contains(no, Rows(C.SerializeTable("table[id][style]", "", "body", "cusCiqNo", False, "alldata", 1, 0, "", "", "", "")).Select(Function(r) CStr(r("cusCiqNo"))))
        ' swTraverseBatch(noStr, "dec") after its check: the basic form, then for each number fill, 查询, first row, detail
        Dim why As String = ""
        ' The list holds the new unified number and its entry number. Both should lead to the same
        ' declaration.
        Dim noStr = String.Join(",", quabeNor.BusinessRunner.SwParseDecNoList(no & vbLf & "500020260000000099", why))
        ' Each number becomes one item describing which field it is searched by.
        Dim items = CType(F.CallPriv("SwTraverseParseNoList", noStr, "dec", False), List(Of Dictionary(Of String, String)))
        Assert.Equal(2, items.Count)
        Assert.True(C.swFormUse("基本查询", 15, ""))
        ' Remembers the current top tab, the one SwTraverseBackToQueryList returns to after each
        ' detail.
        Dim listTab = CStr(C.swTopbarTabCurrent(0, ""))
        For Each item In items
            Assert.True(CBool(F.CallPriv("SwTraverseFillForm", item)), C.PubInfo())
            Assert.True(C.swFormQuery("查询", True, "table[id][style]", ".fixed-table-pagination"), C.PubInfo())
            ' The first row must be the new declaration whether the item asked by unified number
            ' or by entry number.
            Assert.Equal(no, F.WaitValue("(function(){var d=$('table[id][style]').bootstrapTable('getData');return d.length?d[0].cusCiqNo:'';})()"))
            ' Opens the detail from the first row by its 统一编号 column and waits for #cusCiqNo on
            ' the detail page.
            Assert.True(CBool(F.CallPriv("SwTraverseEnterDetailByMode", "table[id][style]", ".fixed-table-pagination", "统一编号", "#cusCiqNo", 15, "dec")), C.LastDebugTail)
            ' The detail must show the saved bill number, so the right record was opened.
            Assert.Equal("EXPBILL0099", F.WaitValue("document.querySelector('#billNo') && document.querySelector('#billNo').value"))
            F.CallPriv("SwTraverseBackToQueryList", listTab)
        Next
    End Sub

    <Fact>
    Public Sub BatchExport_AfterANarrowQueryFindsNumbersOutsideItAndAListByItsListNumber()
        ' an older declaration asked by 报关单号 and a closed one by 统一编号, after a query of the last days, 未结关
        Assert.True(QueryDecs(Date.Today.AddDays(-6).ToString("yyyy-MM-dd"), Date.Today.ToString("yyyy-MM-dd"), "", "否"), C.PubInfo())
        Dim why As String = ""
        ' An entry number and a unified number. The unified number yields the same value in the
        ' first row.
        Dim noStr = String.Join(",", quabeNor.BusinessRunner.SwParseDecNoList("500020261000000006" & vbLf & "E20260000000000004", why))
        ' The expected first-row unified number for each item, in list order. k counts the items
        ' that ran.
        Dim want = {"I20260000000000006", "E20260000000000004"}, k = 0
        For Each item In CType(F.CallPriv("SwTraverseParseNoList", noStr, "dec", False), List(Of Dictionary(Of String, String)))
            Assert.True(CBool(F.CallPriv("SwTraverseFillForm", item)), C.PubInfo())
            Assert.True(C.swFormQuery("查询", True, "table[id][style]", ".fixed-table-pagination"), C.PubInfo())
            Assert.Equal(want(k), F.WaitValue("(function(){var d=$('table[id][style]').bootstrapTable('getData');return d.length?d[0].cusCiqNo:'';})()"))
            k += 1
        Next
        ' Both items must have run, so an empty parse cannot pass.
        Assert.Equal(2, k)
        ' an inventory list asked by its 清单编号 after a query of other lists
        Assert.True(QueryInvts("B", "I", "20261201", "20261215"), C.PubInfo())
        Dim items = CType(F.CallPriv("SwTraverseParseNoList", "QD5000202600000003", "invt", False), List(Of Dictionary(Of String, String)))
        Assert.True(CBool(F.CallPriv("SwTraverseFillForm", items(0))), C.LastDebugTail)
        Assert.True(C.swFormQuery("查询", True, "table[id][style]", ".fixed-table-pagination"), C.PubInfo())
        ' The list number must be found and show that list's sequence number.
        Assert.Equal("202600000000000003", F.WaitValue("(function(){var d=$('table[id][style]').bootstrapTable('getData');return d.length?d[0].seqNo:'';})()"))
    End Sub

    ''' <summary>Removes the local copy of a table that a push or read leaves in the profile, so the next read starts from
    ''' a fresh profile.</summary>
    Private Shared Sub DropLocalTable(name As String)
        ' File.Delete throws nothing when the file is missing, so a table never stored locally can
        ' be dropped too.
        IO.File.Delete(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VelreDex", name & ".json.gz"))
    End Sub

    <Fact>
    Public Sub TableSync_APushedTableIsReadBackUnderEachNameInAFreshProfile()
        ' Without port 443 the table service cannot be reached, so the test ends early and passes.
        If F.HttpsPort <> 443 Then Return ' the code reaches the table service on port 443 (hosts entry); another stand-in holds it
        ' Two random names keep this run's tables apart from those of earlier runs.
        Dim names = {"t" & Guid.NewGuid().ToString("N").Substring(0, 8), "u" & Guid.NewGuid().ToString("N").Substring(0, 8)}
        ' A header row with an empty last title and one data row, compared cell by cell after the
        ' round trip.
        Dim data(,) As Object = {{"编码", "名称", ""}, {"2915210000", "乙酸", "备注"}}
        Dim pusher As New CloudTableSync()
        For Each n In names
            Assert.Contains("云端响应: {""ok"":true", pusher.PushData(data, n))
            ' Dropping the local copy right after the push makes the read below fetch from the
            ' service.
            DropLocalTable(n)
        Next
        For Each n In names
            Dim reader As New CloudTableSync()
            ' Each reader is new, so each read starts with no local state.
            Assert.Equal(data, CType(reader.GetData(n), Object(,)))
            DropLocalTable(n)
            ' The backreference requires the latest version to equal the current one, so the fresh
            ' read left nothing to update.
            Assert.Matches("^当前版本=(\d{8}_\d{6}), 最新版本=\1, 有更新=False$", reader.CheckUpdate())
        Next
        ' The listing must contain both pushed names.
        Dim listed = New CloudTableSync().GetTableNames()
        Assert.True(listed.Contains(names(0)) AndAlso listed.Contains(names(1)), listed.JoinText(","))
    End Sub

    <Fact>
    Public Sub ParameterConverter_WithNoDataConvertsThroughTheTableServiceInAFreshProfile()
        ' Skips without port 443, for the same reason as the table sync test.
        If F.HttpsPort <> 443 Then Return ' the code reaches the table service on port 443 (hosts entry); another stand-in holds it
        ' The parameter table has two header rows. Groups start at columns titled with a number
        ' and a type, and each spans its code and name columns.
        Dim data(,) As Object = {{"序号", "备注", "1计量单位", "", "2币制", "", "", "3国别（地区）", ""},
                                 {"", "", "代码", "名称", "代码", "名称", "英文代码", "代码", "名称"},
                                 {"1", "", "035", "千克", "502", "美元", "USD", "116", "日本"},
                                 {"2", "", "007", "个", "142", "人民币", "CNY", "142", "中国"}}
        ' The table is pushed as "参数", while the local copy dropped below is named customs_params.
        Assert.Contains("云端响应: {""ok"":true", New CloudTableSync().PushData(data, "参数"))
        ' With no local copy the converter has to fetch the table from the service.
        DropLocalTable("customs_params")
        Dim cv As New CustomsParameterConverter()
        ' Name to code, with the type given by a short name of its heading.
        Assert.Equal("502", cv.Convert("美元", "币制", "代码"))
        Assert.Equal("035", cv.Convert("千克", "单位", "代码"))
        Assert.Equal("116", cv.Convert("日本", "国别", "代码"))
        ' Removes the copy the converter just stored, so later runs start fresh as well.
        DropLocalTable("customs_params")
    End Sub

    <Fact>
    Public Sub LogicCheck_WithoutFieldDefinitionsReportsTheFailedRead()
        ' Any declaration in the store serves here; the first is taken.
        Dim no = CStr(F.Store()("declarations")(0)("cusCiqNo"))
        F.OpenTab("报关单详情 " & no, "/decserver/sw/dec/merge/decDetail?cusCiqNo=" & no)
        ' Waits until the detail's unified number field is filled.
        F.WaitValue("document.querySelector('#cusCiqNo').value")
        ' With no field definitions passed, the check cannot read the page. Element 7 of the
        ' result holds the message.
        Dim res = CType(C.swLogicCheckDeclaration(Nothing, Nothing, Nothing, Nothing, quabeNor.BusinessRunner.SW_APP_NAME_DEC), Array)
        Assert.Contains("逻辑校验取数失败", CStr(res.GetValue(7)))
    End Sub

    <Fact>
    Public Sub DecImport_FillsTheEditPageAndItsSaveReachesTheStore()
        ' The import entry point is refused; the rest runs the fill behind it.
        Assert.StartsWith(Refused, quabeNor.BusinessRunner.SwDecImportFromOut(Nothing, Nothing, False))
        F.OpenTab("进口报关单整合申报", "/decserver/sw/dec/merge/decEdit?ie=I")
        ' Waits until the goods table is set up as a bootstrap-table before importing into it.
        F.WaitValue("typeof $ === 'function' && $('#decListTable').data('bootstrap.table') ? 'ok' : ''")
        ' Row 0 holds the titles and row 1 the values, the shape ImportToForm2DArray takes.
        Dim head(,) As Object = {{"提运单号", "合同协议号", "毛重", "运输方式", "备注"}, {"IMPBILL0001", "HT-IMPORT-1", "88.5", "水路运输", "导入测试"}}
        Dim body(,) As Object = {{"商品编号", "商品名称", "规格型号", "成交数量", "成交单位", "单价", "总价"},
                                 {"8471300000", "笔记本电脑", "X1", "2", "台", "100", "200"},
                                 {"8542319000", "集成电路", "TI", "50", "个", "1", "50"}}
        Dim hr = CType(C.ImportToForm2DArray(head, "form[id]:eq(0)", VelreDex.FieldMapping.DataSection.Head, Nothing, Nothing, True, True, "transModeName|feeMarkName,insurMarkName,otherMarkName|feeCurrName,insurCurrName,otherCurrName"), Dictionary(Of String, Object))
        ' At least four of the five head fields must report success.
        Assert.True(CInt(hr("Success")) >= 4, Newtonsoft.Json.JsonConvert.SerializeObject(hr))
        ' Both goods rows must be written into the table.
        Assert.Equal(2, C.ImportToTable2DArray(body, "table[id][style]:eq(0)", VelreDex.FieldMapping.DataSection.Goods, Nothing, Nothing, True, True, False, Nothing))
        C.ExecuteScript("$('#saveBtn').click()", Nothing, 5000, False)
        ' The save message carries the unified number after 统一编号：. The regex returns "" when it is
        ' not there yet, so WaitValue keeps polling.
        Dim no = F.WaitValue("(($('#saveMsg').text().match(/统一编号：(\w+)/)||[])[1])||''")
        ' The saved record must hold the imported head values and the goods in import order.
        Dim saved = F.Store()("declarations").Children().First(Function(x) CStr(x("cusCiqNo")) = no)
        Assert.Equal("IMPBILL0001", CStr(saved("billNo")))
        Assert.Equal("HT-IMPORT-1", CStr(saved("contrNo")))
        Assert.Equal({"8471300000", "8542319000"}, saved("goods").Children().Select(Function(g) CStr(g("codeTs"))).ToArray())
    End Sub

    <Fact>
    Public Sub Download_ByEntryNumberFetchesThatDeclarationsPrintAndWatermarksIt()
        ' the oldest declaration with one goods line: the number lookup must find it, and its print must not be empty
        Dim d = F.Store()("declarations").Children().Where(Function(x) CStr(x("entryId")) <> "" AndAlso x("goods").Count() = 1).OrderBy(Function(x) CStr(x("updateTime"))).First()
        Dim entry = CStr(d("entryId"))
        ' The download entry point reports its refusal under 错误.
        Assert.Equal("授权校验失败", CStr(quabeNor.BusinessRunner.SwDownloadDecDocs(entry, "报关单", False, "", "", Nothing, F.Dir & "/")("错误")))
        ' behind the check: the entry number converted to the unified number (type 3 prints by it), the URL, the bytes and the empty-file floor
        Dim no = C.QueryDecNoByXHR(entry, 1)
        Assert.Equal(CStr(d("cusCiqNo")), no)
        ' Kept in an array so its fourth item can also build the file name below.
        Dim urlArgs As Object() = {3, no, "I", ""}
        Dim url = CStr(GetType(CDPWebSocket).GetMethod("SwDocUrl", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(C, urlArgs))
        Assert.Equal("https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftl/1/0/0/" & no & ".pdf", url)
        ' The PDF download uses port 443, so the rest runs only when the fixture holds it.
        If F.HttpsPort <> 443 Then Return ' the code's own HTTPS download goes to port 443 (hosts entry); another stand-in holds it
        ' Downloads over HTTP with a 60000 ms limit. Nothing means the download failed.
        Dim pdf = CType(F.CallPriv("DownloadPdfBytesByHttp", url, True, 60000), Byte())
        Assert.True(pdf IsNot Nothing, C.LastDebugTail)
        ' The first five bytes must be the PDF signature.
        Assert.Equal("%PDF-", Text.Encoding.ASCII.GetString(pdf, 0, 5))
        ' An empty reason means the file did not count as an empty print.
        Assert.Equal("", CStr(F.CallPriv("SwPdfEmptyReason", pdf)))
        Dim path = IO.Path.Combine(F.Dir, no & CStr(urlArgs(3)) & ".pdf"), mark = IO.Path.Combine(F.Dir, "watermark.pdf")
        IO.File.WriteAllBytes(path, pdf)
        ' The same PDF is used as the watermark, so no separate mark file is needed.
        IO.File.WriteAllBytes(mark, pdf)
        Assert.True(CBool(F.CallPriv("AddWatermarkToFile", path, mark)))
        ' A stamped file must be larger than the original.
        Assert.True(New IO.FileInfo(path).Length > pdf.Length)
    End Sub

    <Fact>
    Public Sub TransitUpload_SendsTheTemplateAndReadsTheUnifiedNumber()
        ' The template lives in the fixture folder, so Dispose removes it.
        Dim xlsx = IO.Path.Combine(F.Dir, "转关单数据导入模板.xlsx")
        ' One row: a sheet title, a field title and a bill number, in cells A1 to C1.
        MakeXlsx(xlsx, {"转关单表头", "提运单号", "COSU6312345670"})
        ' The upload entry point is refused. What follows runs the steps behind its check.
        Assert.StartsWith(Refused, CStr(quabeNor.BusinessRunner.SwTransitUploadRun("2", xlsx)("status")))
        ' behind the check, as SwTransitUploadRun goes on: the login into module 2 (the 转关 desk and its page), then the upload
        Assert.True(F.Login("2"), C.LastDebugTail)
        Dim res = CType(C.SwTransitUploadTemplate(xlsx, 20), VelreDex.DictionaryCOM.DictionaryCOM)
        ' Switches back before any assert, so a failure cannot leave the shared connection on
        ' module 2.
        F.Login("1") ' back to the declaration desk the other tests start from
        Assert.Equal("ok", CStr(res("status")))
        ' On failure the message shows the site's popup text and the library trace.
        Assert.True(CStr(res("统一编号")).StartsWith("T2026"), CStr(res("弹窗")) & " | " & C.LastDebugTail)
        ' The newest transit record must carry the returned unified number and the uploaded cell.
        Dim rec = F.Store()("transits").Children().Last()
        Assert.Equal(CStr(res("统一编号")), CStr(rec("seqNo")))
        Assert.Equal("COSU6312345670", CStr(rec("firstRow")(2)))
    End Sub

    ''' <summary>A one-sheet xlsx with the given cells in row 1 (inline strings), written with python's zipfile.</summary>
    Private Shared Sub MakeXlsx(path As String, cells As String())
        ' Builds a minimal xlsx package: a content types part, a workbook with one sheet, and that
        ' sheet with row 1. Cell references are chr(65+i), A upward, so only up to 26 cells map to
        ' column letters.
        Dim py = "import sys,zipfile" & vbLf &
            "ns='http://schemas.openxmlformats.org/spreadsheetml/2006/main'" & vbLf &
            "cells=''.join('<c r=""%s1"" t=""inlineStr""><is><t>%s</t></is></c>'%(chr(65+i),v) for i,v in enumerate(sys.argv[2:]))" & vbLf &
            "z=zipfile.ZipFile(sys.argv[1],'w')" & vbLf &
            "z.writestr('[Content_Types].xml','<?xml version=""1.0""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""xml"" ContentType=""application/xml""/></Types>')" & vbLf &
            "z.writestr('xl/workbook.xml','<workbook xmlns=""%s""><sheets><sheet name=""Sheet1"" sheetId=""1""/></sheets></workbook>'%ns)" & vbLf &
            "z.writestr('xl/worksheets/sheet1.xml','<worksheet xmlns=""%s""><sheetData><row r=""1"">%s</row></sheetData></worksheet>'%(ns,cells))" & vbLf &
            "z.close()"
        ' The script is written next to the target file, so it ends up in the fixture folder too.
        Dim script = path & ".py"
        IO.File.WriteAllText(script, py)
        ' Every argument is quoted so paths and cell values with spaces stay single arguments.
        Dim args = """" & script & """ """ & path & """ " & String.Join(" ", cells.Select(Function(c) """" & c & """"))
        ' Waits for python to finish before the file is used.
        Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("python3", args) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ''' <summary>The inventory query page with the query run, as swInvtQueryExecute fills it after its check.</summary>
    Private Function QueryInvts(status As String, ie As String, fromDay As String, toDay As String) As Boolean
        ' Opens, or re-activates, the query tab on each call, so the query always starts from its
        ' page.
        F.OpenTab("保税核注清单查询", "/invtwebserver/sw/ems/invt/query")
        ' Only the status goes through swFormField. The direction and dates are set below.
        Dim ok = C.swFormField("statusName", status, False, "")
        ' The direction is set both as display text and as code, so both fields agree.
        C.FE("#impExpMarkCdName", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(If(ie = "I", "进口", "出口"), False)
        C.FE("#impExpMarkCd", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(ie, False)
        C.FE("#dclDateStart", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(fromDay, False)
        C.FE("#dclDateEnd", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(toDay, False)
        ' A failed status fill fails the query even when the search itself runs.
        Return ok And C.swFormQuery("查询", True, "table[id][style]", ".fixed-table-pagination")
    End Function

    <Fact>
    Public Sub InvtQuery_IsRefusedAndBehindItFiltersByStatusDirectionAndDate()
        ' The inventory entry point is refused; the query behind it runs next.
        Assert.StartsWith(Refused, quabeNor.BusinessRunner.SwInvtQueryExecute("B", "", "I-进口", "", "", "20261101", "20261215"))
        Assert.True(QueryInvts("B", "I", "20261101", "20261215"), C.PubInfo())
        Dim got = Rows(C.SerializeTable("table[id][style]", "", "body", "seqNo|listStat|impExpMarkCd|invtDclTime", False, "alldata", 1, 0, "", "", "", ""))
        ' Only the lower date bound is applied here. The result is not sorted, so the table must
        ' list the rows in the store's order.
        Dim want = F.Store()("inventories").Children().Where(Function(v) CStr(v("listStat")) = "B" AndAlso CStr(v("impExpMarkCd")) = "I" AndAlso String.CompareOrdinal(CStr(v("invtDclTime")), "2026-11-01") >= 0).Select(Function(v) CStr(v("seqNo"))).ToList()
        Assert.Equal(want, got.Select(Function(r) CStr(r("seqNo"))).ToList())
    End Sub

    <Fact>
    Public Sub InvtList_IsRefusedAndBehindItReadsTheListFields()
        Assert.StartsWith(Refused, CStr(quabeNor.BusinessRunner.SwGetInvtQueryList(False)("status")))
        ' " " is passed as the status. The one export list in the store must then show.
        Assert.True(QueryInvts(" ", "E", "20261101", "20261215"), C.PubInfo())
        Dim got = Rows(C.SerializeTable("table[id][style]", "", "body", InvtListFields, False, "alldata", 1, 0, "", "", "", ""))
        ' Single throws unless the store holds exactly one export list.
        Dim v = F.Store()("inventories").Children().Single(Function(x) CStr(x("impExpMarkCd")) = "E")
        Assert.Single(got)
        Assert.Equal(CStr(v("bondInvtNo")), CStr(got(0)("bondInvtNo")))
        Assert.Equal("审核通过", CStr(got(0)("listStatName")))
    End Sub

    ''' <summary>The detail page of an inventory list, entered from the query list's link.</summary>
    Private Function EnterInvt(seq As String) As Boolean
        ' The detail is reached from the list, so the query must succeed first.
        If Not QueryInvts(" ", "I", "20261101", "20261215") Then Return False
        ' Clicks the link in the result table whose text contains the sequence number.
        C.FindElementByCss("table[id][style] a:contains('" & seq & "')", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").Click(True)
        Threading.Thread.Sleep(1500)
        C.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
        ' Only the head form's sequence number equal to the one asked counts as arrival.
        Return F.WaitValue("document.querySelector('#invt_head_form #seqNo') && document.querySelector('#invt_head_form #seqNo').value") = seq
    End Function

    <Fact>
    Public Sub InvtExport_QueriesTheNumberTicksRowOneAndOpensItsDetail()
        ' The fourth list of the store.
        Dim v = F.Store()("inventories")(3)
        ' swTraverseBatch("invt") after its check: the query page from the sidebar, the number into the form, the query,
        ' then row 1 ticked and 查看明细, and the detail page's goods
        Assert.True(C.swSidebarTabClick("保税核注清单查询", 1, True, 15, ""), C.PubInfo())
        Dim items = CType(F.CallPriv("SwTraverseParseNoList", CStr(v("seqNo")), "invt", False), List(Of Dictionary(Of String, String)))
        Assert.True(CBool(F.CallPriv("SwTraverseFillForm", items(0))), C.LastDebugTail)
        Assert.True(C.swFormQuery("查询", True, "table[id][style]", ".fixed-table-pagination"), C.PubInfo())
        ' Enters row 1's detail by its seqNo column and waits for #invt_head_form.
        Assert.True(CBool(F.CallPriv("SwTraverseEnterDetailByMode", "table[id][style]", ".fixed-table-pagination", "seqNo", "#invt_head_form", 15, "invt")), C.LastDebugTail)
        Assert.Equal(CStr(v("seqNo")), C.ExecuteScript("document.querySelector('#invt_head_form #seqNo').value", Nothing, 5000, False))
        Dim goods = Rows(C.SerializeTable("table#InvtListTable", "", "body", "gdsMtno|gdecd|dclQty", False, "alldata", 1, 0, "", "", "", ""))
        ' The goods must show in the store's item order.
        Assert.Equal(v("items").Children().Select(Function(g) CStr(g("gdsMtno"))).ToArray(), goods.Select(Function(g) CStr(g("gdsMtno"))).ToArray())
    End Sub

    <Fact>
    Public Sub InvtImport_BuildsTheRowsAndItsSaveReachesTheStore()
        ' A 1x1 array is enough to reach the licence check, which must refuse.
        Assert.StartsWith(Refused, CStr(CType(C.swImportInvtBody(New Object(,) {{"a"}}, True, quabeNor.BusinessRunner.SW_APP_NAME_INVT), VelreDex.DictionaryCOM.DictionaryCOM)("status")))
        Dim v = F.Store()("inventories")(2)
        ' The item count before import, so the new items can be found after save.
        Dim seq = CStr(v("seqNo")), before = v("items").Children().Count()
        Assert.True(EnterInvt(seq), C.LastDebugTail)
        Dim src(,) As Object = {{"商品编码", "商品名称", "规格型号", "申报数量", "申报计量单位", "企业申报单价", "企业申报总价", "原产国(地区)"},
                                {"3901100090", "聚乙烯", "初级形状", "100", "千克", "1.5", "150", "韩国"},
                                {"7326909000", "钢制零件", "冷轧", "20", "个", "3", "60", "日本"}}
        ' Builds the goods rows as JSON from the source titles and values. A "status" of "ok"
        ' means both rows were built.
        Dim built = CType(F.CallPriv("InvtBodyBuildCore", src, "MT-", "101", False, "", "I"), VelreDex.DictionaryCOM.DictionaryCOM)
        Assert.Equal("ok", CStr(built("status")))
        ' Both built rows must be written into the goods table.
        Assert.Equal(2, C.ImportToTable(CStr(built("json")), "table#InvtListTable", True, Nothing, Nothing, False))
        C.ExecuteScript("$('#saveBtn').click()", Nothing, 5000, False)
        F.WaitValue("$('#saveMsg').text()")
        ' The saved list must gain exactly two items, appended at the end in source order.
        Dim items = F.Store()("inventories").Children().First(Function(x) CStr(x("seqNo")) = seq)("items")
        Assert.Equal(before + 2, items.Children().Count())
        Assert.Equal({"3901100090", "7326909000"}, items.Children().Skip(before).Select(Function(g) CStr(g("gdecd"))).ToArray())
    End Sub

    ' ---- the rules the functions rest on ----

    <Fact>
    Public Sub DateRanges_SegmentsStopAtTodayAndTooLongSegmentsAreRefused()
        ' A FormMain without its constructor, as in the traverse test.
        Dim fm = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(quabeNor.FormMain))
        Dim m = GetType(quabeNor.FormMain).GetMethod("TraverseSplitDateSegs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim segs As New List(Of String())
        ' A range ending 30 days from now, split by 6: the last segment must end today, not at the
        ' range end.
        Assert.Equal("", m.Invoke(fm, New Object() {Date.Today.AddDays(-10), Date.Today.AddDays(30), 6, segs}))
        Assert.Equal(Date.Today.ToString("yyyyMMdd"), segs.Last()(1))
        ' A segment length of 7 over a whole year must be refused, with 184 in the message.
        Assert.Contains("184", CStr(m.Invoke(fm, New Object() {#1/1/2025#, #12/31/2025#, 7, New List(Of String())})))
        ' A length of 0 is refused with a message naming the accepted range 1~12.
        Assert.Contains("1~12", CStr(m.Invoke(fm, New Object() {#1/1/2025#, #12/31/2025#, 0, New List(Of String())})))
    End Sub

    <Fact>
    Public Sub ParameterConverter_TakesTheTypeNamesItLists()
        Dim data(,) As Object = {{"序号", "备注", "1计量单位", "", "2币制", "", "", "3国别（地区）", ""},
                                 {"", "", "代码", "名称", "代码", "名称", "英文代码", "代码", "名称"},
                                 {"1", "", "035", "千克", "502", "美元", "USD", "116", "日本"}}
        ' The type named by its full heading, without the leading digit, converts a code back to
        ' its name using the passed table.
        Assert.Equal("日本", New CustomsParameterConverter().Convert("116", "国别（地区）", "名称", data:=data))
    End Sub

    <Fact>
    Public Sub Filters_GroupsAreAndedItemsOredAndRegexMatches()
        Dim fm = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(quabeNor.FormMain))
        Dim m = GetType(quabeNor.FormMain).GetMethod("BizFilterCellHit", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Turns the groups into the list of lists that BizFilterCellHit takes.
        Dim g = Function(groups As String()()) groups.Select(Function(x) x.ToList()).ToList()
        ' One group with two items: one item matching is enough.
        Assert.True(CBool(m.Invoke(fm, New Object() {g({New String() {"出口", "进口"}}), "进口"})))
        ' Two groups must both match. The regex group fails on this text, so the whole filter
        ' fails.
        Assert.False(CBool(m.Invoke(fm, New Object() {g({New String() {"进口"}, New String() {"reg^\d{18}$"}}), "进口 I2026"})))
        ' The reg prefix marks an item as a regular expression.
        Assert.True(CBool(m.Invoke(fm, New Object() {g({New String() {"reg^I\d+$"}}), "I202600000000000001"})))
    End Sub

    <Fact>
    Public Sub FieldMapping_ImportTitlesBecomeThePageFieldNames()
        Dim head(,) As Object = {{"提运单号", "合同协议号", "运输方式"}, {"B1", "C1", "水路运输"}}
        ' The head row's titles become the page's field names in the JSON.
        Dim jo = Newtonsoft.Json.Linq.JArray.Parse(New VelreDex.ArrayCOM.ArrayCOM().Convert2DToJson(head, VelreDex.FieldMapping.DataSection.Head, Nothing, Nothing, True, True))(0)
        Assert.Equal("B1", CStr(jo("billNo")))
        Assert.Equal("C1", CStr(jo("contrNo")))
        ' The title 运输方式 maps to cusTrafModeName.
        Assert.Equal("水路运输", CStr(jo("cusTrafModeName")))
    End Sub

    <Fact>
    Public Sub InvtBodyBuild_TakesTheSecondLegalUnitUnderItsOtherTitle()
        Dim src(,) As Object = {{"商品编码", "商品名称", "规格型号", "申报数量", "申报计量单位", "第二法定计量单位"},
                                {"3901100090", "聚乙烯", "初级形状", "100", "千克", "个"}}
        Dim built = CType(F.CallPriv("InvtBodyBuildCore", src, "MT-", "101", False, "", "I"), VelreDex.DictionaryCOM.DictionaryCOM)
        ' The title 第二法定计量单位 maps to secdLawfUnitcdName.
        Assert.Equal("个", CStr(Newtonsoft.Json.Linq.JArray.Parse(CStr(built("json")))(0)("secdLawfUnitcdName")))
    End Sub
End Class

''' <summary>
''' The library's own TestMode.TestCDP, whole, as its Main runs it: the offline groups, then every live group on the
''' logged-in declaration list of the customs site stand-in, reached through a Chromium on the port TestCDP names (9222).
''' Run alone: its timing checks measure waits.
''' </summary>
<Collection("Run alone")>
Public Class TestCdpOnCustomsSiteTests
    <Fact>
    Public Sub TestCdpMain_PassesOnTheDeclarationList()
        ' A fixture of its own on port 9222, the port TestCDP connects to. Using disposes it even
        ' when an assert fails.
        Using f As New CustomsSiteFixture(9222)
            Assert.True(f.LoggedIn, f.Cdp.PubInfo())
            ' Opens the declaration list, which the live groups of TestCDP work on.
            f.OpenTab("报关数据查询", "/decserver/sw/dec/merge/queryDec")
            ' Waits for a first row, so the list is loaded before TestCDP starts.
            Assert.Equal("ok", f.WaitValue("document.querySelector('table#declareTable tbody tr') ? 'ok' : ''"))
            ' Drops the fixture's connection before TestCDP opens its own.
            f.Cdp.Disconnect()
            ' Saves the console streams so they can be put back even if Main throws.
            Dim oldOut = Console.Out, oldIn = Console.In
            Dim sw As New IO.StringWriter()
            Try
                Console.SetOut(sw)
                ' An empty reader makes any ReadLine in Main return Nothing at once instead of
                ' blocking.
                Console.SetIn(New IO.StringReader(""))
                VelreDex.TestMode.TestCDP.Main()
            Finally
                Console.SetOut(oldOut)
                Console.SetIn(oldIn)
            End Try
            Dim output = sw.ToString()
            ' On failure the message lists only the lines marked [FAIL].
            Assert.True(Not output.Contains("[FAIL]"), String.Join(vbLf, output.Split(CChar(vbLf)).Where(Function(l) l.Contains("[FAIL]"))))
            Assert.Contains("列表页就绪门：table#declareTable 在位", output)
            ' The summary line must report zero failures.
            Assert.Contains("FAIL: 0", output)
        End Using
    End Sub
End Class

''' <summary>
''' The "Run alone" collection is never run in parallel with other collections, which keeps
''' TestCDP's timing checks clear of other tests' load.
''' </summary>
<CollectionDefinition("Run alone", DisableParallelization:=True)>
Public Class RunAloneCollection
End Class
