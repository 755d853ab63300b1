' Implements the frame listing, page health, native dialog, element lookup and visible-text parts
' of the CDP client, all built on the same connection. Most public methods reconnect once through
' ConnectCurrent if IsConnected reports no link. They then either run a JavaScript snippet or send
' a raw CDP command through SendCommandSync and turn the JSON reply into a plain string, Boolean,
' array or COM-friendly collection. CheckPageHealth runs its checks in a fixed order: socket
' check, context switch, in-page probe, frame-tree scan, then a CDP liveness probe. Each layer can
' return early through BuildHealthResult, so the first signal that matches decides the result.
' Failures never throw to the caller; each method returns an empty or neutral value and logs the
' message.
Option Strict On

Imports System
Imports System.Net.Http
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket

    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

#Region "私有：核心成员变量"

#End Region

#Region "公开：元素索引获取（ JS计算 优先）"

        ''' <summary>
        ''' Returns the 1-based position of the matched element among its parent's element children
        ''' that have the same tag name, like the CSS :nth-of-type count. 0 means no match, no
        ''' element parent, or a script failure.
        ''' </summary>
        Public Function GetElementIndexOfType(selector As String) As Integer Implements ICDPWebSocket.GetElementIndexOfType

            Try
                ' An empty or null selector returns 0 before any script runs, so callers cannot
                ' tell it apart from a selector that matches nothing.
                If String.IsNullOrEmpty(selector) Then Return 0

                ' JsonConvert.ToString wraps the selector in double quotes and escapes it, so it
                ' goes into the script as a JavaScript string literal and quotes inside the
                ' selector cannot break the code.
                Dim safeSelector As String = JsonConvert.ToString(selector)

                ' The doubled braces are String.Format escapes and {0} is the quoted selector.
                ' Example: parent children are div, span, div, and the target is the second div.
                ' The loop counts only DIV tags, 1 for the first and 2 for the target, so the
                ' script returns 2.
                Dim script As String = String.Format("
                        (function() {{
                            try {{
                                var el = document.querySelector({0});
                                if (!el || !el.parentNode || el.parentNode.nodeType !== 1) return 0;
                                var tagName = el.tagName;
                                if (!tagName) return 0;
                                var children = el.parentNode.children;
                                if (!children || children.length === 0) return 0;
                                var count = 0;
                                for (var i = 0; i < children.length; i++) {{
                                    if (children[i].tagName === tagName) {{
                                        count++;
                                        if (children[i] === el) return count;  // 1-based index
                                    }}
                                }}
                                return 0;
                            }} catch(e) {{
                                return 0;
                            }}
                        }})()", safeSelector)

                ' The script's numeric result comes back as text through ExecuteScript with a
                ' 15000 ms timeout.
                Dim result As String = ExecuteScript(script, Nothing, 15000, False)

                Dim index As Integer = 0
                ' TryParse leaves index at 0 when the text is empty or not an integer, so a failed
                ' evaluation reads as "not found" and does not raise an error.
                Integer.TryParse(result, index)
                Return index

            Catch ex As Exception
                DebugLog($"GetElementIndexOfType 异常:   {ex.Message}")
                Return 0
            End Try

        End Function

#End Region

#Region "公开：多Iframe操作（一次只支持1个Iframe）"

        ''' <summary>
        ''' Lists the iframe elements of the current document as a JSON array string, with their
        ''' HTML attributes read in the page. It does not use CDP frame ids; use GetFrameTree for
        ''' those. The result is "[]" on any failure.
        ''' </summary>
        Public Function GetFirstLevelFrames() As String Implements ICDPWebSocket.GetFirstLevelFrames
            Try
                ' 1. 检查连接
                If Not IsConnected("") Then ConnectCurrent(False)
                ' One reconnect attempt was made above; if the link is still down, the empty array
                ' is returned and no command is sent.
                If Not IsConnected("") Then Return "[]"

                ' 2. 简短的JS代码（只获取iframe，用最少信息）
                Dim jsCode As String = "
                                    (function() {
                                        var iframes = document.querySelectorAll('iframe');
                                        var result = [];
                                        for (var i = 0; i < iframes.length; i++) {
                                            var f = iframes[i];
                                            try {
                                                result.push({
                                                    index: i,
                                                    name: f.name || '',
                                                    id: f.id || '',
                                                    src: f.src || '',
                                                    title: f.title || '',
                                                    width: f.width || f.style.width || 'auto',
                                                    height: f.height || f.style.height || 'auto',
                                                    sandbox: f.sandbox ? Array.from(f.sandbox).join(' ') : '',
                                                    loading: f.loading || 'eager',
                                                    allow: f.allow || '',
                                                    referrerPolicy: f.referrerPolicy || '',
                                                    frameBorder: f.frameBorder || '0',
                                                    scrolling: f.scrolling || 'auto'
                                                });
                                            } catch(e) {
                                                result.push({index: i, error: e.message});
                                            }
                                        }
                                        return result;
                                    })()
        "

                ' 3. 执行
                Dim params As New JObject From {
            {"expression", jsCode.Trim()},
            {"returnByValue", True},
            {"awaitPromise", False},
            {"userGesture", False}
        }

                ' 4. 发送命令（用同步方法）
                Dim resp As JObject = SendCommandSync("Runtime.evaluate", params, EVALUATE_LONG_TIMEOUT_MS)

                ' SendCommandSync returning Nothing (timeout or no reply) is treated as no
                ' iframes, not as an error.
                If resp Is Nothing Then
                    DebugLog("获取iframe信息无响应")
                    Return "[]"
                End If

                ' 5. 检查异常
                Dim exception As JToken = resp.SelectToken("result.exceptionDetails")
                ' A thrown JavaScript error is reported by Runtime.evaluate as
                ' result.exceptionDetails, with its message in "text"; the log falls back to a
                ' generic message when "text" is missing.
                If exception IsNot Nothing Then
                    Dim errMsgToken As JToken = exception("text")
                    Dim errMsg As String = "未知错误"
                    If errMsgToken IsNot Nothing Then
                        errMsg = errMsgToken.ToString()
                    End If
                    DebugLog("获取iframe信息JS异常: " & errMsg)
                    Return "[]"
                End If

                ' 6. 获取结果
                Dim resultValue As JToken = resp.SelectToken("result.result.value")

                ' returnByValue makes CDP serialize the JS array into result.result.value, so its
                ' JSON text is returned as is. Indexes are 0-based document order from
                ' querySelectorAll, and an entry whose attribute read throws has only index and
                ' error.
                If resultValue IsNot Nothing AndAlso resultValue.Type <> JTokenType.Null Then
                    Dim jsonStr As String = resultValue.ToString()
                    Dim count As Integer = 0
                    ' The count is only for the log; a value that is not an array is still
                    ' returned but logged as 0.
                    If TypeOf (resultValue) Is JArray Then
                        count = CType(resultValue, JArray).Count
                    End If
                    DebugLog("获取到 " & count.ToString() & " 个iframe")
                    Return jsonStr
                End If

                ' Reached when the evaluation returned undefined or null.
                Return "[]"

            Catch ex As Exception
                ' Any exception, including one from SendCommandSync, gives the same empty array as
                ' "no iframes".
                DebugLog("获取iframe信息异常: " & ex.Message)
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' Returns only the direct child frames of the main frame from Page.getFrameTree as a JSON
        ''' array. Deeper nested frames are not included, and the main frame itself is not an entry.
        ''' </summary>
        Public Function GetFrameTree() As String Implements ICDPWebSocket.GetFrameTree

            Try
                ' Same reconnect-once rule as the other public calls; with no connection the
                ' result is "{}", not "[]".
                If Not IsConnected("") Then ConnectCurrent(False)
                If Not IsConnected("") Then Return "{}"

                ' SW_NO_RANGE_MAX is passed as the timeout for this call.
                Dim framesResp As JObject = SendCommandSync("Page.getFrameTree", New JObject(), SW_NO_RANGE_MAX)
                If framesResp Is Nothing Then
                    DebugLog("获取框架树无响应")
                    Return "{}"
                End If

                Dim frameTree As JToken = framesResp.SelectToken("result.frameTree")
                ' A reply with no frameTree gives "{}", while a tree with no childFrames gives
                ' "[]". Callers must handle both empty forms.
                If frameTree Is Nothing Then Return "{}"

                Dim childFrames As JToken = frameTree.SelectToken("childFrames")
                ' A page with no child frames has no childFrames key at all in the CDP reply,
                ' which lands here.
                If childFrames Is Nothing Then Return "[]"

                ' index is 1-based and counts only children that have a "frame" object, so skipped
                ' entries do not leave gaps.
                Dim firstLevelFrames As New JArray()
                Dim index As Integer = 0

                ' Each childFrames entry is itself a frame-tree node whose "frame" holds id,
                ' parentId, name, url and mimeType. Missing fields become empty strings.
                For Each child As JToken In childFrames
                    Dim framePart As JToken = child("frame")

                    If framePart IsNot Nothing Then
                        Dim frameId As String = ""
                        If framePart("id") IsNot Nothing Then
                            frameId = framePart("id").ToString()
                        End If

                        Dim parentId As String = ""
                        If framePart("parentId") IsNot Nothing Then
                            parentId = framePart("parentId").ToString()
                        End If

                        Dim frameName As String = ""
                        If framePart("name") IsNot Nothing Then
                            frameName = framePart("name").ToString()
                        End If

                        Dim frameUrl As String = ""
                        If framePart("url") IsNot Nothing Then
                            frameUrl = framePart("url").ToString()
                        End If

                        Dim mimeType As String = ""
                        If framePart("mimeType") IsNot Nothing Then
                            mimeType = framePart("mimeType").ToString()
                        End If

                        ' Incremented before the object is built, so the first frame gets 1.
                        ' Example: two valid children give indexes 1 and 2.
                        index += 1

                        Dim frameInfo As New JObject From {
                        {"index", index},
                        {"name", frameName},
                        {"url", frameUrl},
                        {"frameId", frameId},
                        {"parentId", parentId},
                        {"mimeType", mimeType}
                        }
                        firstLevelFrames.Add(frameInfo)
                    End If
                Next

                DebugLog("获取到 " & firstLevelFrames.Count.ToString() & " 个一级iframe")
                ' The JArray is serialized to indented JSON text.
                Return firstLevelFrames.ToString()

            Catch ex As Exception
                DebugLog("获取框架树异常: " & ex.Message)
                ' On exception the result is "[]", unlike the "{}" returned for no connection or
                ' no tree.
                Return "[]"
            End Try

        End Function


#End Region

#Region "公开：页面健康检查（V2 分层 schema，诊断/分支用，不做自动恢复）"

        ''' <summary>检查页面健康度，返回 V2 分层字典（诊断/分支用，不做自动恢复）</summary>
        ''' <returns>
        ''' <para>主码分层：0 健康 / 1 需重新登录 / 2 标签已关闭 / 3 页面无响应 / 4 连接或浏览器故障</para>
        ''' <para>body 字段：code + codeText（含数字与中文可读）/ state + stateText（ok/loading/login/closed/unresponsive/crash/neterror/connfail）</para>
        ''' <para>keys：code, codeText, codeLegend, state, stateText, stateLegend, url, isBusinessPage, readyState, detail</para>
        ''' </returns>
        Public Function CheckPageHealth() As DictionaryCOM.IDictionaryCOM Implements ICDPWebSocket.CheckPageHealth
            ' The defaults describe code 4 "connfail", so any path that returns without assigning
            ' reports a connection or browser fault. The exception handler also resets to these
            ' values.
            Dim healthCode As Integer = 4 ' 默认：连接或浏览器故障
            Dim healthState As String = "connfail"
            Dim healthUrl As String = ""
            Dim healthReady As String = ""
            Dim healthDetail As String = ""
            Try
                ' ==== 层1：WebSocket 连接状态 ====
                If Not IsConnected("") Then
                    ' 区分"标签被关" vs "浏览器不在了"（探测调试端口）
                    Dim swcode As Integer = SwAdoptLiveDebugPort(_port, True)
                    ' With the socket down, SwAdoptLiveDebugPort probes the debug port. A positive
                    ' result is classified as code 2 "closed", and zero or below keeps code 4
                    ' "connfail".
                    If swcode > 0 Then
                        healthCode = 2 : healthState = "closed"
                        healthDetail = "当前标签已被关闭（浏览器仍在运行），建议重开业务页（会话通常仍有效，可免重新登录）"
                    Else
                        healthDetail = "CDP连接已断开（浏览器可能已关闭或崩溃），建议重启浏览器并重新登录"
                    End If
                    ' url and readyState are still empty here because no page probe has run.
                    Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)
                End If

                ' ==== 层2：切回目标上下文 ====
                SwitchToDocument()

                ' ==== 层3：JS 探针 ====
                ' 单次 evaluate 同时返回 url + readyState + 登录/错误页迹象
                ' 登录判定：身份事实型（跨iframe/登录页变体通用，基于稳定#id，不依赖ng-*/登录页文案）
                ' neterror判定：检测元素 + textContent 兜底（兼容 chrome://dino 恐龙图和"可能暂时无法连接"错误页）
                Dim probe As String = "(function(){try{var topUrl='';try{topUrl=window.top.location.href;}catch(e){topUrl=location.href;}var r={url:topUrl,rs:document.readyState,login:false,neterror:false};var startDoc;try{startDoc=window.top.document;}catch(e){startDoc=document;}" &
                                "function scan(root,depth){try{" &
                                "if(root.body){var bc=root.body.className||'';if(bc.indexOf('neterror')>=0||root.querySelector('.interstitial-wrapper')){return 'neterror';}var tc=root.body.textContent||'';if(tc.length<500&&(tc.indexOf('可能暂时无法连接')>=0||tc.indexOf('ERR_')>=0)){return 'neterror';}}" &
                                "if(root.querySelector&&root.querySelector('#loginTypeTab,#cardLogin,#loginbutton,input#password[placeholder=""卡口令""]')){return 'login';}" &
                                "var fs=root.querySelectorAll('iframe');for(var i=0;i<fs.length;i++){if(depth<3&&fs[i].contentDocument){var result=scan(fs[i].contentDocument,depth+1);if(result)return result;}}}catch(e){}return null;};" &
                                "var scanResult=scan(startDoc,0);" &
                                "r.login=(scanResult==='login');r.neterror=(scanResult==='neterror');" &
                                "return JSON.stringify(r);}catch(e){return '{""url"":"""",""rs"":""error"",""login"":false,""neterror"":false}';}})()"

                ' The probe above returns one JSON string with the top URL, document.readyState
                ' and login/neterror flags. scan walks same-origin iframes up to depth 3 and
                ' checks neterror before login elements in each document. The first non-null
                ' finding ends the walk. Cross-origin frames have no contentDocument and are
                ' skipped. The 4000 ms timeout keeps a hung page from blocking the check for long.
                Dim resp As JObject = SendCommandSync("Runtime.evaluate", New JObject() From {
                {"expression", probe},
                {"returnByValue", True}
            }, 4000)

                ' A Nothing reply, or a reply whose value is null, skips this block and falls
                ' through to the CDP-channel probe below.
                If resp IsNot Nothing Then
                    Dim exDetail As JToken = resp.SelectToken("result.exceptionDetails")
                    ' Only a JS exception that escaped the probe's own try/catch shows up here,
                    ' and it is classified as code 3 "unresponsive".
                    If exDetail IsNot Nothing Then
                        healthCode = 3 : healthState = "unresponsive"
                        healthDetail = "页面JS执行异常，页面可能已假死，建议重载页面后复测"
                        Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)
                    End If

                    ' The probe returns a JSON string, not an object, so value is text that must
                    ' be parsed again.
                    Dim val As JToken = resp.SelectToken("result.result.value")
                    Dim probeStr As String = Nothing
                    If val IsNot Nothing AndAlso val.Type <> JTokenType.Null Then probeStr = val.ToString()

                    ' Without a probe string the code cannot tell a blank page from a dead
                    ' renderer, so it drops to the liveness layer.
                    If Not probeStr Is Nothing Then
                        ' A malformed string makes JObject.Parse throw, which the outer handler
                        ' reports as code 4.
                        Dim j As JObject = JObject.Parse(probeStr)
                        If j("url") IsNot Nothing Then healthUrl = j("url").ToString()
                        If j("rs") IsNot Nothing Then healthReady = j("rs").ToString()

                        ' The flags are compared as text, so only a JSON true counts; a missing
                        ' key or any other value reads as false.
                        Dim hasLoginEl As Boolean =
                    (j("login") IsNot Nothing) AndAlso (j("login").ToString().ToLower() = "true")
                        Dim hasNetError As Boolean =
                    (j("neterror") IsNot Nothing) AndAlso (j("neterror").ToString().ToLower() = "true")

                        ' 顶层url为chrome-error协议或为空 → 崩溃/错误页，不是登录
                        If healthUrl.StartsWith("chrome-error", StringComparison.OrdinalIgnoreCase) _
                        OrElse healthUrl = "" Then

                            ' An empty URL or a chrome-error URL is classified as crash before any
                            ' login check, so an error page is never reported as a login page. The
                            ' probe's own catch path also yields an empty URL and lands here.
                            healthCode = 3 : healthState = "crash"
                            healthDetail = "页面处于崩溃/错误页（chrome-error），建议重开页面；若会话仍有效可免重新登录"
                            Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)
                        End If

                        ' neterror 检测：检测元素 + textContent "可能暂时无法连接" 兜底（兼容 chrome://dino）
                        If hasNetError Then
                            ' A neterror found anywhere in the scanned documents wins over login
                            ' detection.
                            healthCode = 3 : healthState = "neterror"
                            healthDetail = "页面加载失败（网络连接错误），服务器可能封禁当前会话；实测：关标签重开无效，需完全退出重新登录"
                            Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)
                        End If

                        ' ==== 登录判定：顶层登录URL / iframe内登录URL / iframe内登录元素(#id) ====
                        ' 决策树：顶层登录URL → 当前处于登录页
                        '       顶层业务URL+iframe登录URL或登录元素 → 会话过期（导航回单独登录页）
                        '       顶层业务URL+iframe无登录 → 正常页
                        Dim topLoginUrl As String = healthUrl.ToLower()
                        ' SwIsLoginUrl is given the lowercased top URL, and each frame URL below
                        ' is lowercased the same way before testing.
                        Dim isTopLogin As Boolean = SwIsLoginUrl(topLoginUrl)
                        Dim frameTopUrl As String = ""  ' iframe内登录URL（isTopLogin为false时使用）

                        ' 步骤1：遍历Page.getFrameTree找登录URL（不论是否业务页）
                        If Not isTopLogin Then
                            ' The frame tree also covers cross-origin iframes that the JS probe
                            ' could not read, which is why login URLs are looked up here as well.
                            Dim treeResp As JObject = SendCommandSync("Page.getFrameTree", New JObject(), 3000)
                            If Not treeResp Is Nothing Then
                                Dim allUrls As New List(Of String)
                                ' CollectFrameUrls adds the main frame's URL first and then every
                                ' descendant, depth first.
                                CollectFrameUrls(treeResp.SelectToken("result.frameTree"), allUrls)
                                For Each u As String In allUrls
                                    Dim ul As String = u.ToLower()
                                    ' For each URL the login test runs before the chrome-error
                                    ' test. The loop stops at the first login URL, so a
                                    ' chrome-error frame listed after it is never examined.
                                    If SwIsLoginUrl(ul) Then frameTopUrl = u : Exit For
                                    ' iframe内为chrome-error（Chrome网络错误页）→ 按 neterror 处理
                                    If ul.Contains("chrome-error") Then
                                        healthCode = 3 : healthState = "neterror"
                                        healthDetail = "iframe内嵌Chrome网络错误页，服务器可能封禁当前会话；需完全退出重新登录"
                                        Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)
                                    End If
                                Next
                            End If
                        End If

                        ' 步骤2：登录判定（顶层登录 → 直接；否则iframe内登录 → 会话过期；无登录 → 业务/普通页）
                        If isTopLogin OrElse (Not isTopLogin AndAlso frameTopUrl <> "") OrElse hasLoginEl Then
                            ' Login is reported when any of three signals holds: a top-level login
                            ' URL, a login URL in any frame, or a login element found by the
                            ' probe. The detail text follows that same priority. Example: a
                            ' business top URL with a login-URL iframe gives code 1 with the
                            ' session-expired message.
                            healthCode = 1 : healthState = "login"
                            If isTopLogin Then
                                healthDetail = "当前处于顶层登录页（未登录或已登出），请执行登录流程"
                            ElseIf frameTopUrl <> "" Then
                                ' 强信号：iframe直接含登录URL页
                                healthDetail = "会话过期：业务页iframe内嵌登录页，不建议在嵌套内登录；建议导航回单独登录页重新登录后再进业务模块"
                            Else
                                ' 弱信号兜底：同域iframe内探测到登录元素
                                healthDetail = "会话过期（同域iframe内探测到登录元素），建议导航回单独登录页重新登录后再进业务模块"
                            End If
                            Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)
                        End If


                        ' ==== 连接正常 + 未探测到登录 ====
                        healthCode = 0
                        ' Only readyState "loading" counts as transient; "interactive" and
                        ' "complete" both count as ok. Code 0 is kept either way.
                        If healthReady = "loading" Then
                            healthState = "loading"
                            healthDetail = "页面加载中（导航瞬态属正常），稍候复测即可"
                        Else
                            healthState = "ok"
                        End If
                        ' The loading detail is kept as is; only the ok state gets a detail that
                        ' depends on whether IsSingleWindowURL accepts the URL.
                        If IsSingleWindowURL(healthUrl) Then
                            If healthState = "ok" Then healthDetail = "单一窗口业务页正常"
                        Else
                            If healthState = "ok" Then healthDetail = "页面正常，但非单一窗口业务页（URL仅供参考）"
                        End If
                        Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)
                    End If
                End If
                ' ==== 层4：JS无响应 → 探 CDP 通道 ====
                Dim cdpUp As Boolean
                ' With no target id, Browser.getVersion tests the browser-level channel; otherwise
                ' Target.getTargetInfo tests whether this tab's target still exists. Any reply at
                ' all counts as alive.
                If String.IsNullOrEmpty(_targetId) Then
                    cdpUp = (SendCommandSync("Browser.getVersion", New JObject(), 3000) IsNot Nothing)
                Else
                    cdpUp = (SendCommandSync("Target.getTargetInfo", New JObject From {{"targetId", _targetId}}, 3000) IsNot Nothing)
                End If
                ' The channel answers but the page script did not, so the page is classified as
                ' unresponsive, not as a dead connection.
                If cdpUp Then
                    ' CDP存活但页面JS无响应：核心是渲染进程假死，也可能是原生弹窗挡住
                    healthCode = 3 : healthState = "unresponsive"
                    healthDetail = "页面无响应（渲染进程崩溃或JS阻塞，也可能被原生弹窗挡住）。建议：先 HandleDialog True 关闭弹窗后复测；仍无响应则重开页面"
                Else
                    ' CDP也无响应：判断是浏览器挂了还是连接刚断
                    If Not IsConnected("") Then
                        ' The socket dropped during the check, so the default code 4 "connfail" is
                        ' kept and only the detail is set.
                        healthDetail = "检测过程中连接断开，建议重启浏览器并重新登录"
                    Else
                        ' 连接仍在但targetId没了 → 标签已关
                        healthCode = 2 : healthState = "closed"
                        healthDetail = "当前标签已被关闭，建议重开业务页（浏览器会话通常仍有效，或可免重新登录）"
                    End If
                End If

                ' Reached only after the liveness layer has set the final code, state and detail.
                Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)

            Catch ex As Exception
                DebugLog("CheckPageHealth 异常: " & ex.Message)
                ' Any exception in the layers above, including a parse failure of the probe JSON,
                ' is reported as code 4 with the exception message in detail.
                healthCode = 4 : healthState = "connfail"
                healthDetail = "健康检查内部异常: " & ex.Message
                Return BuildHealthResult(healthCode, healthState, healthUrl, healthReady, healthDetail)
            End Try
        End Function

        ''' <summary>组装CheckPageHealth的V2标准返回字典（含双码stateText/codeText）</summary>
        Private Function BuildHealthResult(ByVal healthCode As Integer, ByVal healthState As String, ByVal healthUrl As String, ByVal healthReady As String, ByVal healthDetail As String) As DictionaryCOM.IDictionaryCOM
            ' 生成双码：数字码（脚本用）+ 中文码（日志/人读）
            Dim codeText As String
            ' Maps each numeric code to a label with its number first; an unknown code such as 7
            ' becomes "7 未知", so the output always has a codeText.
            Select Case healthCode
                Case 0 : codeText = "0 健康"
                Case 1 : codeText = "1 需重新登录"
                Case 2 : codeText = "2 标签已关闭"
                Case 3 : codeText = "3 页面无响应"
                Case 4 : codeText = "4 连接或浏览器故障"
                Case Else : codeText = healthCode.ToString() & " 未知"
            End Select
            Dim stateText As String
            Select Case healthState
                Case "ok" : stateText = "ok 健康"
                Case "loading" : stateText = "loading 加载中"
                Case "login" : stateText = "login 需登录"
                Case "closed" : stateText = "closed 已关闭"
                Case "unresponsive" : stateText = "unresponsive 无响应"
                Case "crash" : stateText = "crash 崩溃"
                Case "neterror" : stateText = "neterror 网络连接错误"
                Case "connfail" : stateText = "connfail 连接故障"
                Case Else : stateText = healthState & " 未知"
            End Select
            ' 判断是否单一窗口业务页 → isBusinessPage 布尔指示
            Dim isBusiness As Boolean = False
            ' isBusinessPage is recomputed from the URL here, and any exception from
            ' IsSingleWindowURL is treated as false so the result dictionary is still built.
            If Not String.IsNullOrEmpty(healthUrl) Then
                Try
                    isBusiness = IsSingleWindowURL(healthUrl)
                Catch
                    isBusiness = False
                End Try
            End If
            ' 组装 JObject 再转换为 DictionaryCOM
            Dim jOut As New JObject From {
                {"code", healthCode},
                {"codeText", codeText},
                {"codeLegend", "0 健康 / 1 需重新登录 / 2 标签已关闭 / 3 页面无响应 / 4 连接或浏览器故障"},
                {"state", healthState},
                {"stateText", stateText},
                {"stateLegend", "ok 健康 / loading 加载中 / login 需登录 / closed 已关闭 / unresponsive 无响应 / crash 崩溃 / neterror 网络连接错误 / connfail 连接故障"},
                {"url", healthUrl},
                {"isBusinessPage", isBusiness},
                {"readyState", healthReady},
                {"detail", healthDetail}
            }
            ' Builds a JObject first and converts its JSON text with mJson.JsonToDictionaryCOM.
            ' The key set is the same on every path, and empty strings fill the fields that were
            ' not known.
            Return mJson.JsonToDictionaryCOM(jOut.ToString(), "")
        End Function

        ''' <summary>递归收集Page.getFrameTree中所有frame的url（用于登录页探测）</summary>
        Private Sub CollectFrameUrls(ByVal frameNode As JToken, ByVal urls As List(Of String))
            ' Guarding both arguments lets the recursion call itself on missing child nodes
            ' without checks at each call site.
            If frameNode Is Nothing OrElse urls Is Nothing Then Return
            Dim framePart As JToken = frameNode("frame")
            ' A node's own URL is added before its children's, giving pre-order. Example: main
            ' frame A with child B, which has child C, gives [A, B, C].
            If framePart IsNot Nothing AndAlso framePart("url") IsNot Nothing Then
                urls.Add(framePart("url").ToString())
            End If
            ' childFrames is absent on leaf nodes, which ends the recursion there.
            Dim childFrames As JToken = frameNode("childFrames")
            If childFrames IsNot Nothing Then
                For Each child As JToken In childFrames
                    CollectFrameUrls(child, urls)
                Next
            End If
        End Sub

#End Region

#Region "公开：弹窗/确认处理（Page.handleJavaScriptDialog，比\\n sendkeys 可靠）"

        ''' <summary>处理原生JS弹窗/确认框（window.alert/confirm/prompt）。在连接层处理，不依赖键盘焦点/竞态时机。</summary>
        ''' <param name="accept">True=确定/是（接受，含prompt输入promptText）；False=取消/否（拒绝）</param>
        ''' <param name="promptText">仅prompt弹窗接受时有效，作为输入值传入；alert/confirm忽略</param>
        ''' <returns>True=成功处理了一个弹窗；False=当前无弹窗或处理失败</returns>
        Public Function HandleDialog(Optional ByVal accept As Boolean = True, Optional ByVal promptText As String = "") As Boolean Implements ICDPWebSocket.HandleDialog
            Try
                ' Reconnects once; with no connection the method returns False without sending
                ' anything.
                If Not IsConnected("") Then ConnectCurrent(False)
                If Not IsConnected("") Then Return False

                ' accept maps directly to the CDP accept flag, so True presses OK and False
                ' presses Cancel.
                Dim params As New JObject From {{"accept", accept}}
                ' promptText is sent only when it is non-empty, so accepting a prompt with an
                ' empty string sends no promptText field.
                If Not String.IsNullOrEmpty(promptText) Then params("promptText") = promptText

                ' SW_NO_RANGE_MAX is used as the timeout for this command.
                Dim resp As JObject = SendCommandSync("Page.handleJavaScriptDialog", params, SW_NO_RANGE_MAX)
                If Not resp Is Nothing Then
                    DebugLog("HandleDialog 成功: accept=" & accept.ToString())
                    ' Success is judged only by a non-Nothing reply from SendCommandSync; the
                    ' reply body is not examined.
                    Return True
                End If
                DebugLog("HandleDialog 无响应（当前可能没有原生弹窗）")
                Return False

            Catch ex As Exception
                DebugLog("HandleDialog 异常: " & ex.Message)
                Return False
            End Try
        End Function

#End Region

#Region "公开：元素查询"

        ''' <summary>
        ''' Returns True when the selector matches at least one element. jQuery-style selectors are
        ''' evaluated with the page's $ and all others with document.querySelector.
        ''' </summary>
        Public Function ElementExists(selector As String) As Boolean Implements ICDPWebSocket.ElementExists

            Try
                If String.IsNullOrEmpty(selector) Then Return False

                ' IsJQuerySelector decides the branch. If the page has no $, the jQuery branch
                ' reports False and does not fall back to querySelector.
                If IsJQuerySelector(selector) Then
                    Dim script As String = $"(function(){{
                                            if (typeof $ === 'undefined') return false;
                                            return $({JsonConvert.ToString(selector)}).length > 0;
                                        }})()"
                    ' Both branches compare the ExecuteScript text to exactly "true", so any other
                    ' text, including an empty result on timeout, gives False.
                    Return (ExecuteScript(script, Nothing, 15000, False) = "true")
                Else
                    ' The double negation turns the element or null into a Boolean before it
                    ' crosses back as text.
                    Dim script As String = $"(function(){{ return !!document.querySelector({JsonConvert.ToString(selector)}); }})()"
                    Return (ExecuteScript(script, Nothing, 15000, False) = "true")
                End If

            Catch ex As Exception
                DebugLog($"ElementExists异常: {ex.Message}")
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Like ElementExists, but the matched element is kept as a remote object and wrapped in a
        ''' WebElement stored in LastFoundElement. Every failure path clears LastFoundElement, so a
        ''' stale element from an earlier call never remains.
        ''' </summary>
        Public Function ElementExistsForEle(ByVal selector As String, Optional ByVal 元素同步赋给变量LastFoundElement As String = "") As Boolean Implements ICDPWebSocket.ElementExistsForEle
            Try
                ' An empty selector clears the stored element before returning False.
                If String.IsNullOrEmpty(selector) Then
                    LastFoundElement = Nothing
                    Return False
                End If

                ' 检测选择器类型，生成对应的JS
                Dim jsFindScript As String
                ' With jQuery the first matched node $el[0] is returned, so both branches yield a
                ' single DOM element or null.
                Dim isJQuery As Boolean = IsJQuerySelector(selector)

                If isJQuery Then
                    jsFindScript = $"(function(){{
                                if (typeof $ === 'undefined') return null;
                                var $el = $({JsonConvert.ToString(selector)});
                                return $el.length > 0 ? $el[0] : null;
                            }})()"
                Else
                    jsFindScript = $"(function(){{ return document.querySelector({JsonConvert.ToString(selector)}); }})()"
                End If

                ' 执行脚本获取DOM对象
                Dim resp As JObject = ExecuteScriptWithResult(jsFindScript)

                ' 检查是否找到
                If resp Is Nothing Then
                    ' No reply from ExecuteScriptWithResult is treated as not found.
                    LastFoundElement = Nothing
                    Return False
                End If

                ' 使用统一解析函数提取 objectId
                Dim objectId As String = ExtractObjectIdFromResult(resp)

                ' A null result carries no objectId, which is how "no element" is detected here.
                If String.IsNullOrEmpty(objectId) Then
                    LastFoundElement = Nothing
                    Return False
                End If

                ' 创建 WebElement 对象
                Dim element As New WebElement(Me, objectId, selector)

                ' 同步到 LastFoundElement
                LastFoundElement = element
                ' The WebElement holds this connection, the remote objectId and the selector, so
                ' later element calls run against the same page object.
                Return True

            Catch ex As Exception
                DebugLog($"ElementExistsForEle异常: {ex.Message}")
                LastFoundElement = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns up to 1000 matched elements as HTML strings, each cut to 1000 characters plus
        ''' "...".
        ''' </summary>
        Public Function QuerySelectorAll(selector As String) As String() Implements ICDPWebSocket.QuerySelectorAll
            Try
                ' outerHTML is used when present, else innerHTML. The results are joined with
                ' "|||" so one string can carry the whole list back.
                Dim script As String = $"
                    (function(){{
                        var elements = document.querySelectorAll({JsonConvert.ToString(selector)});
                        var results = [];
                        for (var i = 0; i < elements.length && i < 1000; i++) {{
                            var html = elements[i].outerHTML || elements[i].innerHTML;
                            if (html.length > 1000) html = html.substring(0, 1000) + '...';
                            results.push(html);
                        }}
                        return results.join('|||');
                    }})()"

                Dim result As String = ExecuteScript(script, Nothing, 15000, False)
                ' An empty or failed evaluation gives an empty array, never Nothing.
                If String.IsNullOrEmpty(result) Then Return New String() {}
                ' RemoveEmptyEntries drops empty pieces, so elements whose HTML is empty do not
                ' show up as blank entries.
                Return result.Split(New String() {"|||"}, StringSplitOptions.RemoveEmptyEntries)

            Catch ex As Exception
                DebugLog($"查询元素异常: {ex.Message}")
                Return New String() {}
            End Try

        End Function

#End Region

#Region "公开：获取视图内所有可见文本"
        ''' <summary>
        ''' 获取当前可视区域内所有文本内容（可限定容器）
        ''' </summary>
        ''' <param name="containerSelector">限定容器CSS选择器（默认"body"，即整个文档）</param>
        ''' <param name="unique">是否去重，默认True</param>
        ''' <returns>ListCOM 列表 </returns>
        <ComVisible(True)>
        Public Function GetVisibleTexts(Optional ByVal containerSelector As String = "body", Optional unique As Boolean = True) As VelreDex.ListCOM.ListCOM Implements ICDPWebSocket.GetVisibleTexts
            ' Gathers the texts of the visible items found under the container by
            ' CollectVisibleTextsAndElements, returned in that method's order, with optional
            ' de-duplication.
            Try
                ' 1. 收集可见元素及其文本
                Dim sURLS As List(Of VisibleItem) = CollectVisibleTextsAndElements(containerSelector)
                ' 2. 新建一个待返回的结果表 ListCOM
                If sURLS Is Nothing OrElse sURLS.Count = 0 Then Return New VelreDex.ListCOM.ListCOM()
                Dim result As New VelreDex.ListCOM.ListCOM()
                ' Duplicates are compared with OrdinalIgnoreCase, so texts that differ only in
                ' letter case count as one, and the first spelling seen is kept.
                Dim uniqueTexts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' 3. 遍历结果取得 text 存入 ListCOM
                For Each item As VisibleItem In sURLS
                    Dim text As String = item.Text
                    ' Null, empty and whitespace-only texts are skipped in both modes.
                    If String.IsNullOrWhiteSpace(text) Then
                        Continue For
                    End If
                    ' 3.5 判断是否去重
                    If unique Then

                        ' HashSet.Add returns False for a text already seen, so only the first
                        ' occurrence is added. Example: "OK", "ok", "Cancel" gives ["OK",
                        ' "Cancel"].
                        If uniqueTexts.Add(text) Then
                            result.Add(text)
                        End If
                    Else
                        result.Add(text)
                    End If
                Next
                Return result
            Catch ex As Exception
                DebugLog($"GetVisibleTexts 异常: {ex.Message}")
                Return New VelreDex.ListCOM.ListCOM()
            End Try
        End Function
#End Region

    End Class

End Namespace
