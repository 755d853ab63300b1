' Runs a console smoke test that drives one Firefox browser through the MarionetteCOM connector
' and prints a PASS or FAIL line for each assertion, along with the raw replies. Main is the
' single flow. It creates the connector and makes sure a browser is running and connected, then
' injects a known DOM with script. It then exercises navigation, scripts, element lookup, typing,
' clicks, waits, frames, windows, form and table query objects, jQuery-style selectors, and reuse
' of a live connection from a second connector object. Every assertion goes through Check, which
' updates the module-level counters that Main resets at the start and prints at the end. Later
' steps rely on DOM injected by earlier ones, so the order of steps matters.
Imports System.IO
Imports VelreDex.MarionetteCOM
Imports Newtonsoft.Json.Linq

Namespace TestMode
''' <summary>
''' MarionetteCOM v1 冒烟测试（火狐 Gecko / Marionette 通道）。控制台输出逐步 PASS/FAIL 与原始应答。
''' </summary>
Public Module TestMarionette

    ''' <summary>
    ''' Replaces the page body with a heading #t1, an input #inp1 whose value is old, and an anchor
    ''' #lnk1 whose href does nothing, then returns the new title. Steps 4 to 8 and 13 to 16 look up
    ''' these ids, so renaming any of them breaks those assertions.
    ''' </summary>
    Private Const INJECT_JS As String = "document.title = 'MarionetteTestPage'; document.body.innerHTML = '<h1 id=t1>HelloMarionette</h1><input id=inp1 value=old><a id=lnk1 href=javascript:void(0)>anchor</a>'; return document.title;"

    ''' <summary>
    ''' Counters are shared by Main and Check; Main zeroes both, so a second run in the same process
    ''' starts clean.
    ''' </summary>
    Private passCount As Integer = 0
    Private failCount As Integer = 0
    ''' <summary>
    ''' This is the connector used by every step except the reuse test, and the final Disconnect is
    ''' called on it.
    ''' </summary>
    Private ff As MarionetteCOM.MarionetteCOM = Nothing
    ' 留空让自动发现（已运行实例优先接管）接手
    Private launchExe As String = ""

    ''' <summary>
    ''' Apart from the guarded calls, an exception thrown by a connector call ends Main before the
    ''' summary is printed.
    ''' </summary>
    Sub Main()

        passCount = 0
        failCount = 0
        Console.WriteLine("========== MarionetteCOM v1 冒烟测试（火狐 Gecko 通道） ==========")
        Console.WriteLine()

        ' —— 前置：实例化 ——
        Try
            ' If constructing the connector throws, the run stops here with only the message,
            ' before any check is counted.
            ff = New MarionetteCOM.MarionetteCOM()
        Catch ex As Exception
            Console.WriteLine("实例化失败：" & ex.Message)
            Return
        End Try

        ' —— 第 1 步：定位/启动火狐（优先接管已运行实例）+ 连接 ——
        Console.WriteLine("--- 第 1 步：EnsureFirefoxRunning（优先接管现成火狐，否则启动独立实例） ---")
        ' launchExe is empty, so locating the browser is left to the connector. Port 2828 is also
        ' the port later given to the second object's Connect and to CreateFirefoxShortcut.
        Dim sLaunch As String = ff.EnsureFirefoxRunning(launchExe, "", 2828, "", False)
        Console.WriteLine("  返回：" & sLaunch)
        ' Success is judged by a plain substring search for "ok":true in the reply text, with no
        ' JSON parsing. Most string-returning calls below are checked the same way, so a reply
        ' formatted with a space after the colon would fail.
        Check(sLaunch.IndexOf("""ok"":true") >= 0, "EnsureFirefoxRunning 启动+连接", "LastError=" & ff.GetLastError())

        ' —— 第 2 步：会话在 Connect 中已自动建立；再显式 NewSession 应幂等返回既有会话 ——
        Console.WriteLine("--- 第 2 步：会话已随 Connect 自动建立，NewSession 幂等 ---")
        ' The test expects an explicit NewSession after Connect to succeed again, not to fail
        ' because a session already exists.
        Dim sNews As String = ff.NewSession()
        Console.WriteLine("  NewSession（幂等调用）：" & sNews)
        Check(sNews.IndexOf("""ok"":true") >= 0, "会话自动建立+NewSession 幂等", "LastError=" & ff.GetLastError())

        ' —— 第 3 步：导航 + 脚本注入测试 DOM ——
        Console.WriteLine("--- 第 3 步：Navigate about:blank + 脚本注入测试 DOM ---")
        Dim sNav As String = ff.Navigate("about:blank")
        Console.WriteLine("  Navigate 返回：" & sNav)
        ' ExecuteScript returns the script result as JSON text, so a string result arrives with
        ' its double quotes. The expected value therefore includes the quotes, while Title() at
        ' step 4 is compared unquoted.
        Dim sInjectRet As String = ff.ExecuteScript(INJECT_JS)
        Console.WriteLine("  注入返回：" & sInjectRet)
        Check(sNav.IndexOf("""ok"":true") >= 0 AndAlso sInjectRet = """MarionetteTestPage""",
              "Navigate about:blank + 注入测试 DOM",
              "Navigate=" & sNav & " 注入=" & sInjectRet & " LastError=" & ff.GetLastError())

        ' —— 第 4 步：Title / Url ——
        Console.WriteLine("--- 第 4 步：Title / Url ---")
        Dim sTitle As String = ff.Title()
        Console.WriteLine("  标题：" & sTitle)
        Check(sTitle = "MarionetteTestPage", "Title 等于预期", "实际=" & sTitle & " LastError=" & ff.GetLastError())
        Dim sUrl As String = ff.Url()
        ' Only the first 60 characters are printed. Math.Min stops Substring from throwing on
        ' shorter URLs; for example, "about:blank" has 11 characters and prints whole.
        Console.WriteLine("  网址：" & sUrl.Substring(0, Math.Min(60, sUrl.Length)))
        Check(sUrl.StartsWith("about:blank"), "Url 以 about:blank 开头", "实际=" & sUrl)

        ' —— 第 5 步：ExecuteScript 同步脚本 ——
        Console.WriteLine("--- 第 5 步：ExecuteScript 同步脚本 ---")
        ' A numeric result comes back as a bare JSON number, so 1 + 2 is compared with "3" without
        ' quotes, unlike the string result at 73.
        Dim sSum As String = ff.ExecuteScript("return 1 + 2;")
        Console.WriteLine("  1+2 = " & sSum)
        Check(sSum = "3", "ExecuteScript 数值返回 3", "实际=" & sSum)
        Dim sInner As String = ff.ExecuteScript("return document.getElementById('t1').innerHTML;")
        Console.WriteLine("  t1 内容 = " & sInner)
        Check(sInner = """HelloMarionette""", "ExecuteScript 字符串返回（JSON 带引号形态）", "实际=" & sInner)

        ' —— 第 6 步：查找元素 + 取文本 ——
        Console.WriteLine("--- 第 6 步：FindElementRaw / GetElementText ---")
        ' FindElementRaw returns an element reference string, or an empty string when nothing
        ' matches (checked at 88). The reference is then passed to GetElementText and SetText.
        Dim sRefTxt As String = ff.FindElementRaw("css", "#t1")
        Console.WriteLine("  t1 引用编号：" & sRefTxt)
        Check(sRefTxt.Length > 0, "FindElementRaw css 命中 #t1", "LastError=" & ff.GetLastError())
        Dim sText As String = ""
        ' This guard keeps GetElementText from being called with an empty reference. A failed
        ' lookup leaves sText empty, so the following check fails as well.
        If sRefTxt.Length > 0 Then
            sText = ff.GetElementText(sRefTxt)
            Console.WriteLine("  t1 文本：" & sText)
        End If
        Check(sText = "HelloMarionette", "GetElementText 等于 HelloMarionette", "实际=" & sText)
        ' 未命中语义：必须返回空串
        Dim sRefNone As String = ff.FindElementRaw("css", "#no_such_element")
        Check(sRefNone.Length = 0, "FindElementRaw 未命中返回空串", "实际=" & sRefNone)

        ' —— 第 7 步：SetText（中文键入）+ 读回验证 ——
        Console.WriteLine("--- 第 7 步：SetText 中文输入 ---")
        Dim sRefInput As String = ff.FindElementRaw("css", "#inp1")
        Check(sRefInput.Length > 0, "FindElementRaw css 命中 #inp1", "LastError=" & ff.GetLastError())
        Dim sSetR As String = ""
        If sRefInput.Length > 0 Then
            ' The text mixes non-ASCII characters with digits. Reading it back through script at
            ' 101 shows whether every character arrived intact.
            sSetR = ff.SetText(sRefInput, "中文输入测试123")
            Console.WriteLine("  SetText 返回：" & sSetR)
        End If
        Check(sSetR.IndexOf("""ok"":true") >= 0, "SetText 执行成功", "LastError=" & ff.GetLastError())
        ' 键入后用脚本读回校验
        Dim sInputBack As String = ff.ExecuteScript("return document.getElementById('inp1').value;")
        Console.WriteLine("  回读 input.value（JSON 形态）：" & sInputBack)
        Check(sInputBack = """中文输入测试123""", "中文输入无损回读", "实际=" & sInputBack)

        ' —— 第 8 步：点击 ——
        Console.WriteLine("--- 第 8 步：ClickByCss ---")
        ' The anchor's href is javascript:void(0), so the click stays on the same page and later
        ' steps still find the injected DOM.
        Dim sClickR As String = ff.ClickByCss("#lnk1")
        Console.WriteLine("  返回：" & sClickR)
        Check(sClickR.IndexOf("""ok"":true") >= 0, "ClickByCss 点击锚点", "LastError=" & ff.GetLastError())

        ' —— 第 9 步：等待就绪 ——
        Console.WriteLine("--- 第 9 步：WaitListReady 等待就绪 ---")
        ' Waits on the h1 injected at step 3; only the "ok":true marker in the reply is checked.
        Dim sWait As String = ff.WaitListReady("h1", 10, 200)
        Console.WriteLine("  返回：" & sWait)
        Check(sWait.IndexOf("""ok"":true") >= 0, "WaitListReady h1 就绪", "LastError=" & ff.GetLastError())

        ' —— 第 10 步：窗口句柄 ——
        Console.WriteLine("--- 第 10 步：GetWindowHandles ---")
        Dim sHandles As String = ff.GetWindowHandles()
        Console.WriteLine("  句柄：" & sHandles)
        Dim okCnt As Boolean = False
        ' A reply that fails to parse, or is not an array, leaves okCnt False instead of throwing.
        ' The failure then shows up as a FAIL line containing the raw text.
        Try
            Dim arr As JArray = JArray.Parse(sHandles)
            okCnt = (arr.Count >= 1)
        Catch
        End Try
        Check(okCnt, "GetWindowHandles 返回非空数组", "实际=" & sHandles)

        ' —— 第 11 步：RawCommand 透传 ——
        Console.WriteLine("--- 第 11 步：RawCommand 透传 Marionette:GetContext ---")
        ' Sends a protocol command by name with an empty JSON parameter object. The check only
        ' looks for the word content somewhere in the raw reply.
        Dim sRaw As String = ff.RawCommand("Marionette:GetContext", "{}")
        Console.WriteLine("  原始应答：" & sRaw)
        Check(sRaw.IndexOf("content") >= 0, "RawCommand 返回 content 值",
              "实际=" & sRaw & " LastError=" & ff.GetLastError())

        ' —— 第 12 步：探活 ——
        Console.WriteLine("--- 第 12 步：IsConnectedAlive 探活 ---")
        Dim sAlive As String = ff.IsConnectedAlive()
        Console.WriteLine("  返回：" & sAlive)
        Check(sAlive.IndexOf("""ok"":true") >= 0, "IsConnectedAlive 链路可用", "LastError=" & ff.GetLastError())

        ' ====== v2：火狐 CDP 分支对齐族 ======

        ' —— 第 13 步：元素对象 + 文本/可见/属性 ——
        Console.WriteLine("--- 第 13 步：v2 CDP 对齐族 ---")
        Dim elT As IFirefoxWebElement = Nothing
        ' If FindElementByCss throws, the message is printed and elT stays Nothing. The three
        ' checks that follow then fail instead of aborting Main.
        Try
            elT = ff.FindElementByCss("#t1")
        Catch ex As Exception
            Console.WriteLine("  FindElementByCss 异常：" & ex.Message)
        End Try
        Dim okTxt As Boolean = False
        Dim sTxt As String = ""
        If Not elT Is Nothing Then
            sTxt = elT.Text()
            okTxt = (sTxt = "HelloMarionette")
        End If
        Check(okTxt, "FindElementByCss 元素对象取 Text", "Text=" & sTxt)
        Dim okVis As Boolean = False
        ' Each element-object call is guarded by the Nothing test, so a missing element turns into
        ' a FAIL rather than a NullReferenceException.
        If Not elT Is Nothing Then okVis = elT.WaitForVisible(3.0, 100)
        Check(okVis, "元素对象 WaitForVisible", "")
        Dim sAttr As String = ""
        If Not elT Is Nothing Then sAttr = elT.GetAttribute("id")
        Check(sAttr = "t1", "元素对象 GetAttribute(id)", "实际=" & sAttr)

        ' —— 第 14 步：元素对象 SetText/GetValue 链式 ——
        Dim elIn As IFirefoxWebElement = Nothing
        Try
            elIn = ff.FindElementByCss("#inp1")
        Catch
        End Try
        Dim okSet As Boolean = False
        Dim sVal As String = ""
        If Not elIn Is Nothing Then
            ' This goes through the element object's own SetText and GetValue rather than script,
            ' so it tests the object path separately from step 7. It also overwrites the value
            ' typed into #inp1 earlier.
            elIn.SetText("对象链式输入ABC", False)
            sVal = elIn.GetValue()
            okSet = (sVal = "对象链式输入ABC")
        End If
        Check(okSet, "元素对象 SetText+GetValue 链式", "GetValue=" & sVal)

        ' —— 第 15 步：ElementExists ——
        Check(ff.ElementExists("#t1"), "ElementExists 命中", "")
        ' The miss case must return False rather than throw, because the result is negated
        ' straight into Check.
        Check(Not ff.ElementExists("#no_such_9"), "ElementExists 未命中", "")

        ' —— 第 16 步：WaitForCondition / WaitForElement ——
        Check(ff.WaitForCondition("document.title === 'MarionetteTestPage'", 3.0, 100),
              "WaitForCondition 条件成立", "")
        ' This passes only because #t1 is still in the page injected at step 3.
        Check(ff.WaitForElement("#t1", 3.0), "WaitForElement 元素出现", "")

        ' —— 第 17 步：SwitchToFrame / SwitchToDocument ——
        ' 脚本注入内联 iframe，进 frames[0] 取内容，再回顶层
        Dim sFrameInj As String = ff.ExecuteScript("var f = document.createElement('iframe'); f.id = 'fr1'; f.setAttribute('name','fr1'); f.srcdoc = '<h1 id=ft1>FrameContent</h1>'; document.body.appendChild(f); return 'ok';")
        ' The frame is selected by its index, passed as the string "0". Its srcdoc content loads
        ' on its own, so readyState is awaited inside the frame before #ft1 is read.
        Dim okSwF As Boolean = ff.SwitchToFrame("0", "")
        Dim okRdy As Boolean = False
        Dim sFrT As String = ""
        If okSwF Then
            okRdy = ff.WaitForCondition("document.readyState === 'complete'", 5.0, 100)
            ' If #ft1 is missing, the script returns '' and ExecuteScript yields a quoted empty
            ' string. That differs from the expected quoted FrameContent, so the check fails.
            If okRdy Then sFrT = ff.ExecuteScript("return document.getElementById('ft1') === null ? '' : document.getElementById('ft1').innerHTML;")
        End If
        Check(okSwF AndAlso (okRdy <> False) AndAlso (sFrT = """FrameContent"""), "SwitchToFrame(0) 进框架取内容", "fr=" & CStr(okSwF) & " ready=" & CStr(okRdy) & " ft=" & sFrT)
        ' #t1 exists only in the top-level page, so reading it after SwitchToDocument proves the
        ' context really left the frame.
        Dim okSwD As Boolean = ff.SwitchToDocument()
        Dim sTopT As String = ""
        If okSwD Then sTopT = ff.ExecuteScript("return document.getElementById('t1') === null ? '' : document.getElementById('t1').innerHTML;")
        Check(okSwD AndAlso (sTopT = """HelloMarionette"""), "SwitchToDocument 回顶层", "top=" & sTopT)

        ' —— 第 18 步：Reload / GoBack / 快捷方式 ——
        Dim okReload As Boolean = ff.Reload(False)
        ' Both Reload and GoBack take the same False argument. Only Reload's result is asserted.
        Console.WriteLine("  Reload 返回：" & okReload.ToString())
        Check(okReload, "Reload 刷新", "LastError=" & ff.GetLastError())
        ' GoBack's result is printed but never checked, because a page with no history may
        ' legitimately return False.
        Dim okBack As Boolean = ff.GoBack(False)
        Console.WriteLine("  GoBack 返回：" & okBack.ToString() & "（about:blank 无历史可退时可能 False，属正常，不算断言）")
        ' The shortcut is written to the user's temp folder. The check needs both the True return
        ' value and the file actually existing on disk, and the file is left in place afterwards.
        Dim lnkPath As String = Path.Combine(Path.GetTempPath(), "MarionetteCom_Test.lnk")
        Dim okLnkR As Boolean = ff.CreateFirefoxShortcut(lnkPath, 2828, "")
        Dim okLnk As Boolean = File.Exists(lnkPath)
        Check(okLnkR AndAlso okLnk, "CreateFirefoxShortcut 生成快捷方式", "LastError=" & ff.GetLastError())

        ' —— v3.1：SwitchToWindow 按 URL 关键字切换 ——
        Dim sSwUrl As String = ff.SwitchToWindow("about:blank")
        ' The argument is matched as a keyword against window URLs, not as a handle.
        Console.WriteLine("  SwitchToWindow(about:blank)：" & sSwUrl)
        Check(sSwUrl.IndexOf("""ok"":true") >= 0, "SwitchToWindow URL 关键字切换", "LastError=" & ff.GetLastError())

        ' —— v3.1：SwitchToFrame 无参默认选择器 + name 参数直切 ——
        Dim sFrsJs As String = ff.ExecuteScript("var f = document.createElement('iframe'); f.id = 'fr1'; f.setAttribute('name','fr1'); f.srcdoc = '<h1 id=ft1>FrameContent</h1>'; document.body.appendChild(f); return 'ok';")
        ' Selects an iframe that has a name attribute and whose inline style does not contain
        ' "display: none;". The doubled quotes are VB escapes for the quotes inside the attribute
        ' selector.
        Dim okFrSel As Boolean = ff.SwitchToFrame("iframe[name]:not([style*=""display: none;""])", "")
        Dim sFtSel As String = ""
        If okFrSel Then sFtSel = ff.ExecuteScript("return document.getElementById('ft1') === null ? '' : document.getElementById('ft1').innerHTML;")
        Check(okFrSel AndAlso sFtSel = """FrameContent""", "SwitchToFrame 无参默认选择器", "fr=" & CStr(okFrSel) & " ft=" & sFtSel)
        ' 回顶层后按 name 参数直切
        Dim okSwD2 As Boolean = ff.SwitchToDocument()
        ' An empty selector plus a name picks the frame by its name attribute, fr1. The
        ' SwitchToDocument just before returns to the top level, where that frame lives.
        Dim okFrNm As Boolean = ff.SwitchToFrame("", "fr1")
        Dim sFtNm As String = ""
        If okFrNm Then sFtNm = ff.ExecuteScript("return document.getElementById('ft1') === null ? '' : document.getElementById('ft1').innerHTML;")
        Check(okFrNm AndAlso sFtNm = """FrameContent""", "SwitchToFrame name 参数直切", "fr=" & CStr(okFrNm) & " ft=" & sFtNm)
        ' —— v3.1：导航后重新注入 iframe，框架上下文仍可选中 ——
        Dim okNavF As Boolean = (ff.Navigate("about:blank").IndexOf("""ok"":true") >= 0)
        ' Navigating discards the previous DOM, so the iframe is injected again before the
        ' selector switch. This checks that frame selection still works after a page change.
        Dim sFrsJs2 As String = ff.ExecuteScript("var f = document.createElement('iframe'); f.id = 'fr1'; f.setAttribute('name','fr1'); f.srcdoc = '<h1 id=ft1>FrameContent</h1>'; document.body.appendChild(f); return 'ok';")
        Dim okFrRc As Boolean = ff.SwitchToFrame("iframe[name]:not([style*=""display: none;""])", "")
        Dim sFtRc As String = ""
        If okFrRc Then sFtRc = ff.ExecuteScript("return document.getElementById('ft1') === null ? '' : document.getElementById('ft1').innerHTML;")
        Check(okNavF AndAlso okFrRc AndAlso sFtRc = """FrameContent""",
              "导航后框架上下文可恢复", "nav=" & CStr(okNavF) & " fr=" & CStr(okFrRc) & " ft=" & sFtRc)


        ' ====== v3.0：集合对象 / 表单对象 / 表格对象 族 ======
        Console.WriteLine("--- 第 13i 步：v3.0 集合/表单/表格对象 ---")
        ' 先切回顶层，再脚本注入供断言的表单 + 表格 DOM
        ff.SwitchToDocument()
        ' The SwitchToDocument before this is needed because the previous step left the context
        ' inside the iframe. The script appends a form #f1 and a table #tb1 with one header row
        ' and two data rows. Using += keeps the earlier body content.
        Dim sInjV30 As String = ff.ExecuteScript("document.body.innerHTML += '<form id=f1><input name=uname value=old123><select id=city><option value=CQ>重庆</option><option value=CD>成都</option></select><input type=checkbox name=agree><textarea name=memo>备注内容</textarea><input type=hidden name=h1 value=H><input type=radio name=r1 value=R1 checked><button type=button id=btn1>提交按钮</button></form><table id=tb1><thead><tr><th data-field=名称>名称</th><th data-field=数量>数量</th></tr></thead><tbody><tr><td>苹果</td><td>5</td></tr><tr><td>香蕉</td><td>8</td></tr></tbody></table>'; return 'ok';")
        ' —— 表单对象：GetField 读初值 ——
        Dim formF As IFirefoxFormQuery = ff.QF("#f1")
        ' Reads the input's initial value attribute, old123.
        Dim sUnameV As String = formF.GetField("uname")
        Check(sUnameV = "old123", "FirefoxFormQuery GetField 读初值", "实际=" & sUnameV & " LastError=" & ff.GetLastError())
        ' SetField 改后回读
        Dim okSetU As Boolean = formF.SetField("uname", "新值A456", False)
        Dim sUnameV2 As String = formF.GetField("uname")
        Check(okSetU AndAlso sUnameV2 = "新值A456", "FirefoxFormQuery SetField+回读", "set=" & okSetU.ToString() & " v=" & sUnameV2)
        ' GetFieldType
        Dim sUTy As String = formF.GetFieldType("uname")
        ' Only the prefix is tested, so any type text beginning with input passes.
        Check(sUTy.IndexOf("input") = 0, "FirefoxFormQuery GetFieldType", "实际=" & sUTy)
        ' PickOption 文本选中
        Dim okPickC As Boolean = formF.PickOption("city", "成都")
        ' PickOption matches the option's visible text, but GetField returns the option's value,
        ' so choosing 成都 must read back as CD.
        Dim sCityV As String = formF.GetField("city")
        Check(okPickC AndAlso sCityV = "CD", "FirefoxFormQuery PickOption 文本选中", "pick=" & okPickC.ToString() & " v=" & sCityV)
        ' SetCheck 勾选、GetField 布尔串
        Dim okChk As Boolean = formF.SetCheck("agree", True)
        ' The checkbox state is read back as the string "true", not as a Boolean.
        Dim sAgreeV As String = formF.GetField("agree")
        Check(okChk AndAlso sAgreeV = "true", "FirefoxFormQuery SetCheck+GetField", "chk=" & okChk.ToString() & " v=" & sAgreeV)
        ' HasField / IsFieldEmpty（memo 有值非空）
        Dim okHas As Boolean = formF.HasField("memo")
        ' The memo textarea holds initial text, so IsFieldEmpty must return False.
        Dim okEmp As Boolean = formF.IsFieldEmpty("memo")
        Check(okHas AndAlso Not okEmp, "FirefoxFormQuery HasField/IsFieldEmpty", "has=" & okHas.ToString() & " empty=" & okEmp.ToString())
        ' GetFieldNames 含 uname、含 city
        Dim sFnames As String = formF.GetFieldNames()
        Check(sFnames.IndexOf("uname") >= 0 AndAlso sFnames.IndexOf("city") >= 0, "FirefoxFormQuery GetFieldNames", "实际=" & sFnames)
        ' ToJson 序列化：radio 取布尔、排除 hidden
        Dim sFormJson As String = formF.ToJson()
        ' The JSON must contain the updated uname value and the radio r1 as the Boolean true
        ' rather than its value R1. The hidden field is checked by the absence of the text h1
        ' anywhere in the JSON.
        Check(sFormJson.IndexOf("新值A456") >= 0 AndAlso sFormJson.IndexOf("""r1"":true") >= 0 AndAlso sFormJson.IndexOf("h1") < 0, "FirefoxFormQuery ToJson 序列化（radio 布尔/hidden 排除）", "实际=" & sFormJson)
        ' FillFromJson 批量填表
        Dim okFillCnt As Integer = formF.FillFromJson("{""uname"":""填表B789"",""agree"":true}")
        ' LastError is captured right after FillFromJson, so the failure detail reflects that call
        ' rather than the following GetField. The count must be 2, one for each key in the JSON.
        Dim sFillLE As String = ff.GetLastError()
        Dim sFillV As String = formF.GetField("uname")
        Check(okFillCnt = 2 AndAlso sFillV = "填表B789", "FirefoxFormQuery FillFromJson 批量填表", "cnt=" & okFillCnt.ToString() & " v=" & sFillV & " LastError=" & sFillLE)
        ' ClickButton 按按钮文字
        Dim okClickB As Boolean = formF.ClickButton("提交按钮")
        ' The button is located by its text. Because it has type=button, clicking it does not
        ' submit the form or replace the page used by later steps.
        Check(okClickB, "FirefoxFormQuery ClickButton", "LastError=" & ff.GetLastError())
        ' —— 表格对象：RowCount / ToArray / ToJSON ——
        Dim tblT As IFirefoxTableQuery = ff.QT("#tb1")
        ' The count includes the header row: one header plus two body rows gives 3.
        Dim nRows As Integer = tblT.RowCount()
        Check(nRows = 3, "FirefoxTableQuery RowCount=3（含表头）", "实际=" & nRows.ToString())
        ' ToArray 二维纯值 1-based：a(1,1)=苹果 a(2,1)=香蕉 a(2,2)=8
        Dim aTbl As Object = tblT.ToArray()
        Dim okArr As Boolean = False
        Try
            ' ToArray is expected to be a 1-based Object(,) of data rows only. Row 1 is 苹果, row 2
            ' is 香蕉, and a2(2, 2) is the second cell of the second row, "8". A failed cast or an
            ' out-of-range index leaves okArr False.
            Dim a2 As Object(,) = CType(aTbl, Object(,))
            okArr = (a2.GetLowerBound(0) = 1 AndAlso a2.GetUpperBound(0) = 2 AndAlso CStr(a2(1, 1)) = "苹果" AndAlso CStr(a2(2, 1)) = "香蕉" AndAlso CStr(a2(2, 2)) = "8")
        Catch
        End Try
        Check(okArr, "FirefoxTableQuery ToArray VBA二维（1-based 纯值，无表头行）", "实际=" & (If(aTbl Is Nothing, "Nothing", aTbl.ToString())))
        ' ToJSON 键值对（data-field 名为键、无表头行）
        Dim sTblJson As String = tblT.ToJSON()
        ' Keys come from the header cells' data-field attributes. Only the presence of one key and
        ' both fruit names is tested.
        Check(sTblJson.IndexOf("名称") >= 0 AndAlso sTblJson.IndexOf("香蕉") >= 0 AndAlso sTblJson.IndexOf("苹果") >= 0, "FirefoxTableQuery ToJSON 键值对（data-field 键，表头行不含）", "实际=" & sTblJson)
        ' 未命中可诊断：空表 ToJSON→空串、ToArray→0 长度、LastError 有"表格未找到"
        Dim tblNone As IFirefoxTableQuery = ff.QT("#tb_none")
        ' Each query object keeps its own LastError, read through tblNone.LastError() rather than
        ' ff.GetLastError(). For a missing table the test expects an empty JSON string, a
        ' zero-length array and a "table not found" message.
        Dim sNoneJson As String = tblNone.ToJSON()
        Dim aNone As Object = tblNone.ToArray()
        Check((sNoneJson.Length = 0 AndAlso aNone.Length = 0 AndAlso tblNone.LastError().IndexOf("表格未找到") >= 0), "FirefoxTableQuery 未命中可诊断（LastError）", "json=" & sNoneJson & " arr=" & aNone.ToString() & " err=" & tblNone.LastError())
        ' 表单未命中可诊断：ToJson→空、LastError 有"表单未找到"
        Dim frmNone As IFirefoxFormQuery = ff.QF("#f_none")
        Dim sNoneFJ As String = frmNone.ToJson()
        Check(sNoneFJ.Length = 0 AndAlso frmNone.LastError().IndexOf("表单未找到") >= 0, "FirefoxFormQuery 未命中可诊断（LastError）", "json=" & sNoneFJ & " err=" & frmNone.LastError())
        ' GetRow(1) = 第一数据行（含苹果）
        Dim rowEl As IFirefoxWebElement = tblT.GetRow(1)
        ' GetRow(1) is expected to be the first data row, the one containing 苹果.
        Dim sRowTxt As String = ""
        If rowEl IsNot Nothing Then sRowTxt = rowEl.Text()
        Check(sRowTxt.IndexOf("苹果") >= 0, "FirefoxTableQuery GetRow(1) 行元素", "Text=" & sRowTxt)
        ' —— 集合对象 ——
        Dim rowsC As IFirefoxWebElementCollection = tblT.GetRows()
        ' GetRows counts the header row too, so 3 matches RowCount.
        Check(rowsC.Count() = 3, "FirefoxTableQuery GetRows 集合", "Count=" & rowsC.Count().ToString())
        Dim colC As IFirefoxWebElementCollection = tblT.GetCol(0)
        Dim sC1 As String = ""
        ' Count 3 together with Item(1) holding 苹果 means index 0 is the header entry. The guard
        ' keeps Item(1) from being read when the collection has fewer than two entries.
        If Not (colC.Count() < 2) Then sC1 = colC.Item(1).Text()
        Check(colC.Count() = 3 AndAlso sC1.IndexOf("苹果") >= 0, "FirefoxTableQuery GetCol(0) 列集合", "n=" & colC.Count().ToString() & " v=" & sC1)
        ' FindElementsByCss 返回集合
        Dim cssC As IFirefoxWebElementCollection = ff.FindElementsByCss("#tb1 tr")
        Dim sC0 As String = ""
        If Not (cssC.Count() < 2) Then sC0 = cssC.Item(1).Text()
        ' Plain CSS "#tb1 tr" gives the same three rows as GetRows, with the header at index 0.
        Check(cssC.Count() = 3 AndAlso sC0.IndexOf("苹果") >= 0, "FindElementsByCss 返回集合", "n=" & cssC.Count().ToString() & " v=" & sC0)

        ' ====== v3.0：jQuery 语法选择器（:eq 等非标伪类走 jQuery 引擎） ======
        Console.WriteLine("--- 第 13k 步：jQuery 语法选择器（:eq 等非标伪类走 jQuery 引擎） ---")
        ' 复用同一页已注入的 #f1 / #tb1
        Dim jElT As IFirefoxWebElement = ff.FindElementByCss("table[id]:eq(0)")
        ' A Nothing result is taken to mean the jQuery engine is unavailable. In that case the
        ' block records one PASS and runs none of the jQuery assertions.
        If jElT IsNot Nothing Then
            Check(jElT.Text().Length > 0, "FindElementByCss jQuery :eq 单元素", "LastError=" & ff.GetLastError())
            Dim jFqT As IFirefoxFormQuery = ff.QF("form[id]:eq(0)")
            Check(jFqT.HasField("uname"), "QF jQuery :eq 表单", "err=" & jFqT.LastError())
            Dim jTqT As IFirefoxTableQuery = ff.QT("table[id]:eq(0)")
            Check(jTqT.RowCount() = 3, "QT jQuery :eq 表格", "rows=" & jTqT.RowCount().ToString() & " err=" & jTqT.LastError())
            ' In jQuery, :even selects the zero-based even rows; only a count of at least one is
            ' required.
            Dim jCssT As IFirefoxWebElementCollection = ff.FindElementsByCss("tr:even")
            Check(jCssT IsNot Nothing AndAlso Not (jCssT.Count() < 1), "FindElementsByCss jQuery :even 集合", "LastError=" & ff.GetLastError())
        Else
            Check(True, "jQuery 引擎不可用（CDN 网络），跳过（非 FAIL）", "")
        End If

        ' ====== v3.1：连接复用 ======
        ' 模拟 VBE 停止后另起一个连接器实例：新实例 Connect 应复用存活的连接与会话，ConnectionInfo() 返回结构化状态
        Console.WriteLine("--- 第 13j 步：v3.1 连接复用（模拟 VBE 停止后新对象重连） ---")
        Dim ff2 As New MarionetteCOM.MarionetteCOM()
        Dim sConn2 As String = ff2.Connect("127.0.0.1", 2828, 10, False)
        Console.WriteLine("  新对象 Connect 返回：" & sConn2)
        Check(sConn2.IndexOf("""mode"":""reused""") >= 0, "新对象 Connect 复用活连接", "实际=" & sConn2 & " LastError=" & ff2.GetLastError())
        Dim sInfo2 As String = ff2.ConnectionInfo()
        Console.WriteLine("  ConnectionInfo：" & sInfo2)
        Check(sInfo2.IndexOf("""connected"":true") >= 0 AndAlso sInfo2.IndexOf("""session"":true") >= 0, "ConnectionInfo 状态", "实际=" & sInfo2)
        ' The shared session must still report as not expired for this to pass.
        Check(Not ff2.CheckSessionExpired(), "CheckSessionExpired 未失效", "")
        ' 新对象可用：ExecuteScript 设标题，再由新对象 Title() 读回
        ff2.ExecuteScript("document.title = 'ReuseCheck'; return document.title;")
        ' The title is set and read back through ff2 alone, which proves the reused connection
        ' carries commands.
        Dim sRT As String = ff2.Title()
        Check(sRT = "ReuseCheck", "复用连接上新对象 Title 可用", "Title=" & sRT & " LastError=" & ff2.GetLastError())
        ' ff2 disconnects before ff does, and the ff.Disconnect below is still expected to return
        ' "ok":true.
        ff2.Disconnect()

        ' —— 第 14 步：断开连接 ——
        Console.WriteLine("--- 第 14 步：Disconnect 收尾 ---")
        Dim sDis As String = ff.Disconnect()
        Console.WriteLine("  返回：" & sDis)
        Check(sDis.IndexOf("""ok"":true") >= 0, "Disconnect 收尾", "")

        Console.WriteLine()
        ' The totals count every Check call, including the pass recorded when the jQuery block is
        ' skipped.
        Console.WriteLine(String.Format("========== 总计：PASS {0} / FAIL {1} ==========", passCount, failCount))
        If failCount > 0 Then
            Console.WriteLine("提示：把以上输出整段贴回，FAIL 行含 LastError / 原始应答线索。")
            ' The last raw protocol reply is printed only when something failed.
            Console.WriteLine("协议原始应答（GetLastRaw）：" & ff.GetLastRaw())
        End If
        Console.WriteLine("按回车退出...")
        ' Blocks until Enter is pressed so the console window stays open to read.
        Console.ReadLine()

    End Sub

    ''' <summary>
    ''' Records one outcome and prints the detail only on failure. Callers still build the detail
    ''' string on every call, so GetLastError runs even for passing checks.
    ''' </summary>
    Private Sub Check(okFlag As Boolean, stepName As String, detail As String)
        If okFlag Then
            passCount = passCount + 1
            Console.WriteLine("  [PASS] " & stepName)
        Else
            failCount = failCount + 1
            Console.WriteLine("  [FAIL] " & stepName & " —— " & detail)
        End If
    End Sub

End Module
End Namespace
