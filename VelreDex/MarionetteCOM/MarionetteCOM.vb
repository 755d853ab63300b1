' Drives Firefox through its Marionette remote protocol over a raw TCP socket and exposes the
' operations to COM clients. Every command goes through SendCommand. It frames a
' [0,id,name,params] JSON array with SendFrame, reads the [1,id,error,result] reply with
' ReadFrame, and returns the result as JSON text, or an empty string with the reason in
' _lastError. The socket, session id, launched process, frame stack and jQuery cache are Shared
' fields, so all instances of the class drive one browser connection. EnsureFirefoxRunning or
' Connect must run first to open the socket, check the handshake and create the session, and
' Disconnect tears these down in reverse order. Lookups, waits and HTML reads send jQuery-syntax
' selectors through an injected jQuery, and navigation clears that cache and replays the recorded
' iframe chain.
Option Strict Off

Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports WshShell = IWshRuntimeLibrary.WshShell
Imports IWshShortcut = IWshRuntimeLibrary.IWshShortcut

Namespace MarionetteCOM

    ''' <summary>
    ''' Firefox Marionette 自动化 COM 组件（纯 TCP 协议实现，不依赖 Selenium.WebDriver 包）
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("B7D2A3C9-4E58-4A0F-9C16-803E7D1F5B21")>
    <System.Runtime.InteropServices.ProgId("VelreDex.MarionetteCOM")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    <System.Runtime.InteropServices.ComDefaultInterface(GetType(IMarionetteCOM))>
    Public Class MarionetteCOM
        Implements IMarionetteCOM

#Region "Marionette 协议底座（TCP + JSON，纯实现，不依赖 Selenium.WebDriver 包）"

        ''' <summary> TCP 流（含火狐应答的 length:json 帧） </summary>
        Private Shared _tcp As TcpClient
        ''' <summary>
        ''' Nothing whenever no connection is open; ReadFrame, SendFrame, SendCommand and most state
        ''' checks test this field, not _tcp, to decide whether a connection exists.
        ''' </summary>
        Private Shared _stream As NetworkStream
        ''' <summary> 自增指令 id（从 1 起步，每条 +1） </summary>
        Private Shared _msgId As Integer
        ''' <summary> 当前会话 id（建会话后由火狐下发，后续每命令带上） </summary>
        Private Shared _sessionId As String
        ''' <summary> 火狐进程引用（手工启动模式下持有，供 Disconnect 时 Kill） </summary>
        Private Shared _proc As System.Diagnostics.Process
        ''' <summary> 收发指令的并发保护 </summary>
        Private Shared _lock As New Object
        ''' <summary> 上一次失败时的详细原因（供 GetLastError 返回） </summary>
        Private Shared _lastError As String
        ''' <summary> 上一次应答的原始文本（供 GetLastRaw 返回，便于排查） </summary>
        Private Shared _lastCommandRaw As String
        ''' <summary> 附着模式下本组件新开的标签页 handle（Disconnect 时只关此页） </summary>
        Private Shared _openedTabHandle As String = ""

        ''' <summary>
        ''' 同步读一个完整帧：先读到冒号之前的长度，再按长度读整段 utf8 字节，解码为 json 串返回。
        ''' 火狐 Marionette 帧格式：`长度:json`。
        ''' </summary>
        Private Function ReadFrame() As String
            ' Reads one byte at a time so that no byte of the JSON body is consumed while looking
            ' for the colon. For example, the bytes 13:[1,3,null,{}] give the header 13 followed
            ' by a 13-byte body.
            If _stream Is Nothing Then Throw New IOException("未连接（先 EnsureFirefoxRunning 或 Connect）")
            ' 先读长度头：逐字符读到第一个冒号
            Dim lenBuf As New StringBuilder
            Dim oneByte(0) As Byte
            Do
                ' A Read that returns 0 means the peer closed the socket; a receive timeout
                ' instead surfaces as an IOException thrown by Read.
                Dim n = _stream.Read(oneByte, 0, 1)
                If n <= 0 Then Throw New IOException("连接已断开（读帧头收到 0 字节）")
                ' ChrW on a single byte is enough because only ASCII digits may appear in the
                ' header; any other byte, including a multi-byte UTF-8 lead byte, fails the digit
                ' check below.
                Dim ch = ChrW(oneByte(0))
                If ch.CompareTo(":"c) = 0 Then Exit Do ' 头结束
                ' An empty header such as a frame that starts with a colon passes this loop with
                ' nothing appended, then fails the parse below.
                If ch < "0"c Or ch > "9"c Then Throw New IOException("帧头出现非数字字符：" & ch)
                lenBuf.Append(ch)
                ' 帧头一般 2~6 位数字，超长视为异常
                If lenBuf.Length > 12 Then Throw New IOException("帧头长度异常超限")
            Loop
            Dim expect As Integer = 0
            ' Up to twelve digits are accepted by the loop, which can exceed Integer range;
            ' TryParse then returns False and the frame is rejected instead of overflowing.
            If Not Integer.TryParse(lenBuf.ToString(), expect) Then Throw New IOException("帧头解析失败：" & lenBuf.ToString())
            ' 零长帧不合法；且拒绝超大帧（50MB）视为可疑
            If expect <= 0 Then Throw New IOException("帧长非法：" & expect.ToString())
            ' The limit works out to 52,428,800 bytes; checking it before the allocation below
            ' keeps a bad header from allocating a huge array.
            If expect > 50 * 1024 * 1024 Then Throw New IOException("帧长超限（大于 50MB）：" & expect.ToString())
            ' 按需分配准确缓冲
            Dim jsonBytes(expect - 1) As Byte
            Dim readSoFar As Integer = 0
            ' Read may return fewer bytes than asked, so the loop keeps reading at the current
            ' offset until exactly expect bytes have arrived; for example, a 5000-byte body
            ' delivered as 4096 and then 904 bytes takes two reads.
            Do While readSoFar < expect
                Dim nn = _stream.Read(jsonBytes, readSoFar, expect - readSoFar)
                If nn <= 0 Then Throw New IOException("连接已断开（读帧体中断）")
                readSoFar += nn
            Loop
            ' The header counts UTF-8 bytes, not characters, so decoding happens only once the
            ' whole body is in hand.
            Return Encoding.UTF8.GetString(jsonBytes)
        End Function

        ''' <summary>
        ''' 同步发一帧：写 `长度:json` 字节流。
        ''' </summary>
        Private Sub SendFrame(payload As String)
            ' Mirrors ReadFrame: the length written is the UTF-8 byte count of the payload. One
            ' Chinese character in the payload counts as 3 bytes, so using String.Length here
            ' would leave the reader out of step with the stream.
            If _stream Is Nothing Then Throw New IOException("未连接（先 EnsureFirefoxRunning 或 Connect）")
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(payload)
            Dim headerBytes() As Byte = Encoding.ASCII.GetBytes(bytes.Length.ToString() & ":")
            ' The header goes out before the body, in the order ReadFrame expects on the other
            ' side.
            _stream.Write(headerBytes, 0, headerBytes.Length)
            _stream.Write(bytes, 0, bytes.Length)
            _stream.Flush()
        End Sub

        ''' <summary>
        ''' 核心发指令：应答数组为 `[1, msgId, error, result]`；自增 msgId；
        ''' error 非空即记错返回空串；返回 result 的 json 文本。result 为 null 时返回 "null"。
        ''' </summary>
        Private Function SendCommand(cmdName As String, paramsJson As String) As String
            ' Both fields are reset at the start of every command, so GetLastError and GetLastRaw
            ' describe only the most recent SendCommand call or a later direct assignment.
            _lastError = ""
            _lastCommandRaw = ""
            If _stream Is Nothing Then
                _lastError = "未连接（先 EnsureFirefoxRunning 或 Connect）" : Return ""
            End If
            ' Nothing, an empty string and whitespace-only params all become an empty JSON object.
            Dim p As String = paramsJson : If p Is Nothing Then p = ""
            If p.Trim().Length = 0 Then p = "{}"
            ' params 非法 JSON 直接拒绝（比静默发空对象更安全，避免把拼接错误写进指令导致更难排查）
            Dim pToken As JToken = Nothing
            Try
                ' Parsing into a JToken lets the params be embedded as real JSON in the command
                ' array below, not as a quoted string.
                pToken = JToken.Parse(p)
            Catch ex As Exception
                _lastError = "paramsJson 非法 JSON：" & ex.Message : Return ""
            End Try
            ' 已有 sessionId 的会话，自动补 sessionId（caller 未传时）
            If _sessionId IsNot Nothing AndAlso TypeOf pToken Is JObject Then
                Dim jo = CType(pToken, JObject)
                If jo.Property("sessionId") Is Nothing Then jo.Add("sessionId", New JValue(_sessionId))
            End If

            ' The lock makes the id increment, the send and the following read one unit, so two
            ' threads cannot interleave frames and read each other's replies; the parameter
            ' handling above and the _lastError writes sit outside it.
            SyncLock _lock
                Try
                    ' Ids start at 1 because the Shared counter begins at 0 and is incremented
                    ' before use; it keeps rising across reconnects since nothing resets it.
                    _msgId += 1
                    Dim id = _msgId
                    ' 指令格式：[0, id, name, params]
                    Dim cmdArr As New JArray From {0, id, cmdName, pToken}
                    Dim payload = cmdArr.ToString(Newtonsoft.Json.Formatting.None)
                    SendFrame(payload)

                    Dim resp As String = ReadFrame()
                    _lastCommandRaw = resp
                    Dim reply = JArray.Parse(resp)
                    ' 应答格式：[1, msgId, error, result]
                    If reply.Count < 4 Then
                        _lastError = "应答格式异常（字段数不足）：" & resp : Return ""
                    End If
                    Dim errField = reply(2)
                    ' error 字段：null 表示无错；非 null 就记错
                    If errField IsNot Nothing AndAlso errField.Type <> JTokenType.Null Then
                        Dim eName As String = "", eMsg As String = ""
                        If TypeOf errField Is JObject Then
                            Dim eo = CType(errField, JObject)
                            If eo.Property("error") IsNot Nothing Then eName = eo.Property("error").Value.ToString()
                            If eo.Property("message") IsNot Nothing Then eMsg = eo.Property("message").Value.ToString()
                        Else
                            eName = errField.ToString()
                        End If
                        _lastError = "Marionette 错误 [" & eName & "] " & eMsg : Return ""
                    End If
                    Dim resultField = reply(3)
                    ' result 若是含 value 的包装对象（且不是会话应答），剥离包装取出真正的返回值
                    If TypeOf resultField Is JObject Then
                        Dim rjo = CType(resultField, JObject)
                        If rjo.Property("value") IsNot Nothing _
                            AndAlso rjo.Property("sessionId") Is Nothing Then
                            resultField = rjo.Property("value").Value
                        End If
                    End If
                    ' Callers treat an empty return as failure, so a successful command with no
                    ' result must return a non-empty marker.
                    If resultField Is Nothing OrElse resultField.Type = JTokenType.Null Then
                        ' 把字面量 "null" 当成结果空值，避免把成功误判为失败
                        Return "null"
                    End If
                    ' Objects and arrays come back as compact JSON text; strings keep their JSON
                    ' quotes and escapes.
                    Return resultField.ToString(Newtonsoft.Json.Formatting.None)
                Catch ex As Exception
                    ' 通信异常时记错并关闭连接，避免后续应答错位
                    CloseTransport()
                    ' Any exception in the exchange lands here, including a socket timeout or a
                    ' reply that is not a JSON array. CloseTransport also drops _sessionId, so the
                    ' next command reports not connected until Connect runs again.
                    _lastError = "通信异常：" & ex.Message : Return ""
                End Try
            End SyncLock
        End Function

        ''' <summary> 统一成功应答 </summary>
        Private Function MkOk() As String
            ' Compact formatting yields exactly {"ok":true}. Several callers test success by
            ' searching for the substring "ok":true, which depends on this no-space form.
            Dim o As New JObject
            o.Add("ok", New JValue(True))
            Return o.ToString(Newtonsoft.Json.Formatting.None)
        End Function

        ''' <summary>内部错误上报通路：供其他对象把错误原因写回，让 GetLastError 能看到。</summary>
        Friend Sub NoteError(errMsg As String)
            ' Sets the shared error text directly; the next method that resets _lastError
            ' overwrites it.
            _lastError = errMsg
        End Sub

        ''' <summary> 统一失败应答（ok=false + error） </summary>
        Private Function MkFail(errMsg As String) As String
            ' Produces {"ok":false,"error":"..."}; JValue escaping keeps quotes and line breaks in
            ' errMsg valid inside the JSON.
            Dim o As New JObject
            o.Add("ok", New JValue(False))
            o.Add("error", New JValue(errMsg))
            Return o.ToString(Newtonsoft.Json.Formatting.None)
        End Function

        ''' <summary>
        ''' 把常见定位 using 别名归一化到标准英文 using（找元素命令）。
        ''' </summary>
        Private Function NormalizeUsing(selType As String) As String
            ' Matching is done on the trimmed, lower-cased text, so " CSS " becomes css selector.
            ' Unknown values are passed on lower-cased, so ID becomes id, and Nothing becomes an
            ' empty string; these go to FindElement as they are.
            Dim k As String = ""
            If selType IsNot Nothing Then k = selType.Trim().ToLowerInvariant()
            Select Case k
                Case "css", "css selector", "cssselector" : Return "css selector"
                Case "xpath" : Return "xpath"
                Case "tag", "tag name", "tagname" : Return "tag name"
                Case "link", "link text", "linktext" : Return "link text"
                Case "partial", "partial link text", "partiallinktext" : Return "partial link text"
                Case Else : Return k
            End Select
        End Function

        ''' <summary>
        ''' 从应答 result 里抽元素 id 字符串。元素引用格式 `{"element-6066-11e4-a52e-4f735466cecf":"12345"}`，
        ''' 这里取首个 `element-` 前缀字段值；若 result 已是字串 id，原样返回。
        ''' </summary>
        Private Function ExtractElementId(elementRef As String) As String
            ' Accepts three shapes. A bare id string is returned unchanged. For an element
            ' reference object, the first key that starts with element- or equals id supplies the
            ' value. Anything else yields an empty string, including text that starts with { but
            ' is not valid JSON. Example: {"element-6066-11e4-a52e-4f735466cecf":"abc"} gives abc.
            Dim s As String = ""
            If elementRef IsNot Nothing Then s = elementRef.Trim()
            If s.Length = 0 Then Return ""
            ' 已经是裸 id
            If Not s.StartsWith("{") Then Return s
            Try
                Dim o As JObject = JObject.Parse(s)
                ' Properties are visited in document order and the first matching one wins.
                For Each p As JProperty In o.Properties()
                    If p.Name.StartsWith("element-") OrElse p.Name = "id" Then Return p.Value.ToString()
                Next
            Catch
            End Try
            Return ""
        End Function

        ''' <summary> 把应答 result 的 json 文本方便拆成普通串：`"abc"` → `abc`；其它原样 </summary>
        Friend Function PlainJsonString(r As String) As String
            ' Only text that both starts and ends with a double quote is parsed, so "a\"b" becomes
            ' a"b. Values such as 42, true, null or an object stay as trimmed JSON text, and a
            ' parse failure falls back to the trimmed input.
            Dim t As String = ""
            If r IsNot Nothing Then t = r.Trim()
            If t.Length >= 2 AndAlso t.StartsWith("""") AndAlso t.EndsWith("""") Then
                Try
                    Dim v As JValue = TryCast(JToken.Parse(t), JValue)
                    If v IsNot Nothing Then
                        Dim s As String = Newtonsoft.Json.Linq.Extensions.Value(Of String)(v)
                        If s IsNot Nothing Then Return s
                    End If
                Catch
                End Try
            End If
            Return t
        End Function

        ''' <summary>执行脚本的底层方法（args 可为 Nothing）。</summary>
        Private Function EvalCore(js As String, args As JArray) As String
            ' ExecuteScript runs the script as a function body, so a script needs an explicit
            ' return to produce a value and reads its inputs as arguments[0] and so on. A blank
            ' script fails before anything is sent.
            If js Is Nothing OrElse js.Trim().Length = 0 Then _lastError = "js 为空" : Return ""
            Dim p As New JObject
            p.Add("script", New JValue(js))
            ' An args array is always sent, empty when none are given.
            If args Is Nothing Then
                p.Add("args", New JArray)
            Else
                p.Add("args", args)
            End If
            ' Passes SendCommand's text through unchanged: JSON of the script's return value,
            ' "null" for a null or undefined result, or an empty string on failure.
            Return SendCommand("WebDriver:ExecuteScript", p.ToString(Newtonsoft.Json.Formatting.None))
        End Function

        ''' <summary>新建并切到一个全新标签页（用于附着模式）。
        ''' 降级路径：1. WebDriver:NewWindow 带 type="tab"；2. 失败或无 handle 时，
        ''' 执行 window.open('about:blank', '_blank') 再记录新出现的 handle 并切过去。</summary>
        Private Sub OpenFreshTab()
            ' Resets _openedTabHandle first, so if both strategies fail it stays empty and
            ' Disconnect closes no tab.
            _lastError = ""
            _openedTabHandle = ""
            ' 新版火狐优先
            Try
                ' Params are {"type":"tab"}, with sessionId added by SendCommand. An empty reply,
                ' a reply without a handle, or an exception falls through to the window.open
                ' strategy.
                Dim r = RawCommand("WebDriver:NewWindow", "{""type"":""tab""}")
                If r.Length > 0 Then
                    ' r 是 {"handle":"...","type":"tab"}，抽出 handle
                    Dim o As JObject = Nothing
                    Try : o = JObject.Parse(r) : Catch : End Try
                    If o IsNot Nothing AndAlso o.Property("handle") IsNot Nothing Then
                        _openedTabHandle = o.Property("handle").Value.ToString()
                        ' Switching makes later commands act in the new tab, and the Return skips
                        ' the fallback.
                        If _openedTabHandle.Length > 0 Then SwitchToWindow(_openedTabHandle)
                        Return
                    End If
                End If
            Catch
            End Try
            ' 降级：window.open 新开 tab；_openedTabHandle 是唯一关闭依据
            Try
                ' Diffing the handle lists before and after window.open finds the new tab: before
                ' ["a","b"] and after ["a","b","c"] selects c. If either list is empty, no tab is
                ' recorded and the current window stays in use.
                Dim handlesBefore = RawCommand("WebDriver:GetWindowHandles", "{}")
                ' The script returns the string ok so the reply is not the null marker; the return
                ' value itself is not checked.
                ExecuteScript("window.open('about:blank', '_blank'); return 'ok';")
                Dim handlesAfter = RawCommand("WebDriver:GetWindowHandles", "{}")
                If handlesBefore.Length > 0 AndAlso handlesAfter.Length > 0 Then
                    Dim oldList As New List(Of String)
                    For Each h In JArray.Parse(handlesBefore)
                        oldList.Add(h.ToString())
                    Next
                    For Each h In JArray.Parse(handlesAfter)
                        If Not oldList.Contains(h.ToString()) Then
                            _openedTabHandle = h.ToString()
                            SwitchToWindow(_openedTabHandle)
                            Exit For
                        End If
                    Next
                End If
            Catch
            End Try
        End Sub

        ''' <summary>清理底层 TCP/Stream 资源（不碰火狐进程，连接断开但进程可能还在）。</summary>
        Private Sub CloseTransport()
            ' Each close has its own Try, so a failure closing the stream still closes the client.
            ' Clearing _sessionId here forces the next Connect to create a new session. _proc,
            ' _frameStack and _openedTabHandle are left as they are.
            Try : If _stream IsNot Nothing Then _stream.Close()
            Catch : End Try
            Try : If _tcp IsNot Nothing Then _tcp.Close()
            Catch : End Try
            _stream = Nothing : _tcp = Nothing : _sessionId = Nothing
        End Sub

        ''' <summary>探测某端口的本地占用方，返回人类可读摘要（辅助 Connect 失败后的端口诊断）。</summary>
        Private Function ProbePortHolders(port As Integer) As String
            Try
                Dim psi As New System.Diagnostics.ProcessStartInfo("netstat", "-ano")
                psi.RedirectStandardOutput = True : psi.UseShellExecute = False : psi.CreateNoWindow = True
                Dim output As String = ""
                Using pr = System.Diagnostics.Process.Start(psi)
                    ' Output is read to the end before waiting, so a full redirect buffer cannot
                    ' stall the child; the wait is capped at 3 seconds.
                    output = pr.StandardOutput.ReadToEnd() : pr.WaitForExit(3000)
                End Using
                ' 本进程 PID（区分自连 vs 残留）
                Dim selfPid As Integer = System.Diagnostics.Process.GetCurrentProcess().Id
                ' 先找 LISTENING 行拿到端口的监听 PID，后面跳过它
                Dim listenPid As String = ""
                ' Splitting on both CR and LF with empty entries removed handles CRLF line ends.
                Dim lines As String() = output.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts As String()
                For Each line In lines
                    parts = line.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                    ' The State column is compared with the literal LISTENING, and the port with
                    ' the :port suffix of the local address; if several rows match, the last one
                    ' wins.
                    If parts.Length >= 5 AndAlso parts(0) = "TCP" AndAlso parts(3) = "LISTENING" Then
                        If parts(1).EndsWith(":" & port.ToString()) Then listenPid = parts(4)
                    End If
                Next
                Dim result As New List(Of String)
                ' 再扫 ESTABLISHED 行：远端是该端口且 PID != listenPid，才是连到该端口的客户端
                For Each line In lines
                    parts = line.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length >= 5 AndAlso parts(0) = "TCP" AndAlso parts(3) = "ESTABLISHED" Then
                        ' A row whose foreign address ends in the port is a client of that port;
                        ' rows owned by the listening PID are skipped.
                        If parts(2).EndsWith(":" & port.ToString()) AndAlso parts(4) <> listenPid Then
                            Dim pid As String = parts(4)
                            Dim name As String = "", note As String = ""
                            Dim pidInt As Integer = 0
                            If Integer.TryParse(pid, pidInt) Then
                                ' Tagging rows owned by this process lets Connect decide whether
                                ' to force a garbage collection before reconnecting.
                                If pidInt = selfPid Then note = "（本进程）"
                                Try : name = System.Diagnostics.Process.GetProcessById(pidInt).ProcessName
                                Catch : name = "已退出" : End Try
                            End If
                            Dim desc As String = "PID " & pid & " " & name & note
                            ' One PID can own several connections, so identical descriptions are
                            ' listed once and joined with a full-width semicolon, for example PID
                            ' 4321 someproc；PID 900 otherproc（本进程）.
                            If result.IndexOf(desc) < 0 Then result.Add(desc)
                        End If
                    End If
                Next
                Return String.Join("；", result.ToArray())
            Catch
                Return ""
            End Try
        End Function

        ''' <summary> 按注入上下文（会话 + 当前 frame）记录的 jQuery 注入成功 key：导航/切 frame 后上下文变化需重新确认 </summary>
        Private Shared _jqueryOkKey As String = ""

        ''' <summary> 确保当前 frame 上下文已注入 jQuery（懒注入，供 query-form/query-table/WaitForElement 的语法选择器用）。</summary>
        Friend Function EnsureJQuery() As Boolean
            ' Returns True when jQuery is callable in the current frame. A failure does not update
            ' the cache key, so the next call checks and injects again.
            _lastError = ""
            If _stream Is Nothing Then _lastError = "未连接（先 EnsureFirefoxRunning 或 Connect）" : Return False
            ' 注入上下文键：sessionId + 当前 frame 栈顶（无 frame 时用空串）
            Dim ctx As String = ""
            If _sessionId IsNot Nothing Then ctx = _sessionId
            Dim frameKey As String = ""
            If _frameStack.Count > 0 Then frameKey = _frameStack(_frameStack.Count - 1)
            ctx = ctx & "|" & frameKey
            ' The cache key is sessionId plus the innermost frame selector, for example
            ' "abc|iframe[name]". A new session or a different innermost frame forces a fresh
            ' check. Navigation alone does not change the key, so Navigate, GoBack and Reload clear it.
            If ctx = _jqueryOkKey Then Return True
            ' 已可用直接确认并缓存
            If EvalCore("return (typeof jQuery === 'function');", Nothing) = "true" Then _jqueryOkKey = ctx : Return True
            ' CDN 注入，轮询等就绪
            Dim inject As String = "(function(){ if (typeof jQuery === 'function') return; var s = document.createElement('script'); s.src = 'https://cdn.jsdelivr.net/npm/jquery@3.6.0/dist/jquery.min.js'; document.head.appendChild(s); })();"
            ' The inject script skips itself when jQuery is already present, and its result is
            ' ignored; only the polling below decides readiness.
            EvalCore(inject, Nothing)
            Dim i As Integer = 0
            ' The loop runs 20 times (i from 0 through 19) and sleeps 200 ms before each check, so
            ' injection waits about 4 seconds plus script round trips before failing.
            Do
                System.Threading.Thread.Sleep(200)
                If EvalCore("return (typeof jQuery === 'function');", Nothing) = "true" Then _jqueryOkKey = ctx : Return True
                i += 1
            Loop While i <= 19
            _lastError = "jQuery 注入失败（CDN 不可达或页面 CSP 拦截）：jQuery 语法选择器不可用"
            Return False
        End Function

        ''' <summary>jQuery 语法选择器特征正则（:has/:contains/:odd:even, etc.）；有一个命中就切 jQuery 路由</summary>
        Private Shared ReadOnly jQueryPatterns() As String = _
            New String() { _
                "^\$", _
                ":has\(", _
                ":contains\(", _
                ":first$", _
                ":last$", _
                ":eq\(", _
                ":gt\(", _
                ":lt\(", _
                ":even$", _
                ":odd$", _
                ":input$", ":text$", ":password$", ":radio$", ":checkbox$", ":submit$", ":image$", ":reset$", ":button$", ":file$", ":hidden$", ":visible$", ":selected$" _
            }

        ''' <summary>判定选择器是否为 jQuery 语法；公开以便外部可查</summary>
        Public Function IsJQuerySelector(selector As String) As Boolean Implements IMarionetteCOM.IsJQuerySelector
            ' Each pattern is tried with Regex.IsMatch on the untrimmed selector. ul li:eq(2) and
            ' div:has(span) match, a leading $ matches, but a:first-child does not, because
            ' :first$ requires :first at the very end.
            If selector Is Nothing OrElse selector.Trim().Length = 0 Then Return False
            For Each pat In jQueryPatterns
                If Regex.IsMatch(selector, pat) Then Return True
            Next
            Return False
        End Function

        ''' <summary>jQuery 化选择器 js：把 document.querySelector(arguments[0]) 替换为 jQuery(arguments[0])[0] || null，不改 js 体其他逻辑。selector 非 jQuery 则原样返回；注入失败时返回原 js 走原生</summary>
        Friend Function RouteSelectorJs(js As String, selector As String) As String
            ' Every occurrence of the exact text document.querySelector(arguments[0]) is replaced;
            ' a script that spells the lookup differently comes back unchanged even for a jQuery
            ' selector. Selectors that are not jQuery syntax never trigger injection.
            If Not IsJQuerySelector(selector) Then Return js
            If Not EnsureJQuery() Then Return js
            Return js.Replace("document.querySelector(arguments[0])", "jQuery(arguments[0])[0] || null")
        End Function

        ''' <summary>快速探测目标端口是否已有监听（附着模式判定用——例如用户已手动起了火狐）。</summary>
        Private Function PortInUse(portNo As Integer) As Boolean
            Try
                Dim tc As New TcpClient()
                tc.Connect("127.0.0.1", portNo)
                Try : tc.Close() : Catch : End Try
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 探测 firefox.exe 路径（注册表优先，其次常见目录）。
        ''' </summary>
        Private Function FindFirefoxExe() As String
            ' Each registry key stores CurrentVersion, and the executable path sits under that
            ' version's Main subkey as PathToExe; a path is used only if the file exists.
            Dim regKeys() As String = New String() {
                "HKEY_LOCAL_MACHINE\SOFTWARE\Mozilla\Mozilla Firefox",
                "HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Mozilla\Mozilla Firefox",
                "HKEY_CURRENT_USER\SOFTWARE\Mozilla\Mozilla Firefox"
            }
            For Each rk In regKeys
                Try
                    Dim ver = Registry.GetValue(rk, "CurrentVersion", Nothing)
                    If ver Is Nothing Then Continue For
                    Dim exePath = Registry.GetValue(rk & "\" & ver.ToString() & "\Main", "PathToExe", Nothing)
                    If exePath IsNot Nothing AndAlso File.Exists(exePath.ToString()) Then Return exePath.ToString()
                Catch
                End Try
            Next
            ' Fallback candidates are checked in order and the first existing file wins. An empty
            ' result means none was found, which callers turn into a failure.
            Dim pf = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Dim pfx86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim guess() As String = New String() {
                Path.Combine(pf, "Mozilla Firefox\firefox.exe"),
                Path.Combine(pfx86, "Mozilla Firefox\firefox.exe"),
                Path.Combine(local, "Mozilla Firefox\firefox.exe"),
                Path.Combine(pf, "Firefox\firefox.exe"),
                Path.Combine(pfx86, "Firefox\firefox.exe"),
                "/usr/bin/firefox-esr", "/usr/bin/firefox"
            }
            For Each g In guess
                If File.Exists(g) Then Return g
            Next
            Return ""
        End Function

        ''' <summary>
        ''' 确保火狐以 Marionette 模式运行。
        ''' 若 port 已被监听则附着已有火狐；否则拉起进程，等端口可连后执行 Connect 与 NewSession。
        ''' </summary>
#Disable Warning BC42301 ' XML 批注中有一个无效的 XML 属性

        ''' <param name="exePath">火狐 exe 完整路径；空串则自动探测（注册表 + 常见目录）</param>
        ''' <param name="profileDir">profile 目录；空串则用临时目录下的专用 profile；启动前会写入 user.js</param>
        ''' <param name="port">Marionette 监听端口；默认 2828（默认时在 2828~2839 中取第一个空闲端口）</param>
        ''' <param name="extraArgs">额外透传给火狐进程的命令行参数（空格分隔已拼好，例如 "-width 1024"）</param>
        ''' <param name="headless">无头模式（等同 -headless）</param>
        ''' <returns>成功 {"ok":true,"mode":"attached|launched"}；失败 {"ok":false,"error":"..."}</returns>
        Public Function EnsureFirefoxRunning(Optional exePath As String = "", Optional profileDir As String = "", Optional port As Integer = 2828, Optional extraArgs As String = "", Optional headless As Boolean = False) As String Implements IMarionetteCOM.EnsureFirefoxRunning

#Enable Warning BC42301 ' XML 批注中有一个无效的 XML 属性
            ' Flow: try to attach to a listener on port. If attaching fails, record why and drop
            ' the half-open connection. Then find the executable, pick a port, write user.js,
            ' start the process and connect with a 30-second budget.
            _lastError = ""
            Dim attachError As String = ""
            ' 已有运行中火狐且 marionette 连通时附着连接
            If PortInUse(port) Then
                ' Attaching uses a 2-second TCP budget. If a live session already exists, Connect
                ' returns its reused result, which also contains "ok":true, and this path still
                ' opens a fresh tab.
                Dim attachReply = Connect("127.0.0.1", port, 2, False)
                If attachReply.IndexOf("""ok"":true") >= 0 Then
                    ' 附着模式：另开一个标签页，避免与已有页面内容冲突
                    OpenFreshTab()
                    Dim attached As New JObject
                    attached.Add("ok", New JValue(True))
                    attached.Add("mode", New JValue("attached"))
                    Return attached.ToString(Newtonsoft.Json.Formatting.None)
                End If
                ' 端口已监听但握手/建会话失败：记下原因，随后改为拉起新进程
                Try
                    ' attachError is carried into the launched result, so the caller can see why
                    ' attaching did not work.
                    Dim jo As JObject = JObject.Parse(attachReply)
                    If jo.Property("error") IsNot Nothing Then attachError = jo.Property("error").Value.ToString()
                Catch
                    attachError = attachReply
                End Try
                ' 清掉可能夹生的连接资源
                Try
                    If _stream IsNot Nothing Then _stream.Close()
                Catch
                End Try
                Try
                    If _tcp IsNot Nothing Then _tcp.Close()
                Catch
                End Try
                _stream = Nothing : _tcp = Nothing : _sessionId = Nothing
            End If

            ' 找 firefox.exe
            Dim exe As String = ""
            ' An explicit exePath skips discovery but must still point to an existing file.
            If exePath IsNot Nothing AndAlso exePath.Trim().Length > 0 Then exe = exePath.Trim() Else exe = FindFirefoxExe()
            If exe.Length = 0 OrElse Not File.Exists(exe) Then
                Return MkFail("未找到 firefox.exe（已探测注册表与常见目录），请用 exePath 指定完整路径")
            End If

            ' 分配端口：默认 2828~2839 轮询，第一个空端口
            Dim portActual As Integer = port
            ' Scanning happens only when port is exactly 2828; any other value is used as given
            ' even if occupied. With 2828 and 2829 answering, 2830 is chosen; when all twelve
            ' ports 2828 to 2839 answer, the launch fails.
            If port = 2828 Then
                Dim p As Integer = 2828
                Do While p <= 2839
                    If Not PortInUse(p) Then Exit Do
                    p += 1
                Loop
                If p > 2839 Then Return MkFail("端口 2828~2839 全被占用，请关闭其他 -marionette 火狐后重试")
                portActual = p
            End If

            ' 准备 profile：写入 user.js 固化 marionette.port
            Dim prof As String = ""
            If profileDir IsNot Nothing AndAlso profileDir.Trim().Length > 0 Then
                prof = profileDir.Trim()
            Else
                ' The default profile folder sits in the temp directory and is reused by every
                ' launch.
                prof = Path.Combine(Path.GetTempPath(), "MarionetteCom_Profile")
            End If
            Try
                If Not Directory.Exists(prof) Then Directory.CreateDirectory(prof)
                ' user.js 强制 port、禁默认浏览器检查、首页设为 about:blank
                Dim uj As String = Path.Combine(prof, "user.js")
                Dim sb1 As New StringBuilder
                sb1.AppendLine("user_pref(""marionette.port"", " & portActual.ToString() & ");")
                sb1.AppendLine("user_pref(""browser.shell.checkDefaultBrowser"", false);")
                sb1.AppendLine("user_pref(""browser.startup.page"", 0);")
                sb1.AppendLine("user_pref(""browser.startup.homepage"", ""about:blank"");")
                ' WriteAllText replaces any existing user.js in the profile, and
                ' UTF8Encoding(False) writes it without a byte order mark. The marionette.port
                ' preference is what makes Firefox listen on portActual.
                File.WriteAllText(uj, sb1.ToString(), New UTF8Encoding(False))
            Catch ex As Exception
                Return MkFail("profile 目录准备失败：" & ex.Message)
            End Try

            ' 拉起进程：-marionette -no-remote；headless / extraArgs 按需追加
            Dim args As New StringBuilder
            ' -marionette turns on the listener, and -no-remote keeps the new process separate
            ' from an already running Firefox. The profile path is quoted so spaces survive.
            args.Append("-marionette -no-remote")
            args.Append(" -profile """ & prof & """")
            If headless Then args.Append(" -headless")
            If extraArgs IsNot Nothing AndAlso extraArgs.Trim().Length > 0 Then
                args.Append(" ")
                args.Append(extraArgs.Trim())
            End If
            Try
                Dim psi As New System.Diagnostics.ProcessStartInfo()
                psi.FileName = exe
                psi.Arguments = args.ToString()
                psi.UseShellExecute = False
                ' _proc is stored before connecting, so Disconnect kills this process even if the
                ' connect below fails.
                _proc = System.Diagnostics.Process.Start(psi)
            Catch ex As Exception
                Return MkFail("启动火狐失败：" & ex.Message)
            End Try

            ' 等端口监听（最长 30 秒）再连接建会话
            Dim r = Connect("127.0.0.1", portActual, 30, False)
            If r.IndexOf("""ok"":true") < 0 Then
                Return MkFail("火狐已拉起但 Marionette 端口连接失败：" & r)
            Else
                Dim res As New JObject
                res.Add("ok", New JValue(True))
                If attachError.Length > 0 Then res.Add("attachError", New JValue(attachError))
                res.Add("mode", New JValue("launched"))
                ' The chosen port is returned as a number, which matters when scanning picked
                ' something other than 2828.
                res.Add("port", New JValue(CLng(portActual)))
                Return res.ToString(Newtonsoft.Json.Formatting.None)
            End If

        End Function

        ''' <summary>
        ''' 连接到 Marionette 服务端口，发 WebDriver:NewSession 建会话。
        ''' forceReconnect=True 时先丢弃旧会话再重连。
        ''' </summary>
        Public Function Connect(Optional host As String = "127.0.0.1", Optional port As Integer = 2828, Optional timeoutSec As Integer = 10, Optional forceReconnect As Boolean = False) As String Implements IMarionetteCOM.Connect
            ' Order: reuse check, teardown, port diagnosis, TCP connect with retries, handshake
            ' check, then NewSession.
            _lastError = ""
            ' 已连通且未要求强制重连：探测存活后直接复用
            If Not forceReconnect AndAlso _stream IsNot Nothing AndAlso _sessionId IsNot Nothing Then
                ' Reuse needs both a stream and a session; a successful Marionette:GetContext
                ' shows the socket and session still answer.
                Dim probe = SendCommand("Marionette:GetContext", "{}")
                If probe.Length > 0 Then
                    Dim res As New JObject
                    res.Add("ok", New JValue(True))
                    res.Add("mode", New JValue("reused"))
                    Return res.ToString(Newtonsoft.Json.Formatting.None)
                Else
                    ' 探测失败就当连接失效，走重连
                    CloseTransport()
                End If
            End If
            ' Any remaining stream is closed so the handshake below is read from a fresh socket,
            ' where it is the first frame.
            If forceReconnect OrElse _stream IsNot Nothing Then CloseTransport()

            ' 诊断端口占用方：本进程残留的死连接占用时，先强制 GC 回收旧 TcpClient 再连；外部进程占用则不动。
            Dim holderInfo As String = ProbePortHolders(port)
            If holderInfo.IndexOf("（本进程）") >= 0 Then
                GC.Collect(): GC.WaitForPendingFinalizers()
                System.Threading.Thread.Sleep(300)
            End If

            ' 连 TCP，直到 timeoutSec 秒超时
            Dim host2 As String = "127.0.0.1"
            If host IsNot Nothing AndAlso host.Trim().Length > 0 Then host2 = host.Trim()
            Dim lastErr As String = "", connected As Boolean = False
            ' timeoutSec 10 allows about 33 refused attempts at 300 ms each. Every iteration
            ' builds a new TcpClient, and a failed one is closed, not reused.
            Dim deadline As DateTime = DateTime.Now.AddSeconds(timeoutSec)
            Do While Not connected AndAlso DateTime.Now <= deadline
                Dim tc As TcpClient = Nothing
                Try
                    tc = New TcpClient()
                    ' 关闭 Nagle 降低延迟；设定收发超时，避免读写永久阻塞
                    tc.NoDelay = True
                    ' The 60-second socket timeouts bound every later ReadFrame and SendFrame, so
                    ' a stalled browser raises an IOException inside SendCommand instead of
                    ' blocking forever.
                    tc.SendTimeout = 60000
                    tc.ReceiveTimeout = 60000
                    tc.Connect(host2, port)
                    _tcp = tc : _stream = tc.GetStream()
                    connected = True
                Catch ex As Exception
                    If tc IsNot Nothing Then tc.Close()
                    lastErr = ex.Message : System.Threading.Thread.Sleep(300)
                End Try
            Loop
            If Not connected Then Return MkFail("连接失败：" & lastErr)

            ' 读火狐主动发来的握手帧（applicationType=gecko, marionetteProtocol=3）
            Try
                ' 握手帧限时 15 秒读取，之后恢复 60 秒
                _stream.ReadTimeout = 15000
                ' The handshake is a plain object such as
                ' {"applicationType":"gecko","marionetteProtocol":3}, not a reply array. The
                ' protocol value is a number whose ToString gives 3.
                Dim handshake = ReadFrame()
                _stream.ReadTimeout = 60000
                Dim hj = JObject.Parse(handshake)
                Dim appType As String = "" : If hj.Property("applicationType") IsNot Nothing Then appType = hj.Property("applicationType").Value.ToString()
                Dim mpVer As String = "" : If hj.Property("marionetteProtocol") IsNot Nothing Then mpVer = hj.Property("marionetteProtocol").Value.ToString()
                If appType <> "gecko" Then Throw New IOException("握手 applicationType 非 gecko：" & appType)
                If mpVer <> "3" Then Throw New IOException("Marionette 协议版本非 3（需 Firefox 63+）：" & mpVer)
                ' 建新会话
                Dim sm = NewSession()
                If sm.IndexOf("""ok"":true") < 0 Then Return MkFail("已连接但建会话失败：" & sm)
                Return MkOk()
            Catch ex As Exception
                ' 握手失败时清掉连接资源，方便重连
                Try : _stream.Close() : Catch : End Try
                Try : _tcp.Close() : Catch : End Try
                _stream = Nothing : _tcp = Nothing
                ' 握手失败时探测端口占用方供诊断
                Dim holder As String = ProbePortHolders(port)
                ' The hint separates a wrong launch flag from a port held by this or another
                ' process, based on the netstat probe.
                Dim hint As String = "。提示：火狐须以 -marionette 参数启动；--remote-debugging-port 是 Chrome 的 CDP 参数，火狐下仅开 Remote Agent 不开 Marionette，握手必超时"
                If holder.Length > 0 Then hint &= "。当前端口占用方：" & holder & "——标（本进程）的需重启该进程可解，其余为外部程序占用请关闭对应程序" Else hint &= "（netstat 未见外部客户端占用——可能是浏览器端 Marionette 已僵死，重启火狐可解）"
                Return MkFail("握手失败：" & ex.Message & hint)
            End Try
        End Function

        ''' <summary>
        ''' 建会话（WebDriver:NewSession）。正常应答 result 含 sessionId；已有会话时直接返回 ok（幂等）。
        ''' </summary>
        Public Function NewSession() As String Implements IMarionetteCOM.NewSession
            ' Idempotent: an existing _sessionId returns ok without contacting Firefox. Because
            ' _sessionId is still Nothing when the command goes out, SendCommand adds no sessionId
            ' to these params.
            _lastError = ""
            If _sessionId IsNot Nothing Then Return MkOk()
            If _stream Is Nothing Then Return MkFail("未连接（先 EnsureFirefoxRunning 或 Connect）")
            Dim params As New JObject
            ' NewSession 的 params 至少要含 capabilities（可空 map）；其余默认配置靠火狐端
            Dim caps As New JObject
            params.Add("capabilities", caps)
            Dim r As String = SendCommand("WebDriver:NewSession", params.ToString(Newtonsoft.Json.Formatting.None))
            If r.Length = 0 Then Return MkFail(_lastError)
            ' 从应答 result 里取 sessionId
            Try
                ' The reply keeps its outer object because SendCommand does not unwrap results
                ' that carry sessionId. The id is stored as text and added to every later command.
                Dim jo = JObject.Parse(r)
                Dim sid = jo.Property("sessionId")
                If sid Is Nothing OrElse sid.Value Is Nothing Then
                    Return MkFail("会话应答缺少 sessionId")
                Else
                    _sessionId = sid.Value.ToString()
                End If
                Return MkOk()
            Catch ex As Exception
                Return MkFail("解析会话应答失败：" & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 断开：若通过 EnsureFirefoxRunning 拉起进程则一并 Kill；否则只删除会话、关 TCP 不 Kill（留给外部控制）。
        ''' </summary>
        Public Function Disconnect() As String Implements IMarionetteCOM.Disconnect
            ' Order matters: the opened tab is closed and the session deleted while the socket is
            ' still open, then the socket closes, then a launched process is killed. Failures in
            ' each step are swallowed, and the method always reports ok.
            _lastError = ""
            ' 附着模式：只关本组件新开的 tab，其他 tab 保留
            If _proc Is Nothing AndAlso _openedTabHandle.Length > 0 AndAlso _stream IsNot Nothing AndAlso _sessionId IsNot Nothing Then
                Try : SwitchToWindow(_openedTabHandle) : SendCommand("WebDriver:CloseWindow", "{}") : Catch : End Try
                _openedTabHandle = ""
            End If
            ' 先拆会话
            If _stream IsNot Nothing AndAlso _sessionId IsNot Nothing Then
                Try : SendCommand("WebDriver:DeleteSession", "{}") : Catch : End Try
            End If
            ' 关传输层
            Try
                If _stream IsNot Nothing Then _stream.Close()
            Catch
            End Try
            Try
                If _tcp IsNot Nothing Then _tcp.Close()
            Catch
            End Try
            _stream = Nothing : _tcp = Nothing : _sessionId = Nothing
            ' 有自己拉起的进程则 Kill
            If _proc IsNot Nothing Then
                Try
                    If Not _proc.HasExited Then _proc.Kill()
                Catch
                End Try
                Try : _proc.Dispose() : Catch : End Try
                _proc = Nothing
            End If
            Return MkOk()
        End Function

        ''' <summary>
        ''' 跳转至 URL（WebDriver:Navigate）；火狐自身会等 document 就绪。
        ''' </summary>
        Public Function Navigate(url As String) As String Implements IMarionetteCOM.Navigate
            _lastError = ""
            If url Is Nothing OrElse url.Trim().Length = 0 Then Return MkFail("url 为空")
            Dim p As New JObject
            p.Add("url", New JValue(url))
            Dim r As String = SendCommand("WebDriver:Navigate", p.ToString(Newtonsoft.Json.Formatting.None))
            If r.Length = 0 Then Return MkFail(_lastError)
            ' A new document loses injected jQuery, so the cache key is cleared and the recorded
            ' frame chain is replayed. A replay failure leaves its reason in _lastError while
            ' Navigate still returns ok.
            _jqueryOkKey = "" : RestoreFrameContext() : Return MkOk()
        End Function

        ''' <summary>取当前页面 URL（WebDriver:GetCurrentURL）</summary>
        Public Function Url() As String Implements IMarionetteCOM.Url
            ' Failure returns an empty string, with the reason available from GetLastError.
            Dim r As String = SendCommand("WebDriver:GetCurrentURL", "{}")
            If r.Length = 0 Then Return ""
            Return PlainJsonString(r)
        End Function

        ''' <summary>取当前页面标题（WebDriver:GetTitle）</summary>
        Public Function Title() As String Implements IMarionetteCOM.Title
            Dim r As String = SendCommand("WebDriver:GetTitle", "{}")
            If r.Length = 0 Then Return ""
            Return PlainJsonString(r)
        End Function

        ''' <summary>
        ''' 在当前 document（活动 iframe 上下文内）执行 JS 脚本字符串，返回 json 文本。零 args 的最常用入口。
        ''' </summary>

        Public Function ExecuteScript(js As String) As String Implements IMarionetteCOM.ExecuteScript
            Return EvalCore(js, Nothing)
        End Function

        ''' <summary>
        ''' 轮询等待：readyState="complete" 且（若限定 waitSel）发现该选择器的元素才返回 ok。
        ''' </summary>
        Public Function WaitListReady(Optional waitSel As String = "", Optional timeoutSec As Integer = 15, Optional pollMs As Integer = 200) As String Implements IMarionetteCOM.WaitListReady
            ' timeoutSec 0 with pollMs 10 becomes a 1-second wait polled every 50 ms.
            _lastError = ""
            ' 超时最小 1 秒
            Dim [to] As Integer = timeoutSec
            If [to] < 1 Then [to] = 1
            ' pollMs 最小 50（防止空转），最大 5000
            Dim pm As Integer = pollMs
            If pm < 50 Then pm = 50
            If pm > 5000 Then pm = 5000
            ' waitSel 的语法选择器路由 jQuery（jQuery(sel)[0]）
            Dim pollJs As String = "if (document.readyState !== 'complete') { return 0; }" & vbCrLf & _
                                  "if (arguments.length > 0 && document.querySelector(arguments[0]) === null) { return 1; }" & vbCrLf & _
                                  "return 2;"
            ' Routing only rewrites the querySelector text; a selector that is not jQuery syntax
            ' leaves the script unchanged.
            pollJs = RouteSelectorJs(pollJs, If(waitSel, ""))
            Dim args As New JArray
            ' The selector is passed only when it is not blank. With no argument, arguments.length
            ' is 0 and the script skips the selector test, so readiness alone decides.
            If waitSel IsNot Nothing AndAlso waitSel.Trim().Length > 0 Then args.Add(New JValue(waitSel))
            Dim deadline = DateTime.Now.AddSeconds([to])
            Dim lastState As Integer = -1
            Do While DateTime.Now <= deadline
                Dim r = EvalCore(pollJs, args)
                If r.Length = 0 Then
                    ' 脚本本身执行失败（不是轮询态），立即退出
                    Return MkFail("轮询脚本执行失败：" & _lastError)
                End If
                Dim n As Integer = 0
                ' The script returns plain numbers, so the reply is text such as 0, 1 or 2;
                ' anything else is ignored and polling continues.
                If Integer.TryParse(r, n) Then
                    lastState = n
                    If n = 2 Then Return MkOk()
                End If
                System.Threading.Thread.Sleep(pm)
            Loop
            ' The last observed code picks the reason: 0 means still loading, 1 means the selector
            ' is missing, and -1 means no numeric answer ever arrived.
            Dim reason As String = "未知状态"
            If lastState = 0 Then
                reason = "页面加载中"
            ElseIf lastState = 1 Then
                reason = "选择器未出现"
            End If
            Return MkFail("等待超时：" & reason)
        End Function

        ''' <summary>
        ''' 找元素（单个）。selType 可 css/css selector/xpath/tag/tag name/link/link text/partial/partial link text。
        ''' 返回元素 id；找不到返回 ""。
        ''' </summary>

        Public Function FindElementRaw(selType As String, selector As String) As String Implements IMarionetteCOM.FindElementRaw
            ' The jQuery path needs all three: a css-type selType, jQuery syntax, and jQuery
            ' available in the current frame. Otherwise the native FindElement command handles the
            ' lookup.
            _lastError = ""
            If selector Is Nothing OrElse selector.Trim().Length = 0 Then _lastError = "selector 为空" : Return ""
            ' css 且为 jQuery 语法时走 jQuery 路由
            If NormalizeUsing(selType) = "css selector" AndAlso IsJQuerySelector(selector) AndAlso EnsureJQuery() Then
                Dim args As New JArray
                args.Add(New JValue(selector))
                ' 取匹配结果的第一个元素，未命中返回 null
                Dim r As String = EvalCore("return jQuery(arguments[0])[0] || null;", args)
                Dim eid As String = ""
                If r.Length > 0 AndAlso r <> "null" Then eid = ExtractElementId(r)
                ' The error text copies the Marionette error shape, so callers searching for no
                ' such element treat both paths alike.
                If eid.Length = 0 Then _lastError = "Marionette 错误 [no such element] jQuery 选择器未命中：" & selector : Return ""
                Return eid
            End If

            Dim p As New JObject
            p.Add("using", New JValue(NormalizeUsing(selType)))
            p.Add("value", New JValue(selector))
            Dim r2 = SendCommand("WebDriver:FindElement", p.ToString(Newtonsoft.Json.Formatting.None))
            ' An empty reply means the lookup failed, including Firefox's no such element error,
            ' with the reason in _lastError.
            If r2.Length = 0 Then Return ""
            Return ExtractElementId(r2)
        End Function

        ''' <summary>
        ''' 找所有元素（复数）。返回元素 ref 数组的 json 文本（含全部 `element-` 子字段）。
        ''' </summary>

        Public Function FindElementsRaw(selType As String, selector As String) As String Implements IMarionetteCOM.FindElementsRaw
            _lastError = ""
            If selector Is Nothing OrElse selector.Trim().Length = 0 Then _lastError = "selector 为空" : Return ""
            ' css 且为 jQuery 语法时走 jQuery 路由
            If NormalizeUsing(selType) = "css selector" AndAlso IsJQuerySelector(selector) AndAlso EnsureJQuery() Then
                Dim args As New JArray
                args.Add(New JValue(selector))
                ' toArray turns the jQuery set into a plain array of elements, which comes back as
                ' an array of element references. An empty match gives [], which passes the check
                ' below and is returned as an empty array.
                Dim r As String = EvalCore("return jQuery(arguments[0]).toArray();", args)
                If r.Length = 0 OrElse Not r.StartsWith("[") Then _lastError = "Marionette 错误 [no such element] jQuery 选择器未命中：" & selector : Return ""
                Return r
            End If

            Dim p As New JObject
            p.Add("using", New JValue(NormalizeUsing(selType)))
            p.Add("value", New JValue(selector))
            Dim r2 = SendCommand("WebDriver:FindElements", p.ToString(Newtonsoft.Json.Formatting.None))
            If r2.Length = 0 Then Return ""
            ' Returns the JSON array of references exactly as Firefox sent it; BuildCollection
            ' parses it into ids.
            Return r2
        End Function

        ''' <summary>
        ''' 单击元素（ElementClick）。
        ''' </summary>
        Public Function ClickElement(elementRef As String) As String Implements IMarionetteCOM.ClickElement
            _lastError = ""
            ' elementRef may be a bare id or a reference object; ExtractElementId accepts both.
            Dim id As String = ExtractElementId(elementRef)
            If id.Length = 0 Then Return MkFail("elementRef 无效")
            Dim p As New JObject
            p.Add("id", New JValue(id))
            Dim reply As String = SendCommand("WebDriver:ElementClick", p.ToString(Newtonsoft.Json.Formatting.None))
            ' 点击命令不同版本名略有差异（ElementClick 新版、ClickElement 已弃），做个降级尝试
            If reply.Length = 0 AndAlso _lastError.IndexOf("unknown command") >= 0 Then
                reply = SendCommand("WebDriver:ClickElement", p.ToString(Newtonsoft.Json.Formatting.None))
            End If
            If reply.Length = 0 Then Return MkFail(_lastError)
            Return MkOk()
        End Function

        ''' <summary> 取元素文本（ElementGetText） </summary>

        Public Function GetElementText(elementRef As String) As String Implements IMarionetteCOM.GetElementText
            Dim id As String = ExtractElementId(elementRef)
            ' An empty return cannot be told apart from an element with no text except through
            ' GetLastError.
            If id.Length = 0 Then _lastError = "elementRef 无效" : Return ""
            Dim p As New JObject
            p.Add("id", New JValue(id))
            Dim r As String = SendCommand("WebDriver:GetElementText", p.ToString(Newtonsoft.Json.Formatting.None))
            If r.Length = 0 Then Return ""
            Return PlainJsonString(r)
        End Function

        ''' <summary>
        ''' 清空输入框（ElementClear）。
        ''' </summary>

        Public Function SendKeysClear(elementRef As String) As String Implements IMarionetteCOM.SendKeysClear
            _lastError = ""
            Dim id As String = ExtractElementId(elementRef)
            If id.Length = 0 Then Return MkFail("elementRef 无效")
            Dim p As New JObject
            p.Add("id", New JValue(id))
            Dim r As String = SendCommand("WebDriver:ElementClear", p.ToString(Newtonsoft.Json.Formatting.None))
            If r.Length = 0 Then Return MkFail(_lastError)
            Return MkOk()
        End Function

        ''' <summary>
        ''' 向元素发键入（ElementSendKeys）；不先清空。
        ''' </summary>

        Public Function SendKeys(elementRef As String, text As String) As String Implements IMarionetteCOM.SendKeys
            _lastError = ""
            Dim id As String = ExtractElementId(elementRef)
            If id.Length = 0 Then Return MkFail("elementRef 无效")
            Dim t As String = ""
            If text IsNot Nothing Then t = text
            Dim p As New JObject
            p.Add("id", New JValue(id))
            ' A Nothing text is sent as an empty string. The field is not cleared first, so
            ' SetText is the method that replaces content.
            p.Add("text", New JValue(t))
            Dim r As String = SendCommand("WebDriver:ElementSendKeys", p.ToString(Newtonsoft.Json.Formatting.None))
            If r.Length = 0 Then Return MkFail(_lastError)
            Return MkOk()
        End Function

        ''' <summary>
        ''' Clears the element, then types the text. If clearing fails, its failure JSON is returned
        ''' untouched and no keys are sent.
        ''' </summary>
        Public Function SetText(elementRef As String, text As String) As String Implements IMarionetteCOM.SetText
            Dim cr As String = SendKeysClear(elementRef)
            If cr.IndexOf("""ok"":true") < 0 Then Return cr
            Return SendKeys(elementRef, text)
        End Function

        ''' <summary>
        ''' Goes through FindElementRaw with type css, so jQuery-syntax selectors are routed too,
        ''' and the click receives the bare id.
        ''' </summary>
        Public Function ClickByCss(selector As String) As String Implements IMarionetteCOM.ClickByCss
            _lastError = ""
            Dim eid As String = FindElementRaw("css", selector)
            If eid.Length = 0 Then Return MkFail("元素未找到：" & _lastError)
            Return ClickElement(eid)
        End Function

        ''' <summary>
        ''' Returns the raw JSON array text of handles, or an empty string on failure.
        ''' </summary>
        Public Function GetWindowHandles() As String Implements IMarionetteCOM.GetWindowHandles
            Return SendCommand("WebDriver:GetWindowHandles", "{}")
        End Function


        ''' <summary>
        ''' Makes two passes over the handle list: first an exact handle match, then a
        ''' case-insensitive substring match against each window's URL.
        ''' </summary>
        Public Function SwitchToWindow(urlOrHandle As String) As String Implements IMarionetteCOM.SwitchToWindow
            _lastError = ""
            If urlOrHandle Is Nothing OrElse urlOrHandle.Trim().Length = 0 Then Return MkFail("urlOrHandle 为空")
            Dim sHandle As String = urlOrHandle.Trim()
            ' 先按 handle 直切：参数与某个窗口 handle 完全相同时直接切过去
            Dim handlesJson As String = SendCommand("WebDriver:GetWindowHandles", "{}")
            If handlesJson.Length = 0 Then Return MkFail(_lastError)
            Dim arr As JArray = Nothing
            Try
                arr = JArray.Parse(handlesJson)
            Catch ex As Exception
                Return MkFail("句柄解析失败：" & ex.Message)
            End Try
            For Each it In arr
                If it.ToString() = sHandle Then
                    Dim p As New JObject
                    p.Add("handle", New JValue(sHandle))
                    Dim r As String = SendCommand("WebDriver:SwitchToWindow", p.ToString(Newtonsoft.Json.Formatting.None))
                    If r.Length = 0 Then Return MkFail(_lastError)
                    Return MkOk()
                End If
            Next

            ' 不是 handle：按 URL 片段遍历窗口找匹配者
            ' 记下当前 handle，遍历失败时尝试切回
            Dim originalHandle As String = ""
            Dim jCur As String = SendCommand("WebDriver:GetWindowHandle", "{}")
            If jCur.Length > 0 Then originalHandle = PlainJsonString(jCur)

            ' URL matching switches into each window in turn, so on success the matching window
            ' stays current; the key login matches a window whose URL contains Login. Windows that
            ' fail to switch or to report a URL are skipped.
            Dim key As String = sHandle.ToLowerInvariant()
            For Each it In arr
                Dim p As New JObject
                p.Add("handle", New JValue(it.ToString()))
                Dim r As String = SendCommand("WebDriver:SwitchToWindow", p.ToString(Newtonsoft.Json.Formatting.None))
                If r.Length = 0 Then Continue For
                Dim urlReply = SendCommand("WebDriver:GetCurrentURL", "{}")
                If urlReply.Length = 0 Then Continue For
                Dim u As String = PlainJsonString(urlReply)
                If u.ToLowerInvariant().IndexOf(key) >= 0 Then Return MkOk()
            Next
            ' 没找到，试切回
            If originalHandle.Length > 0 Then
                Dim p As New JObject
                p.Add("handle", New JValue(originalHandle))
                SendCommand("WebDriver:SwitchToWindow", p.ToString(Newtonsoft.Json.Formatting.None))
            End If
            Return MkFail("未找到 URL 含关键字的窗口：" & sHandle)
        End Function

        Public Function CloseCurrentTab() As String Implements IMarionetteCOM.CloseCurrentTab
            _lastError = ""
            ' Only success or failure is reported; the reply's content is discarded.
            Dim r As String = SendCommand("WebDriver:CloseWindow", "{}")
            If r.Length = 0 Then Return MkFail(_lastError)
            Return MkOk()
        End Function

        ''' <summary>
        ''' 发送任意 Marionette 指令 + params json（返回结果原文 json）。
        ''' 用于暂未封装、或需调试的指令；返回的就是 result 里的 JSON 原状。
        ''' </summary>

        Public Function RawCommand(commandName As String, paramsJson As String) As String Implements IMarionetteCOM.RawCommand
            ' Only the command name is checked. paramsJson gets the same defaulting, validation
            ' and sessionId filling as internal commands, and the result gets the same value
            ' unwrapping.
            _lastError = ""
            If commandName Is Nothing OrElse commandName.Trim().Length = 0 Then _lastError = "commandName 为空" : Return ""
            Return SendCommand(commandName.Trim(), paramsJson)
        End Function

        Public Function GetLastError() As String Implements IMarionetteCOM.GetLastError
            ' Never returns Nothing, so COM callers always receive a string.
            If _lastError Is Nothing Then Return ""
            Return _lastError
        End Function

        ''' <summary>
        ''' Holds the full reply frame of the most recent command; it is empty when that command
        ''' failed before a reply was read.
        ''' </summary>
        Public Function GetLastRaw() As String Implements IMarionetteCOM.GetLastRaw
            If _lastCommandRaw Is Nothing Then Return ""
            Return _lastCommandRaw
        End Function

        ''' <summary>
        ''' 连接存活探测：发 Marionette:GetContext，成功有应答代表连通。
        ''' 适合在每条指令前先探一下，以便及时发现火狐被关/连接断开。
        ''' </summary>
        Public Function IsConnectedAlive() As String Implements IMarionetteCOM.IsConnectedAlive
            ' A socket failure during the probe also closes the connection inside SendCommand, so
            ' ConnectionInfo then reports connected false.
            _lastError = ""
            Dim r = SendCommand("Marionette:GetContext", "{}")
            If r.Length = 0 Then Return MkFail(_lastError)
            Return MkOk()
        End Function

        ''' <summary> 连接信息摘要（JSON）：是否已连、有无会话、frame 栈深度。 </summary>
        Public Function ConnectionInfo() As String Implements IMarionetteCOM.ConnectionInfo
            ' Reports local state only, without contacting Firefox: whether a stream exists,
            ' whether a session id is stored, and how many frames are recorded.
            Dim o As New JObject
            o.Add("connected", New JValue(_stream IsNot Nothing))
            o.Add("session", New JValue(_sessionId IsNot Nothing))
            Dim n As Integer = 0
            If _frameStack IsNot Nothing Then n = _frameStack.Count
            o.Add("frames", New JValue(n))
            Return o.ToString(Newtonsoft.Json.Formatting.None)
        End Function

        ''' <summary>
        ''' 会话失效检测：返回 True 表示会话已失效或未连接；适合业务层判断是否要重建会话。
        ''' </summary>
        Public Function CheckSessionExpired() As Boolean Implements IMarionetteCOM.CheckSessionExpired
            ' Returns True without a round trip when there is no connection or no session.
            ' Otherwise any failed GetContext counts as expired, whether Marionette returned an
            ' error or the socket broke.
            _lastError = ""
            If _stream Is Nothing OrElse _sessionId Is Nothing Then Return True
            ' 利用 GetContext 探测：连通即存活
            Dim r = SendCommand("Marionette:GetContext", "{}")
            ' 空串视为失效
            Return r.Length = 0
        End Function

#End Region

#Region "元素查找 IFirefoxWebElement / Collection（FindElement* 系列，用 jQuery 语法）"

        ''' <summary>
        ''' 按 CSS 选择器找单个元素。用 jQuery 语法。
        ''' </summary>
        Public Function FindElementByCss(selector As String) As IFirefoxWebElement Implements IMarionetteCOM.FindElementByCss
            ' A miss returns Nothing with the reason in GetLastError; a hit wraps the id together
            ' with this instance.
            Dim eid As String = FindElementRaw("css", selector)
            If eid.Length = 0 Then Return Nothing
            Return New FirefoxWebElement(Me, eid)
        End Function

        ''' <summary>
        ''' 按 XPath 找单个元素。
        ''' </summary>
        Public Function FindElementByXpath(xpath As String) As IFirefoxWebElement Implements IMarionetteCOM.FindElementByXpath
            ' A miss returns Nothing; an XPath selector is never routed through jQuery.
            Dim eid As String = FindElementRaw("xpath", xpath)
            If eid.Length = 0 Then Return Nothing
            Return New FirefoxWebElement(Me, eid)
        End Function

        ''' <summary>
        ''' 按文本链接找（a 标签精确匹配 linkText）。
        ''' </summary>
        Public Function FindElementByLinkText(linkText As String) As IFirefoxWebElement Implements IMarionetteCOM.FindElementByLinkText
            Dim eid As String = FindElementRaw("link text", linkText)
            If eid.Length = 0 Then Return Nothing
            Return New FirefoxWebElement(Me, eid)
        End Function

        ''' <summary>
        ''' 按部分文本链接找（含子串即可；partialLinkText 是匹配片段）。
        ''' </summary>
        Public Function FindElementByPartialLinkText(partialLinkText As String) As IFirefoxWebElement Implements IMarionetteCOM.FindElementByPartialLinkText
            Dim eid As String = FindElementRaw("partial link text", partialLinkText)
            If eid.Length = 0 Then Return Nothing
            Return New FirefoxWebElement(Me, eid)
        End Function

        ''' <summary>
        ''' 按 name 属性找（CSS [name="值"] 选择器）。
        ''' </summary>
        Public Function FindElementByName(name As String) As IFirefoxWebElement Implements IMarionetteCOM.FindElementByName
            ' The name user gives the selector [name="user"], which has no jQuery syntax and goes
            ' to native FindElement.
            If name Is Nothing OrElse name.Trim().Length = 0 Then _lastError = "name 为空" : Return Nothing
            Dim eid As String = FindElementRaw("css", "[name=""" & name & """]")
            If eid.Length = 0 Then Return Nothing
            Return New FirefoxWebElement(Me, eid)
        End Function

        ''' <summary>
        ''' 按 CSS 选择器找所有元素。用 jQuery 语法。
        ''' </summary>
        Public Function FindElementsByCss(selector As String) As IFirefoxWebElementCollection Implements IMarionetteCOM.FindElementsByCss
            ' A miss or failure gives an empty collection rather than Nothing.
            Return BuildCollection("css", selector)
        End Function

        ''' <summary>
        ''' 按 XPath 找所有元素。
        ''' </summary>
        Public Function FindElementsByXpath(xpath As String) As IFirefoxWebElementCollection Implements IMarionetteCOM.FindElementsByXpath
            Return BuildCollection("xpath", xpath)
        End Function

        ''' <summary>
        ''' 按文本链接（a 标签精确匹配 linkText）找所有元素。
        ''' </summary>
        Public Function FindElementsByLinkText(linkText As String) As IFirefoxWebElementCollection Implements IMarionetteCOM.FindElementsByLinkText
            Return BuildCollection("link text", linkText)
        End Function

        ''' <summary>
        ''' 按部分文本链接（含子串）找所有元素。
        ''' </summary>
        Public Function FindElementsByPartialLinkText(partialLinkText As String) As IFirefoxWebElementCollection Implements IMarionetteCOM.FindElementsByPartialLinkText
            Return BuildCollection("partial link text", partialLinkText)
        End Function

        ''' <summary>按 name 属性（CSS [name="值"] 选择器）找所有元素。</summary>
        Public Function FindElementsByName(name As String) As IFirefoxWebElementCollection Implements IMarionetteCOM.FindElementsByName
            ' A blank name returns an empty collection, the same shape BuildCollection returns
            ' when nothing matches.
            If name Is Nothing OrElse name.Trim().Length = 0 Then _lastError = "name 为空" : Return New FirefoxWebElementCollection(Me, New List(Of String)())
            Return BuildCollection("css", "[name=""" & name & """]")
        End Function

        Private Function BuildCollection(selType As String, selector As String) As IFirefoxWebElementCollection
            ' Each array item is reserialized and reduced to its id by ExtractElementId. Items
            ' without an id are skipped, so the collection can be shorter than the reply array.
            Dim refs As New List(Of String)
            ' FindElementsRaw 已含 jQuery 语法路由；只有应答是 json 数组时才解析
            Dim arrJson As String = FindElementsRaw(selType, selector)
            If arrJson.Length > 0 AndAlso arrJson.StartsWith("[") Then
                Try
                    Dim arr As JArray = JArray.Parse(arrJson)
                    For Each it In arr
                        Dim eid As String = ExtractElementId(it.ToString(Newtonsoft.Json.Formatting.None))
                        If eid.Length > 0 Then refs.Add(eid)
                    Next
                Catch
                    ' 畸形应答不抛，返回已有部分
                End Try
            End If
            Return New FirefoxWebElementCollection(Me, refs)
        End Function

#End Region

#Region "表单查询 IFirefoxFormQuery（QF / QueryForm，用 jQuery + 注入）"

        ''' <summary>
        ''' 查询表单（返回 IFirefoxFormQuery）。
        ''' </summary>

        Public Function QF(Optional formSelector As String = "form[id]:eq(0)") As IFirefoxFormQuery Implements IMarionetteCOM.QF
            ' QF and QueryForm are identical. The default selector contains :eq(, which
            ' IsJQuerySelector classifies as jQuery syntax.
            Return New FirefoxFormQuery(Me, formSelector)
        End Function

        Public Function QueryForm(Optional formSelector As String = "form[id]:eq(0)") As IFirefoxFormQuery Implements IMarionetteCOM.QueryForm
            Return New FirefoxFormQuery(Me, formSelector)
        End Function

#End Region

#Region "表格查询 IFirefoxTableQuery（QT / QueryTable）"

        ''' <summary>
        ''' 查询表格（返回 IFirefoxTableQuery）。
        ''' </summary>

        Public Function QT(Optional tableSelector As String = "table[id][style]:eq(0)") As IFirefoxTableQuery Implements IMarionetteCOM.QT
            ' QT and QueryTable are identical. The default picks the first table carrying both an
            ' id and a style attribute, using jQuery's :eq.
            Return New FirefoxTableQuery(Me, tableSelector)
        End Function

        Public Function QueryTable(Optional tableSelector As String = "table[id][style]:eq(0)") As IFirefoxTableQuery Implements IMarionetteCOM.QueryTable
            Return New FirefoxTableQuery(Me, tableSelector)
        End Function

#End Region

#Region "辅助方法（元素存在/HTML/导航/框架切换/等待）"

        ''' <summary>
        ''' 存在性检查：查当前 document 下是否存在匹配的 CSS 选择器。用 jQuery 语法。
        ''' </summary>
        Public Function ElementExists(selector As String) As Boolean Implements IMarionetteCOM.ElementExists
            If selector Is Nothing OrElse selector.Trim().Length = 0 Then Return False
            ' Any lookup failure, not only a miss, returns False; GetLastError tells them apart.
            Dim eid As String = FindElementRaw("css", selector)
            Return eid.Length > 0
        End Function

        ''' <summary>
        ''' 取元素的 innerHTML。支持 jQuery 语法选择器。
        ''' </summary>
        Public Function GetElementHtml(selector As String) As String Implements IMarionetteCOM.GetElementHtml
            _lastError = ""
            If selector Is Nothing OrElse selector.Trim().Length = 0 Then _lastError = "selector 为空" : Return ""
            ' A missing element returns the empty JS string, which PlainJsonString turns into an
            ' empty result, the same as an element whose innerHTML is empty.
            Dim js As String = "var el = document.querySelector(arguments[0]); if (el === null) return ''; return el.innerHTML;"
            js = RouteSelectorJs(js, selector)  ' 语法选择器路由 jQuery(sel)[0]
            Dim args As New JArray
            args.Add(New JValue(selector))
            Dim r = EvalCore(js, args)
            If r.Length = 0 Then Return ""
            Return PlainJsonString(r)
        End Function

        ''' <summary>
        ''' 浏览器历史后退。
        ''' </summary>

        Public Function GoBack(Optional wait As Boolean = False) As Boolean Implements IMarionetteCOM.GoBack
            _lastError = ""
            ' On success it clears the jQuery cache and replays the frame chain, as Navigate does.
            Dim r As String = SendCommand("WebDriver:Back", "{}")
            If r.Length = 0 Then Return False
            _jqueryOkKey = "" : RestoreFrameContext() : Return True
        End Function

        ''' <summary>
        ''' 刷新页面。
        ''' </summary>

        Public Function Reload(Optional ignoreCache As Boolean = False) As Boolean Implements IMarionetteCOM.Reload
            _lastError = ""
            ' Same follow-up as Navigate: the reloaded document needs jQuery checked again and the
            ' recorded frames re-entered.
            Dim r As String = SendCommand("WebDriver:Refresh", "{}")
            If r.Length = 0 Then Return False
            _jqueryOkKey = "" : RestoreFrameContext() : Return True
        End Function

        ''' <summary>
        ''' 切入 iframe 或文档区域上下文。
        ''' frameIndexOrSelector 可为数字索引 "0"~"N"、CSS 选择器（如 "iframe[name]:not([style*=""display: none;""])" 或 "#id"）或 "top" 关键字。
        ''' 默认选择器自动排除隐藏框架；name 参数可按框架名指定。
        ''' </summary>

        Public Function SwitchToFrame(Optional frameIndexOrSelector As String = "iframe[name]:not([style*=""display: none;""])", Optional name As String = "") As Boolean Implements IMarionetteCOM.SwitchToFrame
            ' Target resolution order: the name argument overrides frameIndexOrSelector, and a
            ' blank target falls back to the default selector that excludes hidden frames. Then
            ' top returns to the top document, an integer string is a frame index, and anything
            ' else is a CSS selector looked up in the current frame.
            _lastError = ""
            Dim target As String = frameIndexOrSelector
            If target Is Nothing Then target = ""  ' null 兜底
            target = target.Trim()
            ' The name content gives the target iframe[name='content'].
            If name IsNot Nothing AndAlso name.Trim().Length > 0 Then target = "iframe[name='" & name.Trim() & "']"  ' name 参数显式指定时按框架名匹配
            If target.Length = 0 Then target = "iframe[name]:not([style*=""display: none;""])"  ' 空串时默认"排除隐藏框架"
            ' 用 CSS 选择器找 frame element ref，再传 element 切入；支持 "top" 关键字（回到顶层 document）和栈跟踪
            ' 未提供 name 且用默认选择器、已在某 frame 内时，先退出当前 frame 再切入
            If (name Is Nothing OrElse name.Trim().Length = 0) AndAlso target = "iframe[name]:not([style*=""display: none;""])" AndAlso _frameStack.Count > 0 Then
                ' With the default selector and a non-empty stack, the call first steps out one
                ' level so it selects a sibling frame instead of nesting: stack ["#main"] becomes
                ' empty before the default frame is found and pushed. If stepping out fails, the
                ' stack is unchanged.
                Dim pr As String = SendCommand("WebDriver:SwitchToParentFrame", "{}")
                If pr.Length = 0 Then Return False
                _frameStack.RemoveAt(_frameStack.Count - 1)
            End If
            Dim p As New JObject
            If target.ToLowerInvariant() = "top" Then
                ' top 回到顶层 document
                p.Add("id", Newtonsoft.Json.Linq.JValue.CreateNull())
                Dim r As String = SendCommand("WebDriver:SwitchToFrame", p.ToString(Newtonsoft.Json.Formatting.None))
                If r.Length = 0 Then Return False
                _frameStack.Clear()
                Return True
            End If
            ' 是否数字索引
            Dim idx As Integer = 0
            If Integer.TryParse(target, idx) Then
                ' Numeric targets are sent as a JSON number, so 1 selects the second frame of the
                ' current document; CLng makes the JValue an integer, not a string.
                p.Add("id", New JValue(CLng(idx)))
            Else
                ' 否则视为 CSS 选择器，找到 frame element ref
                Dim eid As String = FindElementRaw("css", target)
                If eid.Length = 0 Then Return False
                Dim elValue As New JObject From {{ELEMENT_REF_KEY, New JValue(eid)}}
                p.Add("id", elValue)
            End If
            Dim swRes As String = SendCommand("WebDriver:SwitchToFrame", p.ToString(Newtonsoft.Json.Formatting.None))
            If swRes.Length = 0 Then Return False
            ' 切入成功；记入栈
            _frameStack.Add(target)
            Return True
        End Function

        ' 元素引用的标准键（Marionette 标准格式）
        Friend Const ELEMENT_REF_KEY As String = "element-6066-11e4-a52e-4f735466cecf"

        ' frame 链条：切入栈 [(selector)]；发生导航或刷新时据此恢复
        Private Shared _frameStack As New List(Of String)

        ''' <summary>
        ''' 导航或刷新后恢复当前 frame 链条：依栈内 selector 逐层重新切入。stack 为空则 no-op。
        ''' </summary>
        Private Sub RestoreFrameContext()
            ' Replays the recorded chain from whatever context is current after navigation:
            ' ["#outer","0"] switches to #outer, then to frame index 0, pushing each back on
            ' success.
            If _frameStack Is Nothing OrElse _frameStack.Count = 0 Then Return  ' 栈空 no-op
            ' 拷贝快照后清空原栈，SwitchToFrame 成功时会重新入栈
            Dim snapshot As New List(Of String)(_frameStack)
            ' The stack is emptied first because SwitchToFrame pushes on success; without this
            ' every entry would be recorded twice.
            _frameStack.Clear()
            Dim depth As Integer = 0
            For Each sel In snapshot
                depth += 1
                Dim ok As Boolean = SwitchToFrame(sel, "")
                ' On the first failure the replay stops, and the stack keeps only the levels that
                ' succeeded. Failing at 0 in the example above reports level 2 and keeps
                ' ["#outer"].
                If Not ok Then
                    _lastError = "导航后自动重进框架失败（第 " & depth.ToString() & " 层）：" & _lastError
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' 切回顶级文档（发送 "top" 给 SwitchToFrame）。
        ''' </summary>

        Public Function SwitchToDocument() As Boolean Implements IMarionetteCOM.SwitchToDocument
            ' Delegates to the top keyword, which also clears the frame stack.
            Return SwitchToFrame("top", "")
        End Function

        ''' <summary>
        ''' 轮询直到匹配的 CSS 选择器元素出现或超时。用 jQuery 语法。
        ''' </summary>
        Public Function WaitForElement(baseSelector As String, Optional timeoutSeconds As Single = 10) As Boolean Implements IMarionetteCOM.WaitForElement
            ' Polls every 200 ms until the script returns JSON true. A script error ends the wait
            ' at once with the reason in GetLastError, while a plain timeout returns False with
            ' _lastError empty.
            _lastError = ""
            If baseSelector Is Nothing OrElse baseSelector.Trim().Length = 0 Then _lastError = "baseSelector 为空" : Return False
            Dim js As String = "return document.querySelector(arguments[0]) !== null;"
            js = RouteSelectorJs(js, baseSelector)   ' 语法选择器路由 jQuery(sel)[0]
            Dim args As New JArray
            args.Add(New JValue(baseSelector))
            Dim deadline = DateTime.Now.AddSeconds(timeoutSeconds)
            Do While DateTime.Now <= deadline
                Dim r As String = EvalCore(js, args)
                If r = "true" Then Return True
                If r.Length = 0 AndAlso _lastError.Length > 0 Then Return False
                System.Threading.Thread.Sleep(200)
            Loop
            Return False
        End Function

        ''' <summary>
        ''' 轮询直到 jsCondition 求值为 true 或超时。
        ''' js 工作在 document 上下文，通道为 WebDriver:ExecuteScript。
        ''' </summary>

        Public Function WaitForCondition(jsCondition As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean Implements IMarionetteCOM.WaitForCondition
            _lastError = ""
            If jsCondition Is Nothing OrElse jsCondition.Trim().Length = 0 Then _lastError = "jsCondition 为空" : Return False
            ' The condition is wrapped as an expression: window.done === 1 becomes return
            ' (window.done === 1);, so it must be an expression, not statements. Only JSON true
            ' ends the wait; a truthy value such as 1 comes back as 1 and polling continues.
            Dim js As String = "return (" & jsCondition & ");"
            Dim pm As Integer = pollIntervalMs
            ' The interval has a 50 ms floor but, unlike WaitListReady, no upper cap.
            If pm < 50 Then pm = 50
            Dim deadline = DateTime.Now.AddSeconds(timeoutSeconds)
            Do While DateTime.Now <= deadline
                Dim r As String = EvalCore(js, Nothing)
                If r = "true" Then Return True
                If r.Length = 0 AndAlso _lastError.Length > 0 Then Return False
                System.Threading.Thread.Sleep(pm)
            Loop
            Return False
        End Function

        ''' <summary>
        ''' 生成 Firefox 快捷方式（通过 WshShell 创建 IWshShortcut 并保存）。
        ''' 快捷方式命令行带 -marionette；指定 profileDir 时带 -no-remote -profile，非默认端口写入 user.js。
        ''' 成功返回 True，失败设 lastError 返回 False。
        ''' </summary>
        Public Function CreateFirefoxShortcut(shortcutPath As String, Optional port As Integer = 2828, Optional profileDir As String = "") As Boolean Implements IMarionetteCOM.CreateFirefoxShortcut
            ' Everything runs inside one Try, so any exception, from discovery through saving the
            ' shortcut, becomes a False return with the message in GetLastError.
            _lastError = "" : Try
                If shortcutPath Is Nothing OrElse shortcutPath.Trim().Length = 0 Then _lastError = "shortcutPath 为空" : Return False
                Dim sPath As String = shortcutPath.Trim()
                ' 需要 firefox.exe
                Dim exeFull As String = FindFirefoxExe()
                ' The executable is always found by discovery; no parameter supplies a path.
                If exeFull.Length = 0 Then _lastError = "未找到 firefox.exe" : Return False
                ' 命令行：-marionette；有自定义 profile 时加 -no-remote -profile "..."
                Dim argsStr As New StringBuilder
                argsStr.Append("-marionette")
                If profileDir IsNot Nothing AndAlso profileDir.Trim().Length > 0 Then
                    Dim prof As String = profileDir.Trim()
                    argsStr.Append(" -no-remote")
                    argsStr.Append(" -profile """ & prof & """")
                    ' 非默认端口需写入 user.js
                    If port <> 2828 Then
                        If Not Directory.Exists(prof) Then Directory.CreateDirectory(prof)
                        Dim uj As String = Path.Combine(prof, "user.js")
                        Dim sb As New StringBuilder
                        sb.AppendLine("user_pref(""marionette.port"", " & port.ToString() & ");")
                        File.WriteAllText(uj, sb.ToString(), New UTF8Encoding(False))
                    End If
                Else
                    ' Without a profile the shortcut starts Firefox's default profile, where no
                    ' port preference is written, so a custom port is refused.
                    If port <> 2828 Then _lastError = "自定义端口需指定 profileDir（默认 profile 不写 user.js）" : Return False
                End If
                ' 使用 WshShell.CreateShortcut / IWshShortcut.Save 创建快捷方式
                Dim wsh As WshShell = New WshShell()
                ' CreateShortcut returns the shortcut object in memory; nothing reaches disk until
                ' Save.
                Dim lnk As IWshShortcut = CType(wsh.CreateShortcut(sPath), IWshShortcut)
                lnk.TargetPath = exeFull
                lnk.Arguments = argsStr.ToString()
                ' The working directory is the Firefox install folder, and the icon is taken from
                ' index 0 of the executable.
                lnk.WorkingDirectory = Path.GetDirectoryName(exeFull)
                lnk.Description = "Firefox Marionette 自动化模式"
                lnk.IconLocation = exeFull & ",0"
                lnk.Save()
                Return True
            Catch ex As Exception
                _lastError = "创建快捷方式失败：" & ex.Message
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace
