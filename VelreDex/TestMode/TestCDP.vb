Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace TestMode
Public Module TestCDP

    ''' <summary>
    ''' Created once in Main and read by every helper below, so no helper may run before Main
    ''' assigns it; the download tests in RunSwDownloadOfflineTests are the exception and build
    ''' their own unconnected instances.
    ''' </summary>
    Private cdp As CDPWebSocket.CDPWebSocket
    ''' <summary>
    ''' passCount and failCount are changed only by Pass and Fail, so every assertion route ends in
    ''' one of those two; Main zeroes both before any group runs.
    ''' </summary>
    Private passCount As Integer
    Private failCount As Integer

    ' ---- 常量 ----
    Private Const CONTAINER_ID As String = "cdp_test_container"
    Private Const SW_TEST_APP As String = "" ' 测试用授权科目，未填则跳过需授权的用例

    ''' <summary>
    ''' Runs the offline groups first, then the live chain connect → health precheck → list-page
    ''' gate → frame switch → container injection → tests 2–22 → sandbox groups 23–36 → reload test
    ''' 37 → removal of the sandbox and container → summary; each later step assumes the frame
    ''' context and DOM left by the one before it.
    ''' </summary>
    Sub Main()
        passCount = 0
        failCount = 0
        ' The offline groups below use this same instance before Connect is ever called, which
        ' shows that those methods work without a browser session.
        cdp = New CDPWebSocket.CDPWebSocket()
        Console.WriteLine("========== CDPWebSocket 全面功能测试 ==========")
        ' The five offline groups that follow run unconditionally, so their passes and failures
        ' are counted even when the live part later stops at a gate; note that an early stop skips
        ' the printed summary, so those counts are then never shown.
        Console.WriteLine()

        '====== 离线逻辑测试（无需连接浏览器）======
        RunLogicCheckTests()
        Console.WriteLine()
        RunInvtBodyBuildTests()
        Console.WriteLine()
        RunSwDownloadOfflineTests()
        Console.WriteLine()
        RunApiSurfaceTests()
        Console.WriteLine()
        RunJsonTransformTests()

        ' ===== 测试1：连接与框架场景 =====
        Console.WriteLine("--- 测试1：连接与框架切换 ---")

        ' First attempt assumes a browser is already listening on the debugging port; the third
        ' argument is passed as 0 everywhere in this file.
        If cdp.Connect(True, 9222, 0) Then
            Pass("Connect(True) 返回 True")
        Else
            ' 连不通时自动拉起 Chrome 后重连
            Console.WriteLine("  [INFO] 浏览器未就绪，自动拉起 Chrome（EnsureChromeRunning，桌面快捷方式 9222，就绪轮询最长15秒）...")
            ' AndAlso means the reconnect is only tried when EnsureChromeRunning reports that it
            ' started or found Chrome with the given profile directory; either step failing lands
            ' in the Fail branch.
            If cdp.EnsureChromeRunning(9222, "C:\Temp\chrome_debug") AndAlso cdp.Connect(True, 9222, 0) Then
                Pass("Connect 失败后自动拉起 Chrome 并重连成功")
            Else
                Fail("Connect(True) 返回 True", "自动拉起后仍无法连接")
                ' 拉起也失败才报警，跳过依赖浏览器的测试
                Console.WriteLine()
                Console.WriteLine(">>> 拉起失败：请检查桌面 Chrome调试模式 快捷方式或手动以 --remote-debugging-port=9222 启动 <<<")
                Console.WriteLine(">>> 注意：测试1至37 需浏览器在线，本次未执行（文件里都在，非删除）")
                Console.WriteLine()
                ' Ends the run here instead of continuing, because every test from here on needs a
                ' live page; CleanupAndExit only returns to the top document and waits for Enter,
                ' it does not print the PASS/FAIL summary.
                CleanupAndExit()
                Return
            End If
        End If
        ' IsConnected is called with an empty string argument; only the returned Boolean is
        ' asserted.
        AssertTrue("IsConnected() = True", cdp.IsConnected(""))
        Console.WriteLine()

        ' ===== 页面健康预检：区分环境 =====
        ' code=0 → 正常页，继续跑依赖 iframe 的测试
        ' code<>0（如 code=4 错误页）→ 已正确检测到故障，跳过依赖 iframe 的测试
        Console.WriteLine("--- 健康预检 ---")
        ' CheckPageHealth returns a keyed result read here by name: code and isBusinessPage decide
        ' the branch below, and the text keys are only printed; the same keys are asserted more
        ' strictly in test 21.
        Dim health = cdp.CheckPageHealth()
        Dim hCode As Integer = CInt(health("code"))
        Dim hState As String = health("state").ToString
        Console.WriteLine($"  [INFO] {health("codeText")} | {health("stateText")}")
        Console.WriteLine($"  [INFO] url={health("url")}")
        Console.WriteLine($"  [INFO] isBusinessPage={health("isBusinessPage")}")
        Console.WriteLine($"  [INFO] {health("detail")}")
        AssertTrue("预检: CheckPageHealth 返回非 Nothing", health IsNot Nothing)
        AssertTrue("预检: codeText 非空", Not String.IsNullOrEmpty(health("codeText").ToString))
        AssertTrue("预检: stateText 非空", Not String.IsNullOrEmpty(health("stateText").ToString))
        ' Three outcomes: code 0 on a business page continues; code 0 on any other page is a pass
        ' but ends the run; a non-zero code is also counted as a pass (the fault was detected) and
        ' ends the run, so only a healthy business page reaches the iframe tests.
        If hCode = 0 Then
            Pass("预检: 页面健康")
            If CBool(health("isBusinessPage")) Then
                ' 单一窗口业务页，继续跑全部测试
            Else
                ' 非业务页，依赖 iframe 的测试全部跳过
                Console.WriteLine("  [SKIP] 当前非单一窗口业务页，iframe 依赖的测试已跳过")
                Console.WriteLine("  [INFO] 请在单一窗口业务模块页面打开后运行完整测试")
                CleanupAndExit()
                Return
            End If
        Else
            ' 故障页：已正确检测到故障，依赖 iframe 的测试跳过
            Pass($"预检: 正确检测到故障 code={hCode} state={hState}")
            Console.WriteLine("  [INFO] 页面处于故障状态，iframe 依赖的测试已跳过")
            CleanupAndExit()
            Return
        End If

        ' ---- 以下为单一窗口页专属测试（iframe 存在） ----
        ' 列表页就绪门：非列表页则停下等人，回车重新探测，输入 S 或无控制台输入则继续
        Try
            ' Loops until table#declareTable is found in the visible iframe, the user types S, or
            ' the console has no input; any other input, including an empty Enter, goes round
            ' again and re-probes, so a user can navigate to the list page and just press Enter.
            Dim waitingForList As Boolean = True
            While waitingForList
                Dim probe As String = ""
                Try
                    ' This selector, reused throughout the file, matches named iframes whose
                    ' inline style does not contain the exact substring "display: none;" (with the
                    ' space and semicolon), i.e. the tab frame currently shown.
                    cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    probe = cdp.ExecuteScript("JSON.stringify({tbl: !!document.querySelector('table#declareTable')})", Nothing, 15000, False)
                Catch
                End Try
                ' JSON.stringify turns {tbl:true} into {"tbl":true}, so a plain substring test is
                ' enough here; an exception in the switch or the script leaves probe empty and
                ' falls into the prompt branch.
                If probe IsNot Nothing AndAlso probe.Contains("""tbl"":true") Then
                    waitingForList = False
                    Console.WriteLine("  [INFO] 列表页就绪门：table#declareTable 在位，直接全量执行")
                Else
                    Console.WriteLine()
                    Console.WriteLine("!! ═══ 需要人工就绪：业务列表页 ═══")
                    Console.WriteLine("!! 测试25（真实页冒烟）要求浏览器停在已登录的报关数据查询列表页。")
                    Console.WriteLine("!! 当前页面不是列表页（上一轮测试37 会把页面导航回门户首页，属设计行为）。")
                    Console.WriteLine("!! 请进入列表页后按回车继续（自动重新探测）；输入 S 回车 = 本次跳过真实页组。")
                    Console.Write("!! 等待人工操作: ")
                    ' Console.ReadLine returns Nothing only when standard input is closed or
                    ' redirected and exhausted, which is how an unattended run escapes this loop
                    ' instead of blocking forever.
                    Dim userInput As String = Console.ReadLine()
                    If userInput Is Nothing Then
                        ' 非交互运行时 ReadLine 返回 Nothing，不阻塞
                        Console.WriteLine("  [INFO] 无控制台输入（非交互运行），不阻塞——真实页组将按页面门处理")
                        waitingForList = False
                    ElseIf userInput.Trim.ToUpper = "S" Then
                        Console.WriteLine("  [INFO] 已选择跳过真实页组，测试25 将由页面门自动 SKIP")
                        waitingForList = False
                    End If
                End If
            End While
        Catch ex As Exception
            ' 就绪门异常不阻断主流程，交由测试25的页面门判定
            Console.WriteLine($"  [WARN] 列表页就绪门异常（不阻塞，交由测试25页面门处理）: {ex.Message}")
        End Try

        ' Switched again even if the gate already switched, because the gate may have ended after
        ' a failed or skipped probe; failing here ends the run since everything below lives inside
        ' the iframe.
        If cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing) Then
            Pass("SwitchToFrame() = True")
        Else
            Fail("SwitchToFrame() = True", "未找到 iframe，请确保已打开单一窗口页面")
            CleanupAndExit()
            Return
        End If

        Dim frameSel = cdp.CurrentFrameSelector
        AssertTrue("CurrentFrameSelector 非空", Not String.IsNullOrEmpty(frameSel))

        Dim frameInfo = cdp.CurrentFrameInfo
        AssertTrue("CurrentFrameInfo 非空", Not String.IsNullOrEmpty(frameInfo))
        Console.WriteLine($"  [INFO] FrameInfo: {frameInfo}")

        ' 切回主文档再重新切入 iframe
        AssertTrue("SwitchToDocument() = True", cdp.SwitchToDocument())
        ' SwitchToDocument must clear CurrentFrameSelector; the re-switch on the next line leaves
        ' the context inside the iframe, which is where the container below is injected.
        AssertTrue("切回主文档后 CurrentFrameSelector 为空", String.IsNullOrEmpty(cdp.CurrentFrameSelector))
        AssertTrue("重新 SwitchToFrame() = True", cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing))
        Console.WriteLine()

        ' ===== 注入测试容器 =====
        Console.WriteLine("--- 注入测试容器 ---")
        ' Builds an off-screen, transparent, non-clickable container so the real page layout is
        ' untouched; any earlier copy is removed first so reruns never produce duplicate ids. It
        ' holds one writable, one readonly, one disabled and one prefilled input, a select,
        ' textarea, checkbox, radio, a button whose click writes 'clicked', a visible and a hidden
        ' div, and a one-row three-column table. InjectTestContainer repeats this markup and must
        ' stay identical, since tests 4–7 and 35 depend on these ids.
        Dim setupScript As String = "
                try {
                    var existing = document.getElementById('cdp_test_container');
                    if (existing) existing.remove();
                    var container = document.createElement('div');
                    container.id = 'cdp_test_container';
                    container.style.cssText = 'position:fixed;top:-9999px;left:-9999px;width:800px;height:600px;opacity:0;pointer-events:none;';
                    container.innerHTML = [
                        '<form id=""cdp_test_form"">',
                        '  <input type=""text"" id=""normalField"" name=""normalField"" value="""">',
                        '  <input type=""text"" id=""entryId"" name=""entryId"" class=""input-readonly"" readonly=""readonly"">',
                        '  <input type=""text"" id=""feeRate"" name=""feeRate"" disabled=""disabled"">',
                        '  <input type=""text"" id=""existingValue"" name=""existingValue"" value=""原始值"">',
                        '  <select id=""testSelect"" name=""testSelect"">',
                        '    <option value="""">请选择</option>',
                        '    <option value=""1"">选项1</option>',
                        '    <option value=""2"">选项2</option>',
                        '  </select>',
                        '  <textarea id=""testArea"" name=""testArea""></textarea>',
                        '  <input type=""checkbox"" id=""testCheck"" name=""testCheck"" value=""1"">',
                        '  <input type=""radio"" id=""testRadio"" name=""testRadio"" value=""yes"">',
                        '  <button id=""testButton"" type=""button"">点击</button>',
                        '  <span id=""buttonResult""></span>',
                        '  <div id=""displayText"">Hello World</div>',
                        '  <div id=""hiddenDiv"" style=""display:none;"">隐藏内容</div>',
                        '</form>',
                        '<table id=""cdp_test_table"" style=""width:100%"">',
                        '  <thead><tr><th>姓名</th><th>年龄</th><th>城市</th></tr></thead>',
                        '  <tbody><tr><td>张三</td><td>20</td><td>北京</td></tr></tbody>',
                        '</table>'
                    ].join('');
                    document.body.appendChild(container);
                    document.getElementById('testButton').addEventListener('click', function() {
                        document.getElementById('buttonResult').textContent = 'clicked';
                    });
                    return 'ok';
                } catch(e) {
                    return 'ERR:' + e.message;
                }
            "
        Dim setupResult = cdp.ExecuteScript(setupScript, Nothing, 15000, False)
        ' Only the exact string "ok" counts as success; anything else (including an "ERR:"
        ' message) ends the run, since tests 2–36 all address elements inside this container.
        If setupResult = "ok" Then
            Pass("测试容器注入成功")
        Else
            Fail("测试容器注入成功", "ExecuteScript 返回: " & setupResult)
            CleanupAndExit()
            Return
        End If
        Console.WriteLine()

        ' ===== 测试2：jQuery 就绪检查 =====
        Console.WriteLine("--- 测试2：jQuery 就绪检查 ---")
        ' One retry after 3 seconds covers a page whose jQuery is still loading; the diagnostics
        ' in tests 6 and 7 use $ directly and would fail without it.
        Dim jqueryCheck = cdp.ExecuteScript("typeof $ !== 'undefined' ? 'true' : 'false'", Nothing, 15000, False)
        If jqueryCheck <> "true" Then
            Console.WriteLine("  [警告] jQuery 未就绪，等待 3 秒后重试...")
            System.Threading.Thread.Sleep(3000)
            jqueryCheck = cdp.ExecuteScript("typeof $ !== 'undefined' ? 'true' : 'false'", Nothing, 15000, False)
        End If
        AssertTrue("jQuery 已加载", jqueryCheck = "true")
        Console.WriteLine()

        ' ===== 测试3：JS 执行 =====
        Console.WriteLine("--- 测试3：JS 执行 ---")
        ' ExecuteScript hands results back as strings, so the number 2 is compared as "2".
        Dim execResult = cdp.ExecuteScript("1 + 1", Nothing, 15000, False)
        AssertEq("ExecuteScript('1+1') = '2'", execResult, "2")

        Dim execResult2 = cdp.ExecuteScript("'hello' + ' ' + 'world'", Nothing, 15000, False)
        AssertEq("ExecuteScript 字符串拼接", execResult2, "hello world")
        Console.WriteLine()

        ' ===== 测试4：DOM 查询 =====
        Console.WriteLine("--- 测试4：DOM 查询 ---")
        ' Selectors are scoped under the test container or form ids so that a same-named element
        ' in the real business form (for example an #entryId field) is never matched instead of
        ' the fixture.
        AssertTrue("ElementExists('#cdp_test_form #normalField') = True", cdp.ElementExists("#cdp_test_form #normalField"))
        AssertTrue("ElementExists('#notExist') = False", Not cdp.ElementExists("#notExist"))

        Dim elText = cdp.GetElementText("#cdp_test_container #displayText")
        AssertEq("GetElementText('#displayText') = 'Hello World'", elText, "Hello World")

        Dim elReadOnly = cdp.ExecuteScript("document.querySelector('#cdp_test_form #entryId').readOnly ? 'true' : 'false'", Nothing, 15000, False)
        AssertEq("#entryId.readOnly = true", elReadOnly, "true")

        Dim elDisabled = cdp.ExecuteScript("document.querySelector('#cdp_test_form #feeRate').disabled ? 'true' : 'false'", Nothing, 15000, False)
        AssertEq("#feeRate.disabled = true", elDisabled, "true")

        ' The disabled attribute was written as disabled="disabled", so any non-empty return
        ' proves the attribute is readable; the exact text is not asserted.
        Dim elDisabledAttr = cdp.GetElementAttribute("#cdp_test_form #feeRate", "disabled")
        AssertTrue("#feeRate disabled 属性非空", Not String.IsNullOrEmpty(elDisabledAttr))

        Dim htmlContent = cdp.GetElementHtml("#cdp_test_container #displayText")
        AssertTrue("GetElementHtml('#displayText') 非空", Not String.IsNullOrEmpty(htmlContent))
        Console.WriteLine()

        ' ===== 测试5：DOM 操作 =====
        Console.WriteLine("--- 测试5：DOM 操作 ---")
        ' The written value is read back through GetElementAttribute("value"); test 15 repeats
        ' this as a regression, because a DOM value set by script does not update the HTML
        ' attribute, so the method must report the live value.
        Dim setResult = cdp.SetElementValue("#cdp_test_form #normalField", "测试值123", False)
        AssertTrue("SetElementValue 返回非 Nothing", setResult IsNot Nothing)
        Dim setVal = cdp.GetElementAttribute("#cdp_test_form #normalField", "value")
        AssertEq("normalField 值 = '测试值123'", setVal, "测试值123")

        Dim clickResult = cdp.ClickElement("#cdp_test_container #testButton", False)
        AssertTrue("ClickElement 返回非 Nothing", clickResult IsNot Nothing)

        System.Threading.Thread.Sleep(200) ' 给按钮事件回调留出时间
        Dim btnResult = cdp.GetElementText("#cdp_test_container #buttonResult")
        AssertEq("按钮点击后 #buttonResult = 'clicked'", btnResult, "clicked")
        Console.WriteLine()

        ' ===== 测试6：ImportToForm 导入表单 =====
        Console.WriteLine("--- 测试6：ImportToForm（readonly/disabled 跳过）---")
        ' Four keys against the fixture: entryId is readonly and feeRate is disabled, so the
        ' expected tally is Total 4 = Success 2 + Skipped 2 + Failed 0, and the two skipped fields
        ' must stay empty.
        Dim importData As New Dictionary(Of String, Object) From {
            {"normalField", "导入的正常值"},
            {"entryId", "不应该被写入"},
            {"feeRate", "不应该被写入"},
            {"existingValue", "导入的新值"}
        }

        ' 诊断：检查元素是否存在
        Dim frmExist = cdp.ExecuteScript("$('#cdp_test_form').length", Nothing, 15000, False)
        Console.WriteLine($"  [诊断] $('#cdp_test_form').length = {frmExist}")
        Dim nfExist = cdp.ExecuteScript("$('#cdp_test_form #normalField').length", Nothing, 15000, False)
        Console.WriteLine($"  [诊断] $('#cdp_test_form #normalField').length = {nfExist}")

        ' ImportToForm is typed as Object, so the result is checked with TypeOf before casting;
        ' any other return type is reported with its type name instead of throwing.
        Dim importResult = cdp.ImportToForm(importData, Nothing, "#cdp_test_form", 0, "", False)
        Dim resultCast As Dictionary(Of String, Object) = Nothing
        If TypeOf importResult Is Dictionary(Of String, Object) Then
            resultCast = CType(importResult, Dictionary(Of String, Object))
        End If
        If resultCast Is Nothing Then
            Dim typeName As String = ""
            If importResult IsNot Nothing Then typeName = importResult.GetType().Name
            Fail("ImportToForm 返回 Dictionary", "返回类型: " & typeName)
        Else
            Dim totalC = CInt(resultCast("Total"))
            Dim successC = CInt(resultCast("Success"))
            Dim failedC = CInt(resultCast("Failed"))
            Dim skippedC As Integer = 0
            ' Skipped is read only if present and otherwise stays 0, so a missing key shows up as
            ' a failed "Skipped = 2" assertion rather than an exception.
            If resultCast.ContainsKey("Skipped") Then skippedC = CInt(resultCast("Skipped"))

            AssertEq("Total = 4", totalC, 4)
            AssertEq("Success = 2", successC, 2)
            AssertEq("Skipped = 2", skippedC, 2)
            AssertEq("Failed = 0", failedC, 0)

            ' 验证 readonly 字段未被写入
            Dim entryVal = cdp.GetElementAttribute("#cdp_test_form #entryId", "value")
            ' entryId was created without a value attribute, so an empty read-back shows the
            ' import did not write it; feeRate is checked the same way.
            AssertTrue("readonly 字段 entryId 未被写入", String.IsNullOrEmpty(entryVal))
            Dim feeVal = cdp.GetElementAttribute("#cdp_test_form #feeRate", "value")
            AssertTrue("disabled 字段 feeRate 未被写入", String.IsNullOrEmpty(feeVal))

            ' 验证可写字段已写入
            Dim normalVal = cdp.GetElementAttribute("#cdp_test_form #normalField", "value")
            AssertEq("normalField 已写入 '导入的正常值'", normalVal, "导入的正常值")
            Dim existingVal = cdp.GetElementAttribute("#cdp_test_form #existingValue", "value")
            AssertEq("existingValue 已覆盖为 '导入的新值'", existingVal, "导入的新值")

            ' 诊断：输出 Details 看具体跳过原因
            Console.WriteLine("  --- Details ---")
            ' Details is printed only, with every cast and key guarded, so an unexpected shape
            ' produces no output and no assertion failure.
            If resultCast.ContainsKey("Details") Then
                Dim detailsObj = resultCast("Details")
                If TypeOf detailsObj Is List(Of Object) Then
                    For Each item In CType(detailsObj, List(Of Object))
                        If TypeOf item Is Dictionary(Of String, Object) Then
                            Dim d = CType(item, Dictionary(Of String, Object))
                            Dim fld As String = "?"
                            Dim status As String = "?"
                            Dim reason As String = ""
                            If d.ContainsKey("Field") AndAlso d("Field") IsNot Nothing Then fld = d("Field").ToString
                            If d.ContainsKey("Status") AndAlso d("Status") IsNot Nothing Then status = d("Status").ToString
                            If d.ContainsKey("Reason") AndAlso d("Reason") IsNot Nothing Then reason = d("Reason").ToString
                            Console.WriteLine($"    {fld}: {status}" & If(String.IsNullOrEmpty(reason), "", $" ({reason})"))
                        End If
                    Next
                End If
            End If
            Console.WriteLine("  --- /Details ---")
        End If
        Console.WriteLine()

        ' ===== 测试7：ImportToTable 导入表格 =====
        Console.WriteLine("--- 测试7：ImportToTable ---")
        ' Each row's keys equal the header texts of #cdp_test_table, which already holds one row;
        ' two rows are supplied.
        Dim tableData As New List(Of Dictionary(Of String, Object)) From {
            New Dictionary(Of String, Object) From {{"姓名", "王五"}, {"年龄", "28"}, {"城市", "广州"}},
            New Dictionary(Of String, Object) From {{"姓名", "赵六"}, {"年龄", "35"}, {"城市", "深圳"}}
        }
        ' 诊断：检查测试表是否存在
        Dim tblExist = cdp.ExecuteScript("$('#cdp_test_table').length", Nothing, 15000, False)
        Console.WriteLine($"  [诊断] $('#cdp_test_table').length = {tblExist}")
        ' Printed only: bootstrap-table keeps its instance under the jQuery data key
        ' 'bootstrap.table', and the plain fixture table was never initialised by that plugin.
        Dim isTableResult = cdp.ExecuteScript("(function(){ try { return !!$('#cdp_test_table').data('bootstrap.table'); } catch(e){ return 'err:'+e.message; } })()", Nothing, 15000, False)
        Console.WriteLine($"  [诊断] isBsTable(data-only) = {isTableResult}")

        ' With the third argument True the two rows must be added after the existing one: the
        ' method must report 2, the tbody must then hold 1 + 2 = 3 rows, and row 2 must start with
        ' the first imported name.
        Dim insertedRows = cdp.ImportToTable(tableData, "#cdp_test_table", True, Nothing, Nothing, False)
        AssertTrue("ImportToTable 返回行数 > 0", insertedRows > 0)
        AssertEq("ImportToTable 返回行数 = 2", insertedRows.ToString, "2")

        ' 验证表格行数
        Dim tblRowCountStr = cdp.ExecuteScript("(function(){ var t = document.querySelector('#cdp_test_table tbody'); return t ? t.rows.length : -1; })()", Nothing, 15000, False)
        Dim tblRowCount As Integer = 0
        ' TryParse leaves 0 when the script output is not a number, and the script itself returns
        ' -1 when tbody is missing, so both failure modes fail the "= 3" assertion.
        Integer.TryParse(tblRowCountStr, tblRowCount)
        AssertEq("表格 tbody 行数 = 3（1原始+2追加）", tblRowCount, 3)

        ' 验证追加的数据行
        Dim newRowText = cdp.ExecuteScript("(function(){ var t = document.querySelector('#cdp_test_table tbody tr:nth-child(2) td:first-child'); return t ? t.textContent : ''; })()", Nothing, 15000, False)
        AssertEq("第二行第一列 = '王五'", newRowText, "王五")
        Console.WriteLine()

        ' ===== 测试8：等待函数 =====
        Console.WriteLine("--- 测试8：等待函数 ---")
        ' The second argument is a timeout in seconds: the existing field returns True at once,
        ' while the missing selector is expected to take about the full 2 seconds before returning
        ' False.
        Dim waitResult1 = cdp.WaitForElement("#cdp_test_form #normalField", 5, "", 0, 0, "and或or", "")
        AssertTrue("WaitForElement('#cdp_test_form #normalField', 5) = True", waitResult1)
        Dim waitResult2 = cdp.WaitForElement("#notExist", 2, "", 0, 0, "and或or", "")
        AssertTrue("WaitForElement('#notExist', 2) = False", Not waitResult2)
        Console.WriteLine()

        ' ===== 测试9：页面 URL 与会话 =====
        Console.WriteLine("--- 测试9：页面 URL 与会话 ---")
        ' 判定业务模块需要顶层 URL，先切回主文档
        cdp.SwitchToDocument()

        ' Url, IsSingleWindowURL and the module check need the top-level address, which is why the
        ' context was switched to the document just above.
        Dim pageUrl = cdp.Url()
        AssertTrue("Url() 非空", Not String.IsNullOrEmpty(pageUrl))
        Console.WriteLine($"  [INFO] 顶层 URL: {pageUrl}")

        ' IsSingleWindowURL：不传参用默认URL，应匹配当前已登录的业务模块
        AssertTrue("IsSingleWindowURL() = True（已登录业务模块）", cdp.IsSingleWindowURL(Nothing))

        ' isUrl：合法 URL 格式返回 True，非 URL 格式返回 False
        AssertTrue("isUrl(topUrl) = True（同 URL 匹配）", cdp.isUrl(pageUrl))
        ' isUrl judges format only: the unreachable .invalid address still counts as a URL, plain
        ' text does not.
        AssertTrue("isUrl('https://nonexistent.invalid/x') = True（合法 URL 格式）", cdp.isUrl("https://nonexistent.invalid/x"))
        AssertTrue("isUrl('不是网址') = False（非 URL 格式）", Not cdp.isUrl("不是网址"))

        Dim cookies = cdp.GetCookiesJson()
        AssertTrue("GetCookiesJson() 非空", Not String.IsNullOrEmpty(cookies))
        Console.WriteLine("  [INFO] Cookie 内容不打印（敏感）")
        ' 切回 iframe，后续测试依赖当前 frame
        cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
        Console.WriteLine()

        ' ===== 测试10：框架树 =====
        Console.WriteLine("--- 测试10：框架树 ---")
        ' GetFrameTree returns JSON text; the parse only proves it is a valid JSON array, and its
        ' contents are not inspected.
        Dim frameTree = cdp.GetFrameTree()
        AssertTrue("GetFrameTree() 非空", Not String.IsNullOrEmpty(frameTree))
        Try
            Dim ft = JArray.Parse(frameTree)
            Pass("GetFrameTree() 可解析为 JArray")
        Catch ex As Exception
            Fail("GetFrameTree() 可解析为 JArray", ex.Message)
        End Try

        Dim firstFrames = cdp.GetFirstLevelFrames()
        AssertTrue("GetFirstLevelFrames() 非空", Not String.IsNullOrEmpty(firstFrames))
        Console.WriteLine()

        ' ===== 测试11：标签枚举 =====
        Console.WriteLine("--- 测试11：标签枚举 ---")
        Dim urls = cdp.Urls()
        AssertTrue("Urls() 返回非 Nothing", urls IsNot Nothing)

        Dim titles = cdp.Titles()
        AssertTrue("Titles() 返回非 Nothing", titles IsNot Nothing)
        Console.WriteLine()

        ' ===== 测试12：脚本执行变体 =====
        Console.WriteLine("--- 测试12：脚本执行变体 ---")
        Dim scriptResult = cdp.ExecuteScriptWithResult("1 + 2")
        AssertTrue("ExecuteScriptWithResult('1+2') 返回非 Nothing", scriptResult IsNot Nothing)

        ' GetScriptType reports the JavaScript typeof of what the body returns: 42 gives "number",
        ' a string gives "string", and a body without return gives "undefined".
        Dim scriptType1 = cdp.GetScriptType("return 42", Nothing, "")
        AssertEq("GetScriptType('return 42') = 'number'", scriptType1, "number")

        Dim scriptType2 = cdp.GetScriptType("return 'hello'", Nothing, "")
        AssertEq("GetScriptType('return hello') = 'string'", scriptType2, "string")

        Dim scriptType3 = cdp.GetScriptType("var y = 1", Nothing, "")
        AssertEq("GetScriptType('var y=1' 无 return) = 'undefined'", scriptType3, "undefined")

        ' The returned object literal comes back as a keyed collection; the number 1 must print as
        ' "1" and the string unchanged, and key c is not checked.
        Dim dicResult = cdp.ExecuteScriptToDicCOM("return {a:1, b:'two', c:true}", Nothing, False)
        AssertTrue("ExecuteScriptToDicCOM 返回非 Nothing", dicResult IsNot Nothing)
        If dicResult IsNot Nothing Then
            AssertEq("dicObj('a') = '1'", dicResult("a").ToString, "1")
            AssertEq("dicObj('b') = 'two'", dicResult("b").ToString, "two")
        End If

        Dim listResult = cdp.ExecuteScriptToListCOM("return [10, 20, 30]", Nothing, False)
        AssertTrue("ExecuteScriptToListCOM 返回非 Nothing", listResult IsNot Nothing)
        If listResult IsNot Nothing Then
            AssertEq("listObj.Count = '3'", listResult.Count.ToString, "3")
        End If
        Console.WriteLine()

        ' ===== 测试13：复数 DOM 查询 =====
        Console.WriteLine("--- 测试13：复数 DOM 查询 ---")
        ' The container holds exactly six input elements (normal, readonly, disabled, prefilled,
        ' checkbox, radio); select, textarea and button are different tags, so ">= 6" is met
        ' exactly by the fixture.
        Dim inputsCol = cdp.FindElementsByCss("#cdp_test_container input", "", -1, 1, 2, "", 0, 0, "and或or", "", "")
        AssertTrue("FindElementsByCss('#cdp_test_container input') Count >= 6", inputsCol IsNot Nothing AndAlso inputsCol.Count >= 6)

        Dim inputsArray = cdp.QuerySelectorAll("#cdp_test_container input")
        AssertTrue("QuerySelectorAll('#cdp_test_container input') Length >= 6", inputsArray IsNot Nothing AndAlso inputsArray.Length >= 6)
        Console.WriteLine()

        ' ===== 测试14：元素索引 =====
        Console.WriteLine("--- 测试14：元素索引 ---")
        Dim indexInfo = cdp.GetElementIndexInfo("#cdp_test_container #normalField")
        AssertTrue("GetElementIndexInfo 非空", Not String.IsNullOrEmpty(indexInfo))
        Dim elIdx = cdp.GetElementIndex("#cdp_test_container #normalField")
        AssertTrue("GetElementIndex >= 0", elIdx >= 0)
        Dim elTypeIdx = cdp.GetElementIndexOfType("#cdp_test_container #normalField")
        AssertTrue("GetElementIndexOfType >= 0", elTypeIdx >= 0)
        Console.WriteLine()

        ' ===== 测试15：GetElementAttribute('value') 回归测试 =====
        Console.WriteLine("--- 测试15：GetElementAttribute('value') 回归 ---")
        ' Rewrites the value through SetElementValue and reads it back; passing requires
        ' GetElementAttribute("value") to return the live property, not the empty HTML attribute.
        cdp.SetElementValue("#cdp_test_form #normalField", "回归值XYZ", False)
        Dim attrVal = cdp.GetElementAttribute("#cdp_test_form #normalField", "value")
        AssertEq("GetElementAttribute('value') = '回归值XYZ'", attrVal, "回归值XYZ")
        Console.WriteLine()

        ' ===== 测试16：选择器识别 =====
        Console.WriteLine("--- 测试16：选择器识别 ---")
        ' Selectors using jQuery-only pseudo-classes such as :contains or :eq must be recognised,
        ' while a plain CSS selector must not.
        AssertTrue("IsJQuerySelector(':contains(x)') = True", cdp.IsJQuerySelector(":contains(x)"))
        AssertTrue("IsJQuerySelector('#x:eq(0)') = True", cdp.IsJQuerySelector("#x:eq(0)"))
        AssertTrue("IsJQuerySelector('div.x') = False", Not cdp.IsJQuerySelector("div.x"))
        Console.WriteLine()

        ' ===== 测试17：表单序列化 =====
        Console.WriteLine("--- 测试17：表单序列化 ---")
        Dim serialized = cdp.SerializeFormToObj("#cdp_test_form", "", "", True, True, 2, 0, "", "")
        AssertTrue("SerializeFormToObj('#cdp_test_form') 返回非 Nothing", serialized IsNot Nothing)
        Console.WriteLine()

        ' ===== 测试18：网络等待 =====
        Console.WriteLine("--- 测试18：网络等待 ---")
        Dim netIdle As Boolean = cdp.WaitForNetworkIdle(10, 300, 100) ' 静态测试页，应很快判定空闲
        AssertTrue("WaitForNetworkIdle(10) = True（测试页静态）", netIdle)
        Console.WriteLine()

        ' ===== 测试19：截图 =====
        Console.WriteLine("--- 测试19：截图 ---")
        Dim shotPath As String = Path.Combine(Path.GetTempPath(), "cdp_test_shot.png")
        ' 截图前先清残留文件，确保"返回非空+文件存在"对应本次截图
        Try
            If File.Exists(shotPath) Then File.Delete(shotPath)
        Catch
        End Try
        Dim shotResult = cdp.GetScreenshot(shotPath)
        ' 截图受环境影响（窗口被遮挡/最小化/超时可致空），返回空时只告警不断言文件
        AssertTrue("GetScreenshot(savePath) 返回非空", Not String.IsNullOrEmpty(shotResult))
        If Not String.IsNullOrEmpty(shotResult) Then
            AssertTrue("截图文件已生成", File.Exists(shotPath))
            If File.Exists(shotPath) Then
                Dim fi As New FileInfo(shotPath)
                AssertTrue("截图文件大小 > 0", fi.Length > 0)
                Console.WriteLine($" [INFO] 截图: {shotPath} ({fi.Length} bytes)")
            End If
        Else
            Console.WriteLine(" [WARN] 截图返回空（常见诱因：浏览器窗口被最小化/遮挡、页面过重），文件断言已跳过")
        End If
        Console.WriteLine()

        ' ===== 测试20：计时器 =====
        Console.WriteLine("--- 测试20：计时器 ---")
        ' Timers are addressed by the string key; the 50 ms sleep makes sure the elapsed time is
        ' above zero before TimerStop and TimerReset are checked.
        AssertTrue("TimerStart('cdp_test') = True", cdp.TimerStart("cdp_test"))
        System.Threading.Thread.Sleep(50)
        AssertTrue("TimerElapsedMs('cdp_test') > 0", cdp.TimerElapsedMs("cdp_test") > 0)
        AssertTrue("TimerStop('cdp_test') = True", cdp.TimerStop("cdp_test"))
        AssertTrue("TimerReset('cdp_test') = True", cdp.TimerReset("cdp_test"))
        Console.WriteLine()

        ' ===== 测试21：CheckPageHealth（健康检查）=====
        ' 已登录业务页应为 code=0 + state=ok/loading，isBusinessPage=True，detail 非空
        Console.WriteLine("--- 测试21：CheckPageHealth（健康检查）---")
        ' Stricter repeat of the precheck: code must be 0, state "ok" or "loading", the
        ' business-page flag True, and the two legend strings must list every code and state,
        ' checked here by containing "0" and "4" and "ok" and "connfail".
        Dim hcResult = cdp.CheckPageHealth()
        AssertTrue("CheckPageHealth() 返回非 Nothing", hcResult IsNot Nothing)
        If hcResult IsNot Nothing Then
            Dim hcCode As Integer = CInt(hcResult("code"))
            Dim hcState As String = hcResult("state").ToString
            Dim hcCodeText As String = hcResult("codeText").ToString
            Dim hcStateText As String = hcResult("stateText").ToString
            Dim hcCodeLegend As String = hcResult("codeLegend").ToString
            Dim hcStateLegend As String = hcResult("stateLegend").ToString
            Dim hcUrl As String = hcResult("url").ToString
            Dim hcIsBiz As Boolean = CBool(hcResult("isBusinessPage"))
            Dim hcDetail As String = hcResult("detail").ToString
            Console.WriteLine($"  [INFO] code={hcCode} ({hcCodeText})")
            Console.WriteLine($"  [INFO] state={hcState} ({hcStateText})")
            Console.WriteLine($"  [INFO] url={hcUrl}")
            Console.WriteLine($"  [INFO] isBusinessPage={hcIsBiz}")
            Console.WriteLine($"  [INFO] detail={hcDetail}")
            AssertTrue("CheckPageHealth code = 0（已登录业务页健康）", hcCode = 0)
            AssertTrue("CheckPageHealth state = ok 或 loading", hcState = "ok" OrElse hcState = "loading")
            AssertTrue("CheckPageHealth codeText 非空", Not String.IsNullOrEmpty(hcCodeText))
            AssertTrue("CheckPageHealth stateText 非空", Not String.IsNullOrEmpty(hcStateText))
            AssertTrue("CheckPageHealth codeLegend 含全量对照", hcCodeLegend.Contains("0") AndAlso hcCodeLegend.Contains("4"))
            AssertTrue("CheckPageHealth stateLegend 含全量对照", hcStateLegend.Contains("ok") AndAlso hcStateLegend.Contains("connfail"))
            AssertTrue("CheckPageHealth url 非空", Not String.IsNullOrEmpty(hcUrl))
            AssertTrue("CheckPageHealth isBusinessPage = True（业务页）", hcIsBiz)
            AssertTrue("CheckPageHealth detail 非空", Not String.IsNullOrEmpty(hcDetail))
        End If
        Console.WriteLine()

        ' ===== 测试22：HandleDialog 无弹窗安全返回 =====
        Console.WriteLine("--- 测试22：HandleDialog 无弹窗返回 False ---")
        ' With no dialog open, HandleDialog(True, "") must return False rather than report
        ' success.
        Dim dialogResult = cdp.HandleDialog(True, "")
        AssertTrue("HandleDialog(True) 无弹窗时返回 False", Not dialogResult)
        Console.WriteLine()
        Console.WriteLine("========== 本次优化专项测试（网络跟踪/WaitListReady/SubPage*） ==========")

        ' 测试23/24=网络跟踪与空闲等待  25=真实页冒烟  40=真实页只读深探
        ' 26=分页沙盒注入  27=SubPageInfo/Tax  28=SetSize  29=翻页五方法  30=WaitListReady五阶段
        ' 31=遍历  32=税费沙盒  33=修复回归  34=QueryTable分页  35=选择器缓存  36=jQuery探测缓存  37=重载后缓存失效
        RunNetworkTrackingTests()        ' 测试23/24：网络跟踪基础设施 + WaitForNetworkIdle 行为
        ' Order matters: 23 reconnects and re-switches, 25 and 40 only read the real list, 26
        ' builds the sandbox that 27–36 drive, and each sandbox group starts from the page, size
        ' and active marker the previous one left behind.
        RunRealPageSmokeTests()          ' 测试25：真实页冒烟（不在列表页则 SKIP）
        RunRealPageProbeTests()          ' 测试40：真实页只读深探，门同25
        InjectPaginationSandbox()        ' 测试26：注入分页/骨架沙盒 + 行为脚本
        RunSandboxInfoTests()            ' 测试27：SubPageInfo/SubPageInfoTax
        RunSetSizeTests()                ' 测试28：SubPageSetSize（成功+故障注入）
        RunPagingTests()                 ' 测试29：翻页五方法+边界+故障注入
        RunWaitListReadyPhaseTests()     ' 测试30：WaitListReady 五阶段单测
        RunIterateTests()                ' 测试31：SubPageIterateAllPages（含maxPages截断）
        RunTaxSandboxTests()             ' 测试32：税费单tab沙盒（SubPageTaxAction）
        RunFixRegressionTests()          ' 测试33：修复回归
        RunQueryTablePaginationTests()   ' 测试34：QueryTable 分页绑定
        RunSelectorCacheTests()          ' 测试35：选择器解析缓存
        RunJQueryCacheTests()            ' 测试36：jQuery探测缓存

        ' 测试37：重新导航后 jQuery 探测缓存失效
        Console.WriteLine()
        Console.WriteLine("--- 测试37：Reload 后 jQuery 探测缓存失效 ---")
        ' This call warms the jQuery detection cache so that, after the reload below, the same
        ' call proves the cache was invalidated rather than reused.
        cdp.SerializeFormToObj("#cdp_test_form", "", "", True, True, 2, 0, "", "")
        cdp.SwitchToDocument()
        Dim reloadUrl As String = cdp.Url()
        ' Reloads the current top-level URL; a failed navigation skips the whole group rather than
        ' counting failures.
        Dim navOk As Boolean = cdp.Navigate(reloadUrl, 30, 1, "")
        If navOk Then
            System.Threading.Thread.Sleep(2500)
            Dim reSwitched As Boolean = False
            ' The iframe appears some time after load, so the switch is retried up to 5 times one
            ' second apart after the initial 2.5-second pause, giving about 7.5 seconds in total.
            For i As Integer = 1 To 5
                If cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing) Then
                    reSwitched = True : Exit For
                End If
                System.Threading.Thread.Sleep(1000)
            Next
            AssertTrue("37.1 重建框架上下文", reSwitched)
            If reSwitched Then
                ' The reload removed the injected container, so it is rebuilt before serializing
                ' the form again.
                AssertTrue("37.2 重新注入测试容器", InjectTestContainer())
                Dim reSerR = cdp.SerializeFormToObj("#cdp_test_form", "", "", True, True, 2, 0, "", "")
                AssertTrue("37.3 Reload 后 SerializeForm 正常（缓存已失效重探测）", reSerR IsNot Nothing)
            End If
        Else
            Console.WriteLine(" [SKIP] Navigate 失败（会话/环境原因），37 组跳过")
        End If

        ' 清理分页沙盒残留
        CleanupPaginationSandbox()

        Console.WriteLine()

        ' ===== 清理测试容器 =====
        Console.WriteLine("--- 清理测试容器 ---")
        ' Removes the test container; after a successful test 37 this is the re-injected copy,
        ' otherwise the original one.
        Dim cleanupScript As String = "
                try {
                    var c = document.getElementById('cdp_test_container');
                    if (c) c.remove();
                    return 'ok';
                } catch(e) {
                    return 'ERR:' + e.message;
                }
            "
        Dim cleanupResult = cdp.ExecuteScript(cleanupScript, Nothing, 15000, False)
        AssertTrue("测试容器已移除", cleanupResult = "ok")
        Console.WriteLine()

        ' ===== 测试总结 =====
        Console.WriteLine("========== 测试总结 ==========")
        ' Totals include the offline groups run at the start of Main.
        Console.WriteLine($"  PASS: {passCount}")
        Console.WriteLine($"  FAIL: {failCount}")
        If failCount = 0 Then
            Console.WriteLine("  >>> 全部通过 <<<")
        Else
            Console.WriteLine("  >>> 有失败项 <<<")
        End If
        cdp.SwitchToDocument()
        Console.WriteLine()
        Console.WriteLine("按回车退出...")
        ' Keeps the console window open until Enter is pressed; in a non-interactive run ReadLine
        ' returns at once.
        Console.ReadLine()
    End Sub

    ' ========== 优化测试专用工具函数 ==========

    ' 安全读取在途请求数，异常返回-1
    Private Function NetInFlight() As Integer
        ' -1 on any exception makes every "= 0" assertion fail instead of aborting the group.
        Try
            Return cdp.NetInFlightCount
        Catch
            Return -1
        End Try
    End Function

    ' 执行JS并把返回转为Integer（失败返回0）
    Private Function JsInt(ByVal expr As String) As Integer
        ' Nothing becomes "", then the trimmed text is parsed; a non-numeric result returns 0, so
        ' a real 0 and a failed call look alike to callers (for example "3" gives 3, "abc" gives
        ' 0).
        Dim r = cdp.ExecuteScript(expr, Nothing, 15000, False)
        Dim n As Integer = 0
        Integer.TryParse(If(r, "").Trim(), n)
        Return n
    End Function

    ' 执行JS并把返回转为String（空串兜底）
    Private Function JsStr(ByVal expr As String) As String
        ' Turns a Nothing result into "", so callers can compare directly without a null check.
        Return If(cdp.ExecuteScript(expr, Nothing, 15000, False), "")
    End Function

    ' 读沙盒容器内 active 页码（无 active 返回空）
    Private Function JsActivePage(ByVal containerSel As String) As String
        ' containerSel is spliced into a single-quoted JavaScript string, so it must not contain a
        ' single quote. The script skips the prev and next items and returns the trimmed text of
        ' the first active numbered item, or "" when the container or an active page is missing.
        Return JsStr("(function(){var c=document.querySelector('" & containerSel & "');if(!c)return '';var a=c.querySelector('.page-item.active:not(.page-pre):not(.page-next) a');return a?(a.textContent||'').trim():'';})()")
    End Function

    ' ========== 测试23：网络常驻跟踪基础设施 + 测试24：WaitForNetworkIdle 行为 ==========
    Private Sub RunNetworkTrackingTests()
        ' Test 23 checks that tracking stays enabled across a reconnect and that the in-flight
        ' count returns to 0; test 24 checks WaitForNetworkIdle on a quiet page, with an
        ' artificially delayed fetch, with an untracked image request and over ten repeated calls.
        Console.WriteLine()
        Console.WriteLine("--- 测试23：网络常驻跟踪基础设施 ---")
        ' 已连接状态下常驻监听应已启用
        AssertTrue("NetTrackingEnabled = True（连接后常驻监听已启用）", cdp.NetTrackingEnabled)
        AssertTrue("NetTrackTypes 含 XHR", cdp.NetTrackTypes.ToUpper.Contains("XHR"))
        ' 静默页：稍等让模块导航请求落定
        System.Threading.Thread.Sleep(1500)
        ' The 1.5-second sleep above lets the page's own requests finish, so a non-zero count here
        ' means traffic is still open rather than just starting.
        AssertTrue("静默页 NetInFlightCount = 0", NetInFlight() = 0)

        ' 重连验证计数清零并重绑事件
        AssertTrue("Connect(True) 重连成功", cdp.Connect(True, 9222, 0))
        AssertTrue("重连后 NetTrackingEnabled = True", cdp.NetTrackingEnabled)
        ' A reconnect must reset the in-flight counter and re-attach tracking, and it also drops
        ' the frame context, which is why the next assertion switches into the iframe again.
        AssertTrue("重连后 NetInFlightCount = 0", NetInFlight() = 0)
        ' Connect 已重置框架上下文，后续用到框架必须重建
        AssertTrue("重连后 SwitchToFrame() = True（框架上下文需重建）", cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing))

        Console.WriteLine()
        Console.WriteLine("--- 测试24：WaitForNetworkIdle 行为 ---")
        ' 静默页应判定空闲
        Dim swA = System.Diagnostics.Stopwatch.StartNew()
        Dim idleOk As Boolean = cdp.WaitForNetworkIdle(10, 300, 100)
        swA.Stop()
        AssertTrue("WaitForNetworkIdle(10) = True", idleOk)
        ' Only a warning: a slow but successful idle result points to background polling on the
        ' page rather than a failure of the method.
        If idleOk AndAlso swA.ElapsedMilliseconds > 5000 Then
            Console.WriteLine($" [WARN] 静默页空闲判定耗时 {swA.ElapsedMilliseconds}ms，可能存在后台轮询流量")
        End If
        ' 非法超时应被防御
        AssertTrue("WaitForNetworkIdle(0) = False（非法超时防御）", Not cdp.WaitForNetworkIdle(0, 300, 100))

        ' ---- 24.3 在途请求阻塞空闲 + 完成后恢复（临时仿真延迟） ----
        Dim fetchOk As Boolean = cdp.NetEmulateLatency(8000)
        AssertTrue("24.3 前置: 网络仿真启用成功", fetchOk)
        ' When latency emulation cannot be enabled, the delayed-fetch check is skipped, but the
        ' idle assertions after this block still run.
        If fetchOk Then
            ' 发起一个受延迟的 fetch（AbortController 6 秒后本地取消），确保至少 1 个请求在途
            cdp.ExecuteScript("(function(){try{ window.__ab=new AbortController();fetch(location.href.split('#')[0]+(location.search?'&':'?')+'_cdpnet='+Date.now(),{signal:window.__ab.signal,cache:'no-store'}).catch(function(){});setTimeout(function(){try{window.__ab.abort();}catch(e){}},6000);return 1;}catch(e){return 0;}})()", Nothing, 15000, False)

            ' 记录在途计数持续 ≥1 的时长
            System.Threading.Thread.Sleep(100)
            ' After the 100 ms head start, the loop watches for at most 2.5 seconds and records
            ' the elapsed time of the last poll that still saw at least one request open; it
            ' leaves at the first poll that sees zero.
            Dim peakInFlight As Long = 0
            cdp.TimerStart("t24_inflight")
            Do While cdp.TimerElapsedMs("t24_inflight") < 2500
                ' Example: with 8000 ms emulated latency the fetch is still open for the whole
                ' window, so peakInFlight reaches about 2450 and passes the 2000 threshold; if the
                ' latency were not applied, the count would drop early and the peak would stay far
                ' below it.
                If cdp.NetInFlightCount >= 1 Then peakInFlight = CLng(cdp.TimerElapsedMs("t24_inflight")) Else Exit Do
                System.Threading.Thread.Sleep(50)
            Loop
            ' The fetch URL drops the fragment, adds a timestamp query parameter and uses
            ' cache:'no-store', so the browser cannot answer it from cache; the AbortController
            ' cancels it after 6 seconds and the swallowed rejection keeps the page console quiet.
            AssertTrue("在途 fetch 持续在途 ≥2s（仿真延迟真实生效）", peakInFlight >= 2000)
            ' 解除仿真延迟
            cdp.NetEmulateLatency(0)
        End If
        ' The 15-second limit covers the 6-second abort, so in-flight must reach zero and idle be
        ' reported once the aborted fetch is counted as finished.
        AssertTrue("abort 后在途清零且空闲恢复", cdp.WaitForNetworkIdle(15, 300, 100))

        ' ---- 24.4 完成后空闲恢复正例 ----
        AssertTrue("请求完成后 WaitForNetworkIdle(15) = True", cdp.WaitForNetworkIdle(15, 300, 100))

        ' ---- 24.5 Image 类资源不计在途 ----
        cdp.ExecuteScript("var __i=new Image(); __i.src=location.href.split('#')[0] + (location.search?'&':'?') + '_cdpimg=' + Date.now(); return 1;", Nothing, 15000, False)
        ' The Image request is deliberately not of a tracked type, so 150 ms later it must not
        ' appear in the in-flight count and must not hold up the idle wait below.
        System.Threading.Thread.Sleep(150)
        AssertTrue("Image 请求不计入在途（NetInFlightCount = 0）", NetInFlight() = 0)
        Dim swB = System.Diagnostics.Stopwatch.StartNew()
        Dim idleWithImg As Boolean = cdp.WaitForNetworkIdle(8, 300, 100)
        swB.Stop()
        AssertTrue("Image 在途不阻塞空闲判定", idleWithImg)
        If idleWithImg Then Console.WriteLine($" [INFO] 含未完成 Image 时空闲判定耗时 {swB.ElapsedMilliseconds}ms")

        ' ---- 24.6 同条件多次调用稳定性 ----
        Dim maxRetry As Long = 0
        ' Ten identical idle waits must all succeed; the slowest duration is printed and only
        ' warned about above 1500 ms.
        Dim allTrue As Boolean = True
        For i As Integer = 1 To 10
            Dim sw = System.Diagnostics.Stopwatch.StartNew()
            If Not cdp.WaitForNetworkIdle(8, 300, 100) Then allTrue = False
            sw.Stop()
            If sw.ElapsedMilliseconds > maxRetry Then maxRetry = sw.ElapsedMilliseconds
        Next
        AssertTrue("连续10次 WaitForNetworkIdle 全部 True", allTrue)
        Console.WriteLine($" [INFO] 10次调用最大耗时 {maxRetry}ms")
        If maxRetry > 1500 Then Console.WriteLine(" [WARN] 单次空闲判定偏慢，可能有后台流量干扰")
    End Sub

    ' 页面现场探针：列表表格/按钮数/URL尾部/标题，失败时输出供排查
    Private Function ProbePageState(ByVal cd As CDPWebSocket.CDPWebSocket) As String
        ' Read-only snapshot used in failure messages: whether the list table exists, total
        ' buttons, buttons and links containing the query text, the last 50 characters of the URL
        ' and the title; it returns a marker string instead of throwing.
        Try
            Dim probeJs As String = "JSON.stringify({tbl: !!document.querySelector('table#declareTable'), btnAll: document.querySelectorAll('body button').length, btnQ: Array.prototype.slice.call(document.querySelectorAll('body button')).filter(function(b){return b.textContent.indexOf('查询')>=0}).length, aQ: Array.prototype.slice.call(document.querySelectorAll('body a')).filter(function(a){return a.textContent.indexOf('查询')>=0}).length, url: location.href.slice(-50), title: document.title})"
            Dim probeRes As String = cd.ExecuteScript(probeJs, Nothing, 15000, False)
            Return If(String.IsNullOrEmpty(probeRes), "(ExecuteScript 空返回——JS断裂或通道死)", probeRes)
        Catch ex As Exception
            Return "(探针异常: " & ex.Message & ")"
        End Try
    End Function

    ' ==========================================
    ' 测试25：真实页冒烟（报关数据查询列表，需已登录）
    ' 不在列表页则 SKIP，不拉起/重连/导航
    ' ==========================================
    Private Sub RunRealPageSmokeTests()
        ' ---- 页面门：探测列表 DOM ----
        Dim gateOk As Boolean = False
        ' Two attempts 500 ms apart; between them the context is moved back to the document so the
        ' next SwitchToFrame starts from the top again. A missing list table skips the whole group
        ' without counting any failure.
        Try
            For gAtt As Integer = 1 To 2
                cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                Dim gProbe = cdp.ExecuteScript("JSON.stringify({tbl: !!document.querySelector('table#declareTable')})", Nothing, 15000, False)
                If gProbe IsNot Nothing AndAlso gProbe.Contains("""tbl"":true") Then
                    gateOk = True : Exit For
                End If
                cdp.SwitchToDocument() : System.Threading.Thread.Sleep(500)
            Next
        Catch ex As Exception
            Console.WriteLine($" [WARN] 页面门探测异常: {ex.Message}")
        End Try
        If Not gateOk Then
            Console.WriteLine(" [SKIP] ═══ 真实页组环境未就绪 ═══")
            Console.WriteLine(" [SKIP] 当前活动页不是业务列表页——上一轮测试37 会把页面导航回门户首页（设计行为）。")
            Console.WriteLine(" [SKIP] 请重新进入报关数据查询列表页（保持登录态）后重跑，本组测试才有意义。")
            Return
        End If

        ' ---- 25.1 基线就绪等待 ----
        cdp.TimerStart("t25")
        ' Arguments as used here: target page 0, pagination container, table, timeout 10 seconds,
        ' 600, and an empty previous fingerprint, so readiness does not require the data to
        ' change.
        Dim listReady As Boolean = cdp.WaitListReady(0, ".fixed-table-pagination", "table#declareTable", 10, 600, "")
        ' 首试超时：点击一次查询后重判
        If Not listReady Then
            Console.WriteLine($" [INFO] WaitListReady 首试超时（{cdp.PubInfo()}），触发一次查询后重判")
            Try
                cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                Dim qBtn As CDPWebSocket.IWebElement = cdp.FindTextForButton("查询", "body button", -1, "and或or")
                If qBtn IsNot Nothing Then
                    qBtn.Click(True)
                    listReady = cdp.WaitListReady(0, ".fixed-table-pagination", "table#declareTable", 15, 600, "")
                Else
                    Console.WriteLine($" [INFO] 查询按钮未找到，页面现场: {ProbePageState(cdp)}")
                End If
            Catch ex As Exception
                Console.WriteLine($" [WARN] 查询触发失败（维持首试结果）: {ex.Message}")
            End Try
        End If
        ' 空列表：指纹以 # 收尾表示 0 条记录，触发一次查询后重判
        If listReady AndAlso cdp.LastListFingerprint.EndsWith("#") Then
            Console.WriteLine(" [INFO] 真实列表当前 0 条记录，触发一次查询后重判")
            Try
                cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                Dim qBtn As CDPWebSocket.IWebElement = cdp.FindTextForButton("查询", "body button", -1, "and或or")
                If qBtn IsNot Nothing Then
                    qBtn.Click(True)
                    cdp.WaitListReady(0, ".fixed-table-pagination", "table#declareTable", 15, 600, "")
                Else
                    Console.WriteLine($" [INFO] 查询按钮未找到，页面现场: {ProbePageState(cdp)}")
                End If
            Catch ex As Exception
                Console.WriteLine($" [WARN] 查询触发失败（按空列表处理）: {ex.Message}")
            End Try
        End If
        AssertTrue("WaitListReady 真实页 = True", listReady)
        If Not listReady Then
            ' 失败现场由 PubInfo 携带
            Console.WriteLine($" [INFO] PubInfo: {cdp.PubInfo()}")
            Return
        End If
        Console.WriteLine($" [INFO] WaitListReady 耗时 {cdp.TimerElapsedMs("t25").ToString("F0")}ms")
        Dim fpReal As String = cdp.LastListFingerprint
        ' From here on listReady is True, so the fingerprint produced by the last successful wait
        ' must exist.
        AssertTrue("LastListFingerprint 非空", Not String.IsNullOrEmpty(fpReal))
        ' 0 条记录属环境数据态，相关断言跳过
        If fpReal.EndsWith("#") Then
            Console.WriteLine($" [SKIP] 真实列表 0 条记录（指纹={fpReal}），环境数据态问题，两项断言跳过")
        Else
            ' 指纹须为真实报关单数据，而非沙盒数据
            Dim isRealData As Boolean = System.Text.RegularExpressions.Regex.IsMatch(fpReal, "(I\d{16}|\d{18})") AndAlso Not fpReal.Contains("张三")
            AssertTrue("指纹为真实报关单数据（防沙盒污染）", isRealData)
            Console.WriteLine($" [INFO] 指纹: {fpReal}")

            ' ---- 25.2 真实分页可读 ----
            Dim realPg As Integer() = cdp.SubPageInfo(".fixed-table-pagination", "", "table#declareTable")
            ' SubPageInfo returns an Integer array indexed 0 total records, 1 current page, 2 page
            ' size, 3 page count, 4 largest size option, 5 rows on the page, the same layout test
            ' 27 asserts.
            AssertTrue("真实列表分页可读（总记录>0）", realPg(0) > 0)
            Console.WriteLine($" [INFO] 真实页分页: 总记录={realPg(0)}, 当前页={realPg(1)}, 总页={realPg(3)}, 行数={realPg(5)}")
        End If
    End Sub

    ' ==========================================
    ' 测试40：真实页只读深探：导航枚举 / 首屏定位 / 行级提取 / XHR直拉
    ' 所有操作只读；页面门同测试25
    ' ==========================================
    Private Sub RunRealPageProbeTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试40：真实页只读深探（导航/定位/表提取/XHR直拉） ---")

        ' ---- 页面门：列表DOM不在则SKIP ----
        Dim gateOk As Boolean = False
        ' Same two-attempt gate as test 25; everything in this group only reads the page, clicks
        ' nothing and changes no input.
        Try
            For gAtt As Integer = 1 To 2
                cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                Dim gProbe = cdp.ExecuteScript("JSON.stringify({tbl: !!document.querySelector('table#declareTable')})", Nothing, 15000, False)
                If gProbe IsNot Nothing AndAlso gProbe.Contains("""tbl"":true") Then
                    gateOk = True : Exit For
                End If
                cdp.SwitchToDocument() : System.Threading.Thread.Sleep(500)
            Next
        Catch ex As Exception
            Console.WriteLine($" [WARN] 页面门探测异常: {ex.Message}")
        End Try
        If Not gateOk Then
            Console.WriteLine(" [SKIP] ═══ 真实页深探组环境未就绪 ═══")
            Console.WriteLine(" [SKIP] 当前活动页不是业务列表页——请进入报关数据查询列表页（保持登录态）后重跑。")
            Return
        End If

        ' ---- 40.1 导航枚举（顶部标签/侧边栏） ----
        Dim topTabs As Object = Nothing
        Dim sideTabs As Object = Nothing
        Try
            ' Both calls return late-bound objects; Count and the (0) index below resolve at run
            ' time, so a different return type fails there, inside the Fail branches, rather than
            ' at compile time.
            topTabs = cdp.swTopbarTabs(1, "")
            sideTabs = cdp.swSidebarTabs(1, "")
        Catch ex As Exception
            Fail("40.1 导航枚举不抛异常", ex.Message)
        End Try
        If topTabs Is Nothing Then
            Fail("40.1 swTopbarTabs(1) 顶部标签非 Nothing", If(cdp.PubInfo(), "返回 Nothing"))
        Else
            ' At least one top tab must exist for the current module; only the first is printed,
            ' plus the count when there are several.
            Dim tCnt As Integer = CInt(topTabs.Count)
            AssertTrue("40.1 swTopbarTabs(1) 当前模块至少 1 个标签", tCnt >= 1)
            If tCnt >= 1 Then
                Console.WriteLine("  [INFO] 顶部标签: " & topTabs(0).ToString() & If(tCnt > 1, " 等 " & tCnt.ToString() & " 个", ""))
            End If
        End If
        If sideTabs Is Nothing Then
            Fail("40.1 swSidebarTabs(1) 侧边栏非 Nothing", If(cdp.PubInfo(), "返回 Nothing"))
        Else
            Console.WriteLine("  [INFO] 侧边栏条目数: " & CInt(sideTabs.Count).ToString())
            Pass("40.1 swSidebarTabs(1) 可枚举")
        End If

        ' ---- 40.2 列表页首屏定位（按钮 + 输入框） ----
        cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
        Dim qryBtn As CDPWebSocket.IWebElement = cdp.FindTextForButton("查询", "body button", -1, "and或or")
        AssertTrue("40.2 FindTextForButton(查询) 定位成功", qryBtn IsNot Nothing)
        ' Inputs are found by their label text inside a form that has an id, taking index 0; both
        ' number fields must resolve, and any miss prints the page snapshot.
        Dim uniInput As CDPWebSocket.IWebElement = cdp.FindTextForInput("统一编号", "form[id]", 0, "and或or")
        AssertTrue("40.2 FindTextForInput(统一编号) 定位成功", uniInput IsNot Nothing)
        Dim entInput As CDPWebSocket.IWebElement = cdp.FindTextForInput("报关单号", "form[id]", 0, "and或or")
        AssertTrue("40.2 FindTextForInput(报关单号) 定位成功（双编号框真值标签）", entInput IsNot Nothing)
        If uniInput Is Nothing OrElse entInput Is Nothing Then Console.WriteLine("  [INFO] 输入框定位失败现场: " & ProbePageState(cdp))

        ' ---- 40.3 真实表绑定 + 行级提取（0 条记录时跳过） ----
        Dim realTbl As CDPWebSocket.ITableQuery = cdp.QT("table#declareTable", "")
        AssertTrue("40.3 QT(table#declareTable) 真实表绑定成功", realTbl IsNot Nothing)
        ' hasRecords is set from the total-records figure; a list with 0 records skips row
        ' extraction without counting it as a failure.
        Dim hasRecords As Boolean = False
        If realTbl IsNot Nothing Then
            Dim realPg As Integer() = realTbl.PageInfo("")
            AssertTrue("40.3 PageInfo 可读（总记录/当前页/行数）", realPg IsNot Nothing AndAlso realPg.Length >= 6)
            If realPg IsNot Nothing AndAlso realPg.Length >= 6 Then
                Console.WriteLine("  [INFO] 真实列表 总记录=" & realPg(0).ToString() & " 当前页=" & realPg(1).ToString() & " 本页行数=" & realPg(5).ToString())
                hasRecords = realPg(0).ToString() <> "0"
            End If
            If hasRecords Then
                ' Maps an output key to a cell selector relative to each matched row, so every row
                ' of the list becomes one dictionary holding its second-column text.
                Dim rowDic As New DictionaryCOM.DictionaryCOM()
                rowDic("统一编号") = "td:nth-child(2)"
                Dim rowsL As ListCOM.ListCOM = cdp.ExtractRowsTextDic("table#declareTable tbody tr", rowDic)
                AssertTrue("40.3 ExtractRowsTextDic 提取到至少 1 行", rowsL IsNot Nothing AndAlso rowsL.Count >= 1)
                If rowsL IsNot Nothing AndAlso rowsL.Count >= 1 Then
                    Dim r0 = CType(rowsL(0), DictionaryCOM.DictionaryCOM)
                    Dim uniVal As String = If(r0("统一编号"), "").ToString().Trim()
                    AssertTrue("40.3 首行统一编号列非空", uniVal <> "")
                    If uniVal <> "" Then Console.WriteLine("  [INFO] 首行统一编号: " & uniVal)
                End If
            Else
                Console.WriteLine("  [SKIP] 40.3 真实列表 0 条记录，行级提取跳过（不计 FAIL）")
            End If
        End If

        ' ---- 40.4 XHR 直拉当天列表 + 统一编号/海关编号互查（当天无数据则跳过） ----
        Dim xhrL As DictionaryCOM.DictionaryCOM = Nothing
        Try
            ' All three arguments are empty; the result is a keyed collection whose status must
            ' start with "ok" before count and json are read.
            xhrL = cdp.QueryDecListByXHR("", "", "")
        Catch ex As Exception
            Fail("40.4 QueryDecListByXHR 不抛异常", ex.Message)
        End Try
        If xhrL IsNot Nothing Then
            Dim xhrSt As String = xhrL("status").ToString()
            AssertTrue("40.4 QueryDecListByXHR status=ok（无 error 前缀）", xhrSt.StartsWith("ok"))
            If xhrSt.StartsWith("ok") Then
                Dim xhrCnt As Integer = CInt(xhrL("count"))
                Console.WriteLine("  [INFO] XHR 当天列表 行数=" & xhrCnt.ToString() & " 状态=" & xhrSt)
                If xhrCnt >= 1 Then
                    Dim xhrAry As JArray = JArray.Parse(xhrL("json").ToString())
                    Dim xRow0 As JObject = CType(xhrAry(0), JObject)
                    Dim xUni As String = ""
                    Dim xEnt As String = ""
                    ' A missing key and a JSON null are both treated as an empty value, so the
                    ' cross check only uses numbers the row actually holds.
                    If xRow0("cusCiqNo") IsNot Nothing AndAlso xRow0("cusCiqNo").Type <> JTokenType.Null Then xUni = xRow0("cusCiqNo").ToString().Trim()
                    If xRow0("entryId") IsNot Nothing AndAlso xRow0("entryId").Type <> JTokenType.Null Then xEnt = xRow0("entryId").ToString().Trim()
                    If xUni = "" AndAlso xEnt = "" Then
                        Console.WriteLine("  [SKIP] 40.4 首行双号皆空（数据态），交叉互查跳过不计 FAIL")
                    Else
                        ' Mode 1 with a unified number and mode 2 with a customs number must each
                        ' return the input unchanged.
                        If xUni <> "" Then AssertEq("40.4 QueryDecNoByXHR(统一编号,mode=1) 同型直返", cdp.QueryDecNoByXHR(xUni, 1), xUni)
                        If xEnt <> "" Then AssertEq("40.4 QueryDecNoByXHR(海关编号,mode=2) 同型直返", cdp.QueryDecNoByXHR(xEnt, 2), xEnt)
                        If xUni <> "" AndAlso xEnt <> "" Then
                            ' Mode 0 with the customs number must look up the row and return its
                            ' unified number; an empty result is reported as a separate failure
                            ' instead of a plain mismatch.
                            Dim xReverse As String = cdp.QueryDecNoByXHR(xEnt, 0)
                            If xReverse = "" Then
                                Fail("40.4 QueryDecNoByXHR(海关编号) 当天反查取回统一编号", "反查空返——cusQueryNew 当天窗应命中本行（回执/查询链需现场核查）")
                            Else
                                AssertEq("40.4 QueryDecNoByXHR(海关编号) 反查=统一编号", xReverse, xUni)
                            End If
                        End If
                    End If
                Else
                    Console.WriteLine("  [SKIP] 40.4 XHR 当天列表 0 行（数据态口径，不计 FAIL）——行级互查跳过")
                End If
            Else
                Console.WriteLine("  [INFO] XHR 直拉失败现场: " & ProbePageState(cdp))
            End If
        End If
    End Sub

    ' ========== 测试26：注入分页/骨架沙盒 ==========
    Private Sub InjectPaginationSandbox()
        ' Builds the pagination sandbox in two scripts: first the DOM, then the behaviour
        ' functions on window. The behaviour script is only injected when the DOM step returned
        ' exactly "ok".
        Console.WriteLine()
        Console.WriteLine("--- 测试26：注入分页/骨架沙盒 ---")
        ' Needs the iframe context; another group may have left the context on the document.
        If String.IsNullOrEmpty(cdp.CurrentFrameSelector) Then
            AssertTrue("沙盒前置：SwitchToFrame()", cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing))
        End If
        ' 先清旧容器保证重跑不污染
        cdp.ExecuteScript("var b=document.getElementById('cdp_test_pgbox'); if(b) b.remove(); return 1;", Nothing, 15000, False)
        ' ---- 分页/骨架 DOM ----
        Dim pgInject As String = "(function(){ try {" &
            "var box=document.createElement('div'); box.id='cdp_test_pgbox';" &
            "box.style.cssText='position:fixed;top:-9999px;left:-9999px;width:800px;pointer-events:none;';" &
            "box.innerHTML=" &
            "'<div id=""cdp_test_loading"" class=""fixed-table-loading"" style=""display:none;position:absolute;width:200px;height:40px;left:0;top:0;background:#fff;z-index:9;""></div>' +" &
            "'<div id=""cdp_test_pagination"">' +" &
            "'<div class=""pagination-info"" id=""cdp_test_info"">总共 35 条记录</div>' +" &
            "'<span class=""page-size"" id=""cdp_test_psize"">10</span>' +" &
            "'<div class=""btn-group page-list""><button type=""button"" class=""dropdown-toggle""></button>' +" &
            "'<ul class=""dropdown-menu"" style=""display:none""><li><a>10</a></li><li><a>50</a></li><li><a>100</a></li></ul>' +" &
            "'</div>' +" &
            "'<ul class=""pagination"">' +" &
            "'<li class=""page-pre disabled""><a>prev</a></li>' +" &
            "'<li class=""page-item active"" data-page=""1""><a>1</a></li>' +" &
            "'<li class=""page-item"" data-page=""2""><a>2</a></li>' +" &
            "'<li class=""page-item"" data-page=""3""><a>3</a></li>' +" &
            "'<li class=""page-item"" data-page=""4""><a>4</a></li>' +" &
            "'<li class=""page-next""><a>next</a></li>' +" &
            "'</ul>' +" &
            "'</div>' +" &
            "'<table id=""cdp_test_pgtable"" style=""width:100%""><thead><tr><th>姓名</th><th>年龄</th></tr></thead>' +" &
            "'<tbody><tr><td>P1-R1</td><td>1</td></tr><tr><td>P1-R2</td><td>2</td></tr><tr><td>P1-R3</td><td>3</td></tr></tbody></table>' +" &
            "'<div id=""tab-1"">' +" &
            "'<div class=""fixed-table-pagination"" id=""cdp_test_taxpg"">' +" &
            "'<div class=""pagination-info"">总共 12 条记录</div>' +" &
            "'<span class=""page-size"">10</span>' +" &
            "'<ul class=""pagination"">' +" &
            "'<li class=""page-pre disabled""><a>prev</a></li>' +" &
            "'<li class=""page-item active"" data-page=""1""><a>1</a></li>' +" &
            "'<li class=""page-item"" data-page=""2""><a>2</a></li>' +" &
            "'<li class=""page-next""><a>next</a></li>' +" &
            "'</ul></div>' +" &
            "'<table id=""taxationQueryNTable"" style=""width:100%""><thead><tr><th>税费单号</th></tr></thead>' +" &
            "'<tbody><tr><td>TAX-P1-1</td></tr></tbody></table>' +" &
            "'</div>';" &
            "document.body.appendChild(box); return 'ok';" &
            "} catch(e) { return 'ERR:' + e.message; } })()"

        ' ---- 行为脚本：导航计数 + 模拟加载遮罩 + 更新 active 页码与表格；navBroken/sizeBroken 用于故障注入 ----
        Dim pgBehaviorInject As String = "(function(){ try {" &
            "window.__cdp_navCount=0; window.__cdp_navBroken=false; window.__cdp_sizeBroken=false; window.__cdp_curPage=1;" &
            "window.__cdpShowLoading=function(){ var l=document.getElementById('cdp_test_loading'); if(l) l.style.display='block'; };" &
            "window.__cdpHideLoading=function(){ var l=document.getElementById('cdp_test_loading'); if(l) l.style.display='none'; };" &
            "window.__cdpSetActive=function(root,p){ if(!root) return; var items=root.querySelectorAll('.page-item'); for(var i=0;i<items.length;i++){ var dp=parseInt(items[i].getAttribute('data-page'),10); if(dp===p){items[i].classList.add('active');}else{items[i].classList.remove('active');} } var pre=root.querySelector('.page-pre'); var nxt=root.querySelector('.page-next'); if(pre){ if(p<=1){pre.classList.add('disabled');}else{pre.classList.remove('disabled');} } if(nxt){ if(p>=4){nxt.classList.add('disabled');}else{nxt.classList.remove('disabled');} } };" &
            "window.__cdpFillTable=function(p){ var tb=document.querySelector('#cdp_test_pgtable tbody'); if(!tb) return; var html=''; for(var i=1;i<=3;i++){ html+='<tr><td>P'+p+'-R'+i+'</td><td>'+i+'</td></tr>'; } tb.innerHTML=html; };" &
            "window.__cdpNavigate=function(root,p){ window.__cdp_navCount++; if(window.__cdp_navBroken) return; window.__cdpShowLoading(); setTimeout(function(){ window.__cdpSetActive(root,p); window.__cdpFillTable(p); window.__cdp_curPage=p; window.__cdpHideLoading(); },1200); };" &
            "window.__cdpSetSize=function(root,n){ if(window.__cdp_sizeBroken) return; window.__cdpShowLoading(); setTimeout(function(){ var ps=root.querySelector('.page-size'); if(ps) ps.textContent=String(n); var info=root.querySelector('.pagination-info'); if(info) info.textContent='总共 '+(35*n/10)+' 条记录'; window.__cdpHideLoading(); },1000); };" &
            "['cdp_test_pagination','cdp_test_taxpg'].forEach(function(id){ var root=document.getElementById(id); if(!root) return; root.addEventListener('click', function(e){ " &
            " var t=e.target; while(t && t.tagName!=='A'){ t=t.parentElement; } if(!t) return; " &
            " var li=t.parentElement; var txt=(t.textContent||'').trim(); " &
            " var pgRoot=document.getElementById('cdp_test_pagination'); " &
            " var taxRoot=document.getElementById('cdp_test_taxpg'); " &
            " var isTax=(t.closest && t.closest('#cdp_test_taxpg')) ? true : false; " &
            " var target=isTax?taxRoot:pgRoot; " &
            " if(li && li.classList.contains('page-pre')){ var c=window.__cdp_curPage; if(c>1){window.__cdpNavigate(pgRoot,c-1);} } " &
            " else if(li && li.classList.contains('page-next')){ var c2=window.__cdp_curPage; if(c2<4){window.__cdpNavigate(pgRoot,c2+1);} } " &
            " else if(/^\d+$/.test(txt)){ " &
            "  var dd=(t.closest)?t.closest('.dropdown-menu'):null; " &
            "  if(dd){ window.__cdpSetSize(pgRoot, parseInt(txt,10)); } " &
            "  else{ window.__cdpNavigate(target, parseInt(txt,10)); } " &
            " } });});return 'ok'; } catch(e) { return 'ERR:' + e.message; } })()"
        ' The DOM gives the main pager 35 records at 10 per page (4 pages), a size menu of 10, 50
        ' and 100, and a 3-row table; the tax block inside #tab-1 has 12 records at 10 per page (2
        ' pages) and 1 row. The behaviour script makes a page click count a navigation, show the
        ' loading overlay, and after 1200 ms move the active marker, refill the main table as
        ' P{page}-R1..R3 and store window.__cdp_curPage; a size click updates size and record text
        ' after 1000 ms.
        Dim pgRes = cdp.ExecuteScript(pgInject, Nothing, 15000, False)
        ' Without the sandbox DOM, groups 27–36 have nothing to act on; they still run and their
        ' assertions fail rather than being skipped.
        If pgRes = "ok" Then
            Pass("分页沙盒 DOM 注入成功")
        Else
            Fail("分页沙盒 DOM 注入成功", pgRes)
            Return
        End If
        ' Details the tests rely on: the navigation count rises even while navigation is broken, a
        ' broken navigation or size change does nothing, prev and next always act on the main
        ' pager using the shared current page, and clicking a tax page number also refills the
        ' main table and overwrites __cdp_curPage.
        Dim pgBehRes = cdp.ExecuteScript(pgBehaviorInject, Nothing, 15000, False)
        AssertTrue("沙盒行为脚本注入成功", pgBehRes = "ok")
    End Sub

    ' ========== 测试27：SubPageInfo / SubPageInfoTax（沙盒） ==========
    Private Sub RunSandboxInfoTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试27：SubPageInfo / SubPageInfoTax（沙盒） ---")
        ' ---- 27.1 SubPageInfo 显式容器 + 表选择器 ----
        Dim realPg As Integer() = cdp.SubPageInfo("#cdp_test_pagination", "", "#cdp_test_pgtable")
        ' Worked figures: "总共 35 条记录" gives 35 total; size 10 gives ceil(35/10) = 4 pages; the
        ' largest menu option is 100; the sandbox table has 3 body rows.
        AssertEq("SubPageInfo 总记录 = 35", realPg(0).ToString, "35")
        AssertEq("SubPageInfo 当前页 = 1", realPg(1).ToString, "1")
        AssertEq("SubPageInfo 每页条数 = 10", realPg(2).ToString, "10")
        AssertEq("SubPageInfo 总页数 = 4", realPg(3).ToString, "4")
        AssertEq("SubPageInfo 最大选项 = 100", realPg(4).ToString, "100")
        AssertEq("SubPageInfo 行数 = 3（选择器穿透后读到沙盒表）", realPg(5).ToString, "3")

        ' ---- 27.2 SubPageInfoTax 沙盒 tab ----
        Dim taxPg As Integer() = cdp.SubPageInfoTax("未支付", "")
        ' The assertions rely on the tab argument resolving to the sandbox's #tab-1 block: 12
        ' records at 10 per page gives 2 pages, with 1 row in its table.
        AssertEq("SubPageInfoTax 总记录 = 12", taxPg(0).ToString, "12")
        AssertEq("SubPageInfoTax 当前页 = 1", taxPg(1).ToString, "1")
        AssertEq("SubPageInfoTax 总页数 = 2", taxPg(3).ToString, "2")
        AssertEq("SubPageInfoTax 行数 = 1", taxPg(5).ToString, "1")
    End Sub

    ' ========== 测试28：SubPageSetSize（成功链路 + 失效检测） ==========
    ' 覆盖：成功设置、已是目标值快路径、点击无效时约 8 秒后返回 False 且状态未被污染
    Private Sub RunSetSizeTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试28：SubPageSetSize（成功链路 + 失效检测） ---")
        Dim swSet = System.Diagnostics.Stopwatch.StartNew()
        ' Clicking size 50 runs the sandbox setter, which after 1 second writes 50 and changes the
        ' record text to 35*50/10 = 175; the pager keeps its four page items. Test 34 later resets
        ' the text to 10 and 35.
        Dim setOk As Boolean = cdp.SubPageSetSize(50, 0, 0, 0, "#cdp_test_pagination", True)
        swSet.Stop()
        AssertTrue("SubPageSetSize(50) = True", setOk)
        AssertEq("page-size 已变为 50", JsStr("return document.querySelector('#cdp_test_psize').textContent"), "50")
        Console.WriteLine($" [INFO] SetSize 总耗时 {swSet.ElapsedMilliseconds}ms（含 1s 模拟加载 + 双重校验）")
        ' 二次调用已是 50，应走快路径
        Dim swSetFast = System.Diagnostics.Stopwatch.StartNew()
        ' The size already shows 50, so the call is expected to return without clicking or
        ' waiting; only the elapsed time is printed.
        AssertTrue("SubPageSetSize(50) 再次调用 = True（快路径）", cdp.SubPageSetSize(50, 0, 0, 0, "#cdp_test_pagination", True))
        Console.WriteLine($" [INFO] 快路径耗时 {swSetFast.ElapsedMilliseconds}ms")
        ' ---- 故障注入：SetSize 点击无效 → 超时 False ----
        cdp.ExecuteScript("window.__cdp_sizeBroken = true; return 1;", Nothing, 15000, False)
        Dim swSetBroken = System.Diagnostics.Stopwatch.StartNew()
        ' With sizeBroken set the click changes nothing, so the method must give up and return
        ' False, about 8 seconds later per the printed hint.
        Dim brokenSetRes As Boolean = cdp.SubPageSetSize(100, 0, 0, 0, "#cdp_test_pagination", True)
        swSetBroken.Stop()
        AssertTrue("故障注入时 SubPageSetSize(100) = False", Not brokenSetRes)
        Console.WriteLine($" [INFO] 失效检测耗时 {swSetBroken.ElapsedMilliseconds}ms（应为 8s 左右）")
        ' The flag is reset right after the broken call so later groups see a working size menu.
        cdp.ExecuteScript("window.__cdp_sizeBroken = false; return 1;", Nothing, 15000, False)
        ' 状态未被污染：page-size 仍为 50
        AssertEq("故障注入未污染状态：page-size 仍为 50", JsStr("return document.querySelector('#cdp_test_psize').textContent"), "50")
    End Sub

    ' ========== 测试29：翻页五方法（首末/前后/跳页）+ 边界 + 故障注入 ==========
    Private Sub RunPagingTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试29：翻页五方法 + 边界 + 故障注入 ---")
        ' Starts from page 1, the state the sandbox was injected with, since test 28 only changed
        ' the size.
        Dim pgSel As String = "#cdp_test_pagination"
        Dim pgTbl As String = "#cdp_test_pgtable"
        ' ---- 第1页 Prev 边界 False ----
        Dim sw0 = System.Diagnostics.Stopwatch.StartNew()
        ' On page 1 the prev item carries the disabled class, so this must return False quickly
        ' without a click that waits for a navigation.
        AssertTrue("第1页 SubPagePrev = False", Not cdp.SubPagePrev(pgSel, True, pgTbl))
        Console.WriteLine($" [INFO] Prev 边界判定耗时 {sw0.ElapsedMilliseconds}ms（应 <500ms）")
        Dim fp1 As String = ""
        ' Records a baseline fingerprint so the jump to page 2 can be shown to have changed the
        ' list data, not just the active marker.
        cdp.WaitListReady(0, pgSel, pgTbl, 10, 600, "")
        fp1 = cdp.LastListFingerprint
        ' 跳页到第2页
        AssertTrue("SubPageGoTo(2) = True", cdp.SubPageGoTo(2, pgSel, True, pgTbl))
        AssertEq("active 页码 = 2", JsActivePage(pgSel), "2")
        AssertTrue("指纹已变化且含 2#", cdp.LastListFingerprint.Contains("2#") AndAlso cdp.LastListFingerprint <> fp1)
        ' The navigation counter was zeroed by the behaviour script, and test 28 changes only the
        ' size, so GoTo(2) must be the first and only navigation so far.
        AssertTrue("导航计数 = 1", JsInt("return window.__cdp_navCount;") = 1)
        ' ---- 故障注入：点击无效须被识别 ----
        cdp.ExecuteScript("window.__cdp_navBroken = true; return 1;", Nothing, 15000, False)
        Dim swBroken = System.Diagnostics.Stopwatch.StartNew()
        ' With navBroken set the click is counted but nothing changes, so the method must report
        ' False; the next lines expect the active page still at 2.
        Dim brokenRes As Boolean = cdp.SubPageGoTo(3, pgSel, True, pgTbl)
        swBroken.Stop()
        AssertTrue("故障注入时 SubPageGoTo(3) = False（点击无效被识别）", Not brokenRes)
        Console.WriteLine($" [INFO] 失效检测耗时 {swBroken.ElapsedMilliseconds}ms（约 20s）")
        Console.WriteLine($" [INFO] PubInfo: {cdp.PubInfo()}")
        cdp.ExecuteScript("window.__cdp_navBroken = false; return 1;", Nothing, 15000, False)
        AssertEq("故障注入未污染状态：active 仍为 2", JsActivePage(pgSel), "2")
        ' 下一页直到尾页
        AssertTrue("SubPageNext → 第3页", cdp.SubPageNext(pgSel, True, pgTbl))
        AssertEq("active = 3", JsActivePage(pgSel), "3")
        AssertTrue("SubPageNext → 第4页", cdp.SubPageNext(pgSel, True, pgTbl))
        AssertEq("active = 4", JsActivePage(pgSel), "4")
        ' On page 4 the behaviour script has put the disabled class on next, so a further next
        ' must be refused.
        AssertTrue("末页 SubPageNext = False", Not cdp.SubPageNext(pgSel, True, pgTbl))
        ' 上一页
        AssertTrue("SubPagePrev → 回到第3页", cdp.SubPagePrev(pgSel, True, pgTbl))
        AssertEq("active = 3", JsActivePage(pgSel), "3")
        ' 首页/尾页
        AssertTrue("SubPageFirst → 第1页", cdp.SubPageFirst(pgSel, True, pgTbl))
        AssertEq("active = 1", JsActivePage(pgSel), "1")
        AssertTrue("SubPageLast → 第4页", cdp.SubPageLast(pgSel, True, pgTbl))
        AssertEq("active = 4", JsActivePage(pgSel), "4")
        ' 跳页返回第1页
        AssertTrue("SubPageGoTo(1) 从第4页 → 第1页", cdp.SubPageGoTo(1, pgSel, True, pgTbl))
        ' Leaves the pager on page 1 with __cdp_curPage 1, which RunWaitListReadyPhaseTests
        ' reasserts anyway.
        AssertEq("active = 1", JsActivePage(pgSel), "1")
    End Sub

    ' ========== 测试30：WaitListReady 五阶段逐一单测 ==========
    ' 覆盖：遮罩期阻塞、空表超时 False、恢复数据通过、页码不符 False→恢复通过、指纹未变 False→改数据通过
    Private Sub RunWaitListReadyPhaseTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试30：WaitListReady 五阶段逐一验证 ---")
        Dim pgSel As String = "#cdp_test_pagination"
        Dim pgTbl As String = "#cdp_test_pgtable"
        ' Resets to page 1 so every phase below starts from a known table and active marker.
        cdp.ExecuteScript("window.__cdpSetActive(document.getElementById('cdp_test_pagination'),1); window.__cdpFillTable(1); window.__cdp_curPage=1; return 1;", Nothing, 15000, False)
        ' ---- 遮罩显示 1.2s 后消失 → 阻塞到消失后返回 True ----
        cdp.ExecuteScript("window.__cdpShowLoading(); setTimeout(function(){window.__cdpHideLoading();},1200); return 1;", Nothing, 15000, False)
        Dim swLoad = System.Diagnostics.Stopwatch.StartNew()
        ' The overlay stays visible for 1200 ms, so a True result arriving after at least 1000 ms
        ' shows the wait was held by the overlay rather than returning at once.
        Dim loadOk As Boolean = cdp.WaitListReady(0, pgSel, pgTbl, 12, 600, "")
        swLoad.Stop()
        AssertTrue("骨架阶段：遮罩消失后返回 True", loadOk)
        AssertTrue("确实等待了遮罩（耗时 >= 1000ms）", swLoad.ElapsedMilliseconds >= 1000)
        ' ---- 空表无标记 → 超时返回 False ----
        cdp.ExecuteScript("document.querySelector('#cdp_test_pgtable tbody').innerHTML=''; return 1;", Nothing, 15000, False)
        ' An empty tbody without any "no records" marker must never count as ready, so this runs
        ' out its 3 seconds and returns False; PubInfo then carries the reason.
        Dim emptyOk As Boolean = cdp.WaitListReady(0, pgSel, pgTbl, 3, 600, "")
        AssertTrue("空表（无 no-records 标记）返回 False", Not emptyOk)
        Console.WriteLine($" [INFO] rows 阶段失败原因: {cdp.PubInfo()}")
        ' 恢复数据
        cdp.ExecuteScript("window.__cdpFillTable(window.__cdp_curPage||1); return 1;", Nothing, 15000, False)
        AssertTrue("恢复数据后 WaitListReady = True", cdp.WaitListReady(0, pgSel, pgTbl, 8, 600, ""))
        ' ---- 页码不符 ----
        cdp.ExecuteScript("window.__cdpSetActive(document.getElementById('cdp_test_pagination'),2); return 1;", Nothing, 15000, False)
        ' __cdpSetActive moves only the active class; the table and __cdp_curPage stay on page 1,
        ' so only the page check can fail when target page 1 is requested.
        Dim pageMismatchOk As Boolean = cdp.WaitListReady(1, pgSel, pgTbl, 3, 600, "")
        AssertTrue("页码不符（目标1实际2）返回 False", Not pageMismatchOk)
        Console.WriteLine($" [INFO] page 阶段失败原因: {cdp.PubInfo()}")
        ' 恢复至第1页
        cdp.ExecuteScript("window.__cdpSetActive(document.getElementById('cdp_test_pagination'),1); return 1;", Nothing, 15000, False)
        AssertTrue("页码恢复后返回 True", cdp.WaitListReady(1, pgSel, pgTbl, 8, 600, ""))
        ' ---- 指纹未变 → False；改数据 → 通过 ----
        AssertTrue("基线 WaitListReady = True", cdp.WaitListReady(0, pgSel, pgTbl, 8, 600, ""))
        Dim fpBase As String = cdp.LastListFingerprint
        AssertTrue("基线指纹非空", Not String.IsNullOrEmpty(fpBase))
        ' Passing the fingerprint just taken as the last argument requires the data to differ; an
        ' unchanged table must time out after 3 seconds with False.
        Dim fpStale As Boolean = cdp.WaitListReady(0, pgSel, pgTbl, 3, 600, fpBase)
        AssertTrue("数据未变化时 requireChangeFrom 拦截（False）", Not fpStale)
        Console.WriteLine($" [INFO] fp 阶段失败原因: {cdp.PubInfo()}")
        ' Writing a timestamp into the first cell changes the fingerprint, so the same wait with
        ' the same baseline must now pass.
        cdp.ExecuteScript("var td=document.querySelector('#cdp_test_pgtable tbody tr td'); if(td) td.textContent='MUT-'+Date.now(); return 1;", Nothing, 15000, False)
        AssertTrue("数据变化后 requireChangeFrom 放行（True）", cdp.WaitListReady(0, pgSel, pgTbl, 8, 600, fpBase))
        ' 恢复数据
        cdp.ExecuteScript("window.__cdpSetActive(document.getElementById('cdp_test_pagination'),1); window.__cdpFillTable(1); window.__cdp_curPage=1; return 1;", Nothing, 15000, False)
    End Sub

    ' ========== 测试31：SubPageIterateAllPages（全页遍历 + maxPages 截断） ==========
    Private Sub RunIterateTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试31：SubPageIterateAllPages（含 maxPages 截断） ---")
        Dim pgSel As String = "#cdp_test_pagination"
        Dim pgTbl As String = "#cdp_test_pgtable"
        ' 31.1 从第1页遍历到末页：3次导航、结束停第4页
        AssertTrue("遍历前回到第1页", cdp.SubPageFirst(pgSel, True, pgTbl))
        ' The navigation counter is zeroed just before each iteration so the count asserted
        ' afterwards covers only the iteration.
        cdp.ExecuteScript("window.__cdp_navCount = 0; return 1;", Nothing, 15000, False)
        Dim swIt = System.Diagnostics.Stopwatch.StartNew()
        ' Arguments as used: start 1, 0, at most 10 pages. From page 1 the sandbox's four pages
        ' need three navigations, and iteration must stop on page 4 without a fourth click.
        Dim iterRes As String = CStr(cdp.SubPageIterateAllPages(1, 0, 10, pgSel, pgTbl, "", True, ""))
        swIt.Stop()
        AssertTrue("遍历返回字符串", TypeOf iterRes Is String)
        AssertTrue("导航次数 = 3（第2/3/4页）", JsInt("return window.__cdp_navCount;") = 3)
        AssertEq("遍历结束停在第4页", JsActivePage(pgSel), "4")
        Console.WriteLine($" [INFO] 4页遍历耗时 {swIt.ElapsedMilliseconds}ms（含 3 次模拟加载）")
        ' 31.2 maxPages 截断：回第1页，maxPages=2 → 只翻1页即停
        AssertTrue("回到第1页", cdp.SubPageFirst(pgSel, True, pgTbl))
        cdp.ExecuteScript("window.__cdp_navCount = 0; return 1;", Nothing, 15000, False)
        ' With a maximum of 2, the start page counts as the first, so exactly one navigation
        ' happens and the pager stops on page 2.
        cdp.SubPageIterateAllPages(1, 0, 2, pgSel, pgTbl, "", True, "")
        AssertTrue("截断后导航次数 = 1", JsInt("return window.__cdp_navCount;") = 1)
        AssertEq("截断后停在第2页", JsActivePage(pgSel), "2")
    End Sub

    ' ========== 测试32：税费单 tab 沙盒（SubPageTaxAction goto） ==========
    Private Sub RunTaxSandboxTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试32：税费单 tab 沙盒（SubPageTaxAction） ---")
        ' A click in the tax pager navigates the tax block's active marker, but the behaviour
        ' script also refills the main table and sets the shared current page.
        AssertTrue("TaxAction goto 第2页 = True", cdp.SubPageTaxAction("goto", "未支付", 2, True))
        AssertEq("税费表 active = 2", JsActivePage("#cdp_test_taxpg"), "2")
        ' After this group the main pager still shows page 2 as active, while __cdp_curPage is 1
        ' from the tax click.
        AssertTrue("TaxAction goto 回第1页 = True", cdp.SubPageTaxAction("goto", "未支付", 1, True))
        AssertEq("税费表 active = 1", JsActivePage("#cdp_test_taxpg"), "1")
    End Sub

    ' ========== 测试33：修复回归 ==========
    Private Sub RunFixRegressionTests()
        Console.WriteLine()
        Console.WriteLine("========== 测试33：修复回归 ==========")

        ' ---- FIX-1：切换不存在框架必须 False ----
        Console.WriteLine()
        Console.WriteLine("--- FIX-1：切换不存在框架必须 False ---")
        Dim preFrame As String = cdp.CurrentFrameSelector
        ' The frame name cannot exist, so the switch must fail, and a failed switch must also
        ' clear the selector and set the info text instead of keeping the old frame.
        Dim noFrameOk As Boolean = cdp.SwitchToFrame(False, "iframe[name='cdp_no_such_frame_xyz']", Nothing)
        AssertTrue("FIX-1: 切换不存在框架返回 False", Not noFrameOk)
        ' The saved selector is used afterwards to restore the earlier context, since later blocks
        ' in this group expect to be inside the iframe.
        AssertTrue("FIX-1: 失败后 CurrentFrameSelector 已清空", String.IsNullOrEmpty(cdp.CurrentFrameSelector))
        AssertEq("FIX-1: CurrentFrameInfo = '框架未找到'", cdp.CurrentFrameInfo, "框架未找到")
        ' 恢复先前框架上下文供后续测试
        If String.IsNullOrEmpty(preFrame) Then
            AssertTrue("FIX-1: 恢复主文档", cdp.SwitchToDocument())
        Else
            AssertTrue("FIX-1: 恢复原框架", cdp.SwitchToFrame(False, preFrame, Nothing))
        End If

        ' ---- FIX-2：WaitAsync ListRowGe ----
        Console.WriteLine()
        Console.WriteLine("--- FIX-2：WaitAsync ListRowGe 场景 ---")
        ' The enum member picks a row-count condition and the second argument is the threshold as
        ' text; 3 is met at once by the 3-row sandbox table, so success well under the 5-second
        ' timeout is required, while "999" must time out after 2 seconds.
        Dim swGe = System.Diagnostics.Stopwatch.StartNew()
        ' 沙盒表已有 3 行，ListRowGe(≥3行) 应在轮询周期内达成
        Dim geOk As Boolean = cdp.WaitAsync(CDPWebSocket.ws.ListRowGe_3, "3", 5, 200, 200, False, "")
        swGe.Stop()
        AssertTrue("FIX-2: ListRowGe(≥3行) = True（沙盒表3行）", geOk)
        AssertTrue("FIX-2: 应在轮询周期内达成（<4000ms，非等满超时）", geOk AndAlso swGe.ElapsedMilliseconds < 4000)
        ' 行数不够则超时 False
        AssertTrue("FIX-2: ListRowGe(≥999行) 超时 = False", Not cdp.WaitAsync(CDPWebSocket.ws.ListRowGe_3, "999", 2, 200, 200, False, ""))
        ' 非数字参数按默认1行判定
        AssertTrue("FIX-2: 非数字arg按默认1行判定 = True", cdp.WaitAsync(CDPWebSocket.ws.ListRowGe_3, "abc", 3, 200, 200, False, ""))

        ' ---- FIX-13：WaitAsync ListColGe 非法参数 ----
        Console.WriteLine()
        Console.WriteLine("--- FIX-13：WaitAsync ListColGe 非法参数 ---")
        ' 非数字参数按默认3列判定
        AssertTrue("FIX-13: 非数字arg按默认3列判定 = True（测试表恰好3列）", cdp.WaitAsync(CDPWebSocket.ws.ListColGe_6, "abc", 3, 200, 200, False, ""))

        ' ---- FIX-14：健康页 CheckSessionExpired 返回空串 ----
        Console.WriteLine()
        Console.WriteLine("--- FIX-14：CheckSessionExpired 健康页判定 ---")
        cdp.SwitchToDocument()
        ' Session-expiry detection is called on the top document; an empty string means no expiry
        ' on this logged-in page, and the context goes back to the iframe afterwards.
        Dim chkSessExp As String = cdp.CheckSessionExpired()
        AssertEq("FIX-14: 已登录健康业务页返回空串", chkSessExp, "")
        cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)

        ' ---- FIX-4/5：wait 参数生效（差分测量） ----
        ' 同一操作分别以不等待/等待执行，3 轮取最大差分，须 ≥80ms
        Console.WriteLine()
        Console.WriteLine("--- FIX-4/5：wait 参数生效验证（差分测量 v2）---")
        ' Re-injects the container if page re-rendering has removed it, since the blocks below
        ' address its fields.
        EnsureTestContainer()

        ' ---- 单元素 SendKeysClear ----
        Dim e As CDPWebSocket.IWebElement = cdp.FindElementByCss("#cdp_test_form #normalField", "", 0, 1, 2, "", 0, 0, "and或or", "", "")
        AssertTrue("FIX-4 前置: 元素存在", e IsNot Nothing)
        If e IsNot Nothing Then
            Dim maxDiff4 As Double = 0
            For roundIdx = 1 To 3
                ' Each round times the same call with wait False and then True, and keeps the
                ' largest gap of the three rounds; for example 12 ms against 110 ms gives 98,
                ' which passes the 80 ms bar, while a single noisy round cannot fail the check.
                cdp.TimerStart("fix4a") : e.SendKeysClear(False) : Dim tA = cdp.TimerElapsedMs("fix4a")
                cdp.TimerStart("fix4b") : e.SendKeysClear(True) : Dim tB = cdp.TimerElapsedMs("fix4b")
                If tB - tA > maxDiff4 Then maxDiff4 = tB - tA
            Next
            Console.WriteLine($" [INFO] SendKeysClear 3轮最大差分 = {maxDiff4:F0}ms")
            AssertTrue($"FIX-4: wait 差分 {maxDiff4:F0}ms ≥80ms（wait分支生效）", maxDiff4 >= 80)
        End If

        ' ---- 元素集合 Clicks ----
        Dim inpCol As CDPWebSocket.IWebElementCollection = cdp.FindElementsByCss("#cdp_test_container input", "", -1, 1, 2, "", 0, 0, "and或or", "", "")
        AssertTrue("FIX-5 前置: 集合非空", inpCol IsNot Nothing AndAlso inpCol.Count > 0)
        If inpCol IsNot Nothing AndAlso inpCol.Count > 0 Then
            Dim maxDiff5 As Double = 0
            For roundIdx = 1 To 3
                ' Clicking all six inputs also toggles the checkbox and checks the radio, which is
                ' why the PickRadio block below unchecks the radio first.
                cdp.TimerStart("fix5a") : inpCol.Clicks(False) : Dim tA = cdp.TimerElapsedMs("fix5a")
                cdp.TimerStart("fix5b") : inpCol.Clicks(True) : Dim tB = cdp.TimerElapsedMs("fix5b")
                If tB - tA > maxDiff5 Then maxDiff5 = tB - tA
            Next
            Console.WriteLine($" [INFO] Clicks 3轮最大差分 = {maxDiff5:F0}ms")
            AssertTrue($"FIX-5: wait 差分 {maxDiff5:F0}ms ≥80ms（wait分支生效且无NRE）", maxDiff5 >= 80)
        End If

        ' ---- FIX-6：集合 Values/Text ----
        Console.WriteLine()
        Console.WriteLine("--- FIX-6：集合 Values/Text ---")
        cdp.SetElementValue("#cdp_test_form #normalField", "FIX6值", False)
        Dim fieldCol As CDPWebSocket.IWebElementCollection = cdp.FindElementsByCss("#cdp_test_form input", "", -1, 1, 2, "", 0, 0, "and或or", "", "")
        AssertTrue("FIX-6 前置: 表单input集合非空", fieldCol IsNot Nothing AndAlso fieldCol.Count >= 1)
        If fieldCol IsNot Nothing AndAlso fieldCol.Count >= 1 Then
            ' The first input of the form in document order is normalField, whose value was just
            ' set, so Values(False)(0) must equal it.
            AssertEq("FIX-6: Values 第一项 = normalField 的 value", CStr(fieldCol.Values(False)(0)), "FIX6值")
            Dim textArr = fieldCol.Text(True)
            AssertTrue("FIX-6: Text(pureText:=True) 正常返回", textArr IsNot Nothing)
        End If

        ' ---- 由元素 ExecAll 得到的集合（无 cdp 引用）Values 不抛 NRE ----
        Dim containerEleExecAll As CDPWebSocket.IWebElement = cdp.FindElementByCss("#cdp_test_container", "", 0, 1, 2, "", 0, 0, "and或or", "", "")
        AssertTrue("FIX-6 前置: 容器元素存在", containerEleExecAll IsNot Nothing)
        If containerEleExecAll IsNot Nothing Then
            ' The collection is produced by script run on the container element, with this bound
            ' to it; Values is then called on a collection created this way rather than by a query
            ' on the page.
            Dim execAllCol As CDPWebSocket.IWebElementCollection = containerEleExecAll.ExecAll("this.querySelectorAll('input')", False)
            AssertTrue("FIX-6 前置: ExecAll 集合非空", execAllCol IsNot Nothing AndAlso execAllCol.Count >= 1)
            If execAllCol IsNot Nothing AndAlso execAllCol.Count >= 1 Then
                Dim execAllVals = execAllCol.Values(True)
                AssertTrue("FIX-6: 无cdp引用集合 Values(pureText:=True) 不NRE", execAllVals IsNot Nothing)
            End If
        End If

        ' ---- FIX-11：FormQuery.PickRadio ----
        Console.WriteLine()
        Console.WriteLine("--- FIX-11：FormQuery.PickRadio ---")
        ' Unchecks the radio left checked by the Clicks loop, so the True below proves PickRadio
        ' did the checking.
        cdp.ExecuteScript("var r=document.querySelector('#cdp_test_form #testRadio'); if(r){r.checked=false;} return 1;", Nothing, 15000, False)
        Dim fq11 As CDPWebSocket.IFormQuery = cdp.QueryForm("#cdp_test_form")
        ' Arguments: radio name, value, -1 and an empty string; an existing value must check the
        ' radio, a value no option carries must return False.
        AssertTrue("FIX-11: PickRadio 选中 yes = True", fq11.PickRadio("testRadio", "yes", -1, ""))
        AssertEq("FIX-11: radio checked = true", cdp.ExecuteScript("return document.querySelector('#cdp_test_form #testRadio').checked ? 'true' : 'false'", Nothing, 15000, False), "true")
        AssertTrue("FIX-11: 不存在的选项('__OK__')返回 False", Not fq11.PickRadio("testRadio", "__OK__", -1, ""))

        ' ---- FIX-11 诊断探针：IIFE 返回透传、radio 可寻址、JS 错误不被静默吞掉 ----
        Console.WriteLine("--- FIX-11 诊断探针 ---")
        AssertEq("FIX-11 探针1: IIFE 返回透传", cdp.ExecuteScript("return (function(){ return 'ping'; })()", Nothing, 15000, False), "ping")
        AssertTrue("FIX-11 探针2: radio 可寻址且数量>0", CInt(cdp.ExecuteScript("return (function(){ return document.querySelectorAll('#cdp_test_form input[type=""radio""]').length; })()", Nothing, 15000, False)) > 0)
        ' A syntax error and a reference error must both come back as text starting with
        ' "__JSERR__" instead of an empty result that looks like success.
        Dim syntaxErrRes As String = cdp.ExecuteScript("return (function(){ var x = ; })()", Nothing, 15000, False)
        Console.WriteLine($" [INFO] 探针4a 语法错误返回: '{syntaxErrRes}'")
        AssertTrue("探针4a: 语法错误不再被静默吞掉", syntaxErrRes.StartsWith("__JSERR__"))
        Dim runtimeErrRes As String = cdp.ExecuteScript("return (function(){ return nonexistentVar.xyz; })()", Nothing, 15000, False)
        Console.WriteLine($" [INFO] 探针4b 运行时错误返回: '{runtimeErrRes}'")
        AssertTrue("探针4b: 运行时错误不再被静默吞掉", runtimeErrRes.StartsWith("__JSERR__"))
    End Sub

    ' ========== 测试34：FIX-7 QueryTable 分页绑定 ==========
    ' 覆盖：QueryTable(tableSelector, paginationSelector) 显式传分页容器后，PageInfo/GoToPage 作用于该容器
    Private Sub RunQueryTablePaginationTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试34：FIX-7 QueryTable 分页绑定 ---")
        ' 先把沙盒分页复位到第1页10条
        cdp.ExecuteScript("(function(){ try{var ps=document.querySelector('#cdp_test_psize'); if(ps) ps.textContent='10';var info=document.querySelector('#cdp_test_info'); if(info) info.textContent='总共 35 条记录';window.__cdpSetActive(document.getElementById('cdp_test_pagination'),1);window.__cdpFillTable(1); window.__cdp_curPage=1; return 1;}catch(e){return 0;}})()", Nothing, 15000, False)
        ' The script above undoes test 28's size change (10 per page, 35 records) and puts the
        ' pager, table and __cdp_curPage back on page 1, so the figures asserted below are those
        ' the sandbox was built with.
        Dim queryTableBound As CDPWebSocket.ITableQuery = cdp.QueryTable("#cdp_test_pgtable", "#cdp_test_pagination")
        AssertTrue("FIX-7 前置: QueryTable(显式容器) 创建成功", queryTableBound IsNot Nothing)
        If queryTableBound Is Nothing Then Return

        Dim preInfo = queryTableBound.PageInfo("")
        ' 35 records and 4 pages can only come from the sandbox pager passed explicitly, and 5
        ' rows being 3 shows the table selector is bound to the same query.
        AssertEq("FIX-7: 总记录 = 35（读到的是沙盒分页而非默认容器）", preInfo(0).ToString, "35")
        AssertEq("FIX-7: 总页数 = 4", preInfo(3).ToString, "4")
        AssertEq("FIX-7: 行数 = 3（tableSelector 同步绑定）", preInfo(5).ToString, "3")

        ' 翻到第2页
        AssertTrue("FIX-7: GoToPage(2) = True", queryTableBound.GoToPage(2, True))
        AssertEq("FIX-7: 翻页后当前页 = 2", queryTableBound.PageInfo("")(1).ToString, "2")
        ' After GoToPage(2) the behaviour script refilled the table, so its first cell reads
        ' P2-R1.
        AssertEq("FIX-7: 沙盒表数据已切为第2页", JsStr("return document.querySelector('#cdp_test_pgtable tbody tr:first-child td').textContent"), "P2-R1")

        ' 复位到第1页
        AssertTrue("FIX-7: GoToPage(1) 回首页", queryTableBound.GoToPage(1, True))
        AssertEq("FIX-7: 当前页 = 1", queryTableBound.PageInfo("")(1).ToString, "1")

        ' 分页容器传空串的旧用法仍可创建
        Dim blankPageTable As CDPWebSocket.ITableQuery = cdp.QueryTable("#cdp_test_pgtable", "")
        ' An empty pagination argument must still create the query object; its page figures are
        ' not checked.
        AssertTrue("FIX-7: 兼容旧签名 QueryTable(单参) 可创建", blankPageTable IsNot Nothing)
    End Sub

    ' ========== 测试35：选择器解析缓存（id 失效时自愈重解析） ==========
    Private Sub RunSelectorCacheTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试35：优化④ 选择器解析缓存 ---")
        EnsureTestContainer()
        ' Matches the form only through an attribute selector, so GetSel has to resolve it to an
        ' id-based selector, expected to be #cdp_test_form.
        Dim cssQE As String = "div[id='cdp_test_container'] form[id]"
        Dim firstSel As String = cdp.GetSel(cssQE, "", -1, 1, 2, "", 0, "and或or", "")
        AssertEq("35.1 首次实时解析 = #cdp_test_form", firstSel, "#cdp_test_form")
        ' 缓存命中，应与首次结果一致
        Dim hitSel As String = cdp.GetSel(cssQE, "", -1, 1, 2, "", 0, "and或or", "")
        AssertEq("35.2 命中路径结果与首次一致", hitSel, firstSel)
        ' 改掉表单 id，缓存的旧 id 失效后应重解析为新 id
        cdp.ExecuteScript("document.querySelector('#cdp_test_form').id='cdp_test_form_tmp'; return 1;", Nothing, 15000, False)
        Dim selAfterIdGone As String = cdp.GetSel(cssQE, "", -1, 1, 2, "", 0, "and或or", "")
        ' Renaming the form makes the cached #cdp_test_form match nothing, so the method must
        ' notice this and resolve again to the new id instead of returning the stale one.
        AssertTrue("35.3 未返回失效旧id（自愈生效，重解析为新id）", selAfterIdGone <> "#cdp_test_form" AndAlso selAfterIdGone = "#cdp_test_form_tmp")
        ' 复原 id
        cdp.ExecuteScript("document.querySelector('#cdp_test_form_tmp').id='cdp_test_form'; return 1;", Nothing, 15000, False)
        ' The id is restored before this read so later groups find #cdp_test_form again; the read
        ' must then resolve back to the original id.
        Dim selRestored As String = cdp.GetSel(cssQE, "", -1, 1, 2, "", 0, "and或or", "")
        AssertEq("35.4 复原后重新解析回 #cdp_test_form", selRestored, "#cdp_test_form")
    End Sub

    ' ========== 测试36：jQuery 探测缓存（ClearAllCaches 后重新探测） ==========
    Private Sub RunJQueryCacheTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试36：优化③ jQuery 探测缓存 ---")
        ' The first call fills the jQuery detection cache, ClearAllCaches empties it, and the
        ' second call has to detect again and still return a result.
        cdp.SerializeFormToObj("#cdp_test_form", "", "", True, True, 2, 0, "", "")
        cdp.ClearAllCaches()
        Dim serAfterClear = cdp.SerializeFormToObj("#cdp_test_form", "", "", True, True, 2, 0, "", "")
        AssertTrue("36.1 清缓存后 SerializeFormToObj 仍正常（重新探测路径）", serAfterClear IsNot Nothing)
    End Sub

    ' ========== 注入测试容器（测试37及自动重注入使用） ==========
    Private Function InjectTestContainer() As Boolean
        ' Same markup and button handler as the setup script in Main, written on fewer lines; it
        ' also removes any old copy first, and the two must stay identical because tests address
        ' these ids.
        Dim injectJs As String = " try { var existing = document.getElementById('cdp_test_container'); if (existing) existing.remove(); var container = document.createElement('div'); container.id = 'cdp_test_container'; container.style.cssText = 'position:fixed;top:-9999px;left:-9999px;width:800px;height:600px;opacity:0;pointer-events:none;'; container.innerHTML = [ " &
            "'<form id=""cdp_test_form"">', " &
            "' <input type=""text"" id=""normalField"" name=""normalField"" value="""">', " &
            "' <input type=""text"" id=""entryId"" name=""entryId"" class=""input-readonly"" readonly=""readonly"">', " &
            "' <input type=""text"" id=""feeRate"" name=""feeRate"" disabled=""disabled"">', " &
            "' <input type=""text"" id=""existingValue"" name=""existingValue"" value=""原始值"">', " &
            "' <select id=""testSelect"" name=""testSelect"">', " &
            "' <option value="""">请选择</option>', " &
            "' <option value=""1"">选项1</option>', " &
            "' <option value=""2"">选项2</option>', " &
            "' </select>', " &
            "' <textarea id=""testArea"" name=""testArea""></textarea>', " &
            "' <input type=""checkbox"" id=""testCheck"" name=""testCheck"" value=""1"">', " &
            "' <input type=""radio"" id=""testRadio"" name=""testRadio"" value=""yes"">', " &
            "' <button id=""testButton"" type=""button"">点击</button>', " &
            "' <span id=""buttonResult""></span>', " &
            "' <div id=""displayText"">Hello World</div>', " &
            "' <div id=""hiddenDiv"" style=""display:none;"">隐藏内容</div>', " &
            "'</form>', " &
            "'<table id=""cdp_test_table"" style=""width:100%"">', " &
            "' <thead><tr><th>姓名</th><th>年龄</th><th>城市</th></tr></thead>', " &
            "' <tbody><tr><td>张三</td><td>20</td><td>北京</td></tr></tbody>', " &
            "'</table>' ].join(''); document.body.appendChild(container); document.getElementById('testButton').addEventListener('click', function() { document.getElementById('buttonResult').textContent = 'clicked'; }); return 'ok'; } catch(e) { return 'ERR:' + e.message; } "
        Dim result As String = cdp.ExecuteScript(injectJs, Nothing, 15000, False)
        Return result = "ok"
    End Function

    ' ========== 测试容器丢失（页面重渲染）时自动重注入 ==========
    Private Sub EnsureTestContainer()
        Dim cntVal As Integer = 0
        Try
            ' The script returns 1 or 0; an exception or a non-numeric result leaves 0 and
            ' triggers a re-injection.
            cntVal = CInt(cdp.ExecuteScript("return (document.getElementById('cdp_test_container') ? 1 : 0);", Nothing, 15000, False))
        Catch
            cntVal = 0
        End Try
        ' The success of the re-injection is not checked here; a failure surfaces in the next
        ' assertions that use the container.
        If cntVal <> 1 Then
            Console.WriteLine("  [INFO] 测试容器失联（页面重渲染所致），自动重注入")
            InjectTestContainer()
        End If
    End Sub

    ' ========== 清理分页沙盒（删 DOM + 删除 window 上的行为函数与状态） ==========
    Private Sub CleanupPaginationSandbox()
        Console.WriteLine()
        Console.WriteLine("--- 清理分页沙盒 ---")
        ' Removes the sandbox box and deletes all ten window names the behaviour script created,
        ' each delete in its own try so one failure cannot stop the rest; exactly "ok" counts as
        ' success.
        Dim pgClean As String = cdp.ExecuteScript("(function(){ try { var b=document.getElementById('cdp_test_pgbox'); if(b) b.remove(); ['__cdp_navCount','__cdp_navBroken','__cdp_sizeBroken','__cdp_curPage','__cdpShowLoading', '__cdpHideLoading','__cdpSetActive','__cdpFillTable','__cdpNavigate','__cdpSetSize'].forEach(function(k){ try{ delete window[k]; }catch(e){} }); return 'ok'; } catch(e) { return 'ERR:' + e.message; } })()", Nothing, 15000, False)
        AssertTrue("分页沙盒已移除", pgClean = "ok")
        ' 收尾时不应有在途请求
        AssertTrue("收尾：NetInFlightCount = 0", NetInFlight() = 0)
    End Sub

    ' ========== 辅助函数 ==========

    Private Sub Pass(ByVal name As String)
        ' The only place passCount changes; every passing assertion passes through here.
        passCount += 1
        Console.WriteLine($"  [PASS] {name}")
    End Sub

    Private Sub Fail(ByVal name As String, ByVal msg As String)
        ' The only place failCount changes; msg explains why, for example the expected and actual
        ' text from AssertEq.
        failCount += 1
        Console.WriteLine($"  [FAIL] {name} — {msg}")
    End Sub

    Private Sub AssertTrue(ByVal name As String, ByVal actual As Boolean)
        ' A False condition is reported with a fixed message, so the assertion name has to carry
        ' the detail.
        If actual Then
            Pass(name)
        Else
            Fail(name, "期望 True，实际 False")
        End If
    End Sub

    Private Sub AssertEq(ByVal name As String, ByVal actual As Object, ByVal expected As Object)
        ' Both sides go through ToString with Nothing becoming "", then are compared ordinally and
        ' case-sensitively: the integer 4 equals "4", and Nothing equals "", so an empty expected
        ' value also passes on Nothing.
        Dim as2 As String = ""
        Dim ex2 As String = ""
        If actual IsNot Nothing Then as2 = actual.ToString()
        If expected IsNot Nothing Then ex2 = expected.ToString()
        If String.Equals(as2, ex2, StringComparison.Ordinal) Then
            Pass(name)
        Else
            Fail(name, $"期望 '{ex2}'，实际 '{as2}'")
        End If
    End Sub

    Private Sub CleanupAndExit()
        ' Errors are swallowed because this also runs after a failed connection, when switching
        ' may not be possible.
        Try
            cdp.SwitchToDocument()
        Catch
        End Try
        Console.WriteLine()
        Console.WriteLine("按回车退出...")
        Console.ReadLine()
    End Sub

#Region "报关单逻辑校验测试"

    ' 测试0：报关单逻辑校验（离线，不连接浏览器）
    ' 构造表头表体、监管条件、特殊商品与计量单位数据，校验判断结果、汇总统计、校验清单与追踪信息
    Private Sub RunLogicCheckTests()
        ' Builds zero-based input tables (declaration rows 2×147, condition table 10×27, special
        ' goods 2×1, unit table 127×6), calls swLogicCheckDeclaration once and checks its
        ' one-based seven-slot result: messages, check list, joined text, totals, traces, an empty
        ' slot 6 and display text.
        Console.WriteLine("--- 测试0：报关单逻辑校验（离线） ---")

        ' ---- 构造测试数据 ----
        ' declRows：2行 x 147列
        Dim dr(1, 146) As Object
        ' 第一行：正常报关单
        dr(0, 1) = "I20260001" : dr(0, 3) = "" : dr(0, 5) = "I"
        dr(0, 13) = "示例贸易有限公司"
        dr(0, 31) = "BL001" : dr(0, 32) = "0700" : dr(0, 33) = "其他"
        dr(0, 49) = "80000" : dr(0, 50) = "28000"
        dr(0, 53) = "随附单证【O:123】 随附单据【3份:发票，提/运单，合同】"
        dr(0, 65) = "2大1小 CSQU3054383(40HQ)ABCU1234567(20GP"
        ' Row 1 is 100 千克 for 1000 USD, row 2 is 5 台 for 200 USD; the unit table marks 千克 as
        ' weight and 台 as quantity, so the totals asserted below are quantity 5, weight 100 and
        ' amount 1000 + 200 = 1200.
        dr(0, 96) = "1" : dr(1, 96) = "2" : dr(0, 97) = "1" : dr(1, 97) = "2"
        dr(0, 100) = "2841000000" : dr(1, 100) = "2852100000"
        dr(0, 104) = "100" : dr(1, 104) = "5"
        dr(0, 105) = "千克" : dr(1, 105) = "台"
        dr(0, 107) = "1000" : dr(1, 107) = "200"
        dr(0, 108) = "USD" : dr(1, 108) = "USD"
        dr(0, 109) = "100" ' 计重字段，应被跳过
        dr(0, 110) = "千克"
        dr(0, 124) = "" : dr(1, 124) = "是"

        ' 监管条件表：10行 x 27列
        Dim mr(9, 26) As Object
        ' Condition rows 3–9 get sequence numbers 1–7 in column 0; rows 0–2 are left empty apart
        ' from the two match-relation cells set on row 2.
        For r = 3 To 9 : mr(r, 0) = CStr(r - 2) : Next
        mr(3, 2) = "监管方式" : mr(3, 3) = "0700" : mr(3, 4) = "模糊匹配" : mr(3, 5) = "符合触发" : mr(3, 14) = "监管方式为[监管方式]！"
        ' The function-expression rule substitutes the row value into [统一编号], so the
        ' left-first-character test on the sample number gives True; this substituted expression
        ' is what the first trace line must show.
        mr(4, 2) = "统一编号" : mr(4, 3) = "left(""[统一编号]"",1)=""I""" : mr(4, 4) = "函数表达式" : mr(4, 5) = "符合触发" : mr(4, 14) = "统一编号首位I！"
        ' Exact match with trigger-on-mismatch is evaluated per item: both items are USD, not EUR,
        ' so two messages appear, one per item number.
        mr(5, 2) = "币制" : mr(5, 3) = "EUR" : mr(5, 4) = "精确匹配" : mr(5, 5) = "不符合触发" : mr(5, 14) = "币制非EUR！"
        ' 表体栏目各项不一致
        mr(6, 3) = "成交计量单位" : mr(6, 4) = "表体栏目各项不一致"
        ' 栏目为空提示
        mr(7, 3) = "非危险货物" : mr(7, 4) = "栏目为空提示"
        ' 正则表达式
        mr(8, 2) = "监管方式" : mr(8, 3) = "数字{4}" : mr(8, 4) = "正则表达式" : mr(8, 5) = "符合触发" : mr(8, 14) = "监管方式四位数字！"
        ' and 方式恒不触发
        mr(9, 2) = "监管方式" : mr(9, 3) = "0,7" : mr(9, 4) = "and" : mr(9, 5) = "符合触发" : mr(9, 14) = "and恒不触发不应出现！"
        ' 第2行：监管方式/征免性质匹配关系与双抬头收发货人
        mr(2, 21) = "0700-一般征税" : mr(2, 26) = "示例贸易有限公司"

        ' 特殊商品表：2行 x 1列
        Dim spr(1, 0) As Object : spr(1, 0) = "2841000000"

        ' 计量单位表：127行 x 6列
        Dim br(126, 5) As Object
        ' Only three units are defined: 千克 as weight, 台 and 个 as quantity; any other unit in the
        ' rows would be unclassified.
        br(2, 3) = "千克" : br(2, 4) = "重量" : br(2, 5) = "035"
        br(3, 3) = "台" : br(3, 4) = "数量" : br(3, 5) = "056"
        br(4, 3) = "个" : br(4, 4) = "数量" : br(4, 5) = "007"

        ' ---- 调用 ----
        Dim rs = cdp.swLogicCheckDeclaration(dr, mr, spr, br, "")

        ' ---- 返回结构 1基 rs(1)-rs(7) ----
        AssertTrue("返回数组 1基 (LBound=1)", LBound(rs) = 1)
        ' Slot 6 must stay Nothing, so only slots 1–5 and 7 carry data.
        AssertTrue("返回数组上标 = 7", UBound(rs) = 7)
        AssertTrue("(6) index数组恒 Nothing", rs(6) Is Nothing)

        ' ---- 汇总统计 1基 os(1)-os(9) ----
        Dim os = rs(4)
        AssertTrue("汇总统计 1基 (LBound=1)", LBound(os) = 1 AndAlso UBound(os) = 9)
        ' Item 1 is in 千克, a weight unit, so its 100 adds to weight and not to quantity: the
        ' quantity total is item 2's 5 alone, and one item has weight.
        AssertTrue("总数量 = 5（千克行不计数量）", CDec(os(4)) = 5)
        AssertTrue("总重量 = 100", CDec(os(5)) = 100)
        AssertTrue("总金额 = 1200", CDec(os(6)) = 1200)
        AssertTrue("含重量商品总项数 = 1", CInt(os(8)) = 1)
        ' os(1)=数量数组 1基：第1项千克行无数量 / 第2项台行
        AssertTrue("数量数组(1) = Nothing（千克行无数量，VBA Empty 同义）", os(1)(1) Is Nothing)
        AssertTrue("数量数组(2) = 5", CDec(os(1)(2)) = 5)
        AssertTrue("重量数组(1) = 100", CDec(os(2)(1)) = 100)
        ' Item 2 has no net weight, so its unit weight is empty divided by 5, which must come out
        ' as 0 rather than Nothing.
        AssertTrue("单重数组(2) = 0（净重Empty/数量5 → 0/5，VBA 同义）", os(9)(2) IsNot Nothing AndAlso CDbl(os(9)(2)) = 0)

        ' ---- 判断结果 ----
        Dim rst = rs(1)
        ' Expected messages in order: condition rows 3, 4, 5 (twice), 6, 7 and 8, then container,
        ' match-relation, consignee, attached-document and chemical-goods messages; item 1's HS
        ' code is listed in the special goods table and its hazardous-goods cell is empty, which
        ' gives message 14. The "and" rule must add nothing.
        Dim expected() As String = {
            "1、监管方式为0700！",
            "2、统一编号首位I！",
            "3、第1项商品:币制非EUR！",
            "4、第2项商品:币制非EUR！",
            "5、不止一种““成交计量单位””！",
            "6、第1项商品:““非危险货物””为空！",
            "7、监管方式四位数字！",
            "8、平均单个集装箱重达25吨！",
            "9、集装箱号异常：ABCU1234567",
            "10、根据预设的匹配关系，本监管方式与征免性质不匹配！",
            "11、此收发货人曾报双抬头！",
            "12、已上传随附单据：3份:发票，提/运单，合同",
            "13、未上传报关委托协议！",
            "14、第1项商品:属于化学品hs，未填““非危险货物””栏信息！"}
        ' Counts elements with UBound − LBound + 1, so the check holds whatever lower bound the
        ' array uses.
        AssertTrue("判断结果条数 = 14（实际 " & If(rst Is Nothing, -1, UBound(rst) - LBound(rst) + 1).ToString & "）",
                   rst IsNot Nothing AndAlso UBound(rst) - LBound(rst) + 1 = expected.Length)
        If rst IsNot Nothing Then
            For i = 0 To expected.Length - 1
                Dim idx = LBound(rst) + i
                Dim actual As String = CStr(rst(idx))
                AssertTrue("判断结果(" & CStr(i) & ") = " & expected(i), String.Equals(actual, expected(i), StringComparison.Ordinal))
            Next
        End If

        ' ---- 校验清单 1基二维 ----
        Dim lg = rs(2)
        If lg IsNot Nothing Then
            AssertTrue("校验清单 1基二维", LBound(lg, 1) = 1 AndAlso LBound(lg, 2) = 1)
            ' Row 1 of the check list joins the bill number and unified number with " / " and
            ' repeats the item count and totals; each message fills one row, so row 14 holds the
            ' last message.
            AssertTrue("校验清单(1,2) = 提运单号/统一编号", CStr(lg(1, 2)) = "BL001 / I20260001")
            AssertTrue("校验清单(1,3) 商品项数 = 2", CInt(lg(1, 3)) = 2)
            AssertTrue("校验清单(1,4) 数量 = 5", CDec(lg(1, 4)) = 5)
            AssertTrue("校验清单(1,5) 重量 = 100", CDec(lg(1, 5)) = 100)
            AssertTrue("校验清单(1,6) 金额 = 1200", CDec(lg(1, 6)) = 1200)
            AssertTrue("校验清单(1,7) = back(0)", CStr(lg(1, 7)) = expected(0))
            AssertTrue("校验清单(1,14) 尾行结果 = back(13)", CStr(lg(14, 7)) = expected(13))
            AssertTrue("校验清单(1,8) 时间戳格式", System.Text.RegularExpressions.Regex.IsMatch(CStr(lg(1, 8)), "^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}$"))
        Else
            Fail("校验清单格式数组非空", "lg(2) 为 Nothing")
        End If

        ' ---- 其余返回值 ----
        ' (3) 拼接串
        AssertTrue("(3) 拼接串头部", CStr(rs(3)).StartsWith("商品项数: 2；数量: 5；重量: 100；金额: 1200"))
        ' The joined text must start with the totals and end up containing the last message.
        AssertTrue("(3) 拼接串含尾条", CStr(rs(3)).Contains("14、第1项商品:属于化学品hs"))
        ' (7) 展示串
        Dim disp = CStr(rs(7))
        AssertTrue("(7) 展示串含统一编号", disp.Contains("* 统一编号：I20260001 / 海关编号："))
        AssertTrue("(7) 展示串含汇总", disp.Contains("* 商品项数：2；总数量：5；总重量：100；总金额：1200"))
        AssertTrue("(7) 展示串含首条结果", disp.Contains("1、监管方式为0700！"))
        ' (5) 表达式追踪，应为 2 条
        Dim tm = rs(5)
        ' Exactly two traces are expected: the function expression with its value substituted, and
        ' the regular expression after 数字{4} has been rendered as [0-9]{4}; the exact-match and
        ' other rules leave no trace.
        AssertTrue("(5) 追踪条数 = 2", tm IsNot Nothing AndAlso UBound(tm) - LBound(tm) + 1 = 2)
        If tm IsNot Nothing Then
            AssertTrue("(5) 追踪(0) 含表达式", CStr(tm(LBound(tm))).Contains("_表达式：left(""I20260001"",1)=""I"""))
            AssertTrue("(5) 追踪(0) 结果 True", CStr(tm(LBound(tm))).Contains("_结果：True"))
            AssertTrue("(5) 追踪(1) 正则已翻译", CStr(tm(LBound(tm) + 1)).Contains("_表达式：[0-9]{4}"))
        End If
        ' and 方式条件恒不触发，判断结果中不应出现
        Dim ctxTrue As String = "and 恒不触发（VBA 真值）"
        Dim condTrue As Boolean
        If rst IsNot Nothing Then
            ' Joins all messages with "|" and requires the "and" rule's message text to be absent.
            Dim fullStr As String = Join(rst, "|")
            condTrue = Not fullStr.Contains("and恒不触发")
        Else
            condTrue = False
        End If
        AssertTrue(ctxTrue, condTrue)

    End Sub

    ' 测试0.5：核注清单表体组行（离线）
    Private Sub RunInvtBodyBuildTests()
        ' Runs InvtBodyBuildCore on headed arrays with two column naming schemes, a JSON string, a
        ' headerless fixed-position declaration row, a 51-column export and a 40-column slice of
        ' it, then on two invalid inputs; it checks status, row count, the import/export flag, the
        ' JSON fields and the one-based template array.
        Console.WriteLine("--- 测试0.5：核注表体组行（离线） ---")

        ' (1) 带表头的二维数组：料号按前缀+起始值生成、征免/修改标志、商品编码直取、币制名称透传、模板列位
        Dim idata(3, 8) As Object
        idata(0, 0) = "进出口标识" : idata(0, 1) = "备案序号" : idata(0, 2) = "商品编号"
        idata(0, 3) = "商品名称" : idata(0, 4) = "规格型号" : idata(0, 5) = "成交数量"
        idata(0, 6) = "币制" : idata(0, 7) = "原产国（地区）" : idata(0, 8) = "报关单商品序号"
        idata(1, 0) = "I" : idata(1, 1) = "Z01" : idata(1, 2) = "8413604090"
        idata(1, 3) = "锅炉供油泵" : idata(1, 4) = "电动回转式" : idata(1, 5) = "4"
        idata(1, 6) = "美元" : idata(1, 7) = "奥地利" : idata(1, 8) = "9"
        idata(2, 0) = "I" : idata(2, 1) = "Z02" : idata(2, 2) = "8413810090"
        idata(2, 3) = "供油泵" : idata(2, 4) = "回转式" : idata(2, 5) = "5"
        idata(2, 6) = "美元" : idata(2, 7) = "奥地利" : idata(2, 8) = "10"
        ' Arguments: data, material-number prefix, start value, item-number switch, hazardous
        ' flag, forced import/export flag. Prefix "AB" with start "001" numbers the rows AB001,
        ' AB002, keeping the start's three-digit width.
        Dim tplData As Object = cdp.InvtBodyBuildCore(idata, "AB", "001", False, "", "")
        AssertEq("(1) 状态", CStr(tplData("status")), "ok")
        AssertEq("(1) 行数", CStr(tplData("rows")), "2")
        AssertEq("(1) ie自动判", CStr(tplData("ie")), "I")
        Dim j1 As String = CStr(tplData("json"))
        ' The 进出口标识 column holds I, so the duty mode becomes 1 (照章征税), and every row is marked 3
        ' (增加).
        AssertTrue("(1) 料号生成1", j1.Contains("""gdsMtno"":""AB001"""))
        AssertTrue("(1) 料号生成2", j1.Contains("""gdsMtno"":""AB002"""))
        AssertTrue("(1) 征免I=1照章征税", j1.Contains("""lvyrlfModecd"":""1""") AndAlso j1.Contains("""lvyrlfModecdName"":""照章征税"""))
        AssertTrue("(1) modfMarkcd=3增加", j1.Contains("""modfMarkcd"":""3""") AndAlso j1.Contains("""modfMarkcdName"":""增加"""))
        AssertTrue("(1) 商品编码直取", j1.Contains("""gdecd"":""8413604090"""))
        AssertTrue("(1) 币制名称透传", j1.Contains("""dclCurrcdName"":""美元"""))
        AssertTrue("(1) 序号开关关=空", j1.Contains("""entryGdsSeqno"":"""""))
        ' 模板二维数组（1基）：A序号 C料号 E空 F商品编码 Y征免
        Dim tpl1 As Array = CType(tplData("template"), Array)
        ' The template is a one-based 2D array: row 1 column 3 holds the material number, column 6
        ' the HS code, column 25 the duty mode, column 5 stays empty, and column 1 numbers the
        ' rows, so row 2 holds "2".
        AssertEq("(1) 模板C列=料号", CStr(tpl1.GetValue(1, 3)), "AB001")
        AssertEq("(1) 模板F列=商品编码", CStr(tpl1.GetValue(1, 6)), "8413604090")
        AssertEq("(1) 模板Y列=征免", CStr(tpl1.GetValue(1, 25)), "1")
        AssertEq("(1) 模板A列=序号", CStr(tpl1.GetValue(2, 1)), "2")
        AssertEq("(1) 模板E列=流转空", CStr(tpl1.GetValue(1, 5)), "")

        ' (2) 参数指定 ie=E；无前缀纯序号；序号开关开；危化品标志透传
        Dim tplData2 As Object = cdp.InvtBodyBuildCore(idata, "", "5", True, "是", "E")
        Dim j2 As String = CStr(tplData2("json"))
        AssertEq("(2) ie参数优先", CStr(tplData2("ie")), "E")
        ' An empty prefix with start "5" still yields three-digit numbers 005, 006; the forced
        ' flag E overrides the column value, giving duty mode 3 (全免); the item-number switch fills
        ' 1 and 2; the hazardous value is copied into both code and name fields.
        AssertTrue("(2) 无前段纯序号", j2.Contains("""gdsMtno"":""005""") AndAlso j2.Contains("""gdsMtno"":""006"""))
        AssertTrue("(2) 征免E=3全免", j2.Contains("""lvyrlfModecd"":""3""") AndAlso j2.Contains("""lvyrlfModecdName"":""全免"""))
        AssertTrue("(2) 序号开关开=行号", j2.Contains("""entryGdsSeqno"":""1""") AndAlso j2.Contains("""entryGdsSeqno"":""2"""))
        AssertTrue("(2) 危化品透传", j2.Contains("""clyMarkcd"":""是""") AndAlso j2.Contains("""clyMarkcdName"":""是"""))

        ' (3) 另一种列名：料号直取不生成、自动备案序号优先、单位名称透传
        Dim jdata(1, 15) As Object
        jdata(0, 0) = "商品料号" : jdata(0, 1) = "商品编码" : jdata(0, 2) = "商品名称" : jdata(0, 3) = "规格型号"
        jdata(0, 4) = "申报计量单位" : jdata(0, 5) = "法定计量单位" : jdata(0, 6) = "法定第二计量单位" : jdata(0, 7) = "原产国(地区)"
        jdata(0, 8) = "最终目的国(地区)" : jdata(0, 9) = "企业申报单价" : jdata(0, 10) = "企业申报总价" : jdata(0, 11) = "币制"
        jdata(0, 12) = "法定数量" : jdata(0, 13) = "第二法定数量" : jdata(0, 14) = "申报数量" : jdata(0, 15) = "自动备案序号"
        jdata(1, 0) = "M100" : jdata(1, 1) = "8413604090" : jdata(1, 2) = "锅炉供油泵" : jdata(1, 3) = "电动"
        jdata(1, 4) = "台" : jdata(1, 5) = "台" : jdata(1, 6) = "千克" : jdata(1, 7) = "奥地利"
        jdata(1, 8) = "中国" : jdata(1, 9) = "7837.5" : jdata(1, 10) = "31350" : jdata(1, 11) = "美元"
        jdata(1, 12) = "4" : jdata(1, 13) = "618" : jdata(1, 14) = "4" : jdata(1, 15) = "P77"
        ' This header set includes a material-number column, so its value M100 is used as is and
        ' the prefix "X" is ignored; the auto record number P77 takes priority and unit names are
        ' passed through.
        Dim tplData3 As Object = cdp.InvtBodyBuildCore(jdata, "X", "001", False, "", "")
        Dim j3 As String = CStr(tplData3("json"))
        AssertEq("(3) 状态", CStr(tplData3("status")), "ok")
        AssertTrue("(3) 料号直取不生成", j3.Contains("""gdsMtno"":""M100"""))
        AssertTrue("(3) 自动备案序号优先", j3.Contains("""putrecSeqno"":""P77"""))
        AssertTrue("(3) 单位名称透传", j3.Contains("""dclUnitcdName"":""台""") AndAlso j3.Contains("""lawfUnitcdName"":""台""") AndAlso j3.Contains("""secdLawfUnitcdName"":""千克"""))

        ' (4) JSON 源：代码直取零转换、料号直取、备案序号回退
        Dim jdata2 As String = "[{""seqNo"":""202600000174599176"",""gdsSeqno"":""1"",""putrecSeqno"":""24"",""gdsMtno"":""24"",""gdecd"":""8413604090"",""gdsNm"":""锅炉供油泵"",""dclUnitcd"":""001"",""lawfUnitcd"":""001"",""secdLawfUnitcd"":""035"",""natcd"":""315"",""destinationNatcd"":""142"",""dclCurrcd"":""502"",""dclQty"":""4"",""lawfQty"":""4"",""secdLawfQty"":""618"",""dclUprcAmt"":""7837.5"",""dclTotalAmt"":""31350""}]"
        Dim tplData4 As Object = cdp.InvtBodyBuildCore(jdata2, "", "001", False, "", "")
        Dim j4 As String = CStr(tplData4("json"))
        AssertEq("(4) 状态", CStr(tplData4("status")), "ok")
        AssertEq("(4) 行数", CStr(tplData4("rows")), "1")
        AssertTrue("(4) 代码直取零转换", j4.Contains("""dclUnitcd"":""001""") AndAlso j4.Contains("""dclCurrcd"":""502""") AndAlso j4.Contains("""natcd"":""315"""))
        AssertTrue("(4) 料号直取", j4.Contains("""gdsMtno"":""24"""))
        AssertTrue("(4) param3空回退备案序号", j4.Contains("""putrecSeqno"":""24"""))
        AssertTrue("(4) ie默认I征免1", j4.Contains("""lvyrlfModecd"":""1"""))
        AssertTrue("(4) 代码重定modf", j4.Contains("""modfMarkcd"":""3"""))

        ' (5) 无表头的报关单固定列位数组：按列位映射，ie 取第5列
        Dim datoa(0, 146) As Object
        ' A headerless row is read by fixed positions: column 5 gives the flag E, 99 the record
        ' number, 100 the HS code, 102 name, 103 specification, 104 quantity and 108 currency;
        ' with prefix Q and start 001 the material number becomes Q001.
        datoa(0, 5) = "E" : datoa(0, 99) = "Z02" : datoa(0, 100) = "8543709990"
        datoa(0, 102) = "立式光子嫩肤仪" : datoa(0, 103) = "3|2|嫩肤美容用" : datoa(0, 104) = "1"
        datoa(0, 108) = "美元"
        Dim tplData5 As Object = cdp.InvtBodyBuildCore(datoa, "Q", "001", False, "", "")
        Dim j5 As String = CStr(tplData5("json"))
        AssertEq("(5) 状态", CStr(tplData5("status")), "ok")
        AssertEq("(5) ie列位自动判E", CStr(tplData5("ie")), "E")
        AssertTrue("(5) 列位映射备案序号", j5.Contains("""putrecSeqno"":""Z02"""))
        AssertTrue("(5) 列位映射商品编码", j5.Contains("""gdecd"":""8543709990"""))
        AssertTrue("(5) 列位映射料号生成", j5.Contains("""gdsMtno"":""Q001"""))
        AssertTrue("(5) ie=E征免3", j5.Contains("""lvyrlfModecd"":""3"""))

        ' (7) 表体导出的 51 列结构：按列名映射，货号列不参与料号生成
        Dim extractData(2, 50) As Object
        ' Fifty-one export headers; 货号 (index 20) holds EX001 in the data row, and there is no
        ' import/export column, so the flag falls back to I.
        Dim fixHead() As String = {"序号", "统一编号", "海关编号", "提运单号", "收发货人中文名称", "项号", "商品标志号（型号等）", "备案序号", "商品编号", "检验检疫名称", "商品名称", "规格型号", "成交数量", "成交计量单位", "单价", "总价", "币制", "法定第一数量", "法定第一计量单位", "加工成品单耗版本号", "货号", "最终目的国（地区）", "法定第二数量", "法定第二计量单位", "原产国（地区）", "原产地区代码", "境内目的地_境内货源地", "目的地代码_产地代码", "征免方式", "货物属性代码", "检验检疫货物规格", "用途代码", "非危险货物", "UN编号", "危险类别", "包装类别", "包装UN标记", "产品资质", "许可证VIN信息", "保质期", "境外生产企业", "货物规格", "货物型号", "货物品牌", "生产日期", "生产批次", "优惠贸易协定享惠", "监管要求", "检疫要求", "合计税额", "商品项税额"}
        Dim ix51 As Integer
        For ix51 = 0 To 50
            extractData(0, ix51) = fixHead(ix51)
        Next
        extractData(1, 0) = "1" : extractData(1, 1) = "E20260001" : extractData(1, 2) = ""
        extractData(1, 3) = "" : extractData(1, 4) = "某公司" : extractData(1, 5) = "1"
        extractData(1, 6) = "" : extractData(1, 7) = "Z01" : extractData(1, 8) = "8413604090"
        extractData(1, 9) = "" : extractData(1, 10) = "锅炉供油泵" : extractData(1, 11) = "电动回转式"
        extractData(1, 12) = "4" : extractData(1, 13) = "台" : extractData(1, 14) = "7564"
        extractData(1, 15) = "30256" : extractData(1, 16) = "美元" : extractData(1, 17) = "4"
        extractData(1, 18) = "台" : extractData(1, 19) = "" : extractData(1, 20) = "EX001"
        extractData(1, 21) = "中国" : extractData(1, 22) = "618" : extractData(1, 23) = "千克"
        extractData(1, 24) = "奥地利"
        For ix51 = 25 To 50 : extractData(1, ix51) = "" : Next
        ' Columns are matched by header name, so the record number and HS code are found among 51
        ' columns; the 货号 value does not become the material number, and start 001 with no prefix
        ' gives 001.
        Dim tplData6 As Object = cdp.InvtBodyBuildCore(extractData, "", "001", False, "", "")
        AssertEq("(7) 全51列状态", CStr(tplData6("status")), "ok")
        AssertEq("(7) 全51列行数", CStr(tplData6("rows")), "1")
        Dim j6 As String = CStr(tplData6("json"))
        AssertTrue("(7) 备案序号命中（列名映射）", j6.Contains("""putrecSeqno"":""Z01"""))
        AssertTrue("(7) 商品编号命中", j6.Contains("""gdecd"":""8413604090"""))
        AssertTrue("(7) 币制名称透传", j6.Contains("""dclCurrcdName"":""美元"""))
        AssertTrue("(7) 料号生成（货号列不参与）", j6.Contains("""gdsMtno"":""001"""))
        AssertTrue("(7) 无进出口列默认I征免1", j6.Contains("""lvyrlfModecd"":""1""") AndAlso j6.Contains("""lvyrlfModecdName"":""照章征税"""))

        ' (8) 从备案序号起截取 40 列的切片
        Dim sub7(2, 39) As Object
        Dim s7 As Integer
        For s7 = 0 To 39
            sub7(0, s7) = fixHead(7 + s7)
            sub7(1, s7) = extractData(1, 7 + s7)
        Next
        ' The slice starts at 备案序号 (source column 7) and takes 40 columns, so headers still decide
        ' the mapping; start "010" gives material number 010.
        Dim tplData7 As Object = cdp.InvtBodyBuildCore(sub7, "", "010", False, "", "")
        AssertEq("(8) 切片40列状态", CStr(tplData7("status")), "ok")
        Dim j7 As String = CStr(tplData7("json"))
        AssertTrue("(8) 备案序号在切片内", j7.Contains("""putrecSeqno"":""Z01"""))
        AssertTrue("(8) 料号起始值010", j7.Contains("""gdsMtno"":""010"""))

        ' 前缀与起始值都空时不生成料号；货号列值不顶替生成的料号
        Dim tplData8 As Object = cdp.InvtBodyBuildCore(extractData, "", "", False, "", "")
        ' With both prefix and start empty, no material number is generated and the field stays
        ' empty, even though the 货号 column holds a value.
        Dim j8 As String = CStr(tplData8("json"))
        AssertTrue("(7) 前段起始双空不生成料号", j8.Contains("""gdsMtno"":"""""))
        ' Prefix EX with start 010 gives EX010; the 货号 value EX001 does not replace it.
        Dim tplData9 As Object = cdp.InvtBodyBuildCore(extractData, "EX", "010", False, "", "")
        AssertTrue("(7) 货号列值不顶生成料号", CStr(tplData9("json")).Contains("""gdsMtno"":""EX010"""))

        ' (6) 报错分支
        Dim errL As Object = cdp.InvtBodyBuildCore("不是数组也不是JSON", "", "001", False, "", "")
        ' A string that is neither an array nor JSON must produce a status starting with "error:"
        ' rather than an exception.
        AssertTrue("(6) 非法格式明报错", CStr(errL("status")).StartsWith("error:"))
        Dim errC As Object = cdp.InvtBodyBuildCore(New Object(2, 2) {}, "", "001", False, "", "")
        ' A 3×3 array of empty cells has no recognisable header and no fixed layout, so it must
        ' also produce an "error:" status.
        AssertTrue("(6) 无法识别列明报错", CStr(errC("status")).StartsWith("error:"))
    End Sub

#End Region

    ' ========== 测试38：SwDownloadDocs/SwDownloadPack 离线路径（授权门 + 回显键） ==========
    ' 未授权时应被授权门拦下，但返回结果的键须齐全并回显参数默认值
    Private Sub RunSwDownloadOfflineTests()
        ' Each case uses its own unconnected instance. Without authorization, the download call
        ' must stop at the authorization gate yet still return every result key, echoing the
        ' parameter defaults under both Chinese and English names.
        Console.WriteLine("--- 测试38：SwDownloadDocs/Pack 离线路径（语法+回显键） ---")

        ' 38.1 Pack：无授权被拦下，键齐全
        Try
            Dim c38a As New CDPWebSocket.CDPWebSocket()
            ' The error must be exactly the authorization failure or start with "异常:"; either way
            ' the returned keyed object must be complete.
            Dim res38a As Object = c38a.SwDownloadPack("不是表格", "报关单", Nothing, "D:\Chrome下载", "", False, "", True, 1500, 2, "88888888", "", False)
            AssertTrue("38.1 Pack 无授权被授权门拦下", CStr(res38a("错误")) = "授权校验失败" OrElse CStr(res38a("错误")).StartsWith("异常:"))
            AssertKeys("38.1 Pack 键齐32（14基础+9中文回显+9英文）", res38a, New String() {"错误", "汇总", "数据", "失败编号", "失败类型", "组包", "总数", "成功", "失败", "跳过", "中断", "耗时", "成功编号", "成功类型", "目录", "重命名", "进出口", "合并", "水印", "跳过已存在", "节奏毫秒", "重试次数", "重命名列", "path", "rename", "ie", "merge", "watermarkPath", "skipExisting", "perItemMs", "retryTimes", "renameCol"})
            ' The download directory is given without a trailing backslash and must come back with
            ' one, under both the Chinese and the English key.
            AssertTrue("38.1 目录默认归一带反斜杠", CStr(res38a("目录")) = "D:\Chrome下载\")
            AssertTrue("38.1 path 英文键同值", CStr(res38a("path")) = "D:\Chrome下载\")
            AssertTrue("38.1 merge 默认 False", Not CBool(res38a("merge")))
            AssertTrue("38.1 perItemMs 默认 1500", CInt(res38a("perItemMs")) = 1500)
            AssertTrue("38.1 retryTimes 默认 2", CInt(res38a("retryTimes")) = 2)
            AssertTrue("38.1 重命名列默认空串", CStr(res38a("重命名列")) = "")
            AssertTrue("38.1 renameCol 英文同值空串", CStr(res38a("renameCol")) = "")
            Console.WriteLine("  [INFO] 38.1 Pack 键清单: " & CStr(res38a.KeysStr(",")))
        Catch ex As Exception
            Fail("38.1 Pack 授权门", ex.Message)
        End Try

        ' 38.2 Docs：无授权被拦下，键齐全
        Try
            Dim c38b As New CDPWebSocket.CDPWebSocket()
            Dim res38b As Object = c38b.SwDownloadDocs("A,B", "1", "D:\Chrome下载", "", "I", False, "", True, 1500, 2, "88888888", "", False)
            AssertTrue("38.2 Docs 无授权被授权门拦下", CStr(res38b("错误")) = "授权校验失败" OrElse CStr(res38b("错误")).StartsWith("异常:"))
            AssertKeys("38.2 Docs 键齐29（13基础+8中文回显+8英文）", res38b, New String() {"错误", "汇总", "数据", "失败编号", "失败类型", "总数", "成功", "失败", "跳过", "中断", "耗时", "成功编号", "成功类型", "目录", "重命名", "进出口", "合并", "水印", "跳过已存在", "节奏毫秒", "重试次数", "path", "rename", "ie", "merge", "watermarkPath", "skipExisting", "perItemMs", "retryTimes"})
            AssertTrue("38.2 目录默认归一带反斜杠", CStr(res38b("目录")) = "D:\Chrome下载\")
            AssertTrue("38.2 ie 默认 I（中文键）", CStr(res38b("进出口")) = "I")
            AssertTrue("38.2 ie 英文键同值", CStr(res38b("ie")) = "I")
            AssertTrue("38.2 重命名默认空串", CStr(res38b("重命名")) = "")
            AssertTrue("38.2 跳过已存在默认 True", CBool(res38b("跳过已存在")))
            Console.WriteLine("  [INFO] 38.2 Docs 键清单: " & CStr(res38b.KeysStr(",")))
        Catch ex As Exception
            Fail("38.2 Docs 授权门", ex.Message)
        End Try

        ' 38.3 类型解析/表头定位链路需要授权，未填授权科目时跳过
        Console.WriteLine("  [INFO] SW_TEST_APP 未填：类型解析/表头定位链路需授权，38.3 跳过（38.1/38.2 已覆盖键齐与回显）")

        ' 38.4 失败补下（retryFailed）：模拟失败登记后的路由与无数据提示
        Try
            Dim c38d As New CDPWebSocket.CDPWebSocket()
            ' Registers two simulated failed numbers with one type each; the last argument True in
            ' the calls below selects the retry-failed path, where the first argument is Nothing.
            Dim simRes As String = c38d.SwSimFailSet("TESTSIM01,TESTSIM02", "3,3")
            AssertTrue("38.4 注入登记返回2票", simRes.Contains("2 票已登记"))
            ' With simulated failures and types registered, the call must get past the retry
            ' routing: the error has to be non-empty but must not be the "nothing to retry"
            ' message.
            Dim res38d1 As Object = c38d.SwDownloadDocs(Nothing, "1", "D:\Chrome下载", "", "I", False, "", True, 1500, 2, "88888888", "", True)
            Console.WriteLine("  [INFO] 38.4 Docs 注入+类型 实际错误: " & CStr(res38d1("错误")))
            AssertTrue("38.4 Docs 注入+类型已放行（错误非路由层）", CStr(res38d1("错误")) <> "" AndAlso Not CStr(res38d1("错误")).Contains("无失败数据可补"))
            c38d.SwSimFailSet("TESTSIM03", "")
            Dim res38d2 As Object = c38d.SwDownloadDocs(Nothing, "1", "D:\Chrome下载", "", "I", False, "", True, 1500, 2, "88888888", "", True)
            Console.WriteLine("  [INFO] 38.4 Docs 注入无类型错误: " & CStr(res38d2("错误")))
            ' A registration without types must be rejected on the retry path with the "no type
            ' and not in the last download round" message.
            AssertTrue("38.4 Docs 注入无类型明示", CStr(res38d2("错误")).Contains("未提供类型且不在最近一轮下载记录中"))
            c38d.SwSimFailSet("", "")
            Dim res38d3 As Object = c38d.SwDownloadDocs(Nothing, "1", "D:\Chrome下载", "", "I", False, "", True, 1500, 2, "88888888", "", True)
            AssertTrue("38.4 Docs 无数据明示", CStr(res38d3("错误")).Contains("无失败数据可补"))
            Dim res38d4 As Object = c38d.SwDownloadPack(Nothing, "", Nothing, "D:\Chrome下载", "", False, "", True, 1500, 2, "88888888", "", True)
            AssertTrue("38.4 Pack 无数据明示", CStr(res38d4("错误")).Contains("无失败数据可补"))
            ' Two numbers with three types do not line up, so nothing is registered and the
            ' previous empty state remains, which the final retry then reports as nothing to
            ' retry.
            Dim simRes2 As String = c38d.SwSimFailSet("TESTSIM04,TESTSIM05", "3,3,3")
            AssertTrue("38.4 类型数不匹配拒登记", simRes2.Contains("不一致") AndAlso simRes2.Contains("未登记"))
            Dim res38d5 As Object = c38d.SwDownloadDocs(Nothing, "1", "D:\Chrome下载", "", "I", False, "", True, 1500, 2, "88888888", "", True)
            AssertTrue("38.4 拒登记后无数据可补", CStr(res38d5("错误")).Contains("无失败数据可补"))
        Catch ex As Exception
            Fail("38.4 retryFailed 两条线", ex.Message)
        End Try
    End Sub

    Private Function PackCall(ByVal cd As CDPWebSocket.CDPWebSocket, ByVal sheet As Object, ByVal types As String, Optional ByVal header As Object = Nothing) As Object
        Return cd.SwDownloadPack(sheet, types, header, "D:\Chrome下载", "", False, "", True, 1500, 2, "88888888", "", False)
    End Function

    ' 校验返回字典包含全部键，缺键时列出
    Private Sub AssertKeys(ByVal name As String, ByVal r As Object, ByVal keys As String())
        ' All missing keys are collected and printed before the single assertion, so one run shows
        ' every gap at once.
        Dim missing As String = ""
        For Each k As String In keys
            ' r is late-bound, so ContainsKey is resolved at run time on whatever keyed object the
            ' download call returned.
            If Not r.ContainsKey(k) Then missing &= k & " "
        Next
        If missing <> "" Then Console.WriteLine("  [FAIL] 缺键: " & missing)
        AssertTrue(name, missing = "")
    End Sub

    ' 测试39：CDPWebSocket API 表面对拍（防沉默删除/改签名）
    Private Sub RunApiSurfaceTests()
        Console.WriteLine("--- 测试39：CDPWebSocket API 表面对拍（防沉默删除） ---")

        ' 39.1 类公开方法面：名称/参数个数 与真值表一致
        Try
            ' Lists public instance methods declared on the class itself; IsSpecialName drops
            ' property accessors and similar compiler-named members, leaving ordinary methods
            ' only.
            Dim cdpType As Type = GetType(CDPWebSocket.CDPWebSocket)
            Dim fullApi As New List(Of String)
            Dim meths() As System.Reflection.MethodInfo = cdpType.GetMethods(
                System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            For Each mm In meths
                ' Keys are name/parameter-count, so overloads that differ in count show up
                ' separately (SendKeys/3 and SendKeys/4), and a signature change that alters the
                ' count shows as one key removed and one added.
                If Not mm.IsSpecialName Then fullApi.Add(mm.Name & "/" & mm.GetParameters().Length.ToString())
            Next
            Dim fullWhite() As String = {
                "Version/0", "PubInfo/0", "dp/7", "ActivateTarget/1", "ActivateElement/1",
                "IsConnected/1", "IsConnectedAlive/1", "IsConnectedVerify/1", "IsConnectedTrue/1",
                "Connect/3", "ConnectCX/3", "PreConnect/2", "PreConnectStatus/0", "CheckSessionExpired/0",
                "StartHeartbeat/1", "StopHeartbeat/0", "AutoRelogin/6",
                "IsSingleValue/2", "IsSingleWindowURL/1", "Start/1", "GetList/7", "JsonParseToVba/1", "Disconnect/1", "ConnectionInfo/0",
                "ExecuteScriptToElement/3", "ExecuteScriptToElements/3", "Exec/4", "ExecuteScript/4", "ExecuteScriptWithResult/1",
                "ExecuteScriptAsync/1", "ExecuteScriptToDicColl/4", "ExecToObject/4", "ExecuteScriptToDicListCOM/4",
                "ExecuteScriptToDicCOM/3", "ExecuteScriptToListCOM/3", "GetScriptType/3",
                "FE/11", "FindElementByCss/11", "FEs/11", "FindElementsByCss/11", "GetSel/9", "GetDefaultSelector/9", "GetColumnIndex/2", "ClearAllCaches/0", "GetAllElementsInfo/3",
                "FindTextForInput/4", "FindTextForInputS/4", "FindTextForButton/4", "FindTextForCells/6", "FindTextForOption/4",
                "FindElementByName/2", "FindElementsByName/2", "FindSelectorBaseByText/4", "FindSelectorsBaseByText/5",
                "FindSelectorSearchByText/4", "FindSelectorsSearchByText/5",
                "FindElementOnElement/2", "IsJQuerySelector/1", "WaitForElement/7", "WaitAsync/7", "WaitForNetworkIdle/3", "NetEmulateLatency/1",
                "WaitListReady/6", "Navigate/4", "Get2/2", "Url/0", "Urls/0", "Title/0", "Titles/0", "Reload/1", "GoBack/1", "GoForward/1",
                "ClickElement/2", "ClickTitleSidebar/1", "ClickTitleTopbar/1", "SetElementValue/3", "SendKeys/3", "SendKeys/4", "SendKeysClear/2", "GetSelectedText/1",
                "GetElementText/1", "Text/11", "CleanText/3", "GetElementHtml/1", "GetElementAttribute/2",
                "GetElementIndexInfo/1", "GetElementIndex/1", "GetElementIndexOfType/1",
                "GetFirstLevelFrames/0", "GetFrameTree/0", "CheckPageHealth/0", "HandleDialog/2",
                "ElementExists/1", "ElementExistsForEle/2", "QuerySelectorAll/1",
                "GetVisibleTexts/2", "GetVisibleTextElements/2",
                "FindElementByLinkText/1", "FindElementsByLinkText/1", "FindElementByPartialLinkText/1", "FindElementsByPartialLinkText/1",
                "FindElementByXpath/2", "FindElementsByXpath/2",
                "SubPageInfo/3", "SubPageInfoTax/2", "SubPageTaxAction/4", "SubPageSetSize/6", "SubPageSetSizeByIndex/4", "SubPageGoTo/4", "SubPageNext/3", "SubPagePrev/3", "SubPageFirst/3", "SubPageLast/3",
                "SubPageIterateAllPages/8",
                "GetHtml/0", "GetOuterHtml/0", "GetScreenshot/1", "GetViewportSize/0", "SetViewportSize/2",
                "GetCookiesJson/0", "GetCookie/1", "SetCookie/5", "DeleteCookie/3", "ClearCookies/0",
                "EvaluatePerformance/0", "GetConsoleLog/0", "GetNetworkRequests/0", "GetNetworkRequestsJson/0",
                "AcceptAlert/1", "DismissAlert/0", "GetAlertText/0",
                "SwitchToFrame/3", "SwitchToDocument/0", "IsFrameSwitchedSuccessfully/0", "CurrentTableId/3", "CurrentFormId/3",
                "SwitchTo/3", "SwitchToWindow/6", "NewPage/2",
                "isUrl/1", "IsLayerExists/2", "WaitLayerDialog/3", "WaitLayerDialogInfo/2", "GetLayerTitle/2", "GetLayerContent/3",
                "GetLayerIndexByTitle/2", "GetAllLayersInfo/0", "GetLayerDebugInfo/2",
                "CloseLayer/5", "CloseAllLayers/1", "WaitForLayerClose/3",
                "FindElementInLayer/3", "FindElementsInLayer/3", "ClickLayerButton/4", "SetLayerValue/4", "SerializeLayerForm/5", "ExecInLayer/4", "FindTableInLayer/3", "SerializeLayerTable/5", "GetLayerTableRows/3",
                "GetFormEmptyJson/4", "GetTableEmptyJson/3",
                "SF/7", "SerializeForm/7", "GetUsername/1",
                "SerializeFormToObj/9", "SerializeFormToDic/9", "SerializeFormToJsonObject/7",
                "ST/12",
                "SerializeTable/12", "SerializeTableToObj/14", "SerializeTableToList/14", "SerializeTableToDataframeCOM/14",
                "SerializeTableToJsonArray/8", "SerializeTableWaitText/8", "ExtractRowsTextDic/2", "ExtractRowsText/4",
                "ImportToElements/3", "ImportToForm/6", "ImportToForm2DArray/8", "ImportToTable/6", "ImportToTable2DArray/9",
                "UpdateToTable/11", "UpdateTableRow/6", "UpdateTableRow2DArray/10", "DeleteTableRow/3",
                "NormalizeSelector/2", "FindChromePathRobust/0", "EnsureChromeRunning/2", "CreateChromeShortcut/3",
                "QF/1", "QueryForm/1", "QT/2", "QueryTable/2",
                "SetFileInputFile/3", "SetFileInputFiles/3",
                "HttpRequest/7", "HttpGet/2", "HttpPost/4", "HttpRequestAsync/5", "FetchByXHR/6",
                "QueryDeclarationDetail/2", "QueryCusDecRetByXHR/1", "QueryDecAcdAgrByXHR/2", "QueryDecNoByXHR/2", "IsRequestComplete/1",
                "FastDownload/4", "FastDownloadBatch/4",
                "swGetHeader/5", "swGetHeaderJson/4", "swFlattenHeaderJson/1",
                "swGetBody/7", "swGetBodyJson/6", "swFlattenBodyJson/1",
                "Data_单证类列表拼接格式字符串/4", "SummarizeTaxDetails/1",
                "swDeclarationData/2", "swTaxPayTab/1", "swTaxPayElement/2", "swTaxPaySelector/2", "swTaxPayTable/1", "swTaxPayForm/1",
                "swGetTaxGoodsInfo/3", "swFetchByXHR/9", "TransformDeclarationJson/2", "ImportToExport/1", "ExportToImport/1",
                "DecryptDeclarationJson/1", "ListEmbeddedResources/0", "GetEmbeddedResourceText/1", "DownloadViaBrowser/6", "DownloadFileByHttp/5", "DownloadAndMergePdfs/6",
                "SwDownloadDocs/13", "SwDownloadPack/13", "SwSimFailSet/2", "DownloadFileByHttpAsync/5", "DownloadAndMergePdfsAsync/5",
                "GetDownloadStatus/1", "GetDownloadResult/1", "CancelDownload/1", "ClearDownloadTask/1",
                "swSidebarTabs/2", "swSidebarTabClick/5", "swTopbarTabs/2", "swTopbarTabClick/5", "swTopbarTabClose/4", "swTopbarTabCurrent/2",
                "swBannerInfo/2",
                "swFormContext/1", "swFormUse/3", "swForm/2", "swFormField/4", "swFormPick/3", "swFormValue/2", "swFormClear/2", "swFormInfo/2", "swFormFields/1", "swFormFill/4", "swFormQuery/4", "swFormReset/1", "swFormAliasSet/2", "swFormAliasClear/1", "swFormAlias/2",
                "TimerStart/1", "TimerStop/1", "TimerReset/1", "TimerElapsedMs/1", "TimerElapsedSeconds/1", "TimerWaitIfLessThan/2", "IsExpired/4",
                "SleepWithDoEvents/1", "SleepRandomWithDoEvents/2", "wv2Show/1", "wv2Close/0", "wv2ExecuteJS/1", "wv2AutoLogin/3",
                "swExportSingleDeclaration/3", "swLogicCheckDeclaration/5", "swExportEnterDetail/4", "swExportBatchDeclarations/13", "swExportFixedSingleDeclaration/3",
                "IsImp/0", "SetFieldOverride/2", "ClearFieldOverride/1", "ClearAllFieldOverrides/0",
                "BuildFixedHeaderArrayFromFlatJson/5", "BuildFixedBodyArrayFromFlatJson/4", "BuildFixedMergeArray/5",
                "swEasyuiGridData/4", "swEasyuiGridRows/3", "swEasyuiGridPage/1", "swEasyuiGridWaitReady/3", "swEasyuiGridGotoPage/3", "swEasyuiGridSetSize/3",
                "LogisticsLogClear/1", "swLogisticsSingle/6", "swLogisticsBatch/4", "swTraverseBatch/13",
                "PopupFieldLegend/1", "UnitConvert/2",
                "swGetInvtData/2", "InvtCalcSummary/1", "swExportSingleInvt/3", "swExportEnterInvtDetail/2",
                "AddSwModuleUrl/2", "AddSwModuleIndex/3", "CloseCurrentTab/0",
                "ClearBrowserCookies/0", "EnsurePageHealth/7", "SwLogin/9",
                "QueryDecListByXHR/3", "swGetQueryList/4", "swExportSingleDeclarationFromRaw/5",
                "SwFillSheetForEmbed/6", "SwFillSheetBatchForEmbed/6",
                "SwParseDecNoListFlat/2", "swDecQueryExecute/8", "swGetInvtQueryList/4", "swInvtQueryExecute/10", "swInvtQueryReadPageDates/1", "swBuildInvtBodyData/7",
                "swImportInvtBody/8",
                "SwSetDateControl/2",
                "SwTransitProbe/1", "SwTransitBuildTemplate/17", "SwTransitWriteTemplate/7", "SwTransitUploadTemplate/2", "SwIsAutoSwitchable/0"}
            Dim newMeth As String = ""
            ' The comparison runs in both directions: a listed key missing from the class means a
            ' removed or re-signed method, and a class key missing from the list means a new
            ' method; both lists must be empty.
            For Each fk In fullWhite
                If Not fullApi.Contains(fk) Then newMeth &= fk & " "
            Next
            If newMeth <> "" Then Console.WriteLine("  [FAIL] 被删/签名变（参数个数变）: " & newMeth)
            Dim missMeth As String = ""
            For Each fa In fullApi
                If Not fullWhite.Contains(fa) Then missMeth &= fa & " "
            Next
            If missMeth <> "" Then Console.WriteLine("  [FAIL] 新增未登记真值表（防漂移闸门，登记一行即绿）: " & missMeth)
            ' The number in the assertion name is computed from the list, so adding an entry keeps
            ' it accurate.
            AssertTrue("39.1 类方法面 " & CStr(fullWhite.Count) & " 键零漂移", newMeth = "" AndAlso missMeth = "")
            Console.WriteLine("  [INFO] 39.1 实际方法键数: " & CStr(fullApi.Count) & "（真值 " & CStr(fullWhite.Count) & "）")
        Catch ex As Exception
            Fail("39.1 类方法面", ex.Message)
        End Try

        ' 39.2 类公开属性面
        Try
            Dim cdpType As Type = GetType(CDPWebSocket.CDPWebSocket)
            Dim fullProp As New List(Of String)
            Dim props() As System.Reflection.PropertyInfo = cdpType.GetProperties(
                System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            For Each pp In props
                fullProp.Add(pp.Name)
            Next
            Dim fullWhiteProp() As String = {
                "Autocompleter", "ConnectionValidDuration", "CurrentFrameInfo", "CurrentFrameName", "CurrentFrameSelector",
                "CurrentTargetId", "DownloadProgressCallback", "LastDebugTail", "LastElement", "LastElements", "LastJson",
                "LastListFingerprint", "LogFileEnabled", "LogisticsLog", "LogisticsLogHistory", "LogisticsLogText",
                "NetIdleMs", "NetInFlightCount", "NetTrackTypes", "NetTrackingEnabled", "Port",
                "TraverseProgressCallback", "Window", "Windows", "wv2IsOpen", "wv2Title", "wv2Url"}
            Dim propLack As String = ""
            For Each fv As String In fullWhiteProp
                If Not fullProp.Contains(fv) Then propLack &= fv & " "
            Next
            Dim propHasExtra As String = ""
            For Each fkp In fullProp
                If Not fullWhiteProp.Contains(fkp) Then propHasExtra &= fkp & " "
            Next
            ' The count 27 in this name is written in by hand and has to be changed along with the
            ' list.
            AssertTrue("39.2 类属性面 27 个零漂移", propLack = "" AndAlso propHasExtra = "")
            If propLack & propHasExtra <> "" Then Console.WriteLine("  [FAIL] 属性漂移: 缺[" & propLack & "] 多[" & propHasExtra & "]")
        Catch ex As Exception
            Fail("39.2 类属性面", ex.Message)
        End Try

        ' 39.3 COM 接口面：成员名与真值表一致
        Try
            Dim ifaceType As Type = GetType(CDPWebSocket.ICDPWebSocket)
            Dim ifaceNames As New List(Of String)
            Dim ifaceMeths() As System.Reflection.MethodInfo = ifaceType.GetMethods(
                System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            For Each im In ifaceMeths
                ' The interface check compares names only, with duplicates dropped, so overloads
                ' count once; properties are merged into the same name list.
                If Not im.IsSpecialName AndAlso Not ifaceNames.Contains(im.Name) Then ifaceNames.Add(im.Name)
            Next
            Dim ifaceProps() As System.Reflection.PropertyInfo = ifaceType.GetProperties(
                System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            For Each ip In ifaceProps
                If Not ifaceNames.Contains(ip.Name) Then ifaceNames.Add(ip.Name)
            Next
            Dim ifaceWhite() As String = {
                "AcceptAlert", "ActivateElement", "AddSwModuleIndex", "AddSwModuleUrl", "AutoRelogin", "Autocompleter", "CancelDownload", "CheckPageHealth", "CheckSessionExpired", "CleanText",
                "ClearAllCaches", "ClearBrowserCookies", "ClearCookies", "ClearDownloadTask", "ClickElement", "ClickLayerButton", "ClickTitleSidebar", "ClickTitleTopbar", "CloseAllLayers", "CloseCurrentTab",
                "CloseLayer", "Connect", "ConnectCX", "ConnectionInfo", "ConnectionValidDuration", "CreateChromeShortcut", "CurrentFormId", "CurrentFrameInfo", "CurrentFrameName", "CurrentFrameSelector",
                "CurrentTableId", "DecryptDeclarationJson", "DeleteCookie", "DeleteTableRow", "Disconnect", "DismissAlert", "DownloadAndMergePdfs", "DownloadAndMergePdfsAsync", "DownloadFileByHttp", "DownloadFileByHttpAsync",
                "DownloadViaBrowser", "ElementExists", "ElementExistsForEle", "EnsureChromeRunning", "EnsurePageHealth", "EvaluatePerformance", "Exec", "ExecInLayer", "ExecToObject", "ExecuteScript",
                "ExecuteScriptAsync", "ExecuteScriptToDicCOM", "ExecuteScriptToDicColl", "ExecuteScriptToDicListCOM", "ExecuteScriptToElement", "ExecuteScriptToElements", "ExecuteScriptToListCOM", "ExecuteScriptWithResult", "ExtractRowsText", "ExtractRowsTextDic",
                "FE", "FEs", "FastDownload", "FastDownloadBatch", "FetchByXHR", "FindChromePathRobust", "FindElementByCss", "FindElementByLinkText", "FindElementByName", "FindElementByPartialLinkText",
                "FindElementByXpath", "FindElementInLayer", "FindElementsByCss", "FindElementsByLinkText", "FindElementsByName", "FindElementsByPartialLinkText", "FindElementsByXpath", "FindElementsInLayer", "FindSelectorBaseByText", "FindSelectorSearchByText",
                "FindSelectorsBaseByText", "FindSelectorsSearchByText", "FindTableInLayer", "FindTextForButton", "FindTextForCells", "FindTextForInput", "FindTextForInputS", "FindTextForOption", "Get2", "GetAlertText",
                "GetAllElementsInfo", "GetAllLayersInfo", "GetColumnIndex", "GetConsoleLog", "GetCookie", "GetCookiesJson", "GetDefaultSelector", "GetDownloadResult", "GetDownloadStatus", "GetElementAttribute",
                "GetElementHtml", "GetElementIndex", "GetElementIndexInfo", "GetElementIndexOfType", "GetElementText", "GetFirstLevelFrames", "GetFormEmptyJson", "GetFrameTree", "GetHtml", "GetLayerContent",
                "GetLayerDebugInfo", "GetLayerIndexByTitle", "GetLayerTableRows", "GetLayerTitle", "GetList", "GetNetworkRequests", "GetNetworkRequestsJson", "GetOuterHtml", "GetScreenshot", "GetScriptType",
                "GetSel", "GetSelectedText", "GetTableEmptyJson", "GetUsername", "GetViewportSize", "GetVisibleTextElements", "GetVisibleTexts", "GoBack", "GoForward", "HandleDialog",
                "HttpGet", "HttpPost", "HttpRequest", "HttpRequestAsync", "ImportToElements", "ImportToForm", "ImportToForm2DArray", "ImportToTable", "ImportToTable2DArray", "InvtCalcSummary",
                "swImportInvtBody", "IsConnected", "IsConnectedAlive", "IsConnectedTrue", "IsConnectedVerify", "IsExpired", "IsFrameSwitchedSuccessfully", "IsImp", "IsJQuerySelector", "IsLayerExists",
                "IsSingleValue", "IsSingleWindowURL", "JsonParseToVba", "LastElement", "LastElements", "LastJson", "LastListFingerprint", "Navigate", "NewPage", "NormalizeSelector",
                "PopupFieldLegend", "PreConnect", "PreConnectStatus", "PubInfo", "QF", "QT", "QueryCusDecRetByXHR", "QueryDecAcdAgrByXHR", "QueryDecNoByXHR", "QueryDecListByXHR",
                "QueryDeclarationDetail", "QueryForm", "QuerySelectorAll", "QueryTable", "Reload", "SF", "ST", "SendKeys", "SendKeysClear", "SerializeForm",
                "SerializeFormToDic", "SerializeFormToJsonObject", "SerializeFormToObj", "SerializeLayerForm", "SerializeLayerTable", "SerializeTable", "SerializeTableToDataframeCOM", "SerializeTableToJsonArray", "SerializeTableToList", "SerializeTableToObj",
                "SerializeTableWaitText", "SetCookie", "SetElementValue", "SetFileInputFile", "SetFileInputFiles", "SetLayerValue", "SetViewportSize", "SleepRandomWithDoEvents", "SleepWithDoEvents", "Start",
                "SubPageFirst", "SubPageGoTo", "SubPageInfo", "SubPageInfoTax", "SubPageIterateAllPages", "SubPageLast", "SubPageNext", "SubPagePrev", "SubPageSetSize", "SubPageSetSizeByIndex",
                "SubPageTaxAction", "SummarizeTaxDetails", "SwDownloadDocs", "SwDownloadPack", "SwSimFailSet", "SwLogin", "SwitchTo", "SwitchToDocument", "SwitchToFrame", "SwitchToWindow",
                "Text", "TimerElapsedMs", "TimerElapsedSeconds", "TimerReset", "TimerStart", "TimerStop", "TimerWaitIfLessThan", "Title", "Titles", "TransformDeclarationJson",
                "UnitConvert", "UpdateTableRow", "UpdateTableRow2DArray", "UpdateToTable", "Url", "Urls", "Version", "WaitAsync", "WaitForElement", "WaitForLayerClose",
                "WaitForNetworkIdle", "WaitLayerDialog", "WaitLayerDialogInfo", "WaitListReady", "Window", "Windows", "isUrl", "swBannerInfo", "swBuildInvtBodyData", "swDeclarationData",
                "swDecQueryExecute", "swEasyuiGridData", "swEasyuiGridGotoPage", "swEasyuiGridPage", "swEasyuiGridRows", "swEasyuiGridSetSize", "swEasyuiGridWaitReady", "swExportBatchDeclarations", "swExportEnterDetail", "swExportEnterInvtDetail",
                "swExportFixedSingleDeclaration", "swExportSingleDeclaration", "swExportSingleDeclarationFromRaw", "swExportSingleInvt", "swFetchByXHR", "swFlattenBodyJson", "swFlattenHeaderJson", "swForm", "swFormAlias", "swFormAliasClear",
                "swFormAliasSet", "swFormClear", "swFormContext", "swFormField", "swFormFields", "swFormFill", "swFormInfo", "swFormPick", "swFormQuery", "swFormReset",
                "swFormUse", "swFormValue", "swGetBody", "swGetBodyJson", "swGetHeader", "swGetHeaderJson", "swGetInvtQueryList", "swGetQueryList", "swGetInvtData", "swGetTaxGoodsInfo",
                "swInvtQueryExecute", "swInvtQueryReadPageDates", "swLogicCheckDeclaration", "swLogisticsBatch", "SwSetDateControl", "swLogisticsSingle", "swSidebarTabClick", "swSidebarTabs", "swTaxPayElement", "swTaxPayForm",
                "swTaxPaySelector", "swTaxPayTab", "swTaxPayTable", "swTopbarTabClick", "swTopbarTabClose", "swTopbarTabCurrent", "swTopbarTabs", "swTraverseBatch", "wv2AutoLogin", "wv2Close",
                "wv2ExecuteJS", "wv2IsOpen", "wv2Show", "wv2Title", "wv2Url", "SwTransitProbe", "SwTransitBuildTemplate", "SwTransitWriteTemplate", "SwTransitUploadTemplate", "SwIsAutoSwitchable"}
            Dim ifaceLack As String = ""
            For Each iw In ifaceWhite
                If Not ifaceNames.Contains(iw) Then ifaceLack &= iw & " "
            Next
            Dim ifaceExtra As String = ""
            For Each iname In ifaceNames
                If Not ifaceWhite.Contains(iname) Then ifaceExtra &= iname & " "
            Next
            If ifaceLack <> "" Then Console.WriteLine("  [FAIL] 接口成员被删: " & ifaceLack)
            If ifaceExtra <> "" Then Console.WriteLine("  [FAIL] 接口新增未登记真值表: " & ifaceExtra)
            ' The count 318 in this name is written in by hand and has to be changed along with
            ' the list.
            AssertTrue("39.3 接口面 318 名零漂移", ifaceLack = "" AndAlso ifaceExtra = "")
        Catch ex As Exception
            Fail("39.3 接口面", ex.Message)
        End Try

        ' 39.4 接口成员须全部在实现类中存在
        Try
            ' Checks that every interface member name also exists as a public method or property
            ' declared on the class; extra class members are allowed.
            Dim ifaceType As Type = GetType(CDPWebSocket.ICDPWebSocket)
            Dim implType As Type = GetType(CDPWebSocket.CDPWebSocket)
            Dim implNames As New List(Of String)
            Dim implMeths() As System.Reflection.MethodInfo = implType.GetMethods(
                System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            For Each im In implMeths
                If Not im.IsSpecialName AndAlso Not implNames.Contains(im.Name) Then implNames.Add(im.Name)
            Next
            Dim implProps() As System.Reflection.PropertyInfo = implType.GetProperties(
                System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            For Each ip In implProps
                If Not implNames.Contains(ip.Name) Then implNames.Add(ip.Name)
            Next
            Dim ifaceNames As New List(Of String)
            Dim ifaceMeths() As System.Reflection.MethodInfo = ifaceType.GetMethods(
                System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            For Each fm In ifaceMeths
                If Not fm.IsSpecialName AndAlso Not ifaceNames.Contains(fm.Name) Then ifaceNames.Add(fm.Name)
            Next
            Dim ifaceProps() As System.Reflection.PropertyInfo = ifaceType.GetProperties(
                System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            For Each fp In ifaceProps
                If Not ifaceNames.Contains(fp.Name) Then ifaceNames.Add(fp.Name)
            Next
            Dim implLack As String = ""
            For Each iname In ifaceNames
                If Not implNames.Contains(iname) Then implLack &= iname & " "
            Next
            If implLack <> "" Then Console.WriteLine("  [FAIL] 接口成员在实现类缺失（改名或删实现）: " & implLack)
            AssertTrue("39.4 接口⊆实现 零缺失", implLack = "")
            ' Prints how many more distinct names the class has than the interface; these are
            ' excluded from the COM interface and only counted.
            Console.WriteLine("  [INFO] 39.4 实现独有成员数（.NET侧专用，不进COM接口，仅计数）: " & CStr(implNames.Count - ifaceNames.Count))
        Catch ex As Exception
            Fail("39.4 接口⊆实现", ex.Message)
        End Try
    End Sub

    ' 测试41：进口/出口报关单 JSON 字段名互转（离线往返）
    Private Sub RunJsonTransformTests()
        Console.WriteLine()
        Console.WriteLine("--- 测试41：ImportToExport/ExportToImport 离线往返 ---")
        ' Both empty input and Nothing must give back an empty result; since AssertEq maps Nothing
        ' to "", a Nothing return passes here as well.
        AssertEq("41.1 ImportToExport(空串) 原样返回", cdp.ImportToExport(""), "")
        AssertEq("41.1 ImportToExport(Nothing) 原样返回", cdp.ImportToExport(Nothing), "")
        Dim impIn As String = "{""ieFlag"":""I"",""rcvgdTradeScc"":""91500000MA5U0000AA"",""consigneeCname"":""测试收货人"",""consigneeCode"":""CE001"",""consignorCode"":""CS001"",""body"":[{""consignorCode"":""CS002""}]}"
        ' The sample holds both consigneeCode and consignorCode at the top level plus a
        ' consignorCode inside the body array, so renaming has to swap the pair without one
        ' overwriting the other and has to reach nested objects.
        Dim impOut As String = cdp.ImportToExport(impIn)
        Dim jvalid As Boolean = False
        Try
            JObject.Parse(impOut)
            jvalid = True
        Catch
        End Try
        AssertTrue("41.2 ImportToExport 输出可解析（JSON 合法）", jvalid)
        ' Import-to-export renames rcvgdTradeScc to cnsnTradeScc and consigneeCname to
        ' consignorCname with the value kept, and the nested consignorCode becomes consigneeCode.
        AssertTrue("41.2 I2E: rcvgdTradeScc 已改名 cnsnTradeScc", impOut.Contains("""cnsnTradeScc""") AndAlso Not impOut.Contains("""rcvgdTradeScc"""))
        AssertTrue("41.2 I2E: consigneeCname 已改名 consignorCname（值保留）", impOut.Contains("""consignorCname"":""测试收货人"""))
        AssertTrue("41.2 I2E: 嵌套数组内 consignorCode 已递归改名 consigneeCode", impOut.Contains("""consigneeCode"":""CS002"""))
        Dim expRound As String = cdp.ExportToImport(impOut)
        ' The reverse conversion must restore the original names, including the top-level CS001
        ' and the nested CS002 under consignorCode again.
        AssertTrue("41.3 往返: rcvgdTradeScc 字段名复原", expRound.Contains("""rcvgdTradeScc"":""91500000MA5U0000AA"""))
        AssertTrue("41.3 往返: consignorCode(顶层 CS001) 复原", expRound.Contains("""consignorCode"":""CS001"""))
        AssertTrue("41.3 往返: 嵌套 consignorCode(行内 CS002) 复原", expRound.Contains("""consignorCode"":""CS002"""))
        ' An unknown direction name must return the input string unchanged rather than an empty or
        ' partly converted result.
        AssertEq("41.4 非法方向 XXX 返回原字符串", cdp.TransformDeclarationJson(impIn, "XXX"), impIn)
    End Sub

End Module
End Namespace
