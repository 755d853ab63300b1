' Drives Chromium-based browsers over the DevTools protocol, and also makes plain HTTP requests
' for this partial class. The debug-port helpers query the browser's local /json endpoints. They
' find which page target is focused, map a target id to its WebSocket URL, name the browser and
' check that the port answers. Form and table queries first turn jQuery-style selectors into plain
' CSS attribute selectors, by tagging elements in the live page. File upload, the in-page XHR and
' the direct HttpClient calls share the current connection, the frame selector, _httpClientLong
' and the _asyncTasks dictionary.
Imports System
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Threading
Imports System.Threading.Tasks
Imports WebSocket4Net
Imports SuperSocket.ClientEngine
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Net.Sockets
Imports System.Net
Imports System.Management
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Text
Imports System.Net.Http
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

        '新增一个知道自己端口的变量
        '确保语义一致性：
        '_port 表示 “我要连哪个端口”（用户意图）, _currentPort 表示 “我正在连哪个端口”（运行时状态）, 二者 同步更新，避免混淆。

        ' ========== 新增字段 ==========
        '总的异步任务字典

        Private Function SelectActiveEdgeTarget(ByVal rawListJson As String) As String
            ' Walks a /json/list style array and picks the page target the user is most likely
            ' looking at. The first target whose probe reports document focus wins. Failing that,
            ' it takes the first one whose probe text contains "visible"; otherwise it returns "".
            ' Each candidate is probed one after another, and each probe can take about half a
            ' second, so ten pages may cost several seconds. Malformed JSON also ends in "".
            Try
                Dim arr As JArray = JArray.Parse(rawListJson)
                Dim fallbackVisible As String = ""

                For Each item As JToken In arr
                    Dim typeToken As JToken = item("type")
                    ' Entries with no "type" field at all are not skipped; only an explicit type
                    ' other than "page" (for example "service_worker") is filtered out.
                    If typeToken IsNot Nothing AndAlso typeToken.ToString() <> "page" Then Continue For

                    Dim wsToken As JToken = item("webSocketDebuggerUrl")
                    Dim idToken As JToken = item("id")
                    If wsToken Is Nothing OrElse idToken Is Nothing Then Continue For

                    Dim wsUrl As String = wsToken.ToString()
                    Dim targetId As String = idToken.ToString()
                    If wsUrl.Length = 0 OrElse targetId.Length = 0 Then Continue For

                    ' An empty probe result means the socket closed, timed out or gave no value,
                    ' so that target is ignored rather than treated as a fallback.
                    Dim probeResult As String = ProbeTargetActiveState(wsUrl)
                    If probeResult.Length = 0 Then Continue For

                    ' 优先返回页面明确为焦点/可见的目标
                    If probeResult.StartsWith("true") Then
                        ' Probe results look like "true:visible" or "true:hidden". Any focused
                        ' document wins at once, whatever its visibility state.
                        Return targetId
                    End If

                    ' 记录第一个可见但非焦点的页面作为兜底
                    If fallbackVisible.Length = 0 AndAlso probeResult.Contains("visible") Then
                        ' Only "visibility:visible" qualifies here: "visibility:hidden" does not
                        ' contain the substring "visible", because "visibility" is spelled
                        ' differently. Only the first such target is kept.
                        fallbackVisible = targetId
                    End If
                Next

                ' 返回兜底的可见页面（至少不是后台页面）
                Return fallbackVisible
            Catch
            End Try
            ' Reached only when parsing or enumeration threw, so callers cannot tell a parse
            ' failure from "no suitable page".
            Return ""
        End Function

        ''' <summary>
        ''' Resolves a target id to its webSocketDebuggerUrl by fetching the live target list from
        ''' the debug port. It returns "" when the id is absent, when the entry has no URL or when
        ''' the request fails.
        ''' </summary>
        Private Function GetTargetWsUrl(ByVal targetId As String) As String
            Try
                ' Port precedence is the runtime port, then the configured port, then 9222. With
                ' _currentPort = 0 and _port = 9333 it queries 9333; with both at zero it queries
                ' 9222.
                Dim basePort As Integer = If(_currentPort = 0, If(_port = 0, 9222, _port), _currentPort)
                Dim apiUrl As String = $"http://127.0.0.1:{basePort}/json/list"
                ' Blocks on .Result. Any HTTP or timeout failure surfaces as an exception that the
                ' empty Catch turns into "".
                Dim jsonStr As String = _httpClient.GetStringAsync(apiUrl).Result
                Dim targetList As JArray = JArray.Parse(jsonStr)
                For Each targetItem As JToken In targetList
                    Dim idToken As JToken = targetItem("id")
                    If idToken IsNot Nothing AndAlso idToken.ToString() = targetId Then
                        Dim wsToken As JToken = targetItem("webSocketDebuggerUrl")
                        If wsToken IsNot Nothing Then Return wsToken.ToString()
                        ' Once the matching id is found, the search stops even if that entry
                        ' lacked a URL, because ids are treated as unique.
                        Exit For
                    End If
                Next
            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Opens a short-lived, separate WebSocket to one target and evaluates a script there. The
        ''' script reports "true:&lt;visibilityState&gt;" when the document has focus,
        ''' "visibility:&lt;visibilityState&gt;" otherwise, or "unknown" or "error". It returns that
        ''' string, or "" on timeout, on close or on any failure; the main connection is not
        ''' touched.
        ''' </summary>
        Private Function ProbeTargetActiveState(ByVal wsUrl As String) As String
            Try
                If wsUrl.Contains("://localhost:") Then wsUrl = wsUrl.Replace("://localhost:", "://127.0.0.1:")

                Dim resultTcs As New TaskCompletionSource(Of String)()
                Dim probeSocket As WebSocket4Net.WebSocket = Nothing
                probeSocket = New WebSocket4Net.WebSocket(wsUrl)

                ' Both commands are sent as soon as the socket opens. Runtime.enable uses id 1 and
                ' the focus/visibility evaluation uses id 2. Send errors are swallowed, and the
                ' wait below then simply times out.
                AddHandler probeSocket.Opened, Sub(s, e)
                                                   Try
                                                       probeSocket.Send("{""id"":1,""method"":""Runtime.enable""}")
                                                       probeSocket.Send("{""id"":2,""method"":""Runtime.evaluate"",""params"":{""expression"":""(function(){try{if(typeof document!=='undefined'&&document.hasFocus&&document.hasFocus()){return 'true:'+document.visibilityState;}if(typeof document!=='undefined'){return 'visibility:'+document.visibilityState;}return 'unknown';}catch(ex){return 'error';}})()""}}")
                                                   Catch
                                                   End Try
                                               End Sub

                ' Accepts the first message that carries a non-empty result.result.value, which is
                ' the shape of the Runtime.evaluate reply. TrySetResult makes later messages, or a
                ' later close, unable to overwrite it.
                AddHandler probeSocket.MessageReceived, Sub(s, e)
                                                            Try
                                                                Dim msg As JObject = JObject.Parse(e.Message)
                                                                Dim resultToken As JToken = msg.SelectToken("result.result.value")
                                                                If resultToken IsNot Nothing Then
                                                                    Dim val As String = resultToken.ToString()
                                                                    If Not String.IsNullOrEmpty(val) Then resultTcs.TrySetResult(val)
                                                                End If
                                                            Catch
                                                            End Try
                                                        End Sub

                ' A close before any answer completes the task with "", so the wait below ends
                ' early instead of running out the full delay.
                AddHandler probeSocket.Closed, Sub(s, e)
                                                   resultTcs.TrySetResult("")
                                               End Sub

                probeSocket.Open()

                ' Waits for whichever comes first, the answer or a 500 ms delay. The outer
                ' Wait(700) caps the block even if the scheduler is slow, so one probe costs at
                ' most about 0.7 s.
                Task.WhenAny(resultTcs.Task, Task.Delay(500)).Wait(700)

                Dim result As String = ""
                ' Only a completed task is read. On timeout the result stays "", and the caller
                ' treats that as "skip this target".
                If resultTcs.Task.IsCompleted Then
                    Try
                        result = resultTcs.Task.Result
                    Catch
                        result = ""
                    End Try
                End If

                ' The probe socket is always closed after reading. Close errors are ignored
                ' because the result has already been captured.
                Try
                    probeSocket.Close()
                Catch
                End Try

                Return result
            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Reads the "Browser" field from /json/version on the given port and reduces it to a short
        ''' label. Any failure or a missing field yields "未知".
        ''' </summary>
        Private Function GetDebugPortBrowserName(ByVal port As Integer) As String
            Try
                '使用 HttpWebRequest
                Dim chromeApiUrl As String = $"http://127.0.0.1:{port}/json/version"
                Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.CreateHttp(chromeApiUrl)
                ' The 150 ms connect and read limits keep port scans fast; a slow or busy browser
                ' will be reported as "未知".
                request.Timeout = 150
                request.ReadWriteTimeout = 150
                request.Method = "GET"
                Using response = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)
                    Using reader As New System.IO.StreamReader(response.GetResponseStream())
                        Dim jsonStr As String = reader.ReadToEnd()
                        Dim versionJson As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(jsonStr)

                        If versionJson.Property("Browser") IsNot Nothing Then
                            Dim fullName As String = versionJson.Property("Browser").Value.ToString()
                            ' A value such as "Edg/…" maps to "Edge" and "Chrome/…" maps to
                            ' "Chrome". Any other product string, such as a headless build, is
                            ' returned in full.
                            If fullName.StartsWith("Edg", StringComparison.OrdinalIgnoreCase) Then Return "Edge"
                            If fullName.StartsWith("Chrome", StringComparison.OrdinalIgnoreCase) Then Return "Chrome"
                            Return fullName
                        End If
                    End Using
                End Using
            Catch
            End Try
            ' Reached on exceptions and also when the JSON has no "Browser" property.
            Return "未知"
        End Function
        ''' <summary>
        ''' Liveness check with a caller-chosen timeout. Only an HTTP 200 from /json/version counts,
        ''' and the body is not inspected, unlike IsChromeDebugPortAlive.
        ''' </summary>
        Private Function IsChromeDebugPortAliveWithTimeout(port As Integer, timeoutMs As Integer) As Boolean
            Dim chromeApiUrl As String = $"http://127.0.0.1:{port}/json/version"
            Dim request As System.Net.HttpWebRequest = Nothing
            Try
                request = System.Net.WebRequest.CreateHttp(chromeApiUrl)
                request.Timeout = timeoutMs
                request.ReadWriteTimeout = timeoutMs
                request.Method = "GET"

                Using response = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)
                    Return response.StatusCode = HttpStatusCode.OK
                End Using
            Catch ex As Net.WebException
                ' Refused connections, timeouts and non-2xx statuses all arrive as WebException
                ' and are treated as "not alive" without logging, so routine port scans stay
                ' quiet.
                Return False
            Catch ex As Exception
                DebugLog($"[IsChromeDebugPortAliveWithTimeout] 未知异常: {ex.Message}")
                Return False
            Finally
                ' Aborting in Finally releases the request's connection on every path, including
                ' the early Return inside the Using.
                If request IsNot Nothing Then request.Abort()
            End Try
        End Function
        ''' <summary>
        ''' Writes a Windows .lnk shortcut that starts Chrome with remote debugging on debugPort and
        ''' a separate profile directory. It returns False when Chrome cannot be located or when the
        ''' COM shortcut call throws.
        ''' </summary>
        Public Function CreateChromeShortcut(ByVal shortcutPath As String,
                             ByVal debugPort As Integer,
                             ByVal userDataDir As String) As Boolean Implements ICDPWebSocket.CreateChromeShortcut
            Try
                Dim chromePath As String = FindChromeExecutable()
                If String.IsNullOrEmpty(chromePath) Then
                    DebugLog("[CreateChromeShortcut] 未找到Chrome可执行文件")
                    Return False
                End If
                DebugLog($"[CreateChromeShortcut] Chrome路径: {chromePath}")

                ' Uses the Windows Script Host COM object model, so this works only where that COM
                ' component is registered.
                Dim shell = New IWshRuntimeLibrary.WshShell()
                Dim shortcut As IWshRuntimeLibrary.IWshShortcut = shell.CreateShortcut(shortcutPath)

                shortcut.TargetPath = chromePath
                ' --remote-allow-origins=* lets WebSocket clients connect to the debugger, and the
                ' user-data-dir is quoted so paths with spaces survive. For port 9222 and "C:\p d"
                ' the arguments become --remote-debugging-port=9222  --remote-allow-origins=*
                ' --user-data-dir="C:\p d".
                shortcut.Arguments = $"--remote-debugging-port={debugPort}  --remote-allow-origins=* --user-data-dir=""{userDataDir}"""
                shortcut.WorkingDirectory = Path.GetDirectoryName(chromePath)
                shortcut.Description = "Chrome远程调试模式（CDP自动化专用）"
                ' ",0" selects the first icon embedded in chrome.exe.
                shortcut.IconLocation = $"{chromePath},0"
                shortcut.Save()

                DebugLog($"[CreateChromeShortcut] 快捷方式创建成功: {shortcutPath}")
                Return True
            Catch ex As Exception
                DebugLog($"[CreateChromeShortcut] 创建失败: {ex.Message}")
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Looks for a Chrome executable and returns the first path that exists, or Nothing.
        ''' </summary>
        Private Function FindChromeExecutable() As String
            ' Checked in order: the per-user install, then the machine-wide installs under Program
            ' Files and Program Files (x86), then a Linux chromium path. Only if none exists is
            ' the registry consulted.
            Dim commonPaths As New List(Of String) From {
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google\Chrome\Application\chrome.exe"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Google\Chrome\Application\chrome.exe"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Google\Chrome\Application\chrome.exe"),
                "/usr/bin/chromium"
            }

            For Each Path As String In commonPaths
                If File.Exists(Path) Then Return Path
            Next

            Try
                ' The default value of the App Paths\chrome.exe key holds the registered
                ' executable path, and it is used only if that file actually exists.
                Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe")
                    If key IsNot Nothing Then
                        Dim chromePath As String = key.GetValue("").ToString()
                        If Not String.IsNullOrEmpty(chromePath) AndAlso File.Exists(chromePath) Then Return chromePath
                    End If
                End Using
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
            End Try
            ' Nothing, not "", signals "not found"; CreateChromeShortcut checks with IsNullOrEmpty
            ' so both work there.
            Return Nothing
        End Function
        ''' <summary>
        ''' Stricter liveness check with a fixed 2 s timeout. It needs HTTP 200 and a body that
        ''' mentions both "Browser" and "webSocketDebuggerUrl", so an unrelated web server on the
        ''' same port is not mistaken for a debug endpoint.
        ''' </summary>
        Private Function IsChromeDebugPortAlive(port As Integer) As Boolean
            Try
                Dim req As HttpWebRequest = DirectCast(WebRequest.Create($"http://127.0.0.1:{port}/json/version"), HttpWebRequest)
                req.Timeout = 2000
                req.Method = "GET"
                Using resp As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
                    If resp.StatusCode = HttpStatusCode.OK Then
                        Using sr As New StreamReader(resp.GetResponseStream())
                            Dim respContent As String = sr.ReadToEnd()
                            ' Plain substring tests, not JSON parsing; any body containing both
                            ' words passes.
                            If respContent.Contains("Browser") AndAlso respContent.Contains("webSocketDebuggerUrl") Then
                                Return True
                            End If
                        End Using
                    End If
                End Using
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Short alias that forwards unchanged to QueryForm.
        ''' </summary>
        Public Function QF(Optional ByVal formSelector As String = "form[id]:eq(0)") As IFormQuery Implements ICDPWebSocket.QF
            Return QueryForm(formSelector)
        End Function
        ''' <summary>
        ''' Builds a form query object bound to this connection. Numeric shorthand is expanded
        ''' first, and jQuery-only selectors are resolved to plain CSS before FormQuery sees them.
        ''' </summary>
        Public Function QueryForm(Optional ByVal formSelector As String = "form[id]:eq(0)") As IFormQuery Implements ICDPWebSocket.QueryForm
            Dim resolvedFormSelector As String
            ' Numeric shorthand: "2" becomes "form[id]:eq(2)", the third form that has an id. The
            ' :eq pseudo-class is jQuery syntax, so the result still goes through the bridge.
            If IsNumeric(formSelector) Then
                formSelector = $"form[id]:eq({formSelector})"
            End If

            ' Must run before FormQuery is built, because a jQuery selector becomes a
            ' [data-cdp-bridge] attribute selector that exists only after the page has been
            ' tagged.
            resolvedFormSelector = ResolveSelectorBridge(formSelector)
            Return New FormQuery(Me, resolvedFormSelector)

        End Function
        ''' <summary>
        ''' Short alias that forwards unchanged to QueryTable.
        ''' </summary>
        Public Function QT(Optional ByVal tableSelector As String = "table[id][style]:eq(0)", Optional ByVal containerSelector As String = "") As ITableQuery Implements ICDPWebSocket.QT
            Return QueryTable(tableSelector, containerSelector)
        End Function
        ''' <summary>
        ''' Builds a table query object. The default targets the first table that has both an id and
        ''' a style attribute, and numeric shorthand picks the Nth such table.
        ''' </summary>
        Public Function QueryTable(Optional ByVal tableSelector As String = "table[id][style]:eq(0)", Optional ByVal containerSelector As String = "") As ITableQuery Implements ICDPWebSocket.QueryTable
            Dim resolvedTableSelector As String

            ' ========== 数字简写=============================
            If IsNumeric(tableSelector) Then
                ' "1" becomes "table[id][style]:eq(1)", the second matching table, counted from
                ' zero.
                tableSelector = $"table[id][style]:eq({tableSelector})"
            End If

            resolvedTableSelector = ResolveSelectorBridge(tableSelector)
            ' Only the table selector is bridged; containerSelector reaches TableQuery exactly as
            ' given.
            Return New TableQuery(Me, resolvedTableSelector, containerSelector)
        End Function
        ''' <summary>
        ''' Turns a jQuery-style selector into a plain CSS selector. jQuery in the page tags the
        ''' matched elements with a random data-cdp-bridge value, and the method returns an
        ''' attribute selector for that tag. On any failure it returns the original selector so the
        ''' later lookup fails visibly instead of silently.
        ''' </summary>
        Private Function ResolveSelectorBridge(ByVal selector As String) As String
            If String.IsNullOrWhiteSpace(selector) Then Return selector
            ' Selectors that IsJQuerySelector does not flag are returned without touching the
            ' page, so no connection is opened for them.
            If Not IsJQuerySelector(selector) Then Return selector

            Try
                ' 确保有连接
                If Not IsConnected("") Then ConnectCurrent(False)

                ' 检测 jQuery
                Dim jqCheck As String = ExecuteScript("return typeof $ !== 'undefined'", Nothing, 15000, False)
                ' If the page has no global $, the jQuery syntax cannot be evaluated here and the
                ' selector is passed through untouched.
                If jqCheck <> "true" Then
                    DebugLog($"[ResolveSelectorBridge] jQuery 不可用，原样返回选择器: {selector}")
                    Return selector
                End If

                ' 生成唯一标记
                Dim bridgeId As String = Guid.NewGuid().ToString("N").Substring(0, 12)

                ' 用 jQuery 匹配第一个元素，标记它的 data-cdp-bridge 属性
                ' 用 Newtonsoft.Json.JsonConvert.ToString 安全包裹 selector，防止特殊字符
                Dim safeSelector As String = Newtonsoft.Json.JsonConvert.ToString(selector)
                ' jQuery's attr setter tags every matched element, so the returned selector
                ' matches all of them. For "form[id]:eq(0)" that is one form. The selector is
                ' embedded as a JSON string literal, so quotes inside it cannot break the script,
                ' and the tag stays in the DOM after the call.
                Dim markScript = $"(function(){{
                    try{{
                        var $el = $({safeSelector});
                        if ($el.length === 0) return '';
                        $el.attr('data-cdp-bridge', '{bridgeId}');
                        return '[data-cdp-bridge=""{bridgeId}""]';
                    }}catch(e){{
                        return '';
                    }}
                }})()"

                ' An empty string back means no match, or that the jQuery call itself threw inside
                ' the page.
                Dim cssSelector As String = ExecuteScript(markScript, Nothing, 15000, False)

                ' A blank result also covers a failed ExecuteScript, so "no match" and "script
                ' error" end up on the same path.
                If String.IsNullOrWhiteSpace(cssSelector) Then
                    DebugLog($"[ResolveSelectorBridge] jQuery 未匹配到元素: {selector}")
                    Return selector  ' 未匹配到，原样返回保证错误可见
                End If

                DebugLog($"[ResolveSelectorBridge] {selector} → {cssSelector}")
                Return cssSelector

            Catch ex As Exception
                DebugLog($"[ResolveSelectorBridge] 异常: {ex.Message}")
                Return selector  ' 异常时原样返回
            End Try
        End Function
        ''' <summary>
        ''' Single-file convenience wrapper around SetFileInputFiles.
        ''' </summary>
        Public Function SetFileInputFile(ByVal selector As String, ByVal filePath As String, Optional ByVal postDelayMs As Integer = 100) As Boolean Implements ICDPWebSocket.SetFileInputFile
            Return SetFileInputFiles(selector, New String() {filePath}, postDelayMs)
        End Function
        ''' <summary>
        ''' Puts local files into an &lt;input type=file&gt; through DOM.setFileInputFiles, then
        ''' fires the events page frameworks listen for. It returns True only after a page-side
        ''' check confirms that input.files is non-empty. An element lookup, the CDP command and
        ''' that check must all succeed; a failure in event dispatch is only logged.
        ''' </summary>
        Public Function SetFileInputFiles(ByVal selector As String, ByVal filePaths As String(), Optional ByVal postDelayMs As Integer = 100) As Boolean Implements ICDPWebSocket.SetFileInputFiles
            Dim operationName As String = "SetFileInputFiles"
            Try
                ' 1. 获取 input 元素的 objectId
                Dim objectId As String = Nothing

                ' 先通过 Runtime.evaluate 获取 objectId（必须通过 JS 注入，因为需要支持 iframe 场景）
                Dim getElementScript As String = $"(function() {{ try {{ var el = document.querySelector({JsonConvert.ToString(selector)}); return el ? el : null; }} catch(e) {{ return null; }} }})()"

                ' 如果有 frame 上下文，包装脚本
                Dim useScript As String
                ' When a frame selector is active, the lookup script is wrapped to run in that
                ' frame's document, so the objectId refers to the element inside the frame.
                If String.IsNullOrEmpty(_currentFrameSelector) Then
                    useScript = getElementScript
                Else
                    useScript = BuildScriptWithFrameContext(getElementScript, True)
                End If

                ' ExecuteScriptWithResult is used because the remote object handle is needed, not
                ' a serialized value; a null element yields no objectId below.
                Dim resultJo As JObject = ExecuteScriptWithResult(useScript)
                If resultJo Is Nothing Then
                    DebugLog($"[{operationName}] 无法获取元素 objectId：脚本执行失败")
                    Return False
                End If

                ' 从 result.result.objectId 中提取真实的 objectId
                objectId = ExtractObjectIdFromResult(resultJo)

                ' An empty objectId means querySelector found nothing, or the result held no
                ' object handle.
                If String.IsNullOrEmpty(objectId) Then
                    DebugLog($"[{operationName}] 未找到元素 {selector}")
                    Return False
                End If

                ' 2. 先 focus 元素，模拟用户操作，触发页面事件拦截
                Dim focusScript As String = $"(function() {{ try {{ var el = document.querySelector({JsonConvert.ToString(selector)}); if(el) {{ el.focus(); el.scrollIntoViewIfNeeded(); return true; }} return false; }} catch(e) {{ return false; }} }})()"
                ' Focusing and scrolling first makes the later events look like they follow user
                ' interaction. Its result is ignored.
                ExecuteScript(focusScript, Nothing, 15000, False)
                ' A short pause lets focus handlers run before the files are injected.
                Thread.Sleep(20)

                ' 3. 构造 DOM.setFileInputFiles 命令
                Dim filesArray As New JArray
                For Each filePath In filePaths
                    filesArray.Add(filePath)
                Next

                ' DOM.setFileInputFiles takes absolute local paths and the element's remote
                ' objectId; every entry of filePaths is sent as given.
                Dim cmdParams As New JObject From {
        {"objectId", objectId},
        {"files", filesArray}
    }

                ' 4. 同步发送命令（阻塞等待结果）
                Dim cmdResult As JObject = SendCommandSync("DOM.setFileInputFiles", cmdParams, SW_NO_RANGE_MAX)
                ' Nothing back means the synchronous send failed or timed out, not that the
                ' browser rejected the files.
                If cmdResult Is Nothing Then
                    DebugLog($"[{operationName}] CDP 命令执行失败")
                    Return False
                End If

                ' 检查是否有 error 字段（文件路径无效等）
                Dim errorToken As JToken = cmdResult.SelectToken("error")
                ' A protocol-level error object, such as a bad objectId or a rejected path, makes
                ' the whole operation fail.
                If errorToken IsNot Nothing Then
                    DebugLog($"[{operationName}] DOM.setFileInputFiles 错误: {errorToken.ToString()}")
                    Return False
                End If

                ' 5. 触发 change 事件，让页面的文件处理逻辑执行
                Dim changeScript As String = $"(function() {{ try {{   var el = document.querySelector({JsonConvert.ToString(selector)});   if(!el) return false;   /* 触发焦点（某些框架需要） */   el.dispatchEvent(new Event('focus', {{bubbles: true}}));   /* 触发 input 事件（值变更） */   el.dispatchEvent(new Event('input', {{bubbles: true, cancelable: true}}));   /* 触发 change 事件（状态变更确认） */   el.dispatchEvent(new Event('change', {{bubbles: true, cancelable: true}}));   /* 触发 blur 事件（让框架感知变化完成） */   el.dispatchEvent(new Event('blur', {{bubbles: true}}));   /* 模拟用户点击（某些上传控件需要） */   if(el.click) el.click();   return true; }} catch(e) {{   console.error('SetFileInputFiles event trigger error:', e);   return false; }}}})()"

                Dim changeUseScript As String
                If String.IsNullOrEmpty(_currentFrameSelector) Then
                    changeUseScript = changeScript
                Else
                    changeUseScript = BuildScriptWithFrameContext(changeScript, True)
                End If

                Dim changeResult As String = ExecuteScript(changeUseScript, Nothing, 15000, False)
                ' Event dispatch failing is logged but not fatal, because the files are already on
                ' the input and the check below decides the result.
                If changeResult <> "true" Then
                    DebugLog($"[{operationName}] 事件触发未完全成功")
                    ' 事件触发失败，可能是页面问题，但不影响文件已注入，不返回 False
                End If

                ' 6. 等待页面处理上传（JS 应用层处理时间）
                If postDelayMs > 0 Then Thread.Sleep(postDelayMs)

                ' 7. 验证文件是否在 input.files 中存在
                Dim verifyScript As String = $"(function() {{ try {{   var el = document.querySelector({JsonConvert.ToString(selector)});   if(!el || !el.files) return 'no_files_property';   if(el.files.length == 0) return 'no_files';   var names = [];   for(var i = 0; i < el.files.length && i < 5; i++) {{       names.push(el.files[i].name);   }}   return names.join(','); }} catch(e) {{ return 'error:' + e.message; }}}})()"

                Dim verifyUseScript As String
                If String.IsNullOrEmpty(_currentFrameSelector) Then
                    verifyUseScript = verifyScript
                Else
                    verifyUseScript = BuildScriptWithFrameContext(verifyScript, True)
                End If

                Dim verifyResult As String = ExecuteScript(verifyUseScript, Nothing, 15000, False)
                ' "no_files_property" also starts with "no_files", so the first test already
                ' covers both sentinel values. Any other text, a comma list of up to five file
                ' names, counts as success.
                If verifyResult.StartsWith("no_files") OrElse verifyResult = "no_files_property" Then
                    DebugLog($"[{operationName}] 警告：文件注入后未检测到文件")
                    Return False
                ElseIf verifyResult.StartsWith("error:") Then
                    DebugLog($"[{operationName}] 验证脚本出错: {verifyResult}")
                    Return False
                Else
                    DebugLog($"[{operationName}] 成功：向 {selector} 注入 {filePaths.Length} 个文件，验证结果: {verifyResult}")
                End If

                ' 8. 文件注入成功，等待网络活动完成（上传请求）
                WaitForNetworkIdle(2.0F, 300, 100)
                ' WaitForNetworkIdle runs before returning, so uploads that the change handler
                ' started have a chance to finish.
                Return True

            Catch ex As Exception
                DebugLog($"[{operationName}] 异常：{ex.Message}")
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Sends an HTTP request with the shared _httpClientLong and blocks until it completes. It
        ''' returns the body as a String, or as a Byte() when returnBinary is set. Failures come
        ''' back as a String starting with "ERROR: " instead of an exception, so callers must check
        ''' the type or that prefix.
        ''' </summary>
        Public Function HttpRequest(ByVal url As String,
                              Optional ByVal method As String = "GET",
                              Optional ByVal postData As String = "",
                              Optional ByVal contentType As String = "",
                              Optional ByVal customHeaders As Object = Nothing,
                              Optional ByVal timeoutMs As Integer = 30000,
                              Optional ByVal returnBinary As Boolean = False) As Object Implements ICDPWebSocket.HttpRequest

            Try
                ' The token source cancels after timeoutMs. For example, 5000 cancels the send
                ' after 5 s, which surfaces as TaskCanceledException below.
                Using cts As New System.Threading.CancellationTokenSource(timeoutMs)
                    Dim reqMsg As New HttpRequestMessage(New System.Net.Http.HttpMethod(method), url)

                    ' 如果是 POST 请求且有 postData，设置内容
                    If method.ToUpper() = "POST" AndAlso Not String.IsNullOrEmpty(postData) Then
                        ' A body is attached only for POST with non-empty data. The content type
                        ' defaults to form encoding; for example postData "a=1&b=2" is sent as
                        ' application/x-www-form-urlencoded, UTF-8.
                        Dim ctType As String = If(String.IsNullOrEmpty(contentType), "application/x-www-form-urlencoded", contentType)
                        reqMsg.Content = New StringContent(postData, Encoding.UTF8, ctType)
                    End If

                    ' 应用自定义请求头（包括 User-Agent 和 Cookies）
                    If customHeaders IsNot Nothing Then
                        Dim headerDict As New Dictionary(Of String, String)
                        ' 使用类型安全转换
                        If customHeaders IsNot Nothing Then
                            ' Only objects that implement IDictionary are applied; any other
                            ' header object is silently ignored.
                            Dim dictObj As System.Collections.IDictionary = TryCast(customHeaders, System.Collections.IDictionary)
                            If dictObj IsNot Nothing Then

                                For Each key In dictObj.Keys
                                    Dim headerName As String = CType(key, String)
                                    ' Keys and values are cast straight to String. A dictionary
                                    ' holding non-string values throws here, and the request then
                                    ' returns "ERROR: …".
                                    Dim headerValue As String = CType(dictObj(key), String)
                                    reqMsg.Headers.TryAddWithoutValidation(headerName, headerValue)
                                Next
                            End If
                        End If

                    End If

                    ' 发送请求并获取响应
                    Dim respMsg As HttpResponseMessage = _httpClientLong.SendAsync(reqMsg, cts.Token).GetAwaiter().GetResult()
                    ' Non-2xx statuses throw here, so the caller gets "ERROR: " plus the exception
                    ' message instead of the error page body.
                    respMsg.EnsureSuccessStatusCode()

                    ' 返回二进制或文本内容
                    If returnBinary Then
                        ' The byte array is returned boxed as Object; HttpGet and HttpPost never
                        ' ask for binary, so they always receive text.
                        Return respMsg.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
                    Else
                        Return respMsg.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    End If
                End Using

            Catch ex1 As TaskCanceledException
                ' The timeout token cancelling the send surfaces as TaskCanceledException, so a
                ' timeout gets its own message.
                Return "ERROR: 请求超时"
            Catch ex2 As Exception
                Return "ERROR: " & ex2.Message
            End Try
        End Function
        ''' <summary>
        ''' GET with no body or headers; the Object result is converted to String, and errors arrive
        ''' as "ERROR: …" text.
        ''' </summary>
        Public Function HttpGet(ByVal url As String, Optional ByVal timeoutMs As Integer = 30000) As String Implements ICDPWebSocket.HttpGet
            Return HttpRequest(url, "GET", "", "", Nothing, timeoutMs)
        End Function
        ''' <summary>
        ''' POST whose content type defaults to application/json here, unlike the form-encoded
        ''' default of HttpRequest.
        ''' </summary>
        Public Function HttpPost(ByVal url As String, ByVal postData As String, Optional ByVal contentType As String = "application/json", Optional ByVal timeoutMs As Integer = 30000) As String Implements ICDPWebSocket.HttpPost
            Return HttpRequest(url, "POST", postData, contentType, Nothing, timeoutMs)
        End Function
        ''' <summary>
        ''' Starts a request in the background and returns at once. True means only that the task
        ''' was scheduled and stored in _asyncTasks under requestId. The response text is read and
        ''' then discarded, and all errors are swallowed inside the task, so it always ends without
        ''' a fault.
        ''' </summary>
        Public Function HttpRequestAsync(ByVal url As String, ByVal requestId As String,
                                         Optional ByVal method As String = "GET",
                                         Optional ByVal postData As String = "",
                                         Optional ByVal timeoutMs As Integer = 30000) As Boolean Implements ICDPWebSocket.HttpRequestAsync
            Try
                ' The token source is created before the task starts, so its countdown includes
                ' any time spent waiting to be scheduled. It is disposed by the task itself, not
                ' here.
                Dim cts As New System.Threading.CancellationTokenSource(timeoutMs)

                ' 异步执行请求，立即返回，不阻塞
                Dim requestTask As Task = Task.Run(Async Function()
                                                       Try
                                                           Dim reqMsg As New HttpRequestMessage(New System.Net.Http.HttpMethod(method), url)
                                                           If method.ToUpper() = "POST" AndAlso Not String.IsNullOrEmpty(postData) Then
                                                               reqMsg.Content = New StringContent(postData, Encoding.UTF8, "application/json")
                                                           End If

                                                           ' Awaits on the shared long-timeout client; the
                                                           ' token enforces the per-call timeoutMs.
                                                           Dim respMsg As HttpResponseMessage = Await _httpClientLong.SendAsync(reqMsg, cts.Token)
                                                           respMsg.EnsureSuccessStatusCode()
                                                           Dim responseText As String = Await respMsg.Content.ReadAsStringAsync()
                                                       Catch ex1 As Exception
                                                       Finally
                                                           ' Disposing in Finally releases the token source's
                                                           ' timer on every outcome, including cancellation.
                                                           cts.Dispose()
                                                       End Try
                                                   End Function)

                ' Assigning by key replaces any earlier task with the same requestId, without
                ' waiting for it.
                _asyncTasks(requestId) = requestTask
                Return True

            Catch ex2 As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Runs a synchronous XMLHttpRequest inside the current page through ExecuteScript, so the
        ''' request goes out from the page's own browser context rather than from .NET. The response
        ''' text is returned after unquoting; script-side failures come back as
        ''' "__ERROR__:&lt;message&gt;".
        ''' </summary>
        Public Function FetchByXHR(ByVal url As String,
                                   Optional ByVal method As String = "POST",
                                   Optional ByVal payload As String = "",
                                   Optional ByVal headers As Object = Nothing,
                                   Optional ByVal contentType As String = "application/json;charset=UTF-8",
                                   Optional ByVal timeoutMs As Integer = 15000) As String Implements ICDPWebSocket.FetchByXHR

            ' The method is normalized to upper case; a blank method falls back to POST.
            Dim methodUpper As String = method.Trim().ToUpper()
            If String.IsNullOrEmpty(methodUpper) Then methodUpper = "POST"

            ' Converts the caller's header object; anything that is not an IDictionary yields
            ' Nothing and adds no custom headers.
            Dim netHeaders As Dictionary(Of String, String) = ConvertToNetDictionary(headers)

            ' Each value is encoded as a quoted JSON string literal, so quotes or backslashes in
            ' the URL, method or content type cannot break out of the generated script.
            Dim safeUrl As String = JsonConvert.ToString(url)
            Dim safeMethod As String = JsonConvert.ToString(methodUpper)
            Dim safeContentType As String = JsonConvert.ToString(contentType)

            Dim headerLines As New StringBuilder()

            ' Content-Type is set only for a POST that carries a payload, matching the rule in
            ' HttpRequest.
            If methodUpper = "POST" AndAlso Not String.IsNullOrEmpty(payload) Then
                headerLines.AppendLine("xhr.setRequestHeader('Content-Type', " & safeContentType & ");")
            End If

            ' These two headers are always sent before the custom ones, so a caller header with
            ' the same name is added after them.
            headerLines.AppendLine("xhr.setRequestHeader('X-Requested-With', 'XMLHttpRequest');")
            headerLines.AppendLine("xhr.setRequestHeader('Accept', 'application/json, text/javascript, */*; q=0.01');")

            If netHeaders IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, String) In netHeaders
                    Dim safeKey As String = JsonConvert.ToString(kv.Key)
                    Dim safeValue As String = JsonConvert.ToString(kv.Value)
                    headerLines.AppendLine("xhr.setRequestHeader(" & safeKey & ", " & safeValue & ");")
                Next
            End If

            Dim sendStatement As String
            ' No payload means send() with no body, whatever the method.
            If String.IsNullOrEmpty(payload) Then
                sendStatement = "xhr.send();"
            Else
                Dim safePayload As String = JsonConvert.ToString(payload)
                sendStatement = "xhr.send(" & safePayload & ");"
            End If

            ' The false third argument to open makes the XHR synchronous, so responseText is ready
            ' when the function returns and ExecuteScript can read it as the expression value.
            Dim selectScript As String =
                "(function() {" &
                "  try {" &
                "    var xhr = new XMLHttpRequest();" &
                "    xhr.open(" & safeMethod & ", " & safeUrl & ", false);" &
                "    " & headerLines.ToString() &
                "    " & sendStatement &
                "    return xhr.responseText;" &
                "  } catch(e) {" &
                "    return '__ERROR__:' + e.message;" &
                "  }" &
                "})()"

            Dim raw As String = ExecuteScript(selectScript, Nothing, timeoutMs, False)

            ' ExecuteScript may hand back a JSON-quoted string, so the surrounding quotes and
            ' escapes are removed before returning.
            Dim result As String = CleanCdpResponse(raw)

            Return result
        End Function
        ''' <summary>
        ''' Strips one layer of JSON string quoting from a script result. For example "say \"hi\""
        ''' with its outer quotes becomes say "hi". Null or empty input gives "". Text not wrapped
        ''' in double quotes is only trimmed.
        ''' </summary>
        Private Function CleanCdpResponse(ByVal raw As String) As String
            If String.IsNullOrEmpty(raw) Then Return ""

            raw = raw.Trim()

            ' Escaped quotes are restored first and doubled backslashes second, so \\ becomes a
            ' single backslash. Other JSON escapes such as \n are left as written.
            If raw.StartsWith("""") AndAlso raw.EndsWith("""") Then
                raw = raw.Substring(1, raw.Length - 2)
                raw = raw.Replace("\""", """")
                raw = raw.Replace("\\", "\")
            End If

            Return raw
        End Function
        ''' <summary>
        ''' Normalizes a loosely typed header object into Dictionary(Of String, String). It returns
        ''' Nothing for null input, for types that are not dictionaries and for conversion failures.
        ''' </summary>
        Private Function ConvertToNetDictionary(ByVal headers As Object) As Dictionary(Of String, String)
            If headers Is Nothing Then
                Return Nothing
            End If

            ' An exact Dictionary(Of String, String) is returned as the same instance, not a copy.
            If TypeOf headers Is Dictionary(Of String, String) Then
                Return DirectCast(headers, Dictionary(Of String, String))
            End If

            If TypeOf headers Is System.Collections.IDictionary Then
                Dim result As New Dictionary(Of String, String)
                Try
                    Dim dict As System.Collections.IDictionary = DirectCast(headers, System.Collections.IDictionary)
                    For Each key In dict.Keys
                        Dim val As Object = dict(key)
                        ' Keys and values are turned into text with ToString, and a Nothing value
                        ' becomes "".
                        result.Add(key.ToString(), If(val Is Nothing, "", val.ToString()))
                    Next
                    Return result
                Catch ex As Exception
                    ' Two keys that give the same text make Add throw. That is logged and the
                    ' whole conversion yields Nothing, so no custom headers are sent.
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    Return Nothing
                End Try
            End If

            ' Any other type, such as a string or a list, is treated as "no headers".
            Return Nothing
        End Function

    End Class
End Namespace
