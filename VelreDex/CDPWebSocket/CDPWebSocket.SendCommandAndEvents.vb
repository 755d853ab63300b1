' Lets callers drive a page over a DevTools Protocol WebSocket and get plain values back.
' SendCommandSync gives each command a rising id, registers a wait event under _messageLock, sends
' the JSON, and blocks until WsMessage stores the matching reply and signals that event, or until
' the timeout passes. Messages without an id go to HandleEventMessage, which collects console
' text, logs page exceptions, records requests, and feeds UpdateNetTracking's in-flight table and
' last-activity time. DisconnectInternal releases every pending wait and clears the queues.
' ExecuteScriptToElement(s) wrap a script, optionally run it inside the current iframe, and turn
' the remote objectIds into WebElement instances, while JsonParseToVba turns JSON into
' Scripting.Dictionary objects and arrays for VBA.
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Threading

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

        ' WebSocket 实例及同步原语

        ' 连接、上下文与网络跟踪状态

        ' ========== JSON/VBA 转换 ==========

        ''' <summary>
        ''' 将JSON文本解析为VBA可用的结构（Dictionary/Array等）
        ''' </summary>
        ''' <param name="jsonText">JSON文本</param>
        Public Function JsonParseToVba(jsonText As String) As Object Implements ICDPWebSocket.JsonParseToVba
            ' JToken.Parse throws on malformed text and nothing here catches it, so the exception
            ' reaches the caller. A scalar top level is allowed: the text "42" comes back as
            ' Integer 42.
            Dim token As JToken = JToken.Parse(jsonText)
            Return ConvertJTokenToVba(token)
        End Function

        ''' <summary>
        ''' Recursive dispatch on the token type. Objects and arrays recurse through the helpers
        ''' below, so the nesting depth of the result follows the JSON.
        ''' </summary>
        Private Function ConvertJTokenToVba(token As JToken) As Object
            If token Is Nothing Then Return Nothing

            Select Case token.Type
                Case JTokenType.Object
                    Return ConvertJObjectToVbaDictionary(CType(token, JObject))

                Case JTokenType.Array
                    Return ConvertJArrayToVbaArray(CType(token, JArray))

                Case JTokenType.String
                    Return token.ToString()

                ' Integers are read as Long and narrowed when they fit Int32. For example 5
                ' becomes Integer 5, while 3000000000 stays Long.
                Case JTokenType.Integer
                    Dim intValue As Long = token.ToObject(Of Long)()
                    If intValue >= Int32.MinValue AndAlso intValue <= Int32.MaxValue Then
                        Return CInt(intValue)
                    Else
                        Return intValue
                    End If

                Case JTokenType.Float
                    Return token.ToObject(Of Double)()

                Case JTokenType.Boolean
                    Return token.ToObject(Of Boolean)()

                Case JTokenType.Null, JTokenType.Undefined
                    Return Nothing

                ' Remaining token types, such as dates the parser recognised, are returned as
                ' their ToString text.
                Case Else
                    Return token.ToString()
            End Select
        End Function

        ''' <summary>
        ''' A COM Scripting.Dictionary is preferred for the VBA side. If the ProgID lookup yields
        ''' Nothing, or any step throws, the result is a .NET Dictionary from the fallback instead.
        ''' </summary>
        Private Function ConvertJObjectToVbaDictionary(jObject As JObject) As Object
            Try
                ' The resolved type is cached in _scriptingDictType. While the lookup keeps
                ' returning Nothing, it is retried on each object converted.
                If _scriptingDictType Is Nothing Then
                    _scriptingDictType = Type.GetTypeFromProgID("Scripting.Dictionary")
                End If

                If _scriptingDictType IsNot Nothing Then
                    Dim vbaDict As Object = Activator.CreateInstance(_scriptingDictType)
                    For Each prop As JProperty In jObject.Properties()
                        Dim vbaKey As String = prop.Name
                        Dim vbaValue As Object = ConvertJTokenToVba(prop.Value)
                        ' Add is invoked late-bound through reflection. The key is the property
                        ' name and the value is the converted child, which is Nothing for JSON
                        ' null.
                        _scriptingDictType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, vbaDict, New Object() {vbaKey, vbaValue})
                    Next

                    Return vbaDict
                Else
                    Return ConvertToVbaDictionaryFallback(jObject)
                End If
            Catch ex As Exception
                ' On any failure the fallback rebuilds the whole object from the JObject, so a
                ' partly filled COM dictionary is discarded.
                Return ConvertToVbaDictionaryFallback(jObject)
            End Try
        End Function

        Private Function ConvertToVbaDictionaryFallback(jObject As JObject) As Dictionary(Of String, Object)
            ' Fallback keys compare case-insensitively and are written through the indexer. So
            ' "Id" followed by "ID" leaves a single entry holding the second value.
            Dim dict As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each prop As JProperty In jObject.Properties()
                dict(prop.Name) = ConvertJTokenToVba(prop.Value)
            Next
            Return dict
        End Function

        ''' <summary>
        ''' Returns a zero-based Object array. Nothing or an empty JArray gives an empty array,
        ''' never Nothing.
        ''' </summary>
        Private Function ConvertJArrayToVbaArray(jArray As JArray) As Object()
            If jArray Is Nothing OrElse jArray.Count = 0 Then Return New Object() {}
            ' A VB array bound is the upper index, so Count - 1 allocates exactly Count slots.
            Dim result(jArray.Count - 1) As Object
            For i As Integer = 0 To jArray.Count - 1
                result(i) = ConvertJTokenToVba(jArray(i))
            Next
            Return result
        End Function

        ' ========== WebSocket连接管理 ==========

        ''' <summary>
        ''' 内部断开连接（执行完整的资源清理）
        ''' </summary>
        Private Sub DisconnectInternal()
            Try
                ' Session-scoped network tracking is reset so no in-flight request or list
                ' fingerprint from this connection carries over to the next.
                _networkDomainEnabledForSession = False
                _inFlightReqs.Clear()
                _lastListFingerprint = ""

                If _ws IsNot Nothing Then
                    ' Close is attempted only on an open socket. Sockets in any other state go
                    ' straight to Dispose.
                    If _ws.State = WebSocket4Net.WebSocketState.Open Then
                        Try
                            _ws.Close()
                        Catch ex As Exception
                            DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                        End Try
                    End If
                    ' The handler is detached before Dispose, so a late message from this socket
                    ' no longer reaches WsMessage and the queues that are cleared below.
                    RemoveHandler _ws.MessageReceived, AddressOf WsMessage
                    _ws.Dispose()
                    _ws = Nothing
                End If

                If _openMre IsNot Nothing Then
                    _openMre.Dispose()
                End If
                _openMre = Nothing

                ' 清理所有待处理的同步消息
                SyncLock _messageLock
                    ' Pending waits are released by setting their events; each waiter disposes its
                    ' own. Clearing the responses means no stale reply is handed to a later command
                    ' with a reused id.
                    For Each kvp In _messageQueue.Values
                        ' Setting the event wakes SendCommandSync's Wait with True. The waiter
                        ' needs _messageLock to read its reply, so it runs only after the clear
                        ' below, finds no response, and returns Nothing.
                        kvp.Set()
                    Next
                    _messageQueue.Clear()
                    _messageResponses.Clear()
                End SyncLock

                ' Connection identity is cleared only after the socket and the pending waits are
                ' gone.
                _connected = False
                _sessionId = ""
                _targetId = ""
                _pendingTargetId = Nothing
            Catch ex As Exception
                DebugLog($"断开连接时异常: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' 断开WebSocket连接（重置所有状态和上下文）
        ''' </summary>
        ''' <param name="重置连接状态参数">可选参数，传入任意值会重置连接有效期</param>
        Public Sub Disconnect(Optional 重置连接状态参数 As String = "") Implements ICDPWebSocket.Disconnect
            ' Beyond DisconnectInternal, this resets the connect time so ConnectionInfo reports 0
            ' s, drops the frame context, and stops the heartbeat. The parameter is not read.
            DebugLog("断开连接")
            DisconnectInternal()
            ' 重置连接状态
            _lastConnectTime = DateTime.MinValue
            ' _currentPort is kept, so a reconnect (ConnectCurrent, Connect with port 0) returns to the same browser.
            ' 重置框架和页面上下文
            _currentFrameSelector = ""
            ' The selector and its info are cleared together, so ExecuteScriptToElement(s) run in
            ' the top document after a disconnect.
            _currentFrameInfo = ""
            StopHeartbeat()
        End Sub

        ' ========== 连接有效期管理 ==========

        ''' <summary>
        ''' 设置/获取连接有效期（秒）
        ''' </summary>
        Public Property ConnectionValidDuration As Integer Implements ICDPWebSocket.ConnectionValidDuration
            Get
                Return _connectionValidDuration
            End Get
            Set(value As Integer)
                ' The value is clamped to 5..3600 seconds: 1 becomes 5, 7200 becomes 3600, and 60
                ' stays 60.
                _connectionValidDuration = Math.Max(5, Math.Min(3600, value))
            End Set
        End Property

        ''' <summary>
        ''' 获取连接详细信息
        ''' </summary>
        Public Function ConnectionInfo() As String Implements ICDPWebSocket.ConnectionInfo
            ' Elapsed seconds since the last connect, or 0 when the time holds the
            ' DateTime.MinValue sentinel set by Disconnect. Printed with F1 below, so 12.3456
            ' shows as "12.3".
            Dim connectedSeconds = If(_lastConnectTime = DateTime.MinValue, 0, (DateTime.Now - _lastConnectTime).TotalSeconds)
            Dim wsState = If(_ws Is Nothing, "无连接", _ws.State.ToString())
            Dim frameInfo = If(String.IsNullOrEmpty(_currentFrameSelector), "顶层文档",
                              $"框架[{_currentFrameSelector}]")
            Return $"状态: {If(IsConnected(""), "已连接", "未连接")}, WS状态: {wsState}, 端口: {_currentPort}, " &
                   $"已连接: {connectedSeconds:F1}s, 有效期: {_connectionValidDuration}s, " &
                   $"当前上下文: {frameInfo}, 会话: {If(String.IsNullOrEmpty(_sessionId), "无", "有")}"
        End Function

        ' ========== 消息处理 ==========

        ''' <summary>
        ''' 发送命令并等待响应（同步）
        ''' </summary>
        ''' <param name="method">方法名（如 "Runtime.evaluate"）</param>
        ''' <param name="params">参数JObject</param>
        ''' <param name="timeoutMs">超时毫秒数</param>
        ''' <returns>响应JObject或Nothing（超时/失败）</returns>
        Friend Function SendCommandSync(method As String, params As JObject, Optional timeoutMs As Integer = 3000) As JObject
            ' While _isConnecting is set, the usability check is skipped, so commands issued
            ' during connection setup still go out.
            If Not _isConnecting Then
                If Not IsConnected("") Then
                    DebugLog($"连接不可用，无法发送命令: {method}")
                    Return Nothing
                End If
            End If

            ' Interlocked.Increment gives a distinct id per call even across threads. Two
            ' concurrent senders can never share a queue slot.
            Dim id As Integer = Interlocked.Increment(_messageIdCounter)

            Dim msg As New JObject()
            msg.Add("id", id)
            msg.Add("method", method)
            ' A missing params object is sent as {}, so the message always carries id, method and
            ' params.
            msg.Add("params", If(params, New JObject()))
            Dim message As JObject = msg

            ' When a target session is attached, its sessionId routes the command to that session.
            ' Without one, the command goes to the browser-level connection.
            If Not String.IsNullOrEmpty(_sessionId) Then
                message("sessionId") = _sessionId
            End If

            ' The event is registered under the lock before sending. A reply that arrives
            ' immediately still finds its id, whereas WsMessage only logs ids that are not in
            ' _messageQueue.
            Dim responseEvent As New ManualResetEventSlim(False)

            SyncLock _messageLock
                _messageQueue(id) = responseEvent
            End SyncLock

            Try
                Dim json As String = message.ToString(Newtonsoft.Json.Formatting.None)
                DebugLog($"→ {method} (id={id})")

                ' _wsLock serialises sends with other socket users. The Nothing check covers a
                ' disconnect that ran after the queue entry was added.
                SyncLock _wsLock
                    If _ws Is Nothing Then
                        DebugLog($"_ws 已清理，放弃发送: {method}")
                        Return Nothing
                    End If
                    _ws.Send(json)
                End SyncLock

                ' Wait returns True when WsMessage stores the reply, or when DisconnectInternal
                ' releases all waits. False means timeoutMs elapsed first.
                If responseEvent.Wait(timeoutMs) Then
                    SyncLock _messageLock
                        _messageQueue.Remove(id)
                        Dim resp As JObject = Nothing
                        ' A signal without a stored response means DisconnectInternal released the
                        ' wait, so the command ends with Nothing.
                        If _messageResponses.TryGetValue(id, resp) Then
                            _messageResponses.Remove(id)
                            ' Protocol error replies carry "error" instead of "result". They are
                            ' logged and returned as Nothing, the same value as a timeout.
                            Dim errToken = resp("error")
                            If errToken IsNot Nothing Then
                                DebugLog($"← {method} 返回错误: {errToken.ToString()}")
                                Return Nothing
                            End If
                            ' The whole reply message is returned, so callers read nested paths
                            ' such as "result.result.value".
                            Return resp
                        Else
                            DebugLog($"← {method} 响应被移除 (id={id})")
                            Return Nothing
                        End If
                    End SyncLock
                Else
                    ' After a timeout both entries are removed. A reply arriving later is then
                    ' logged by WsMessage as unexpected instead of being stored.
                    SyncLock _messageLock
                        _messageQueue.Remove(id)
                        _messageResponses.Remove(id)
                    End SyncLock
                    DebugLog($"← {method} 超时 {timeoutMs}ms")
                    Return Nothing
                End If
            Catch ex As Exception
                DebugLog($"发送命令 {method} 时异常: {ex.Message}")
                SyncLock _messageLock
                    _messageQueue.Remove(id)
                    _messageResponses.Remove(id)
                End SyncLock
                Return Nothing
            Finally
                ' The event is disposed here on exit from every path through the Try.
                responseEvent.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Runs for each incoming frame. Text that is not a JSON object is logged and dropped,
        ''' frames with an "id" are replies, and frames without one are events.
        ''' </summary>
        Private Sub WsMessage(sender As Object, e As WebSocket4Net.MessageReceivedEventArgs)
            Try
                Dim json As JObject
                Try
                    json = JObject.Parse(e.Message)
                Catch ex As Exception
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    DebugLog("无法解析消息为JSON")
                    Return
                End Try

                Dim idToken = json("id")
                If idToken IsNot Nothing Then
                    ' 响应消息
                    Dim id As Integer = CType(idToken, Integer)
                    SyncLock _messageLock
                        If _messageQueue.ContainsKey(id) Then
                            ' The response is stored before the event is set, and both happen
                            ' under _messageLock. A woken SendCommandSync therefore always finds
                            ' the reply in place.
                            _messageResponses(id) = json
                            _messageQueue(id).Set()
                        Else
                            ' Replies to commands that already timed out or were cleared during
                            ' disconnect end up here and are discarded.
                            DebugLog($"收到未期待的响应 ID={id}")
                        End If
                    End SyncLock
                Else
                    ' 事件消息
                    HandleEventMessage(json)
                End If
            Catch ex As Exception
                DebugLog($"处理消息时异常: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Events with no "method" are ignored. Any Network.* event first updates the in-flight
        ''' tracking, then the Select handles the few events that are recorded or logged.
        ''' </summary>
        Private Sub HandleEventMessage(json As JObject)
            Dim methodToken = json("method")
            If methodToken Is Nothing Then Return
            Dim method As String = methodToken.ToString()
            Dim params As JToken = json("params")

            If method IsNot Nothing AndAlso method.StartsWith("Network.") Then
                ' A missing params token becomes Nothing here, and UpdateNetTracking returns at
                ' once for Nothing.
                UpdateNetTracking(method, CType(params, JObject))
            End If

            Select Case method
                ' Console arguments are joined with spaces, using each primitive's "value" and
                ' otherwise the remote object's JSON. For example console.log("a", 1) is stored as
                ' "a 1".
                Case "Runtime.consoleAPICalled"
                    SyncLock _consoleMessages
                        Dim args As JToken = params("args")
                        If args IsNot Nothing Then
                            Dim messageText As String = String.Join(" ", args.Select(Function(t)
                                                                                         Dim v = t("value")
                                                                                         If v Is Nothing Then
                                                                                             Return t.ToString()
                                                                                         Else
                                                                                             Return v.ToString()
                                                                                         End If
                                                                                     End Function))
                            _consoleMessages.Add(messageText)
                            DebugLog($"控制台: {messageText}")
                        End If
                    End SyncLock

                Case "Network.requestWillBeSent"
                    ' Request records are kept only while _networkMonitoringEnabled is set.
                    ' In-flight tracking above runs regardless, and missing url, method or
                    ' timestamp fields are stored as "".
                    If _networkMonitoringEnabled Then
                        If params IsNot Nothing Then
                            SyncLock _networkRequests
                                Dim request As JToken = params("request")
                                If request IsNot Nothing Then
                                    Dim urlToken = request("url")
                                    Dim methodToken2 = request("method")
                                    Dim timestampToken = params("timestamp")
                                    _networkRequests.Add(New Dictionary(Of String, String) From {
                                        {"url", If(urlToken IsNot Nothing, urlToken.ToString(), "")},
                                        {"method", If(methodToken2 IsNot Nothing, methodToken2.ToString(), "")},
                                        {"timestamp", If(timestampToken IsNot Nothing, timestampToken.ToString(), "")}
                                    })
                                End If
                            End SyncLock
                        End If
                    End If

                ' Page exceptions are only logged, with their "text" or a fallback label.
                Case "Runtime.exceptionThrown"
                    Dim exceptionDetails As JToken = params("exceptionDetails")
                    If exceptionDetails IsNot Nothing Then
                        Dim textToken = exceptionDetails("text")
                        DebugLog($"JS异常: {If(textToken IsNot Nothing, textToken.ToString(), "未知异常")}")
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' The in-flight table maps requestId to its start time on _netClock. Finished, failed and
        ''' cancelled events remove the entry, and each change stamps _lastNetActivityMs atomically.
        ''' </summary>
        Private Sub UpdateNetTracking(methodStr As String, params As JObject)
            Try
                If params Is Nothing Then Return
                Select Case methodStr
                    Case "Network.requestWillBeSent"
                        Dim reqTok = params("requestId")
                        If reqTok Is Nothing Then Return
                        Dim typeTok = params("type")
                        Dim reqType As String = If(typeTok IsNot Nothing, typeTok.ToString(), "")
                        ' _netTrackTypes is a comma list compared case-insensitively. With
                        ' "xhr,fetch", a request of type "Fetch" is tracked, while "Image" or an
                        ' empty type is ignored; an empty filter tracks every request.
                        If Not String.IsNullOrEmpty(_netTrackTypes) Then
                            If String.IsNullOrEmpty(reqType) OrElse
                               Not _netTrackTypes.ToLower().Split(","c).Contains(reqType.ToLower()) Then
                                Return
                            End If
                        End If
                        ' A requestId seen again overwrites its start time with the latest value.
                        _inFlightReqs(reqTok.ToString()) = _netClock.ElapsedMilliseconds
                        Interlocked.Exchange(_lastNetActivityMs, _netClock.ElapsedMilliseconds)
                    Case "Network.loadingFinished",
                         "Network.loadingFailed",
                         "Network.loadingCanceled"
                        Dim reqTok = params("requestId")
                        If reqTok Is Nothing Then Return
                        Dim dummy As Long
                        ' Only removal of a tracked entry counts as activity, so completions of
                        ' filtered-out requests leave the last-activity time unchanged.
                        If _inFlightReqs.TryRemove(reqTok.ToString(), dummy) Then
                            Interlocked.Exchange(_lastNetActivityMs, _netClock.ElapsedMilliseconds)
                        End If
                End Select
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Drops entries older than staleMs. With now = 10000, start = 4000 and staleMs = 5000, the
        ''' age is 6000 &gt; 5000, so the entry is removed.
        ''' </summary>
        Private Sub PurgeStaleInFlight(staleMs As Long)
            Try
                If _inFlightReqs.IsEmpty Then Return
                Dim now As Long = _netClock.ElapsedMilliseconds
                Dim dummy As Long
                For Each kvp In _inFlightReqs
                    If now - kvp.Value > staleMs Then
                        _inFlightReqs.TryRemove(kvp.Key, dummy)
                    End If
                Next
            Catch
            End Try
        End Sub

        ' ========== 执行脚本到元素/元素集合 ==========

        Public Function ExecuteScriptToElement(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As IWebElement Implements ICDPWebSocket.ExecuteScriptToElement
            Try
                ' An empty script returns Nothing without any call to the browser.
                If String.IsNullOrEmpty(script) Then Return Nothing

                Dim argsPrefix As String = BuildArgsPrefix(args)
                Dim preparedScript As String = PrepareScriptForElementExecution(script)

                ' The wrapper keeps a single value: from a jQuery object or an array it takes the
                ' first item, and any other value is returned as is. A page exception is logged to
                ' the console and yields null.
                Dim wrappedScript As String = $"
                            (function() {{
                            try {{
                                {argsPrefix}
                                var result = {preparedScript};
                                // 如果是jQuery对象，取第一个DOM元素
                                if (result && result.jquery && result.length > 0) return result[0];
                                // 如果是数组，取第一个
                                if (Array.isArray(result) && result.length > 0) return result[0];
                                // 否则直接返回（假设是DOM元素或null）
                                return result;
                            }} catch(e) {{
                                console.error('ExecuteScriptToElement error:', e);
                                return null;
                            }}
                            }})()"

                Dim response As JObject
                ' Inside a frame, the wrapped script is JSON-escaped into a string literal and run
                ' with the iframe window's eval, so it sees that frame's globals. The selector is
                ' escaped the same way so quotes in it stay intact.
                Dim isInFrame As Boolean = Not String.IsNullOrEmpty(_currentFrameSelector)
                If Not isInFrame Then
                    response = ExecuteScriptWithResult(wrappedScript)
                Else
                    Dim escapedSel As String = Newtonsoft.Json.JsonConvert.ToString(_currentFrameSelector)
                    Dim escapedScript As String = Newtonsoft.Json.JsonConvert.ToString(wrappedScript)
                    Dim frameScript As String = $"
                            (function() {{
                            try {{
                                var iframe = document.querySelector({escapedSel});
                                if (!iframe || !iframe.contentWindow) return null;
                                var frameWindow = iframe.contentWindow;
                                var frameDocument = frameWindow.document;
                                // 在框架上下文中执行脚本
                                var result = frameWindow.eval({escapedScript});
                                return result;
                            }} catch(e) {{
                                console.error('框架内执行错误:', e);
                                return null;
                            }}
                            }})()"
                    response = ExecuteScriptWithResult(frameScript)
                End If

                If response Is Nothing Then
                    DebugLog("ExecuteScriptToElement: ExecuteScriptWithResult 返回 Nothing")
                    Return Nothing
                End If

                ' A null or primitive result carries no objectId, so it ends here as Nothing.
                Dim objectId As String = ExtractObjectIdFromResult(response)
                If String.IsNullOrEmpty(objectId) Then
                    DebugLog("ExecuteScriptToElement: 无法提取 objectId")
                    Return Nothing
                End If

                ' LastFoundElement is set only on success and cleared on an exception. The earlier
                ' Nothing returns leave it unchanged.
                Dim webElement As WebElement = WebElement.WithOwnPath(Me, objectId)
                LastFoundElement = webElement
                ' The optional network wait runs only after an element was found, before it is
                ' returned.
                If wait Then WaitForNetworkIdle(30.0F, 300, 100)
                Return webElement

            Catch ex As Exception
                DebugLog($"ExecuteScriptToElement 异常: {ex.Message}")
                LastFoundElement = Nothing
                Return Nothing
            End Try
        End Function

        Public Function ExecuteScriptToElements(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As IWebElementCollection Implements ICDPWebSocket.ExecuteScriptToElements
            Try
                ' Every failure path in this method returns an empty collection, never Nothing.
                If String.IsNullOrEmpty(script) Then
                    Return New WebElementCollection(New IWebElement() {}, "")
                End If

                Dim argsPrefix As String = BuildArgsPrefix(args)
                Dim preparedScript As String = PrepareScriptForElementExecution(script)

                ' The wrapper flattens the result into a plain array: jQuery objects through each,
                ' NodeList-like objects with length and item, arrays as they are, one truthy value
                ' as a one-element array, and falsy values as [].
                Dim wrappedScript As String = $"
                        (function() {{
                        try {{
                            {argsPrefix}
                            var result = {preparedScript};
                            var arr = [];
                            // 处理jQuery对象
                            if (result && result.jquery) {{
                                result.each(function() {{ arr.push(this); }});
                                return arr;
                            }}
                            // 处理NodeList
                            if (result && result.length !== undefined && typeof result.item === 'function') {{
                                for (var i = 0; i < result.length; i++) arr.push(result[i]);
                                return arr;
                            }}
                            // 处理普通数组
                            if (Array.isArray(result)) return result;
                            // 单个元素包装为数组
                            if (result) return [result];
                            return [];
                        }} catch(e) {{
                            console.error('ExecuteScriptToElements error:', e);
                            return [];
                        }}
                        }})()"

                Dim response As JObject
                Dim isInFrame As Boolean = Not String.IsNullOrEmpty(_currentFrameSelector)
                If Not isInFrame Then
                    response = ExecuteScriptWithResult(wrappedScript)
                Else
                    Dim escapedSel As String = Newtonsoft.Json.JsonConvert.ToString(_currentFrameSelector)
                    Dim escapedScript As String = Newtonsoft.Json.JsonConvert.ToString(wrappedScript)
                    ' Within a frame, the wrapper's array comes back unchanged from eval, and a
                    ' missing iframe yields an empty array.
                    Dim frameScript As String = $"
                            (function() {{
                            try {{
                                var iframe = document.querySelector({escapedSel});
                                if (!iframe || !iframe.contentWindow) return [];
                                var frameWindow = iframe.contentWindow;
                                var frameDocument = frameWindow.document;
                                // 在框架上下文中执行脚本
                                var result = frameWindow.eval({escapedScript});
                                return result;
                            }} catch(e) {{
                                console.error('框架内执行错误:', e);
                                return [];
                            }}
                            }})()"
                    response = ExecuteScriptWithResult(frameScript)
                End If

                If response Is Nothing Then
                    DebugLog("ExecuteScriptToElements: ExecuteScriptWithResult 返回 Nothing")
                    Return New WebElementCollection(New IWebElement() {}, "")
                End If

                Dim arrayObjectId As String = ExtractObjectIdFromResult(response)
                If String.IsNullOrEmpty(arrayObjectId) Then
                    DebugLog("ExecuteScriptToElements: 无法提取数组 objectId")
                    Return New WebElementCollection(New IWebElement() {}, "")
                End If

                ' The length is fetched by value. If the call fails or the value does not parse,
                ' count stays 0 and the result is treated as empty.
                Dim lengthCallParams = New JObject() From {
                    {"objectId", arrayObjectId},
                    {"functionDeclaration", "function() { return this.length; }"},
                    {"returnByValue", True}
                }
                Dim lengthResp = Me.SendCommandSync("Runtime.callFunctionOn", lengthCallParams, CALLFUNCTION_TIMEOUT_MS)
                Dim count As Integer = 0
                If lengthResp IsNot Nothing Then
                    Dim valToken = lengthResp.SelectToken("result.result.value")
                    If valToken IsNot Nothing Then Integer.TryParse(valToken.ToString(), count)
                End If

                If count = 0 Then
                    Dim releaseParams = New JObject() From {{"objectId", arrayObjectId}}
                    ' The array's remote object is released before the early return, so the page
                    ' does not keep holding it.
                    Me.SendCommandSync("Runtime.releaseObject", releaseParams, RELEASE_OBJECT_TIMEOUT_MS)
                    Return New WebElementCollection(New IWebElement() {}, "")
                End If

                Dim elements As New List(Of IWebElement)()
                ' The item count is capped: a 2500-item result yields at most its first 1000
                ' items.
                Dim maxCount As Integer = Math.Min(count, 1000)
                For i As Integer = 0 To maxCount - 1
                    Try
                        Dim indexCallParams = New JObject()
                        indexCallParams.Add("objectId", arrayObjectId)
                        indexCallParams.Add("functionDeclaration", $"function() {{ return this[{i}]; }}")
                        ' The item is fetched as a remote object so that it gets its own objectId.
                        ' Items without one, such as primitives or null, are skipped.
                        indexCallParams.Add("returnByValue", False)
                        ' Each index costs one Runtime.callFunctionOn round trip with its own
                        ' timeout. Failed items are logged and skipped, so the collection can be
                        ' shorter than count.
                        Dim elemResp = Me.SendCommandSync("Runtime.callFunctionOn", indexCallParams, CALLFUNCTION_TIMEOUT_MS)
                        If elemResp IsNot Nothing Then
                            Dim elemObjectId As String = ExtractObjectIdFromResult(elemResp)
                            If Not String.IsNullOrEmpty(elemObjectId) Then
                                elements.Add(WebElement.WithOwnPath(Me, elemObjectId))
                            End If
                        End If
                    Catch ex As Exception
                        DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    End Try
                Next

                Dim releaseArrayParams = New JObject() From {{"objectId", arrayObjectId}}
                ' Only the array handle is released. The objectIds of the items stay in use by the
                ' WebElement instances built above.
                Me.SendCommandSync("Runtime.releaseObject", releaseArrayParams, RELEASE_OBJECT_TIMEOUT_MS)

                Dim collection As New WebElementCollection(elements.ToArray(), "")
                ' LastFoundElements is replaced on success. An exception sets it to an empty
                ' collection.
                LastFoundElements = collection
                If wait Then WaitForNetworkIdle(30.0F, 300, 100)
                Return collection

            Catch ex As Exception
                DebugLog($"ExecuteScriptToElements 异常: {ex.Message}")
                LastFoundElements = New WebElementCollection(New IWebElement() {}, "")
                Return New WebElementCollection(New IWebElement() {}, "")
            End Try
        End Function

        ''' <summary>
        ''' Builds JavaScript that exposes args as __arguments and arg0, arg1, and so on, using the
        ''' text from SerializeArgument. A non-empty array gives one entry per element, a single
        ''' value gives arg0 only, and Nothing or an empty array gives "".
        ''' </summary>
        Private Function BuildArgsPrefix(args As Object) As String
            If args Is Nothing Then Return ""
            Dim sb As New StringBuilder()
            If TypeOf args Is Array Then
                Dim arr As Array = CType(args, Array)
                If arr.Length > 0 Then
                    ' For {"a", 5} this emits new Array(2), then __arguments[0] and arg0 from "a",
                    ' then __arguments[1] and arg1 from 5.
                    sb.AppendLine("var __arguments = new Array(" & arr.Length & ");")
                    Dim i As Integer = 0
                    For Each argVal In arr
                        Dim jsonArg As String = SerializeArgument(argVal)
                        sb.AppendLine($"__arguments[{i}] = {jsonArg};")
                        sb.AppendLine($"var arg{i} = __arguments[{i}];")
                        i += 1
                    Next
                    ' Assigning to arguments throws in strict code. The try lets the script
                    ' continue, and argN and __arguments remain usable either way.
                    sb.AppendLine("try { arguments = __arguments; } catch(e) { /* 严格模式下可能失败，使用 argN 或 __arguments */ }")
                End If
            Else
                Dim jsonArg As String = SerializeArgument(args)
                sb.AppendLine($"var __arguments = [{jsonArg}];")
                sb.AppendLine("var arg0 = __arguments[0];")
                sb.AppendLine("try { arguments = __arguments; } catch(e) { /* 严格模式下可能失败 */ }")
            End If
            Return sb.ToString()
        End Function

    End Class
End Namespace
