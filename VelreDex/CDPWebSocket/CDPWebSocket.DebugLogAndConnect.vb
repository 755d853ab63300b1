' Holds the debug logging and connection management of the CDP client class. DebugLog always keeps
' the last 8 messages in memory, which LastDebugTail exposes. When LogFileEnabled is set, DebugLog
' also queues lines for one background thread, started lazily, that appends them to a file in
' batches and rotates it by size. Connect either reuses the open socket, keeps it after a short
' script ping, or tears it down and rebuilds it within 10 s, then resets caches and network-idle
' state. The IsConnected family goes from a cheap socket-state check to a script round trip plus a
' URL check, and finally to an automatic reconnect. Shared fields such as _lastSessionPingTime,
' _currentPort and _port tie these checks to Connect and PreConnect.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SuperSocket.ClientEngine
Imports System.Net.Http
Imports System.Management
Imports VelreDex.RegexCOM


Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

        ''' <summary>
        ''' Exposed to COM; every argument is passed unchanged to mMd.PrintNet, so the separators
        ''' and the horizontal layout take effect there, not here.
        ''' </summary>
        <ComVisible(True)>
        Public Sub dp(data As Object, Optional data2 As Object = Nothing, Optional data3 As Object = Nothing, Optional innerSep As String = vbTab, Optional secondarySep As String = "|", Optional arraySep As String = " □ ", Optional horizontal As Boolean = False)
            mMd.PrintNet(data, data2, data3, innerSep, secondarySep, arraySep, horizontal)
        End Sub

#Region "调试日志文件开关"

        ''' <summary>
        ''' 是否将调试日志写入文件，可在代码中手动关闭
        ''' </summary>
        Public Property LogFileEnabled As Boolean

        ''' <summary>
        ''' 获取最近8次DebugLog的环形缓冲区内容（用于注册表诊断上报）
        ''' </summary>
        Public ReadOnly Property LastDebugTail As String
            Get
                ' Takes the same lock that DebugLog uses, so a reader never sees the list in the
                ' middle of being trimmed; any failure returns an empty string rather than
                ' throwing into the diagnostic caller.
                Try
                    SyncLock _diagTailLock
                        Return String.Join(" ⏎ ", _diagTail.ToArray())
                    End SyncLock
                Catch
                    Return ""
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Has two sinks: the in-memory ring is updated on every call, even when file logging is
        ''' off, and the file queue is used only when LogFileEnabled is set; errors in the ring
        ''' update are swallowed so logging never breaks the caller.
        ''' </summary>
        Friend Sub DebugLog(msg As String)
            '环形缓冲：无论是否开启日志文件都写内存尾迹（轻量O(1)），供注册表诊断上报取“最后调用了什么”
            Try
                SyncLock _diagTailLock
                    ' Ring entries carry only the time of day to the millisecond, while file lines
                    ' get the full date; trimming from the front keeps the newest 8, so a ninth
                    ' message evicts the oldest one.
                    _diagTail.Add(String.Format("{0:HH:mm:ss.fff} {1}", DateTime.Now, msg))
                    While _diagTail.Count > 8
                        _diagTail.RemoveAt(0)
                    End While
                End SyncLock
            Catch
            End Try

            ' With file logging off, the method stops after the ring update, and no writer thread
            ' is ever created.
            If Not LogFileEnabled Then Return
            ' 入队（只负责入队，写文件由后台线程完成）
            _logQueue.Enqueue(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} - {1}", DateTime.Now, msg))
            ' 保证后台线程已启动（只会启动一次）
            EnsureLogWriterStarted()
        End Sub

        ''' <summary>
        ''' Uses double-checked locking: the unlocked test is the fast path once the thread exists,
        ''' and the second test inside the lock stops two racing callers from each starting a
        ''' writer.
        ''' </summary>
        Private Sub EnsureLogWriterStarted()
            If _logWriterThread IsNot Nothing Then Return
            SyncLock _logWriterLock
                If _logWriterThread IsNot Nothing Then Return
                Dim loopAction As Threading.ThreadStart = Sub()
                                                              Dim buf As New List(Of String)(256)
                                                              While True
                                                                  ' The writer wakes every 500 ms, so file lines lag
                                                                  ' by up to about half a second and a burst of
                                                                  ' messages lands in a single append.
                                                                  Threading.Thread.Sleep(500)
                                                                  Try
                                                                      buf.Clear()
                                                                      Dim line As String = Nothing
                                                                      Do While _logQueue.TryDequeue(line)
                                                                          buf.Add(line)
                                                                          ' Each batch is capped at 512 lines and the rest
                                                                          ' stays queued; for example, 1200 pending lines
                                                                          ' drain as 512, 512 and 176 over three wake-ups,
                                                                          ' about 1.5 s.
                                                                          If buf.Count >= 512 Then Exit Do
                                                                      Loop
                                                                      If buf.Count > 0 Then
                                                                          ' 简单轮转：超过20MB则滚动重命名（廉价，放后台线程）
                                                                          Try
                                                                              Dim fi As New IO.FileInfo(LogFilePath_Fixed)
                                                                              ' Rotation is checked before each append once the
                                                                              ' file exceeds 20 MB (20,971,520 bytes). The oldest
                                                                              ' archive .3 is deleted first, then .2 becomes .3,
                                                                              ' .1 becomes .2, and the live file becomes .1. Going
                                                                              ' from oldest to newest frees each move target,
                                                                              ' leaving at most three archives; a rotation error
                                                                              ' is swallowed and the append still runs.
                                                                              If fi.Exists AndAlso fi.Length > 20 * 1024 * 1024 Then
                                                                                  Dim dirp = IO.Path.GetDirectoryName(LogFilePath_Fixed)
                                                                                  Dim n = IO.Path.GetFileNameWithoutExtension(LogFilePath_Fixed)
                                                                                  Dim old3 = IO.Path.Combine(dirp, n & ".3.log")
                                                                                  Dim old2 = IO.Path.Combine(dirp, n & ".2.log")
                                                                                  Dim old1 = IO.Path.Combine(dirp, n & ".1.log")
                                                                                  If IO.File.Exists(old3) Then IO.File.Delete(old3)
                                                                                  If IO.File.Exists(old2) Then IO.File.Move(old2, old3)
                                                                                  If IO.File.Exists(old1) Then IO.File.Move(old1, old2)
                                                                                  IO.File.Move(LogFilePath_Fixed, old1)
                                                                              End If
                                                                          Catch
                                                                          End Try
                                                                          ' AppendAllLines creates the file when it is absent;
                                                                          ' if the append throws, the already dequeued batch
                                                                          ' is not put back on the queue.
                                                                          IO.File.AppendAllLines(LogFilePath_Fixed, buf)
                                                                      End If
                                                                  Catch
                                                                  End Try
                                                              End While
                                                          End Sub
                ' The thread is a background thread, so it does not keep the process alive; the
                ' lock is released only after the start, which makes the field non-null for later
                ' fast-path checks.
                _logWriterThread = New Threading.Thread(loopAction)
                _logWriterThread.IsBackground = True
                _logWriterThread.Name = "CDPDebugLogWriter"
                _logWriterThread.Start()
            End SyncLock
        End Sub
#End Region

#Region "Target 连接管理 (Connect / Disconnect / 重连 / Target切换)"

        ''' <summary>
        ''' 获取当前连接的 TargetId
        ''' </summary>
        Public ReadOnly Property CurrentTargetId As String
            Get
                Return _targetId
            End Get
        End Property

        ''' <summary>
        ''' 获取当前已连接/连接中的端口号
        ''' </summary>
        Public ReadOnly Property Port As Integer
            Get
                Return _currentPort
            End Get
        End Property

        ''' <summary>
        ''' 激活指定 Target（控件的TargetId），使其在浏览器中到达活跃状态（可见且优先聚焦），为CDP执行环境创造条件
        ''' </summary>
        ''' <param name="targetId">目标TargetId</param>
        ''' <returns>是否成功</returns>
        Public Function ActivateTarget(targetId As String) As Boolean
            Try
                ' Port fallback chain: _currentPort (set on the last successful Connect), then
                ' _port (the last requested port), then 9222. Connect and PreConnect use the same
                ' chain when given port 0.
                Dim activePort = If(_currentPort <> 0, _currentPort, If(_port <> 0, _port, 9222))
                ' Goes through the DevTools HTTP endpoint on loopback rather than the WebSocket,
                ' so it works even when no socket is open.
                Dim activateUrl = $"http://127.0.0.1:{activePort}/json/activate/{targetId}"

                Using client As New HttpClient()
                    client.Timeout = TimeSpan.FromSeconds(5)
                    ' .Result blocks the calling thread for up to the 5 s timeout; a timeout or
                    ' refused connection surfaces as an exception, which the Catch logs before
                    ' returning False.
                    Dim response = client.GetAsync(activateUrl).Result
                    If response.IsSuccessStatusCode Then
                        ' Only _pendingTargetId is recorded on success; _targetId, which
                        ' CurrentTargetId reports, is not changed here.
                        _pendingTargetId = targetId
                        Return True
                    End If
                    Return False
                End Using
            Catch ex As Exception
                DebugLog($"ActivateTarget 异常: {ex.Message}")
                Return False
            End Try
        End Function

        Public Function ActivateElement(Optional 基本只能获取焦点元素 As String = "") As IWebElement Implements ICDPWebSocket.ActivateElement
            Try
                ' The optional parameter is not used; the focused element comes from
                ' document.activeElement through a script, and any failure returns Nothing.
                Return ExecuteScriptToElement("return $(document.activeElement)", Nothing, False)
            Catch ex As Exception
                DebugLog($"ActivateElement 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

        Public ReadOnly Property Autocompleter As IAutocompleter Implements ICDPWebSocket.Autocompleter
            Get
                ' Each read of this property builds a new Autocompleter bound to this instance, so
                ' no state carries over between reads.
                Return New Autocompleter(Me)
            End Get
        End Property


        ''' <summary>
        ''' 轻量会话心跳（内部复用，公开/集成兜底用）：执行最小JS验证执行环境存活，更新 _lastSessionPingTime
        ''' </summary>
        Friend Function PingSession() As Boolean
            ' Evaluates "1" with a 200 ms limit and counts success only when ExecuteScript returns
            ' exactly "true", a stricter test than IsConnectedAlive applies. A success refreshes
            ' _lastSessionPingTime, which lets IsConnectedAlive skip its own probe for the next 10
            ' s.
            Try
                Dim jsContent = "1"
                Dim result = ExecuteScript(jsContent, Nothing, 200, False)

                ' "true" 表示执行成功
                Dim success = (result = "true")

                If success Then
                    _lastSessionPingTime = DateTime.Now
                    DebugLog("PingSession: 心跳成功 (200ms)")
                Else
                    DebugLog("PingSession: 心跳失败 (200ms)")
                End If

                Return success
            Catch ex As Exception
                DebugLog($"PingSession 异常: {ex.Message}")
                Return False
            End Try
        End Function


        Public Function IsConnected(Optional 最快速_仅判断TCP连接不关注页面 As String = "") As Boolean Implements ICDPWebSocket.IsConnected
            ' The cheapest check: it reads only the flag and the socket state, with no round trip.
            ' A false result resets _lastSessionPingTime to MinValue so the next IsConnectedAlive
            ' is forced to probe.
            Dim ret = _connected AndAlso _ws IsNot Nothing AndAlso _ws.State = WebSocket4Net.WebSocketState.Open
            If Not ret Then _lastSessionPingTime = DateTime.MinValue
            Return ret
        End Function

        Public Function IsConnectedAlive(Optional 平衡最佳_常规操作前检查 As String = "") As Boolean Implements ICDPWebSocket.IsConnectedAlive
            If Not IsConnected() Then
                _lastSessionPingTime = DateTime.MinValue
                Return False
            End If

            ' After a reset to MinValue the elapsed time is huge but still fits a Long. A ping 4 s
            ' ago gives 4000 and returns True with no traffic; at 12 s a script probe is sent.
            Dim elapsed = CLng((DateTime.Now - _lastSessionPingTime).TotalMilliseconds)
            If elapsed < 10000 Then Return True

            Try
                Dim jsContent = "1"
                Dim result = ExecuteScript(jsContent, Nothing, 500, False)
                ' Any non-empty result counts as alive unless it starts with "error" or equals
                ' "null" or "undefined".
                Dim success = (Not String.IsNullOrEmpty(result) AndAlso Not result.StartsWith("error") AndAlso result <> "null" AndAlso result <> "undefined")

                If success Then
                    _lastSessionPingTime = DateTime.Now
                    DebugLog("IsConnectedAlive: 心跳成功，返回值='" & result & "'")
                    Return True
                Else
                    DebugLog("IsConnectedAlive: 心跳失败，返回值='" & result & "'")
                    Return False
                End If
            Catch ex As Exception
                DebugLog("IsConnectedAlive: 异常 - " & ex.Message)
                Return False
            End Try
        End Function

        Public Function IsConnectedVerify(Optional 增强判断_网址判断但不自动修复 As String = "") As Boolean Implements ICDPWebSocket.IsConnectedVerify
            Try
                If Not IsConnected() Then Return False

                Dim params As New JObject From {
                    {"expression", "1"},
                    {"returnByValue", True},
                    {"awaitPromise", False}
                }
                ' Sends a raw Runtime.evaluate with returnByValue, so the reply carries a typed
                ' result object; Nothing means no reply arrived within EVALUATE_SHORT_TIMEOUT_MS.
                Dim response = SendCommandSync("Runtime.evaluate", params, EVALUATE_SHORT_TIMEOUT_MS)
                If response Is Nothing Then
                    DebugLog("IsConnectedVerify: CDP命令无响应")
                    Return False
                End If
                ' exceptionDetails is checked before result.result, because an expression that
                ' throws still returns a result object.
                Dim exceptionDetails = response.SelectToken("result.exceptionDetails")
                If exceptionDetails IsNot Nothing Then
                    Dim txt = exceptionDetails.SelectToken("text")
                    Dim msg As String = "未知异常"
                    If txt IsNot Nothing Then msg = txt.ToString()
                    DebugLog("IsConnectedVerify: JS执行异常 - " & msg)
                    Return False
                End If
                Dim resultObj = response.SelectToken("result.result")
                If resultObj Is Nothing Then
                    DebugLog("IsConnectedVerify: 无结果返回")
                    Return False
                End If
                Dim typeField = resultObj.SelectToken("type")
                Dim typeStr As String = ""
                If typeField IsNot Nothing Then typeStr = typeField.ToString()
                If typeStr = "undefined" OrElse typeStr = "null" Then
                    DebugLog("IsConnectedVerify: 返回类型无效")
                    Return False
                End If
                ' URL有效性验证
                Try
                    ' Also requires a real page: an empty URL or about:blank fails verification
                    ' even though script ran, so a freshly opened blank tab counts as not
                    ' connected.
                    Dim currentUrl As String = Url()
                    If String.IsNullOrEmpty(currentUrl) OrElse currentUrl = "about:blank" Then
                        DebugLog("IsConnectedVerify: URL为空或空白页")
                        Return False
                    End If
                Catch ex As Exception
                    DebugLog("IsConnectedVerify: 获取URL异常 - " & ex.Message)
                    Return False
                End Try
                ' Only a full pass (reply, no exception, typed result, real URL) refreshes the
                ' ping time.
                _lastSessionPingTime = DateTime.Now
                Return True
            Catch ex As Exception
                DebugLog("IsConnectedVerify: 异常 - " & ex.Message)
                Return False
            End Try
        End Function

        Public Function IsConnectedTrue(Optional Verify判断可自动重连 As String = "") As Boolean Implements ICDPWebSocket.IsConnectedTrue
            If IsConnectedVerify() Then Return True
            DebugLog("IsConnectedTrue: 连接失效，尝试自动重连...")
            ' Reconnects forcibly on the last working port; if _currentPort is still 0, Connect's
            ' port-0 branch falls back to _port and then 9222.
            Return Connect(True, _currentPort)
        End Function


        ''' <summary>
        ''' 连接到 Chrome DevTools Protocol WebSocket，可以强制建立新Target连接
        ''' </summary>
        ''' <param name="forceReconnect">强制重新连接（默认False）</param>
        ''' <param name="port">Chrome 调试端口（默认9222）</param>
        ''' <param name="preSleepMs">断开后延时毫秒，默认0；PreConnect仅打开Chrome时耗时12秒超过默认3秒的，传600（0端口时给SW直连立刻建连不等，非0端口时留个缓）</param>
        ''' <returns>是否连接成功</returns>
        Public Function Connect(Optional forceReconnect As Boolean = False, Optional port As Integer = 9222, Optional preSleepMs As Integer = 0) As Boolean Implements ICDPWebSocket.Connect
            Try
                ' _port is overwritten with the resolved port before any check, so even a failed
                ' attempt changes the fallback that later calls use.
                If port = 0 Then port = If(_currentPort <> 0, _currentPort, If(_port <> 0, _port, 9222))
                _port = port
                ' Decides in three tiers. An open socket whose last connect is within
                ' _connectionValidDuration seconds is reused without traffic. An open but older
                ' socket is kept if PingSession succeeds. Anything else gets a full reconnect, and
                ' forceReconnect skips straight to that.
                If IsConnected() AndAlso Not forceReconnect AndAlso (DateTime.Now - _lastConnectTime).TotalSeconds < _connectionValidDuration Then
                    DebugLog("连接复用，跳过初始化")
                    SyncToRegisteredHelpers() ' 连接态未变也要主动把活跃控件接给已注册助手，解耦后台与UI提交互锁
                    Return True
                End If
                '配齐后 不需要判断是否active  第五，第六类时，必定真是假连接【后者是虚拟端口为0时仍能 IsConnected，备用的假链接】
                If IsConnected() AndAlso Not forceReconnect Then
                    If PingSession() Then
                        _lastConnectTime = DateTime.Now
                        SyncToRegisteredHelpers() ' 保活心跳成功时同样主动接管，不再只靠助手自己轮询find
                        Return True
                    End If
                End If

                ' 非关键路径，也就是IP清零，重新开始执行，挂起一下再操作，Chrome PreConnect只是重新打开Chrome，要等12秒才断连，其它标签页要3000初始值毫秒
                If preSleepMs > 0 Then
                    Threading.Thread.Sleep(preSleepMs)
                End If
                ' The existing socket is torn down before the new attempt, so the new session
                ' never overlaps the old one.
                Disconnect()

                ' 建立新连接（总体超时 10 秒）
                Dim connectTask = ConnectInternalAsync(port)
                ' Wait(10000) bounds the whole attempt, and connectTask.Result is read only after
                ' the task completes within that window.
                If connectTask.Wait(10000) Then
                    _connected = connectTask.Result
                    If _connected Then
                        _lastConnectTime = DateTime.Now
                        ' _currentPort changes only on success, so ActivateTarget and the port
                        ' fallbacks keep pointing at the last working port after a failed attempt.
                        _currentPort = port
                        ' 清空旧会话缓存，防止新会话被污染
                        ClearAllCaches()
                        ' 清空网络静默状态，防止残留旧请求计数
                        _inFlightReqs.Clear()
                        ' Restarts the network-idle clock at "now", so idle windows measured after
                        ' reconnecting start from this session and not from stale activity.
                        _lastNetActivityMs = _netClock.ElapsedMilliseconds
                        _lastListFingerprint = "" ' 重连=新会话，清列表指纹（指纹里含 sessionId/targetId，跨会话天然失效）
                        EnsureNetworkMonitoring() '常驻事件监听
                        EnableDomain("Page") ' 原生 alert/confirm/prompt 须在 Page 域启用后弹出，HandleDialog 才能应答
                        DebugLog(String.Format("连接成功，端口：{0}", port))

                        '新连接后，向所有已注册COM助手同步当前状态
                        SyncToRegisteredHelpers()
                    End If
                    ' StartHeartbeat(5) is called whether or not the attempt succeeded, and the
                    ' method then returns the attempt's outcome.
                    Call StartHeartbeat(5)

                    Return _connected
                Else
                    DebugLog("连接总体超时 10s")
                    Return False
                End If

            Catch ex As Exception
                DebugLog(String.Format("连接异常: {0}", ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 幂等确保 Network 域已启用（只发一次 Network.enable；_networkDomainEnabledForSession 做缓存，
        ''' 新会话 _ws 置空即失效）。启用后 CDP 把匹配请求的事件**推**过来，_inFlightReqs/_lastNetActivityMs/
        ''' _lastListFingerprint 才会被 WaitNetworkIdle / FingerprintStable / WaitResponse 真正读到（堵住原"读必 0、
        ''' 指纹永空"的哑巴节奏 bug）。ConnectInternalAsync（connected:=True 之后）/ OpenChromeAsync（has=True 分支）
        ''' 调用；DoTaskAsync 末尾守底（幂等、已启则 O(1) 直接返回）。失效后常驻监听复活在此、不挂 Browser.close。
        ''' </summary>
        Friend Sub EnsureNetworkMonitoring()
            Try
                If _networkDomainEnabledForSession Then Return
                EnableDomain("Network")
                ' The flag is set only after EnableDomain returns without throwing, so a failure
                ' leaves it False and the next call tries again.
                _networkDomainEnabledForSession = True
                ' 视为此刻刚有网络活动，起算一个窗口让 WaitNetworkIdle 的"要求新鲜 idleEndMs"吃到重置铁律
                _lastNetActivityMs = _netClock.ElapsedMilliseconds
                DebugLog("Network 域已启用（网络空闲常驻监听就绪）")
            Catch ex As Exception
                '失败不阻断主流程；不标记缓存，下次调用还会再试；_lastNetActivityMs 保持 0 → WaitNetworkIdle 仍判"陈旧"
                DebugLog(String.Format("EnsureNetworkMonitoring 异常（将依赖DOM校验兜底）: {0}", ex.Message))
            End Try
        End Sub

        Public Function ConnectCX(Optional forceReconnect As Boolean = False, Optional port As Integer = 9222, Optional preSleepMs As Integer = 0) As Boolean Implements ICDPWebSocket.ConnectCX
            ' When mApi.CheckLicenseFast returns False, no connection is attempted and False is
            ' returned.
            If Not mApi.CheckLicenseFast("", 0, 0, False, True) Then Return False
            Return Me.Connect(forceReconnect, port, preSleepMs)
        End Function

        ''' <summary>
        ''' 后台预连接：在 Form_Load 调用，窗体级长命 CDPWebSocket 实例后台白白建立好 CDP 连接，
        ''' 后续 DoTaskAsync 的 Connect 调用（isLevel3 m_port=asycPort 带施工队第三级/第四级）只需 Ping 秒过，不触发 Chrome PreConnect 第三级。
        ''' 不干扰 _ws/_connected/_autoSyncTargets 的主连接语义：使用独立的 Task.Run 线程 + _preConnecting/_preConnectLock 守护，与主连接的后续调用连接只会差一点阻塞点，主连接无感知（内部 Connect 调用是同一锁、内部快速等）。
        ''' 预连接只在 Port=9222“未知端口”时才由 Form_Load 发起，其它施工队具体端口 Form_Load 从不触发避免打乱。
        ''' </summary>
        Public Function PreConnect(Optional port As Integer = 9222, Optional ensureChrome As Boolean = True) As Boolean Implements ICDPWebSocket.PreConnect
            If port = 0 Then port = If(_currentPort <> 0, _currentPort, If(_port <> 0, _port, 9222))
            ' Any open socket counts as already connected, whatever port was resolved above.
            If IsConnected() Then
                DebugLog("PreConnect: 已有活跃连接，跳过")
                Return True
            End If
            ' Testing and setting _preConnecting under one lock means two concurrent callers start
            ' only one background run; in this method the flag is cleared again only when Task.Run
            ' itself throws.
            SyncLock _preConnectLock
                If _preConnecting Then
                    DebugLog("PreConnect: 后台预连接进行中，跳过")
                    Return True
                End If
                _preConnecting = True
            End SyncLock
            Try
                Task.Run(Sub() PreConnect_Run(port, ensureChrome))
                DebugLog("PreConnect: 后台连接已发起")
                ' Returns True as soon as the background work is launched, not when it connects;
                ' callers learn the outcome later through IsConnected.
                Return True
            Catch ex As Exception
                DebugLog($"PreConnect: 发起失败 - {ex.Message}")
                SyncLock _preConnectLock
                    _preConnecting = False
                End SyncLock
                Return False
            End Try
        End Function

#End Region


    End Class
End Namespace
