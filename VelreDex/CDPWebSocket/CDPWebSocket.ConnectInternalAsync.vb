' Connects to a browser's DevTools debugging service by checking the port, fetching the target
' list over HTTP once, choosing one target's WebSocket debugger URL and opening a WebSocket to it
' with a 3-second limit. A target is chosen in this order: the pending target id recorded earlier,
' then the active Edge tab taken from the unfiltered list, then the first filtered target that has
' a URL. The chosen id is stored in _targetId, and the socket is stored in _ws with incoming
' messages routed to WsMessage. The helpers enable a CDP domain either through the current session
' or with a blocking command, and they send session commands on the thread pool.
Imports System.Collections.Concurrent
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Http
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports SuperSocket.ClientEngine
Imports WebSocket4Net

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' 异步版本：连接到Chrome的CDP服务器 - 优化速度
    Private Async Function ConnectInternalAsync(port As Integer) As Task(Of Boolean)
        ' Every failure path returns False instead of throwing; exceptions are logged and
        ' _isConnecting is reset.
        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' sw measures the whole connect, while swBuild is restarted after each phase so each
            ' log line shows that phase's own time.
            Dim swBuild As Stopwatch = Stopwatch.StartNew()

            ' 端口预检测：500ms快速探测，明确失败则立即返回
            If Not IsPortReady(port, 500) Then
                ' 端口不在就绪名单，快速扫描 9222/9223/9333/9334 看有没有替代调试实例
                Dim ports As Integer() = {9222, 9223, 9333, 9334}
                ' Zero means no alternative was found, since every candidate port is positive.
                Dim altPort As Integer = 0
                ' 先用短超时（100ms）快速筛一遍
                For Each p As Integer In ports
                    ' The requested port is skipped because it already failed, and the first live
                    ' port in list order wins. For example, if port 9222 is not ready and 9223
                    ' answers, altPort becomes 9223.
                    If p <> port AndAlso IsChromeDebugPortAliveWithTimeout(p, 100) Then
                        altPort = p
                        Exit For
                    End If
                Next
                If altPort > 0 Then
                    Dim browserName As String = GetDebugPortBrowserName(altPort)
                    DebugLog($"[连接诊断] 端口 {port} 未就绪，但发现 {browserName} 调试服务在 {altPort} 运行——Connect 传 {altPort} 即可连接")
                Else
                    DebugLog($"[连接诊断] 端口 {port} 未就绪，常见端口族（9222/9223/9333/9334）均无服务，Chrome调试服务可能未启动")
                End If
                ' The connect still fails even when an alternative exists; the caller has to call
                ' again with the logged port.
                Return False
            End If
            DebugLog($"[连接诊断] 端口预检测通过")

            ' 获取调试目标 —— 实例化一次，只调用一次浏览器 HTTP
            Dim debugUrl As String = $"http://127.0.0.1:{port}/json/list"
            ' This single request supplies both the filtered list and the raw JSON used later for
            ' the Edge lookup; any HTTP failure lands in the Catch.
            Dim tabsJson As String = Await _httpClient.GetStringAsync(debugUrl).ConfigureAwait(False)
            DebugLog($"[连接诊断] HTTP获取调试目标: {swBuild.ElapsedMilliseconds}ms")
            swBuild.Restart()
            ' 从同一份 JSON 中筛 page/iframe，不再单独请求 tabsurl
            Dim tabsurl As String = FilterTabSearch(tabsJson)

            ' 用筛后的 JSON 解析 WebSocket 目标
            Dim targets As JArray = JArray.Parse(tabsurl)

            ' 如果没有可用目标，返回false
            If targets.Count = 0 Then
                ' An empty filtered list fails before any socket is created.
                Return False
            End If

            ' 修改此处，允许对 targets[0] 之外的其他目标（只要它包含 webSocketDebuggerUrl）进行连接
            Dim webSocketUrl As String = ""
            ' 优先选 pendingTargetId 指定的目标（_recordNewTargetIdWithTimeout 设置）
            ' 彻底解决 Edge 多页面时 targets[0] 选错标签页的问题
            Dim pendingId As String = _pendingTargetId
            ' The pending id is cleared before the search, so it is used for one attempt only and
            ' a miss is not retried on the next connect.
            _pendingTargetId = Nothing
            If Not String.IsNullOrEmpty(pendingId) Then
                For Each t In targets
                    Dim idToken = t.Item("id")
                    ' A matching id without webSocketDebuggerUrl does not end the loop, which
                    ' leaves webSocketUrl empty so the later fallbacks still run.
                    If idToken IsNot Nothing AndAlso idToken.ToString() = pendingId Then
                        Dim wsToken = t.Item("webSocketDebuggerUrl")
                        If wsToken IsNot Nothing Then
                            webSocketUrl = wsToken.ToString()
                            _targetId = pendingId
                            Exit For
                        End If
                    End If
                Next
                If String.IsNullOrEmpty(webSocketUrl) Then
                    ' Math.Min keeps Substring valid for ids shorter than 8 characters.
                    DebugLog($"[连接诊断] pending 目标 {pendingId.Substring(0, Math.Min(8, pendingId.Length))}... 不在列表，回退 targets[0]")
                End If
            End If

            ' Edge 修正：未命中 pending 时，优先选当前活动标签页（前一卡片跳转背景导航可能让 targets[0] 变成陈旧初始标签）
            If String.IsNullOrEmpty(webSocketUrl) AndAlso port <> 9444 AndAlso GetDebugPortBrowserName(port) = "Edge" Then
                ' 使用未过滤的原始 JSON（HTTP 调试目标列表），而非上面筛后的 tabsurl
                Dim activeId As String = SelectActiveEdgeTarget(tabsJson)
                If Not String.IsNullOrEmpty(activeId) Then
                    ' The raw JSON is parsed here because the active tab may not be in the
                    ' filtered list.
                    Dim allTargets As JArray = JArray.Parse(tabsJson)
                    For Each t In allTargets
                        Dim idToken = t.Item("id")
                        If idToken IsNot Nothing AndAlso idToken.ToString() = activeId Then
                            Dim wsToken = t.Item("webSocketDebuggerUrl")
                            If wsToken IsNot Nothing Then
                                webSocketUrl = wsToken.ToString()
                                _targetId = activeId
                                DebugLog($"[连接诊断] Edge 活动标签命中: {activeId.Substring(0, 8)}...")
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

            ' 回退：遍历所有目标查找包含 webSocketDebuggerUrl 的目标
            If String.IsNullOrEmpty(webSocketUrl) Then
                ' The fallback walks the filtered list in order and takes the first entry that has
                ' a URL.
                For Each target In targets
                    Dim wsToken = target.Item("webSocketDebuggerUrl")
                    If wsToken IsNot Nothing Then
                        webSocketUrl = wsToken.ToString()
                        Dim idToken = target.Item("id")
                        If idToken IsNot Nothing Then
                            _targetId = idToken.ToString()
                        End If
                        Exit For
                    End If
                Next
            End If


            ' 如果没有找到WebSocket URL，返回false
            If String.IsNullOrEmpty(webSocketUrl) Then
                Return False
            End If

            ' This timing covers parsing and target selection.
            DebugLog($"[连接诊断] 解析WS地址: {swBuild.ElapsedMilliseconds}ms")
            swBuild.Restart()


            ' 替换localhost为127.0.0.1以避免DNS解析问题（使用IP地址更可靠）
            If webSocketUrl IsNot Nothing AndAlso webSocketUrl.Contains("://localhost:") Then
                webSocketUrl = webSocketUrl.Replace("://localhost:", "://127.0.0.1:")
            End If



            ' 创建WebSocket连接
            _ws = New WebSocket(webSocketUrl)

            ' 尝试打开连接（使用异步版本提高超时控制）
            Dim wsOpenTcs As New TaskCompletionSource(Of Boolean)()

            ' 设置事件处理程序
            AddHandler _ws.MessageReceived, AddressOf WsMessage
            ' TrySetResult lets the first of Opened, Closed or Error decide the outcome and
            ' ignores later events; the handlers are attached before Open so no early event is
            ' missed.
            AddHandler _ws.Opened, Sub(sender, args) wsOpenTcs.TrySetResult(True)
            AddHandler _ws.Closed, Sub(sender, args) wsOpenTcs.TrySetResult(False)
            AddHandler _ws.Error, Sub(sender, args) wsOpenTcs.TrySetResult(False)

            ' Open returns right away, and its result arrives through the events above.
            _ws.Open()

            ' 异步Wait with timeout - 使用3秒超时（足够检测404/403错误），不阻塞调用线程
            Dim timeoutTask As Task = Task.Delay(3000)
            ' Whichever finishes first wins: the open signal or the 3000 ms delay.
            Dim completedTask As Task = Await Task.WhenAny(wsOpenTcs.Task, timeoutTask).ConfigureAwait(False)
            If completedTask Is timeoutTask Then
                DebugLog($"[连接诊断] WebSocket打开超时({3000}ms)")
                Return False
            End If

            ' Result does not block here because WhenAny has already shown that the task
            ' completed.
            If Not wsOpenTcs.Task.Result Then
                Return False
            End If

            DebugLog($"[连接诊断] WebSocket握手: {swBuild.ElapsedMilliseconds}ms")
            swBuild.Restart()


            _isConnecting = True

            ' 只获取目标ID，不进行全局attach和启用域
            ' 各Worker线程将根据自己的目标ID进行attach和域启用

            DebugLog($"[连接诊断] 总连接耗时: {sw.ElapsedMilliseconds}ms")

            _isConnecting = False
            Return True
        Catch ex As Exception
            _isConnecting = False
            DebugLog($"连接异常：{ex.Message}")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 异步版本：启用 CDP 域
    ''' </summary>
    Private Async Function EnableDomainAsync(domain As String) As Task
        Try
            Dim params As New JObject()

            ' With a session id the command goes through SendToSessionAsync, which adds sessionId;
            ' otherwise it is sent synchronously and the caller waits up to
            ' DOMAIN_ENABLE_TIMEOUT_MS.
            If Not String.IsNullOrEmpty(_sessionId) Then
                ' Session-based command
                Dim cmd As New JObject()
                ' The method name is built from the domain, so "Page" becomes "Page.enable".
                cmd.Add("method", domain & ".enable")
                cmd.Add("params", params)
                Await SendToSessionAsync(cmd).ConfigureAwait(False)
            Else
                SendCommandSync(domain & ".enable", params, DOMAIN_ENABLE_TIMEOUT_MS)
            End If

            DebugLog($"已启用 {domain} 域")
        Catch ex As Exception
            DebugLog($"启用 {domain} 域失败: {ex.Message}")
            ' The exception is rethrown after logging so that the caller sees the failure.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 向当前session发送命令
    ''' </summary>
    Private Async Function SendToSessionAsync(ByVal cmd As JObject) As Task
        ' When the socket is missing or not open, the method completes without sending and without
        ' raising an error.
        If _ws IsNot Nothing AndAlso _ws.State = WebSocket4Net.WebSocketState.Open Then
            ' 再次确保sessionId存在
            If Not String.IsNullOrEmpty(_sessionId) Then
                ' This writes into the caller's JObject and overwrites any sessionId it already
                ' had.
                cmd("sessionId") = _sessionId
            End If

            ' Formatting.None produces compact single-line JSON.
            Dim commandJson As String = cmd.ToString(Newtonsoft.Json.Formatting.None)
            DebugLog($"→ 会话命令(Async): {commandJson}")

            ' 使用异步发送，避免阻塞UI线程
            Dim sendAction As Action = Sub()
                                           ' Send exceptions are logged and rethrown, so the
                                           ' awaited task faults when sending fails.
                                           Try
                                               _ws.Send(commandJson)
                                           Catch ex As Exception
                                               DebugLog($"发送会话命令异常: {ex.Message}")
                                               Throw
                                           End Try
                                       End Sub

            ' 使用Task.Run在线程池中执行，避免阻塞当前线程
            Await Task.Run(sendAction).ConfigureAwait(False)
        End If
    End Function

End Class
End Namespace
