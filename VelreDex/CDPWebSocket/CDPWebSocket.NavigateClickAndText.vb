' Drives a browser page by sending JavaScript through ExecuteScript: it navigates, reloads, moves
' through history, clicks, types and sets values, and reads text, HTML, attributes and sibling
' positions. For list pages, BuildListStatusJs builds one probe script that reports a phase.
' WaitListReady first waits for network idle, then reruns that probe every 150 ms until it reports
' ok. The ok fingerprint is kept in _lastListFingerprint and exposed as LastListFingerprint; a
' caller can pass it back as requireChangeFrom to wait for different list content. Navigate and
' Reload clear the frame fields and _jqueryOkKey after their script runs, so later lookups start
' from the new main document. ParseSceneParameter and MapFriendlyNameToEnum turn loose input into
' ws values, and CleanTextCore applies bit-flag text cleanup.
Imports System.Diagnostics
Imports System.Net
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports VelreDex.CDPWebSocket.Button
Imports VelreDex.CDPWebSocket.Input
Imports VelreDex.CDPWebSocket.TableExtension
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSocket4Net

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    ''' <summary>
    ''' 构建列表页状态探测 JS（一次调用，返回 JSON）。
    ''' phase: skeleton(骨架屏/加载遮罩可见) / rows(表格空) / page(页码≠目标) / fp(指纹=上次，未变化) / ok / error
    ''' </summary>
    Private Function BuildListStatusJs(containerSelector As String, tableSelector As String, targetPage As Integer, prevFingerprint As String) As String
        ' JsonConvert.ToString turns each input into a quoted, escaped JavaScript string literal,
        ' so selectors and the baseline cannot break the generated code. A Nothing input becomes
        ' the literal "", which the script treats as falsy, so it skips that lookup.
        Dim jsCont = JsonConvert.ToString(If(containerSelector, ""))
        Dim jsTable = JsonConvert.ToString(If(tableSelector, ""))
        Dim jsPrev = JsonConvert.ToString(If(prevFingerprint, ""))
        ' The target page goes in as a bare number. Because the script requires target>0, passing
        ' 0 turns the page check off entirely.
        Dim jsTarget = targetPage.ToString()
        ' Checks run in this order: visible loader, wrong page, empty table, unchanged
        ' fingerprint, then ok; any thrown error becomes phase 'error'. The page number comes from
        ' the active pagination link with non-digits stripped, so a link reading " 3 " gives 3.
        ' The table is the first visible candidate, falling back to the first match. The
        ' fingerprint is page#dataRows#firstRowText, with whitespace collapsed and cut to 120
        ' chars; page 2 with 10 rows whose first row reads "A  B" gives "2#10#A B".
        Return "(function(){try{var pg=0,data=0,none=0;" &
               "var loads=document.querySelectorAll('.fixed-table-loading,.skeleton,.el-loading-mask,.dataTables_processing');" &
               "for(var i=0;i<loads.length;i++){var el=loads[i];var st=window.getComputedStyle(el);" &
               "if(st.display!=='none'&&st.visibility!=='hidden'&&st.opacity!=='0'){var r=el.getBoundingClientRect();" &
               "if(r.width>0&&r.height>0){return JSON.stringify({phase:'skeleton'});}}}" &
               "var c=(" & jsCont & ")?document.querySelector(" & jsCont & "):null;" &
               "if(c){var a=c.querySelector('.page-item.active:not(.page-pre):not(.page-next) a')||c.querySelector('.page-number.active a')||c.querySelector('.pagination li.active a');" &
               "if(a){var m=(a.textContent||'').replace(/\D/g,'');if(m)pg=parseInt(m,10);}}" &
               "var t=null;var cands=(" & jsTable & ")?document.querySelectorAll(" & jsTable & "):[];" &
               "for(var i=0;i<cands.length;i++){var r2=cands[i].getBoundingClientRect();if(r2.width>0&&r2.height>0){t=cands[i];break;}}" &
               "if(!t&&cands.length)t=cands[0];" &
               "if(t){var tb=t.querySelector('tbody');if(tb){var rows=tb.querySelectorAll('tr');" &
               "for(var i=0;i<rows.length;i++){if(rows[i].classList.contains('no-records-found')){none++;}else{data++;}}}}" &
               "if(" & jsTarget & ">0&&pg>0&&pg!==" & jsTarget & "){return JSON.stringify({phase:'page',page:pg});}" &
               "if(data===0&&none===0){" &
               "var emptyReady=false;try{var wrap=t.closest('.bootstrap-table');" &
               "if(wrap){var inf=wrap.querySelector('.pagination-info');var ld=wrap.querySelector('.fixed-table-loading');" &
               "var noLd=true;if(ld){var ls=window.getComputedStyle(ld);noLd=(ls.display==='none'||ls.visibility==='hidden'||ls.opacity==='0');}" &
               "if(inf&&noLd){var it=(inf.textContent||'').replace(/\s+/g,'');if(it===''||it.indexOf('0条')>-1||/0\s*records/i.test(it))emptyReady=true;}}}catch(e2){}" &
               "if(emptyReady){return JSON.stringify({phase:'ok',fp:pg+'#0#',page:pg,rows:0});}" &
               "return JSON.stringify({phase:'rows',page:pg});}" &
               "var fp=pg+'#'+data+'#';if(t){var rows2=t.querySelectorAll('tbody tr');" &
               "for(var i=0;i<rows2.length;i++){if(!rows2[i].classList.contains('no-records-found')){fp+=(rows2[i].innerText||'').replace(/\s+/g,' ').trim().substring(0,120);break;}}}" &
               "if(" & jsPrev & "!==''&&fp===" & jsPrev & "){return JSON.stringify({phase:'fp',page:pg});}" &
               "return JSON.stringify({phase:'ok',fp:fp,page:pg,rows:data});}catch(e){return JSON.stringify({phase:'error',msg:e.message});}})()"
    End Function

    ''' <summary>
    ''' 一句话：用独立的 JS 探测返回列表快照指纹（"页码#行数#首行文本截断"）；失败或未加载返回空串。
    ''' </summary>
    Private Function ReadListFingerprint(tableSelector As String, containerSelector As String) As String
        Try
            ' Target 0 and an empty baseline disable the page and fp phases, so only skeleton,
            ' rows, ok or error can come back. Each probe gets 3000 ms.
            Dim raw = ExecuteScript(BuildListStatusJs(containerSelector, tableSelector, 0, ""), Nothing, 3000, False)
            If String.IsNullOrEmpty(raw) Then Return ""
            Dim jo As JObject = JObject.Parse(raw)
            Dim phase = If(jo("phase") IsNot Nothing, jo("phase").ToString(), "")
            If phase = "ok" Then Return If(jo("fp") IsNot Nothing, jo("fp").ToString(), "")
            ' A table with no rows yet still yields a usable fingerprint here. Skeleton and error
            ' phases fall through to the empty result.
            If phase = "rows" Then
                ' 表格暂无行时返回"页码#0#"作兜底
                Dim pg = If(jo("page") IsNot Nothing, jo("page").ToString(), "0")
                ' Page 3 with no rows gives "3#0#", the same shape the probe returns for an empty
                ' table it judges ready.
                Return pg & "#0#"
            End If
        Catch
        End Try
        ' Parse failures and script exceptions are swallowed, so callers only ever see "" for any
        ' non-fingerprint outcome.
        Return ""
    End Function

    ''' <summary>
    ''' 一句话：轮询等待列表数据加载完成（骨架屏/dataTables_processing 隐藏 → 页码命中 → 表格有行 → 若提供基线则指纹 ≠ 基线），替代粗糙的固定秒数 Sleep。
    ''' </summary>
    Public Function WaitListReady(Optional targetPage As Integer = 0, _
                                  Optional containerSelector As String = ".fixed-table-pagination", _
                                  Optional tableSelector As String = "table[id][style]", _
                                  Optional timeoutSeconds As Single = 20, _
                                  Optional idleTimeMS As Integer = 600, _
                                  Optional requireChangeFrom As String = "") As Boolean Implements ICDPWebSocket.WaitListReady
        Try
            ' A zero or negative timeout falls back to 20 s; 20 s becomes a budget of 20000 ms.
            If timeoutSeconds <= 0 Then timeoutSeconds = 20
            Dim budgetMs As Long = CLng(timeoutSeconds * 1000)

            ' The method reconnects before probing. If no port was recorded (_currentPort is 0),
            ' 9222 is used; a failed connect returns False with the reason in _pubInfo.
            If Not IsConnectedAlive("") Then
                Dim port As Integer = If(_currentPort = 0, 9222, _currentPort)
                If Not Connect(True, port, 0) Then _pubInfo = "WaitListReady: 连接失败" : Return False
            End If

            ' 先等待网络空闲（消除 AJAX 尾差，最多占总时长 60%），再进行 DOM 状态轮询
            Dim idleBudgetMs As Long = CLng(budgetMs * 0.6)
            ' The idle wait gets 60% of the budget, converted back to seconds; 20000 ms gives 12
            ' s, with idleTimeMS as the quiet period and 150 as the third argument. A failed idle
            ' wait is only logged, and the DOM probe still decides the result.
            Dim idleOk = WaitForNetworkIdle(CSng(idleBudgetMs / 1000.0), idleTimeMS, 150)
            If Not idleOk Then DebugLog("WaitListReady: 网络空闲未达成，转入DOM校验兜底")

            ' The script is built once because its inputs do not change between polls.
            Dim js = BuildListStatusJs(containerSelector, tableSelector, targetPage, requireChangeFrom)
            ' The polling deadline is measured from this stopwatch, which starts after the idle
            ' wait, not from method entry.
            Dim sw = Stopwatch.StartNew()
            Dim remainMs As Long = budgetMs - sw.ElapsedMilliseconds
            Dim lastPhase = ""
            ' Counts consecutive probes that returned nothing, bad JSON or phase 'error'. Any
            ' other non-ok phase resets it, so only 15 failures in a row abort the wait.
            Dim transientFailCount As Integer = 0
            Do
                ' Connection loss is checked on every pass, so a dropped socket ends the wait at
                ' once instead of burning the whole timeout.
                If Not IsConnected("") Then _pubInfo = "WaitListReady: 连接断开" : Return False
                Dim raw As String = ""
                Try
                    ' A probe that throws is treated like an empty result and counted as a
                    ' transient failure, not raised.
                    raw = ExecuteScript(js, Nothing, 3000, False)
                Catch
                    raw = ""
                End Try
                Dim jo As JObject = Nothing
                If Not String.IsNullOrEmpty(raw) Then
                    Try
                        jo = JObject.Parse(raw)
                    Catch
                        jo = Nothing
                    End Try
                End If
                If jo IsNot Nothing Then
                    Dim phase = If(jo("phase") IsNot Nothing, jo("phase").ToString(), "")
                    ' On ok, the fingerprint is kept for LastListFingerprint, and _pubInfo reports
                    ' page and rows, showing "?" for either field the probe omitted.
                    If phase = "ok" Then
                        _lastListFingerprint = If(jo("fp") IsNot Nothing, jo("fp").ToString(), "")
                        _pubInfo = $"WaitListReady ok page={If(jo("page") IsNot Nothing, jo("page").ToString(), "?")} rows={If(jo("rows") IsNot Nothing, jo("rows").ToString(), "?")}"
                        Return True
                    ElseIf phase = "error" Then
                        ' Error phases count toward the 15-failure limit but do not change
                        ' lastPhase, so the timeout message still shows the last real waiting
                        ' phase.
                        transientFailCount += 1
                        If transientFailCount >= 15 Then
                            _pubInfo = "WaitListReady: 探测脚本连续异常"
                            Return False
                        End If
                    Else
                        ' Skeleton, page, rows and fp all mean the page is still working. They
                        ' reset the failure count, and only a change of phase is logged, which
                        ' keeps the log to one line per transition.
                        transientFailCount = 0
                        If phase <> lastPhase Then
                            lastPhase = phase
                            DebugLog($"WaitListReady: 等待中 phase={phase}")
                        End If
                    End If
                Else
                    transientFailCount += 1
                    If transientFailCount >= 15 Then
                        _pubInfo = "WaitListReady: 探测无有效返回"
                        Return False
                    End If
                End If
                ' The deadline is checked after each probe result is handled, so a probe that
                ' reports ok just at the limit still returns True.
                If sw.ElapsedMilliseconds >= remainMs Then
                    _pubInfo = $"WaitListReady: 超时({timeoutSeconds}s) 最后阶段={lastPhase}"
                    Return False
                End If
                ' Fixed 150 ms gap between probes, plus up to 3000 ms per script call.
                Thread.Sleep(150)
            Loop
        Catch ex As Exception
            ' Any unexpected exception ends the wait as False and records its message in both the
            ' log and _pubInfo.
            DebugLog($"WaitListReady 异常: {ex.Message}")
            _pubInfo = "WaitListReady: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Holds the fingerprint from the last WaitListReady that reached ok. After a page change, pass
    ''' it as requireChangeFrom so a stale table reports 'fp' instead of ok.
    ''' </summary>
    Public ReadOnly Property LastListFingerprint As String Implements ICDPWebSocket.LastListFingerprint
        Get
            Return _lastListFingerprint
        End Get
    End Property

    ''' <summary>
    ''' 解析场景参数，支持多种输入格式
    ''' </summary>
    ''' <param name="scene">场景参数：枚举、数字、字符串名称</param>
    ''' <returns>解析后的场景枚举值</returns>
    ''' <exception cref="ArgumentException">无效的场景参数时抛出</exception>
    Private Function ParseSceneParameter(scene As Object) As ws
        ' Accepted forms, in order: a ws value, a string (name, suffixed name, alias), or an
        ' Integer/Short/Byte/Long that is a defined value. Anything else throws.
        If scene Is Nothing Then
            Throw New ArgumentNullException(NameOf(scene), "场景参数不能为空")
        End If

        ' 如果已经是枚举类型，直接返回
        If TypeOf scene Is ws Then
            Return DirectCast(scene, ws)
        End If

        ' 如果是字符串
        If TypeOf scene Is String Then
            ' Trimming lets " rows " match; the name lookup below ignores case.
            Dim sceneStr As String = DirectCast(scene, String).Trim()

            ' 尝试直接解析枚举名称
            Dim result As ws
            ' Enum.TryParse also accepts numeric strings, so "3" can succeed here as well as a
            ' member name.
            If [Enum].TryParse(sceneStr, True, result) Then
                Return result
            End If

            ' 尝试解析带数字后缀的版本（如 "SkeletonHide_0"）
            Dim baseName As String = Regex.Replace(sceneStr, "_\d+$", "")
            If baseName <> sceneStr AndAlso [Enum].TryParse(baseName, True, result) Then
                Return result
            End If

            ' 尝试使用友好的别名
            Return MapFriendlyNameToEnum(sceneStr)
        End If

        ' 如果是数字
        If TypeOf scene Is Integer OrElse TypeOf scene Is Short OrElse TypeOf scene Is Byte OrElse TypeOf scene Is Long Then
            ' Convert.ToInt32 throws OverflowException for a Long outside Int32 range. An in-range
            ' number that is not defined in ws falls through to the ArgumentException below.
            Dim num As Integer = Convert.ToInt32(scene)
            If [Enum].IsDefined(GetType(ws), num) Then
                Return CType(num, ws)
            End If
        End If

        ' 无法解析，抛出异常
        Throw New ArgumentException(
            $"无效的场景参数 '{scene}'。请使用：" & vbCrLf &
            "  1. 枚举名称（如 'SkeletonHide_0'）" & vbCrLf &
            "  2. 友好名称（如 'skeleton', 'rows', 'text'）" & vbCrLf &
            "  3. 数字代码（0-6）" & vbCrLf &
            $"有效值为: {String.Join(", ", [Enum].GetNames(GetType(ws)))}"
        )
    End Function

    ''' <summary>
    ''' 映射友好的场景名称到枚举
    ''' </summary>
    ''' <param name="name">友好名称</param>
    ''' <returns>场景枚举值</returns>
    Private Function MapFriendlyNameToEnum(name As String) As ws
        ' 创建场景别名字典
        Dim sceneAliases As New Dictionary(Of String, ws)(StringComparer.OrdinalIgnoreCase) From {
            {"skeleton", ws.SkeletonHide_0},
            {"datatables", ws.DataTablesProcessingHide_1},
            {"processing", ws.DataTablesProcessingHide_1},
            {"ready", ws.DomReady_2},
            {"domready", ws.DomReady_2},
            {"rows", ws.ListRowGe_3},
            {"row", ws.ListRowGe_3},
            {"visible", ws.ElementVisible_4},
            {"element", ws.ElementVisible_4},
            {"text", ws.TextContains_5},
            {"contains", ws.TextContains_5},
            {"cols", ws.ListColGe_6},
            {"col", ws.ListColGe_6},
            {"columns", ws.ListColGe_6},
            {"js", ws.HandWriteJs_99},
            {"custom", ws.HandWriteJs_99},
            {"script", ws.HandWriteJs_99}
        }

        ' The table is rebuilt on every call and compares with OrdinalIgnoreCase, so "ROWS" and
        ' "rows" give the same value. Several aliases intentionally map to one scene.
        If sceneAliases.ContainsKey(name) Then
            Return sceneAliases(name)
        End If

        Throw New ArgumentException(
            $"未知的场景别名 '{name}'。请使用：skeleton, rows, text, js 等（不区分大小写）"
        )
    End Function


    ''' <summary>
    ''' 一句话：导航到指定 URL；当前页面（No=1）：window.location.href 方式；新开标签页（No 为其他值）：window.open；执行后重置当前框架为主文档并清空 jQuery 就绪缓存，最后等待网络空闲
    ''' </summary>
    ''' <param name="url">目标 URL</param>
    ''' <param name="timeoutSeconds">等待页面加载完成的最长秒数，默认 30 秒</param>
    ''' <param name="No">1:当前页面   2:新开页面</param>
    ''' <param name="No仅完整网址_当前页面1新开页面2"></param>
    ''' <returns>加载完成返回 True，超时或异常返回 False</returns>
    Public Function Navigate(url As String, Optional timeoutSeconds As Single = 30, Optional No As Integer = 1, Optional No仅完整网址_当前页面1新开页面2 As String = "") As Boolean Implements ICDPWebSocket.Navigate
        Try
            ' Reconnects on _port before running the navigation script; a failed connect returns
            ' False without logging.
            If Not IsConnectedTrue("") Then
                If Not Connect(True, _port, 0) Then Return False
            End If

            Dim navScript As String
            ' No = 1 assigns location.href in the current tab; any other value opens a new tab
            ' through window.open. The trailing 'ok' makes the script's result a plain string
            ' rather than the window object that window.open returns.
            If No = 1 Then
                navScript = $"window.location.href = {JsonConvert.ToString(url)}"
            Else
                navScript = $"window.open({JsonConvert.ToString(url)}, '_blank'); 'ok';"
            End If
            ExecuteScript(navScript, Nothing, 15000, False)
            ' The old document is gone after navigation, so the stored frame selector, frame info
            ' and _jqueryOkKey are cleared so they are not reused against the new page.
            _currentFrameSelector = ""
            _currentFrameInfo = ""
            _jqueryOkKey = Nothing
            ' Success is decided only by the network going idle (300 ms quiet, 100 ms polling)
            ' within the timeout; the navigation script's own result is not checked.
            Return WaitForNetworkIdle(timeoutSeconds, 300, 100)
        Catch ex As Exception
            DebugLog($"导航异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 一句话流程解释：模拟 Selenium 的 Get 方法，请求 URL 并等待页面加载（先切换到文档 + 调用 Navigate）
    ''' </summary>
    ''' <param name="url">目标 URL</param>
    ''' <param name="模拟selenium的Get2加载网址"></param>
    ''' <returns>页面加载完成返回 True，失败返回 False</returns>
    Public Function Get2(url As String, Optional 模拟selenium的Get2加载网址 As String = "") As Boolean Implements ICDPWebSocket.Get2
        ' Switches to the top document first so the location change applies to the main page, then
        ' navigates in the current tab with the 30 s default.
        SwitchToDocument()
        Return Navigate(url)
    End Function

    ''' <summary>
    ''' 一句话：获取当前页面 URL；执行 window.location.href 并返回 URL 解码后的地址，中文等字符正常显示
    ''' </summary>
    ''' <returns>URL 解码后的当前页面地址，供 Navigate 使用时保留中文字符</returns>
    Public Function Url() As String Implements ICDPWebSocket.Url
        ' Percent-escapes in the reported address are decoded, so %20 becomes a space and encoded
        ' non-ASCII text shows as characters. An empty result is returned unchanged.
        Dim result = ExecuteScript("window.location.href", Nothing, 15000, False)
        If (Not String.IsNullOrEmpty(result)) Then Return WebUtility.UrlDecode(result)
        Return result
    End Function

    ''' <summary>
    ''' 一句话流程解释：获取所有匹配的 URL 列表
    ''' </summary>
    ''' <returns>URL 列表</returns>
    Public Function Urls() As Object Implements ICDPWebSocket.Urls
        ' 获取所有匹配的 URL 列表
        Urls = GetList(4, Nothing, "page", False, 9222, 0, Nothing)
    End Function

    ''' <summary>
    ''' 一句话流程解释：获取当前页面标题，请求 document.title
    ''' </summary>
    ''' <returns>页面标题</returns>
    Public Function Title() As String Implements ICDPWebSocket.Title
        ' Returns document.title as ExecuteScript reports it, with no connection check or
        ' exception handling.
        Return ExecuteScript("document.title", Nothing, 15000, False)
    End Function

    ''' <summary>
    ''' 一句话流程解释：获取所有匹配的标题列表
    ''' </summary>
    ''' <returns>标题列表</returns>
    Public Function Titles() As Object Implements ICDPWebSocket.Titles
        ' 获取所有匹配的标题列表
        Titles = GetList(5, Nothing, "page", False, 9222, 0, Nothing)
    End Function

    ''' <summary>
    ''' 一句话流程解释：重新加载当前页面（location.reload），可选是否忽略缓存（ignoreCache=true），执行后重置框架状态并清空 jQuery 就绪缓存，等待 DOM 准备好
    ''' </summary>
    ''' <param name="ignoreCache">是否忽略缓存强制重载，默认 False</param>
    ''' <returns>重载并等待 DOM 就绪完成返回 True，校验超时或异常返回 False</returns>
    Public Function Reload(Optional ignoreCache As Boolean = False) As Boolean Implements ICDPWebSocket.Reload
        Try
            Dim reloadScript As String
            If ignoreCache Then
                ' ignoreCache only chooses whether true is passed to location.reload.
                reloadScript = $"window.location.reload(true)"
            Else
                reloadScript = $"window.location.reload()"
            End If
            ExecuteScript(reloadScript, Nothing, 15000, False)
            ' Cleared for the same reason as in Navigate: the reload replaces the document.
            _currentFrameSelector = ""
            _currentFrameInfo = ""
            _jqueryOkKey = Nothing
            ' Unlike Navigate, readiness here is judged by the DomReady_2 scene through WaitAsync,
            ' not by network idle.
            Return WaitAsync(ws.DomReady_2, "", 30, 200, 200, False, "")
        Catch ex As Exception
            DebugLog($"重载异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 一句话流程解释：模拟浏览器的后退按钮，执行 window.history.back（历史后退一步），可选等待页面导航完成（wait=True 时等待网络空闲）
    ''' </summary>
    ''' <param name="wait">是否等待页面后退导航完成，默认 False</param>
    ''' <returns>后退操作执行成功返回 True，失败返回 False</returns>
    Public Function GoBack(Optional wait As Boolean = False) As Boolean Implements ICDPWebSocket.GoBack
        ' Appending "; true" makes the script evaluate to "true" whenever history.back() runs
        ' without throwing, and that string is what the method compares. The optional idle wait's
        ' result is ignored.
        Dim result = ExecuteScript("window.history.back(); true", Nothing, 15000, False)
        If wait Then WaitForNetworkIdle(30, 300, 100)
        Return result = "true"
    End Function

    ''' <summary>
    ''' 一句话流程解释：模拟浏览器的前进按钮，执行 window.history.forward（历史前进一步），可选等待页面导航完成
    ''' </summary>
    ''' <param name="wait">是否等待页面前进导航完成，默认 False</param>
    ''' <returns>前进操作执行成功返回 True，失败返回 False</returns>
    Public Function GoForward(Optional wait As Boolean = False) As Boolean Implements ICDPWebSocket.GoForward
        ' Mirrors GoBack: success means the forward call did not throw, and the optional wait does
        ' not affect the result.
        Dim result = ExecuteScript("window.history.forward(); true", Nothing, 15000, False)
        If wait Then WaitForNetworkIdle(30, 300, 100)
        Return result = "true"
    End Function

    ''' <summary>
    ''' 一句话流程解释：一句话：模拟点击元素；页面上执行 element.click() 与 focus()，触发点击并设为焦点；可选等待页面响应（当前框架不清空），返回找到的元素对象供链式操作
    ''' </summary>
    ''' <param name="selector">元素选择器</param>
    ''' <param name="wait">是否等待页面响应完成，默认 False</param>
    ''' <returns>点击成功返回找到的 IWebElement，失败或未找到元素返回 Nothing</returns>
    Public Function ClickElement(selector As String, Optional wait As Boolean = False) As IWebElement Implements ICDPWebSocket.ClickElement
        Try
            Dim jsSelector = JsonConvert.ToString(selector)
            ' Clicks and then focuses only the first match. When nothing matches, the script
            ' returns false, but the method still goes on to look the element up.
            Dim clickScript = $"(function(){{ var el = document.querySelector({jsSelector}); if (el) {{ el.click(); el.focus(); return true; }} return false; }})()"
            ExecuteScript(clickScript, Nothing, 15000, False)
            ' The wait happens before the lookup, so a click that changes the page is searched for
            ' in the resulting document.
            If wait Then WaitForNetworkIdle(30, 300, 100)
            ' The element is queried again after the click, so the returned object reflects the
            ' DOM at that moment, or Nothing if the selector no longer matches.
            Return FindElementByCss(selector, "", 0, 1, 2, "", 0, 0, "and或or", "", "")
        Catch ex As Exception
            DebugLog($"点击元素异常: {ex.Message}")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' 点击侧边栏指定标题
    ''' </summary>
    ''' <param name="title">要点击的标题文本（完全匹配），默认为"报关数据查询"</param>
    ''' <returns>成功返回点击后的元素对象，失败或未找到元素返回 Nothing</returns>
    Public Function ClickTitleSidebar(Optional title As String = "报关数据查询") As IWebElement Implements ICDPWebSocket.ClickTitleSidebar
        Try
            ' "31" goes to FindElementByCss as the base selector, with title as the search text.
            ' If nothing is found, the Click call on Nothing throws, and the catch turns that into
            ' Nothing.
            Dim header = FindElementByCss("31", title, 0, 1, 2, "", 0, 0, "and或or", "", "")
            Return header.Click(True)
        Catch ex As Exception
            DebugLog($"ClickTitleSidebar异常: {ex.Message}")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' 点击顶部标签栏中指定标题的头部元素
    ''' </summary>
    ''' <param name="title">要点击的标题文本（完全匹配），默认为"报关数据查询"</param>
    ''' <returns>成功返回点击后的元素对象，失败或未找到元素返回 Nothing</returns>
    Public Function ClickTitleTopbar(Optional title As String = "报关数据查询") As IWebElement Implements ICDPWebSocket.ClickTitleTopbar
        Try
            ' Same as ClickTitleSidebar but with "32" as the base selector.
            Dim header = FindElementByCss("32", title, 0, 1, 2, "", 0, 0, "and或or", "", "")
            Return header.Click(True)
        Catch ex As Exception
            DebugLog($"ClickTitleTopbar异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 一句话流程解释：默认直接设置元素的 value 属性并触发 change/input 事件，通知 Vue/React 等前端框架数据已变更；也可改为逐字模拟键盘输入，提升页面兼容性
    ''' </summary>
    ''' <param name="selector">元素选择器</param>
    ''' <param name="value">要设置的值</param>
    ''' <param name="IsSendkeys">是否使用逐字输入;默认FALSE直接输入</param>
    ''' <returns>返回找到的元素对象，异常返回 Nothing</returns>
    Public Function SetElementValue(selector As String, value As String, Optional IsSendkeys As Boolean = False) As IWebElement Implements ICDPWebSocket.SetElementValue
        Dim result As String
        Try
            ' Direct mode writes .value and then dispatches bubbling change followed by input. A
            ' missing element makes the script return false, but the lookup below still runs.
            If IsSendkeys = False Then
                Dim jsValue = JsonConvert.ToString(value)
                Dim jsSelector = JsonConvert.ToString(selector)
                Dim setScript = $"(function(){{ var el = document.querySelector({jsSelector}); if (!el) return false; el.value = {jsValue}; if (el.dispatchEvent) {{ el.dispatchEvent(new Event('change', {{ bubbles: true }})); el.dispatchEvent(new Event('input', {{ bubbles: true }})); }} return true; }})()"
                result = ExecuteScript(setScript, Nothing, 15000, False)
            Else
                ' Typing mode goes through the selector overload of SendKeys with a 5 ms delay and
                ' wait set to True.
                SendKeys(selector, value, 5, True)
                result = "true"
            End If
            ' Returns a fresh lookup of the selector whichever mode was used.
            Return FindElementByCss(selector, "", 0, 1, 2, "", 0, 0, "and或or", "", "")
        Catch ex As Exception
            DebugLog($"设置元素值异常: {ex.Message}")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' 一句话流程解释：向当前获取焦点的元素模拟真实键盘逐字输入文本（每字符间隔 delayMs 毫秒）；若 wait=True 则等待页面响应完成；返回找到的元素对象供链式操作支持在不同场景中使用。
    ''' </summary>
    ''' <param name="text">要输入的文本</param>
    ''' <param name="delayMs">每个字符之间的延迟毫秒数，默认为5</param>
    ''' <param name="wait">是否等待页面响应完成，默认 False</param>
    ''' <returns>返回找到的元素对象，失败返回 Nothing</returns>
    Public Function SendKeys(text As String, Optional delayMs As Integer = 5, Optional wait As Boolean = False) As IWebElement Implements ICDPWebSocket.SendKeys
        ' Passes Nothing rather than the other overload's "当前" default, leaving the choice of
        ' element to NormalizeSelector.
        Return SendKeys(Nothing, text, delayMs, wait)
    End Function

    ''' <summary>
    ''' 一句话：对指定选择器的元素模拟键盘逐字输入文本，内部转调 FindElementByCss(selector).SendKeys 执行输入，支持 wait 自动同步，返回找到的元素对象供链式操作。
    ''' </summary>
    ''' <param name="selector">元素选择器</param>
    ''' <param name="text">要输入的文本</param>
    ''' <param name="delayMs">每个字符之间的延迟毫秒数，默认为5</param>
    ''' <param name="wait">是否等待页面响应完成，默认 False</param>
    ''' <returns>返回找到的元素对象，失败返回 Nothing</returns>
    Public Function SendKeys(Optional selector As String = "当前", Optional text As String = "", Optional delayMs As Integer = 5, Optional wait As Boolean = False) As IWebElement Implements ICDPWebSocket.SendKeys
        Try
            ' The normalized selector is also put in _pubInfo so callers can see which selector
            ' was used. An empty result, or any exception (including no element found), returns
            ' Nothing without logging.
            Dim defaultSelector = NormalizeSelector(selector, "")
            _pubInfo = defaultSelector
            If String.IsNullOrEmpty(defaultSelector) Then
                Return Nothing
            End If
            Return FindElementByCss(defaultSelector, "", 0, 1, 2, "", 0, 0, "and或or", "", "").SendKeys(text, delayMs, wait, True)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' 一句话流程解释：清空指定（默认当前获取焦点）元素的文本；若 wait=True 则等待页面响应完成；返回找到的元素对象供链式操作支持在不同场景中使用。
    ''' </summary>
    ''' <param name="wait">是否等待页面响应完成，默认 False</param>
    ''' <returns>返回找到的元素对象，失败返回 Nothing</returns>
    Public Function SendKeysClear(Optional selector As String = "当前", Optional wait As Boolean = False) As IWebElement Implements ICDPWebSocket.SendKeysClear
        Try
            ' Same normalization and _pubInfo reporting as SendKeys; the clearing itself is done
            ' by the found element's SendKeysClear.
            Dim defaultSelector = NormalizeSelector(selector, "")
            _pubInfo = defaultSelector
            If String.IsNullOrEmpty(defaultSelector) Then
                Return Nothing
            End If
            Return FindElementByCss(defaultSelector, "", 0, 1, 2, "", 0, 0, "and或or", "", "").SendKeysClear(wait)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetSelectedText(Optional 基本只能获取焦点元素的选择文本 As String = "") As String Implements ICDPWebSocket.GetSelectedText
        Try
            ' Reconnects through ConnectCurrent but does not check whether that succeeded; a dead
            ' connection surfaces as an exception and an empty result.
            If Not IsConnected("") Then
                ConnectCurrent(False)
            End If

            ' Checks the focused input or textarea first, because selections inside form fields
            ' are read from selectionStart/selectionEnd on the value, not from
            ' window.getSelection. Contenteditable elements are skipped here and handled by the
            ' second script.
            Dim inputResult = ExecuteScript("(function(){ 
                            var inputs = document.querySelectorAll('input, textarea, [contenteditable]'); 
                            for (var i = 0; i < inputs.length; i++) {
                                var input = inputs[i];
                                if (input === document.activeElement && !input.isContentEditable) {
                                    return input.value.substring(input.selectionStart, input.selectionEnd);
                                }
                            }
                            return '';
                        })()", Nothing, 15000, False)

            ' A non-empty field selection wins and is trimmed. Otherwise the page selection is
            ' read, and a collapsed (caret-only) selection gives ''.
            If Not String.IsNullOrEmpty(inputResult) Then
                Return inputResult.Trim()
            End If

            Dim result = ExecuteScript("(function(){ 
                            var sel = window.getSelection();
                            return sel && !sel.isCollapsed ? sel.toString().trim() : '';
                        })()", Nothing, 15000, False)

            Return result
        Catch ex As Exception
            DebugLog($"GetSelectedText异常: {ex.Message}")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' 一句话流程解释：获取页面上指定元素的文本内容（textContent 或 innerText），适合提取可见文字信息
    ''' </summary>
    ''' <param name="selector">元素选择器</param>
    ''' <returns>文本内容，失败返回空字符串</returns>
    Public Function GetElementText(selector As String) As String Implements ICDPWebSocket.GetElementText
        Dim jsSelector = JsonConvert.ToString(selector)
        ' Reads only the first match. textContent is preferred and innerText is the fallback,
        ' trimmed; a missing element gives ''. Exceptions are not caught here.
        Dim script = $"(function(){{ var el = document.querySelector({jsSelector}); return el ? (el.textContent || el.innerText || '').trim() : ''; }})()"
        Return ExecuteScript(script, Nothing, 15000, False)
    End Function

    Public Function Text(baseSelector As String, Optional searchText As String = "", Optional index As Integer = -1,
                       Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, 'R及C是为行列11型服务
                       Optional mode As Integer = 0, Optional multi As String = "and或or",
                       Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "",
                       Optional index限制基础选择器 As String = "") As String Implements ICDPWebSocket.Text
        Try
            DebugLog($"查找单个元素: {baseSelector}")

            ' Reads the _connected field directly rather than probing the connection as other
            ' methods do.
            If _connected = False Then
                ConnectCurrent(False)
            End If

            Dim defaultSelector As String

            ' The final selector comes from GetDefaultSelector, which combines the base selector,
            ' search text, index, R, C, base2, mode and multi.
            defaultSelector = GetDefaultSelector(baseSelector, searchText, index, R, C, base2, mode, multi, "")

            ' Uses jQuery's $, so the page must have jQuery. val() is tried first and text() is
            ' used when it is empty, so an input gives its value and a div gives its text.
            Dim script = $"var ele=$(`{defaultSelector}`); return ele.val() || ele.text()"
            Return ExecuteScript(script, Nothing, 15000, False)
        Catch ex As Exception
            DebugLog($"GeText异常: {ex.Message}")
            Return ""
        End Try
    End Function

    Public Function CleanText(text As String,
                              Optional options As Integer = 7,
        Optional options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部 As String = "") As String Implements ICDPWebSocket.CleanText
        Try
            ' The default 7 applies bits 1, 2 and 4; 15 adds whitespace removal and 31 adds entity
            ' decoding.
            Return CleanTextCore(text, options)
        Catch ex As Exception
            DebugLog($"CleanText 异常: {ex.Message}")
            Return ""
        End Try
    End Function

    Friend Function CleanTextCore(text As String,
                                  Optional options As Integer = 7) As String
        Try
            ' Null and empty input both return an empty string before any flag is checked.
            If String.IsNullOrEmpty(text) Then
                Return String.Empty
            End If

            Dim result = text

            ' 第1位：去掉首尾空格（options=1, 0x1）
            If (options And 1) = 1 Then
                ' Trim runs before collapsing, so a trailing newline is removed outright instead
                ' of becoming a trailing space.
                result = result.Trim()
            End If

            ' 第2位：去掉连续多余空格和换行符变成单个空格（options=2, 0x2）
            If (options And 2) = 2 Then
                result = result.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
                ' One Replace pass only halves runs of spaces, so the loop repeats: four spaces
                ' become two, then one. Tabs are not collapsed here.
                While result.Contains("  ")
                    result = result.Replace("  ", " ")
                End While
            End If

            ' 第3位：去掉问号和零宽空格（options=4, 0x4）
            If (options And 4) = 4 Then
                ' Removes both ASCII '?' and full-width '？'. NBSP becomes a space only after the
                ' collapse step, so with bit 2 also set, a NBSP next to a space can leave a double
                ' space.
                result = result.Replace("?", "").Replace("？", "")
                result = result.Replace(ChrW(&H200B), "")  ' ZWSP：零宽空格 U+200B
                result = result.Replace(ChrW(&H200C), "")  ' ZWNJ：零宽非连接符 U+200C
                result = result.Replace(ChrW(&H200D), "")  ' ZWJ：零宽连接符 U+200D
                result = result.Replace(ChrW(&HFEFF), "")  ' BOM 字节序标记 U+FEFF
                result = result.Replace(ChrW(&HA0), " ")   ' NBSP：不间断空格转普通空格 U+00A0
            End If

            ' 第4位：去掉所有空格（options=8, 0x8）
            If (options And 8) = 8 Then
                ' Char.IsWhiteSpace also matches tabs, newlines and NBSP, so bit 8 removes every
                ' kind of whitespace, not just spaces.
                result = New String(result.Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
            End If

            ' 第5位：HTML实体字符转换（options=16, 0x10）
            If (options And 16) = 16 Then
                ' Entity decoding runs last, so "&nbsp;" still turns into a space even when bit 8
                ' is set. &amp; is decoded before &lt;, so "&amp;lt;" ends as "<".
                result = result.Replace("&nbsp;", " ") _
                           .Replace("&quot;", """") _
                           .Replace("&amp;", "&") _
                           .Replace("&lt;", "<") _
                           .Replace("&gt;", ">") _
                           .Replace("&#160;", " ")
            End If

            Return result
        Catch ex As Exception
            DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
            ' On an internal error the original text is returned untouched rather than a partly
            ' cleaned copy.
            Return text
        End Try
    End Function
    ''' <summary>
    ''' 获取页面上指定元素的 innerHTML
    ''' </summary>
    ''' <param name="selector">元素选择器</param>
    ''' <returns>HTML 内容，失败返回空字符串</returns>
    Public Function GetElementHtml(selector As String) As String Implements ICDPWebSocket.GetElementHtml
        Dim jsSelector = JsonConvert.ToString(selector)
        ' Returns innerHTML of the first match only; a missing element or empty content gives ''.
        Dim script = $"(function(){{ var el = document.querySelector({jsSelector}); return el ? el.innerHTML || '' : ''; }})()"
        Return ExecuteScript(script, Nothing, 15000, False)
    End Function
    Public Function GetElementAttribute(selector As String, attributeName As String) As String Implements ICDPWebSocket.GetElementAttribute
        Try
            ' An empty selector or attribute name returns '' before any script runs.
            If String.IsNullOrEmpty(selector) OrElse String.IsNullOrEmpty(attributeName) Then
                DebugLog("[WARN:GetElementAttribute] 执行失败，返回空字符串")
                Return ""
            End If

            ' For input, textarea and select, 'value' in any letter case reads the live .value
            ' property, because the value attribute only holds the initial markup value. Other
            ' attributes use getAttribute, and a missing attribute gives ''.
            Dim script = $"(function(){{ 
                                try {{ 
                                    var el = document.querySelector({JsonConvert.ToString(selector)}); 
                                    if (!el) return ''; 
                                    var attrName = {JsonConvert.ToString(attributeName)};
                                    if (attrName.toLowerCase() === 'value' && el.tagName) {{
                                        var tag = el.tagName.toLowerCase();
                                        if (tag === 'input' || tag === 'textarea' || tag === 'select') {{
                                            return el.value || '';
                                        }}
                                    }}
                                    var attr = el.getAttribute(attrName); 
                                    return attr || ''; 
                                }} catch(e) {{ 
                                    return ''; 
                                }}
                            }})()"

            Dim result As String = ExecuteScript(script, Nothing, 15000, False)
            ' Guards against ExecuteScript returning Nothing so callers always get a string.
            Return If(result Is Nothing, "", result)
        Catch ex As Exception
            DebugLog($"[WARN:GetElementAttribute] Catch块静默返回: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 获取元素的完整位置上下文信息（一句话流程解释）：
    ''' 该函数在 DOM 中查找指定选择器的第一个元素，
    ''' 返回包含其 index（在兄弟节点中的位置，从1开始）、标签名、父标签等位置信息的 JSON，
    ''' 用于 DOM 层级遍历、定位验证和坐标验证，
    ''' 返回格式：{"index":n,"indexOfType":m,"tagName":"...","totalSiblings":p,"sameTypeCount":q,"parentTag":"...","selector":"..."}
    ''' </summary>
    ''' <param name="selector">CSS选择器，定位目标元素</param>
    ''' <returns>JSON格式的位置上下文信息字符串，选择器为空或无返回时返回 "{}"</returns>
    Public Function GetElementIndexInfo(selector As String) As String Implements ICDPWebSocket.GetElementIndexInfo
        Try
            ' An empty selector returns "{}", the same text returned when the script gives nothing
            ' back.
            If String.IsNullOrEmpty(selector) Then
                Return "{}"
            End If

            Dim jsSelector = JsonConvert.ToString(selector)
            ' Positions are 1-based among element children only. For a parent with children [div,
            ' span, div] and the second div as target, the result is index 3, indexOfType 2,
            ' totalSiblings 3 and sameTypeCount 2. An element whose parent is not an element, such
            ' as html under the document, gets zeros and 'no_parent'.
            Dim script As String = $"
                            (function() {{
                                try {{
                                    var el = document.querySelector({jsSelector});
                                    if (!el) return JSON.stringify({{error:'element_not_found'}});
        
                                    if (!el.parentNode || el.parentNode.nodeType !== 1) {{
                                        return JSON.stringify({{
                                            index: 0,
                                            indexOfType: 0,
                                            tagName: el.tagName || '',
                                            totalSiblings: 0,
                                            sameTypeCount: 0,
                                            error: 'no_parent'
                                        }});
                                    }}
        
                                    var children = el.parentNode.children;
                                    var tagName = el.tagName;
                                    var totalSiblings = children.length;
                                    var index = 0;
                                    var indexOfType = 0;
                                    var sameTypeCount = 0;
        
                                    for (var i = 0; i < children.length; i++) {{
                                        if (children[i] === el) {{
                                            index = i + 1;  // 1-based
                                        }}
                                        if (children[i].tagName === tagName) {{
                                            sameTypeCount++;
                                            if (children[i] === el) {{
                                                indexOfType = sameTypeCount;  // 1-based
                                            }}
                                        }}
                                    }}
        
                                    return JSON.stringify({{
                                        index: index,
                                        indexOfType: indexOfType,
                                        tagName: tagName,
                                        totalSiblings: totalSiblings,
                                        sameTypeCount: sameTypeCount,
                                        parentTag: el.parentNode.tagName || '',
                                        selector: {jsSelector}
                                    }});
                                }} catch(e) {{
                                    return JSON.stringify({{error: e.message}});
                                }}
                            }})()"

            Dim result = ExecuteScript(script, Nothing, 15000, False)
            ' A missing element yields an error JSON, not "{}", because the script always returns
            ' a string.
            Return If(String.IsNullOrEmpty(result), "{}", result)
        Catch ex As Exception
            DebugLog($"GetElementIndex 异常: {ex.Message}")
            ' The exception text is inserted as the error field of a small JSON object.
            Return $"{{""error"":""{ex.Message}""}}"
        End Try
    End Function

    ''' <summary>
    ''' 获取当前 CSS 选择器对应元素在父元素中的索引位置（从1开始）
    ''' </summary>
    ''' <param name="selector">CSS 选择器字符串</param>
    ''' <returns>
    ''' 索引值（从 1 开始），若元素不存在或无父元素返回 0
    ''' </returns>
    ''' <remarks>
    ''' 返回的索引值适用于 nth-child 等伪类选择器，例如：nth-child(索引值)。
    ''' </remarks>
    Public Function GetElementIndex(selector As String) As Integer Implements ICDPWebSocket.GetElementIndex
        Try
            If String.IsNullOrEmpty(selector) Then
                Return 0
            End If

            Dim jsSelector = JsonConvert.ToString(selector)
            ' Uses jQuery instead of querySelector so extensions like :contains work; only the
            ' first match counts. Missing elements, element-less parents and script errors all
            ' give 0. A third child gives 3, which fits nth-child(3) because both count element
            ' children.
            Dim script = $"
                (function() {{
                    try {{
                        // 使用 jQuery 支持 :contains 伪类，取第一个匹配元素
                        var el = $({jsSelector})[0];
                        if (!el || !el.parentNode || el.parentNode.nodeType !== 1) return 0;
                        var children = el.parentNode.children;
                        if (!children || children.length === 0) return 0;
                        for (var i = 0; i < children.length; i++) {{
                            if (children[i] === el) return i + 1;  // 1-based index
                        }}
                        return 0;
                    }} catch(e) {{
                        return 0;
                    }}
                }})()"

            Dim result = ExecuteScript(script, Nothing, 15000, False)
            Dim index As Integer = 0
            ' A non-numeric or empty result leaves index at 0, so 0 always means "not located".
            Integer.TryParse(result, index)
            Return index
        Catch ex As Exception
            DebugLog($"GetElementIndex 异常: {ex.Message}")
            Return 0
        End Try
    End Function
End Class
End Namespace
