' Provides the class's timing helpers, message-pumping sleeps, and the handlers that turn WebView2
' DevTools Protocol events into shared state. Console and network events are parsed with
' Newtonsoft.Json into bounded text logs, and SyncLock guards each list. Network idle tracking is
' a set of request ids: requestWillBeSent adds an id, loadingFinished removes it, navigation
' completion clears the set, and GetNetInflightCount reads its size. Frame and execution-context
' handlers keep _frames, the locked-frame fields and the frameId-to-contextId map in step. Two
' synchronous query methods refill that map by pumping messages until a CDP call finishes or times
' out. The remaining helpers turn argument objects into JavaScript variable prefixes and strip
' "return" from simple element scripts.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions

Namespace SWWebView2
Partial Public Class SWWebView2Core

    ''' <summary>
    ''' Maps a CDP frameId to its latest execution context id. The created handler and both query
    ''' methods write it, the destroyed handler removes entries, and the cleared handler empties it.
    ''' Code locks on the dictionary itself.
    ''' </summary>
    Public ReadOnly _frameIdToContextId As Dictionary(Of String, Long)
    ''' <summary>
    ''' Each entry reads as "HH:mm:ss.fff arg1 arg2 ...". The oldest entries are dropped once the
    ''' count passes _consoleMaxLines, and _consoleLock guards every change.
    ''' </summary>
    Private ReadOnly _consoleLogs As List(Of String)
    Private ReadOnly _consoleLock As Object
    ''' <summary>
    ''' Each entry reads as "seq time method url", capped at _netMaxEntries, with the oldest dropped
    ''' first. Guarded by _netLock.
    ''' </summary>
    Private ReadOnly _netRequests As List(Of String)
    Private ReadOnly _netLock As Object
    ''' <summary>
    ''' Counts logged requests for the life of the object. Trimming the list does not reset it, so
    ''' the first remaining entry can carry a high number.
    ''' </summary>
    Private _netSeq As Integer
    ''' <summary>
    ''' Holds requestIds of requests that have started but not finished. Because it is a set, a
    ''' requestId reported twice is counted once.
    ''' </summary>
    Private ReadOnly _netInflight As HashSet(Of String)
    Private _netInflightLock As Object
    ''' <summary>
    ''' Set while SleepWithDoEvents is pumping messages, so that a nested call made from inside
    ''' DoEvents does not start a second pumping loop.
    ''' </summary>
    Private _sleeping As Boolean

#Region "内部或隐藏方法"




#End Region

#Region "公共方法"


    ''' <summary>
    ''' 将输入的字符映射为对应的 DOM 的键码(DOM Code)字符串。
    ''' 用于发送键盘事件时的键码参数。
    ''' </summary>
    ''' <param name="c">需要映射的单个字符（可为字母、数字或部分标点符号）。</param>
    ''' <returns>返回对应的 DOM 标准键码</returns>
    ''' <remarks></remarks>
    Public Function GetCodeForChar(c As Char) As String
        ' Letters map case-insensitively, so 'q' and 'Q' both give "KeyQ". Shifted symbols map to
        ' the digit key they share, so '!' gives "Digit1". Any character not listed falls back to
        ' itself in upper case, so '?' gives "?".
        Select Case c
            Case " "c : Return "Space"
            Case Else
                ' 大写字母（需加 KeyShift 修饰符时应在外层判断）
                If Char.IsLetter(c) Then
                    ' Whether Shift is needed is left to the caller. Only the key code is produced
                    ' here.
                    Return "Key" & Char.ToUpper(c).ToString()
                ElseIf Char.IsDigit(c) Then
                    ' Example: '7' gives "Digit7".
                    Return "Digit" & c.ToString()
                Else
                    ' 处理标点符号
                    Select Case c
                        Case "."c : Return "Period"
                        Case ","c : Return "Comma"
                        Case "-"c : Return "Minus"
                        Case "="c : Return "Equal"
                        Case "/"c : Return "Slash"
                        Case ";"c : Return "Semicolon"
                        Case "'"c : Return "Quote"
                        Case "["c : Return "BracketLeft"
                        Case "]"c : Return "BracketRight"
                        Case "\"c : Return "Backslash"
                        Case "`"c : Return "Backquote"
                        ' Shift 组合键在字符串中直接传入已处理的上挡键，如“!”c -> "Digit1"
                        Case "!"c : Return "Digit1"
                        Case "@"c : Return "Digit2"
                        Case "#"c : Return "Digit3"
                        Case "$"c : Return "Digit4"
                        Case "%"c : Return "Digit5"
                        Case "^"c : Return "Digit6"
                        Case "&"c : Return "Digit7"
                        Case "*"c : Return "Digit8"
                        Case "("c : Return "Digit9"
                        Case ")"c : Return "Digit0"
                        Case Else : Return c.ToString().ToUpper()
                    End Select
                End If
        End Select
    End Function

    ''' <summary>
    ''' 休眠一段时间（毫秒），期间处理WinForms消息（DoEvents）
    ''' </summary>
    ''' <param name="ms">休眠时长（毫秒），必须>0才生效</param>
    ''' <remarks>
    ''' 兼容VB6风格，WinForms专属，内部使用Application.DoEvents保证UI响应，
    ''' 确保返回时延迟已完成。
    ''' 注意：
    ''' 1. 该方法绝对不能在UI线程之外的任何工作线程调用！
    ''' 2. 所有与UI元素交互的操作，必须在UI线程中进行。
    ''' </remarks>
    Public Sub SleepWithDoEvents(ms As Integer)
        ' 参数校验：仅在参数>0时执行，兼容VB6逻辑
        If ms <= 0 Then
            ' Zero or negative input returns at once and processes no messages.
            Return
        End If

        ' 防止调用者传入过大睡眠值导致方法长时间阻塞
        If ms > 60000 Then
            ' Example: 90000 is reduced to 60000, so the call blocks for about one minute at most.
            ms = 60000
        End If

        ' 已处于休眠中（重入调用），则直接使用Thread.Sleep
        If _sleeping Then
            ' DoEvents can run a handler that calls this method again. That inner call blocks
            ' without pumping, and its time still counts toward the outer call's stopwatch.
            Thread.Sleep(ms)
            Return
        End If

        _sleeping = True

        Try
            ' 核心延迟逻辑，兼顾SendKeys等的及时处理
            ' 注意：本方法执行者必须是UI线程（Winform base App）
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' The first DoEvents happens at about 100 ms, not at once. For ms=250, messages are
            ' pumped at about 100 ms and about 200 ms, and the loop ends at about 250 ms. A 50 ms
            ' sleep pumps nothing.
            Dim nextDoEventsTime As Long = 100
            While sw.ElapsedMilliseconds < ms
                ' 每隔约100毫秒处理一次消息，其余时间短暂睡眠以避免不必要的CPU占用
                If sw.ElapsedMilliseconds >= nextDoEventsTime Then
                    Application.DoEvents()
                    nextDoEventsTime = sw.ElapsedMilliseconds + 100
                End If
                ' The 10 ms slices mean the actual delay can run past ms by about one slice plus
                ' the time the last DoEvents took.
                Thread.Sleep(10)
            End While
        Finally
            ' Runs even if a handler reached through DoEvents throws, so later calls still pump
            ' messages.
            _sleeping = False
        End Try
    End Sub

    ''' <summary>
    ''' 休眠指定范围内的随机时长（毫秒），期间处理WinForms消息（DoEvents）
    ''' </summary>
    ''' <param name="minMs">休眠最短时长（毫秒）</param>
    ''' <param name="maxMs">休眠最长时长（毫秒）</param>
    ''' <remarks>
    ''' 用于模拟真实用户的不规则操作间隔
    ''' </remarks>
    Public Sub SleepRandomWithDoEvents(minMs As Integer, maxMs As Integer)
        ' Random.Next excludes its upper bound, so the +1 makes maxMs reachable. For example,
        ' (200, 500) gives a value from 200 to 500. If minMs is greater than maxMs+1, Random.Next
        ' throws ArgumentOutOfRangeException.
        Dim rnd As New Random()
        SleepWithDoEvents(rnd.Next(minMs, maxMs + 1))
    End Sub


    ''' <summary>
    ''' 开始指定key的计时器，并记录开始时间戳
    ''' </summary>
    ''' <param name="key">唯一标识，建议自定义名称（如"search"），如果已存在同名key，则覆盖</param>
    ''' <returns>True表示开始成功，False表示失败</returns>
    Public Function TimerStart(ByVal key As String) As Boolean
        ' An existing entry is replaced with a fresh stopwatch, so restarting a key resets it to
        ' zero. The method returns True on every path that completes.
        If _timers.ContainsKey(key) Then
            _timers.Remove(key)
        End If
        _timers.Add(key, Stopwatch.StartNew())
        Return True
    End Function

    ''' <summary>
    ''' 停止指定key的计时器
    ''' </summary>
    ''' <param name="key">唯一标识，建议自定义名称</param>
    ''' <returns>True表示停止成功，False表示失败</returns>
    Public Function TimerStop(ByVal key As String) As Boolean
        If _timers.ContainsKey(key) Then
            ' Stopping freezes the elapsed value, which TimerElapsedMs keeps returning. Stopping
            ' an already stopped key still returns True.
            _timers(key).Stop()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' 获取计时器已耗时(毫秒)
    ''' </summary>
    ''' <param name="key">唯一标识，建议自定义名称</param>
    ''' <returns>开始计时到现在的耗时(毫秒)</returns>
    Public Function TimerElapsedMs(ByVal key As String) As Double
        If _timers.ContainsKey(key) Then
            ' Returns the live value for a running timer and the frozen value for a stopped one.
            ' An unknown key gives 0, which looks the same as a timer that has only just started.
            Return _timers(key).ElapsedMilliseconds
        End If
        Return 0
    End Function

    ''' <summary>
    ''' 获取计时器已耗时(秒)
    ''' </summary>
    ''' <param name="key">唯一标识，建议自定义名称</param>
    ''' <returns>开始计时到现在的耗时(秒)</returns>
    Public Function TimerElapsedSeconds(ByVal key As String) As Double
        ' Example: 1534 ms gives 1.534 seconds.
        Return TimerElapsedMs(key) / 1000.0
    End Function

    ' Console 日志：通过 DevTools Protocol 监听 Runtime.consoleAPICalled
    Private Sub OnConsoleApiCalled(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            ' Holds the params of Runtime.consoleAPICalled. Its "args" array carries one entry per
            ' argument passed to the console call.
            Dim jsonStr = e.ParameterObjectAsJson
            If String.IsNullOrEmpty(jsonStr) Then Return
            Dim jo = Newtonsoft.Json.Linq.JObject.Parse(jsonStr)
            Dim argsArr = TryCast(jo("args"), Newtonsoft.Json.Linq.JArray)
            '如果没有参数，则退出
            If argsArr Is Nothing OrElse argsArr.Count = 0 Then Return

            ' 暴力转换：把每个参数对象转成字符串，再拼接
            Dim parts As New List(Of String)
            For Each arg In argsArr
                ' 取值时先尝试 value，再尝试 description，都没有就留空
                Dim value As Newtonsoft.Json.Linq.JToken = arg("value")
                If value IsNot Nothing Then
                    parts.Add(value.ToString()) ' 转成字符串
                Else
                    Dim desc As Newtonsoft.Json.Linq.JToken = arg("description")
                    If desc IsNot Nothing Then
                        parts.Add(desc.ToString())
                    End If
                    ' 既不是 value 也不是 description → 就不添加，结果为空
                End If
            Next

            ' 线程安全追加到全局日志列表
            Dim line = DateTime.Now.ToString("HH:mm:ss.fff") & " " & String.Join(" ", parts.ToArray())
            SyncLock _consoleLock
                _consoleLogs.Add(line)
                '如果日志超过最大行数，则清理多余的
                If _consoleLogs.Count > _consoleMaxLines Then
                    ' Removes only the overflow from the front. For example, with a cap of 500 and
                    ' 501 lines, the single oldest line is dropped.
                    _consoleLogs.RemoveRange(0, _consoleLogs.Count - _consoleMaxLines)
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>网络请求日志：通过 DevTools Protocol 监听 Network.requestWillBeSent，提取 method 和 url</summary>
    Private Sub OnNetRequestWillBeSent(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            Dim jsonStr = e.ParameterObjectAsJson
            If String.IsNullOrEmpty(jsonStr) Then Return
            Dim jo = Newtonsoft.Json.Linq.JObject.Parse(jsonStr)
            Dim req = jo("request")
            If req Is Nothing Then Return
            ' JTokStr gives "" for a missing or non-string token, so a request without a method
            ' still logs, just with an empty method.
            Dim method = JTokStr(req("method"))
            Dim url = JTokStr(req("url"))
            Dim reqId = JTokStr(jo("requestId"))
            ' 只记录 url 非空的请求
            If String.IsNullOrEmpty(url) Then Return
            _netSeq += 1
            ' Example: sequence 17 produces "17 14:03:07.512 GET " followed by the url.
            Dim line = _netSeq.ToString() & " " & DateTime.Now.ToString("HH:mm:ss.fff") & " " & method & " " & url
            ' 将 requestId 加入在途请求集合（发起即在途，不依赖 responseReceived 到达）
            If Not String.IsNullOrEmpty(reqId) Then
                SyncLock _netInflightLock
                    _netInflight.Add(reqId)
                End SyncLock
            End If
            SyncLock _netLock
                _netRequests.Add(line)
                ' Trims from the front in the same way as the console log, so at most
                ' _netMaxEntries lines remain.
                If _netRequests.Count > _netMaxEntries Then _netRequests.RemoveRange(0, _netRequests.Count - _netMaxEntries)
            End SyncLock
        Catch
        End Try
    End Sub

    ' 网络在途请求：监听 loadingFinished 从集合中移除 requestId，使"在途数"随请求完成而归零
    Private Sub OnNetLoadingFinished(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            Dim jsonStr = e.ParameterObjectAsJson
            If String.IsNullOrEmpty(jsonStr) Then Return
            Dim jo = Newtonsoft.Json.Linq.JObject.Parse(jsonStr)
            Dim reqId = JTokStr(jo("requestId"))
            If String.IsNullOrEmpty(reqId) Then Return
            SyncLock _netInflightLock
                ' Removing an id that is not in the set does nothing. Ids leave the set only here
                ' or when OnNavigationCompleted clears it.
                _netInflight.Remove(reqId)
            End SyncLock
        Catch
        End Try
    End Sub

    ' 无需处理：在途集合由 requestWillBeSent 推入、loadingFinished 推出，而非 responseReceived
    Private Sub OnNetResponseReceived(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
    End Sub

    ''' <summary>获取当前在途请求数（Network.loadingFinished 时 -1，队列为空则为 0 表示静止）</summary>
    Public Function GetNetInflightCount() As Integer
        ' 统计在途请求数（requestWillBeSent 时 +1，loadingFinished 时 -1，队列空=静止）
        SyncLock _netInflightLock
            ' Read under the same lock the handlers use. Zero means the set is empty.
            Return _netInflight.Count
        End SyncLock
    End Function

    ' 辅助方法
    Private Function GetFrameSource(f As CoreWebView2Frame) As String
        ' Takes "Source" by reflection, so a frame type without that public property yields ""
        ' rather than a compile-time dependency.
        If f Is Nothing Then Return ""
        Try
            Dim fType = f.GetType()
            Dim srcProp = fType.GetProperty("Source")
            If srcProp IsNot Nothing Then
                Dim val = srcProp.GetValue(f)
                If val IsNot Nothing Then Return val.ToString()
            End If
        Catch ex As Exception
            ' If the getter throws, the exception is logged and the method falls through to "".
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try
        Return ""
    End Function

    ' ==================== Frame 事件处理 ====================

    ''' <summary>子框架创建时调用，更新框架列表并记录日志</summary>
    Private Sub OnFrameCreated(sender As Object, e As CoreWebView2FrameCreatedEventArgs)
        Dim newFrame = e.Frame
        If newFrame Is Nothing Then Return
        ' 注册 Destroyed 事件用于后续清理；不在此处赋 _currentFrame
        AddHandler newFrame.Destroyed, AddressOf OnFrameDestroyed
        SyncLock _frames
            ' 兜底：如果已有同一个引用（防御性处理），先移除
            _frames.RemoveAll(Function(f) ReferenceEquals(f, newFrame))
            _frames.Add(newFrame)
        End SyncLock
        Log($"[FrameCreated] Name={newFrame.Name}")
        ' Raised after the lock is released, so handlers may touch _frames without waiting on this
        ' method.
        RaiseEvent FrameCreatedEvent(newFrame.Name)
    End Sub

    ''' <summary>子框架销毁时调用，更新框架列表并记录日志；仅当销毁的是当前锁定框架时才重置锁定状态</summary>
    Private Sub OnFrameDestroyed(sender As Object, e As Object)
        ' The destroyed frame arrives as the sender. Any other sender type is ignored.
        Dim destroyedFrame = TryCast(sender, CoreWebView2Frame)
        If destroyedFrame Is Nothing Then Return
        SyncLock _frames
            _frames.RemoveAll(Function(f) ReferenceEquals(f, destroyedFrame))
        End SyncLock
        ' 只有当前锁定框架被销毁时，才清除锁定并使框架执行 ID 失效，不影响无关框架的切换
        SyncLock _frameStateLock
            ' All four locked-frame fields are reset together, so no stale selector, internal id
            ' or context id outlives the frame. Destroying any other frame leaves them unchanged.
            If _currentFrame IsNot Nothing AndAlso ReferenceEquals(_currentFrame, destroyedFrame) Then
                _currentFrame = Nothing
                _currentFrameSelector = ""
                _frameExecutionContextId = 0
                _currentFrameInternalId = ""
            End If
        End SyncLock
        Log($"[FrameDestroyed] Name={destroyedFrame.Name}")
        RaiseEvent FrameDestroyedEvent(destroyedFrame.Name)
    End Sub

    ''' <summary>顶层页面导航完成时调用，触发导航完成事件</summary>
    Private Sub OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' 导航完成（含刷新）时清零 jQuery 就绪标志：旧页面 JS 上下文已随导航销毁
        _jqueryReady = False
        ' 顶层页面导航完成时，强制清零在途请求集合。
        ' 原因：导航（含刷新）会销毁所有旧资源和旧 JS 上下文，未完成的请求随之消失，
        ' 但 loadingFinished 永远不会触发，导致计数器残留"幽灵请求"永不归零。
        Try
            SyncLock _netInflightLock
                If _netInflight.Count > 0 Then
                    Log("[NetIdle] 导航完成，在途计数清零（原 " & _netInflight.Count.ToString() & " 个）")
                    _netInflight.Clear()
                End If
            End SyncLock
        Catch
        End Try
        ' The in-flight set is cleared before this event is raised. A handler that polls
        ' GetNetInflightCount therefore starts from an empty set.
        RaiseEvent NavigationCompleted(_core.Source, e.IsSuccess)
        ' On failure the log adds WebErrorStatus. The event itself fires whether or not navigation
        ' succeeded.
        If e.IsSuccess Then
            Log("导航完成: " & _core.Source)
        Else
            Log("导航失败: " & _core.Source & " 错误: " & e.WebErrorStatus.ToString())
        End If
    End Sub

    ' ==================== Execution Context Management ====================

    ''' <summary>监听 Runtime.executionContextCreated，缓存 frameId → contextId 映射，并命中当前锁定框架时同步设置 _frameExecutionContextId</summary>
    Private Sub OnExecutionContextCreated(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            Dim jsonStr = e.ParameterObjectAsJson
            If String.IsNullOrEmpty(jsonStr) Then Return
            Dim jo = Newtonsoft.Json.Linq.JObject.Parse(jsonStr)
            Dim ctx = jo("context")
            If ctx Is Nothing Then Return
            ' JTokLong returns 0 when the id is missing or fails to convert, so 0 is treated as
            ' "no context".
            Dim contextId As Long = JTokLong(ctx("id"))
            If contextId = 0 Then Return
            Dim auxData = ctx("auxData")
            If auxData Is Nothing Then Return
            ' Contexts that carry no frameId in auxData are skipped.
            Dim frameId As String = JTokStr(auxData("frameId"))
            If String.IsNullOrEmpty(frameId) Then Return
            ' 维护全局映射（随时可用，供 RunJS 提前执行时查询）
            SyncLock _frameIdToContextId
                ' The indexer overwrites, so the most recently created context for a frameId
                ' replaces any earlier one.
                _frameIdToContextId(frameId) = contextId
            End SyncLock
            ' 若该 frameId 正好是当前锁定框架，立即同步设置执行上下文 ID
            If frameId = _currentFrameInternalId Then
                _frameExecutionContextId = contextId
                Log($"[ExecutionContextCreated] 当前框架 contextId={contextId}, frameId={frameId}")
            End If
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>监听 Runtime.executionContextDestroyed，清理已失效的 frameId 映射条目；若失效的是当前锁定框架则重置 _frameExecutionContextId</summary>
    Private Sub OnExecutionContextDestroyed(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            Dim jsonStr = e.ParameterObjectAsJson
            If String.IsNullOrEmpty(jsonStr) Then Return
            Dim jo = Newtonsoft.Json.Linq.JObject.Parse(jsonStr)
            Dim destroyedContextId As Long = JTokLong(jo("executionContextId"))
            If destroyedContextId = 0 Then Return
            ' 清理全局映射：移除所有指向此 contextId 的条目
            SyncLock _frameIdToContextId
                ' The keys are copied to a list first, because removing entries from a Dictionary
                ' while enumerating it throws.
                Dim keysToRemove = _frameIdToContextId.Where(Function(kvp) kvp.Value = destroyedContextId).Select(Function(kvp) kvp.Key).ToList()
                For Each key In keysToRemove
                    _frameIdToContextId.Remove(key)
                Next
            End SyncLock
            ' 若销毁的正是当前锁定框架的上下文，重置 _frameExecutionContextId
            If _frameExecutionContextId = destroyedContextId Then
                _frameExecutionContextId = 0
                Log($"[ExecutionContextDestroyed] 当前框架 contextId={destroyedContextId} 已失效")
            End If
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>监听 Runtime.executionContextsCleared，全量清空映射并重置当前框架的执行上下文 ID 与框架状态</summary>
    Private Sub OnExecutionContextsCleared(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        ' 顶层离开（刷新/导航）时，所有 contextId 失效，清空全局映射
        SyncLock _frameIdToContextId
            ' The event carries no params, so everything is reset: the map and the locked-frame
            ' fields alike. Unlike OnFrameDestroyed, the lock is dropped whichever frame was
            ' selected, so a frame must be selected again before frame-scoped work.
            _frameIdToContextId.Clear()
        End SyncLock
        _frameExecutionContextId = 0
        _currentFrame = Nothing
        _currentFrameSelector = ""
        _currentFrameInternalId = ""
        Log($"[ExecutionContextsCleared] 所有执行上下文已清理，框架状态已重置")
    End Sub

    ''' <summary>主动查询一次 Runtime.getExecutionContexts，刷新 frameId → contextId 映射</summary>
    Private Sub RefreshFrameExecutionContextId()
        If _core Is Nothing Then Return

        Try
            ' 使用同步等待方式调用 CDP
            ' 查询所有执行上下文，此处纯查询无需重放 enable
            Dim enableTask = _core.CallDevToolsProtocolMethodAsync("Runtime.getExecutionContexts", "{}")
            Dim sw As Stopwatch = Stopwatch.StartNew()
            While Not enableTask.IsCompleted
                If sw.ElapsedMilliseconds > 2000 Then
                    Log("[RefreshFrameExecutionContextId] 查询超时，放弃")
                    ' On timeout the map is left as it was. The call may still finish later, but
                    ' its result is ignored.
                    Return
                End If
                Application.DoEvents()
                Thread.Sleep(10)
            End While

            ' A faulted task returns quietly, because reading Result would throw.
            If enableTask.IsFaulted OrElse Not enableTask.IsCompleted Then Return

            Dim jsonStr As String = enableTask.Result
            If String.IsNullOrEmpty(jsonStr) Then Return

            ' 解析 contexts 数组，缓存 frameId → contextId 映射
            Dim jo As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(jsonStr)
            Dim contexts As Newtonsoft.Json.Linq.JArray = TryCast(jo("contexts"), Newtonsoft.Json.Linq.JArray)
            If contexts Is Nothing Then Return

            ' Only the map is refreshed here. _frameExecutionContextId is not touched, unlike in
            ' TryForceQueryExecutionContext.
            For Each ctxToken As Newtonsoft.Json.Linq.JToken In contexts
                Dim contextId As Long = JTokLong(ctxToken("id"))
                Dim auxData = ctxToken("auxData")
                If auxData Is Nothing Then Continue For
                Dim frameId As String = JTokStr(auxData("frameId"))
                If String.IsNullOrEmpty(frameId) Then Continue For
                SyncLock _frameIdToContextId
                    _frameIdToContextId(frameId) = contextId
                End SyncLock
            Next
        Catch ex As Exception
            Log("[RefreshFrameExecutionContextId] 异常: " & ex.Message)
        End Try
    End Sub

    ''' <summary>强制向前端查询一次 Runtime.enable 和 Runtime.getExecutionContexts，同步获取执行上下文 ID</summary>
    Private Sub TryForceQueryExecutionContext()
        If _core Is Nothing Then Return

        ' 同步获取当前锁定框架，用于后续匹配 contextId
        Dim frame As CoreWebView2Frame = Nothing
        SyncLock _frameStateLock
            frame = _currentFrame
        End SyncLock
        ' There is nothing to match without a locked frame, so no CDP call is made.
        If frame Is Nothing Then Return

        Try
            ' 先调用 Runtime.enable，不检查可能抛出异常的结果对象
            Dim enableTask As Task(Of String) = _core.CallDevToolsProtocolMethodAsync("Runtime.enable", "{}")
            Dim enableSw As Stopwatch = Stopwatch.StartNew()
            While Not enableTask.IsCompleted
                If enableSw.ElapsedMilliseconds > 3000 Then
                    Exit While
                End If
                Application.DoEvents()
                Thread.Sleep(10)
            End While

            ' 再查询所有执行上下文
            Dim ctxTask As Task(Of String) = _core.CallDevToolsProtocolMethodAsync("Runtime.getExecutionContexts", "{}")
            Dim ctxSw As Stopwatch = Stopwatch.StartNew()
            While Not ctxTask.IsCompleted
                If ctxSw.ElapsedMilliseconds > 5000 Then
                    Log("[TryForceQueryExecutionContext] Runtime.getExecutionContexts 超时")
                    Exit While
                End If
                Application.DoEvents()
                Thread.Sleep(10)
            End While

            ' 检查结果是否可安全获取
            If ctxTask.IsFaulted Then
                Dim errMsg As String = "未知错误"
                If ctxTask.Exception IsNot Nothing AndAlso ctxTask.Exception.InnerExceptions.Count > 0 Then
                    Dim inner = ctxTask.Exception.InnerExceptions(0)
                    If inner IsNot Nothing AndAlso Not String.IsNullOrEmpty(inner.Message) Then
                        errMsg = inner.Message
                    End If
                End If
                Log("[TryForceQueryExecutionContext] 查询失败: " & errMsg)
                Return
            End If
            ' Reached when the loop above ended by timeout rather than completion.
            If Not ctxTask.IsCompleted Then
                Log("[TryForceQueryExecutionContext] 查询超时")
                Return
            End If

            Dim jsonStr As String = ctxTask.Result
            If String.IsNullOrEmpty(jsonStr) Then Return

            ' 解析 contexts 数组，更新全局 frameIdToContextId 映射，并尝试匹配 _currentFrameInternalId
            Dim jo As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(jsonStr)
            Dim contexts As Newtonsoft.Json.Linq.JArray = TryCast(jo("contexts"), Newtonsoft.Json.Linq.JArray)
            If contexts Is Nothing Then
                Log("[TryForceQueryExecutionContext] 无 contexts 数据")
                Return
            End If

            Dim targetFrameId As String = ""
            SyncLock _frameStateLock
                ' Takes a snapshot under the lock, so a frame switch during the loop does not
                ' change which id is matched.
                targetFrameId = _currentFrameInternalId
            End SyncLock

            Dim foundContextId As Long = 0
            For Each ctxToken As Newtonsoft.Json.Linq.JToken In contexts
                Dim contextId As Long = JTokLong(ctxToken("id"))
                If contextId = 0 Then Continue For

                Dim auxData = ctxToken("auxData")
                If auxData Is Nothing Then Continue For

                Dim frameId As String = JTokStr(auxData("frameId"))
                If String.IsNullOrEmpty(frameId) Then Continue For

                ' 更新全局映射
                SyncLock _frameIdToContextId
                    _frameIdToContextId(frameId) = contextId
                End SyncLock

                ' 如果 frameId 匹配当前锁定框架，记录 contextId
                If frameId = targetFrameId Then
                    foundContextId = contextId
                    Log($"[TryForceQueryExecutionContext] 强制查询成功匹配，contextId={contextId}, frameId={frameId}")
                    ' Stopping at the match means contexts later in the array are not added to the
                    ' map on this pass.
                    Exit For
                End If
            Next

            ' 如果没有精确匹配到 _currentFrameInternalId，但有可用 context，取第一个作为备选
            If foundContextId = 0 AndAlso contexts.Count > 0 Then
                Dim firstCtx As Newtonsoft.Json.Linq.JToken = contexts(0)
                Dim fallbackId As Long = JTokLong(firstCtx("id"))
                If fallbackId > 0 Then
                    foundContextId = fallbackId
                    Log($"[TryForceQueryExecutionContext] 使用首个可用 contextId={fallbackId}")
                End If
            End If

            ' Only positive ids are written, so a failed lookup keeps the previous
            ' _frameExecutionContextId.
            If foundContextId > 0 Then
                SyncLock _frameStateLock
                    _frameExecutionContextId = foundContextId
                End SyncLock
            End If

        Catch ex As Exception
            Log("[TryForceQueryExecutionContext] 异常: " & ex.Message)
        End Try
    End Sub

    ' ==================== JToken 安全取值辅助方法 ====================

    ''' <summary>宽松提取 JToken 中的字符串值，自动处理 JValue 包装；非字符串返回空字符串</summary>
    Private Function JTokStr(tok As Newtonsoft.Json.Linq.JToken) As String
        If tok Is Nothing Then Return ""
        Dim jv As Newtonsoft.Json.Linq.JValue = TryCast(tok, Newtonsoft.Json.Linq.JValue)
        If jv Is Nothing Then Return ""
        ' Only string values pass. A number such as 42 gives "", not "42".
        Dim s As String = TryCast(jv.Value, String)
        Return If(s, "")
    End Function

    ''' <summary>宽松提取 JToken 中的 Long 整数值，兼容 Int32/Int64；失败返回 0</summary>
    Private Function JTokLong(tok As Newtonsoft.Json.Linq.JToken) As Long
        If tok Is Nothing Then Return 0
        Dim jv As Newtonsoft.Json.Linq.JValue = TryCast(tok, Newtonsoft.Json.Linq.JValue)
        If jv Is Nothing Then Return 0
        Try
            ' Convert.ToInt64 accepts integer types, numeric strings and doubles, rounding the
            ' doubles. A JSON null has a Nothing value and yields 0. A non-numeric string throws
            ' FormatException, which is logged and turns into 0.
            Return Convert.ToInt64(jv.Value)
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return 0
        End Try
    End Function

    ' ==================== frameTree 节点查找方法 ====================

    ''' <summary>从 CDP Page.getFrameTree 返回的 JToken 树中，按 name 或 src 找到目标框架的 frameId；均为空时返回第一个有效 frameId</summary>
    Private Function FindFrameIdInTree(tree As Newtonsoft.Json.Linq.JToken, targetName As String, targetSrc As String) As String
        If tree Is Nothing Then Return ""
        Try
            ' 解析当前节点的 frame 对象
            Dim frameTok As Newtonsoft.Json.Linq.JToken = tree("frame")
            If frameTok Is Nothing Then
                ' 顶层节点可能在 frameTree 容器内
                frameTok = tree("frameTree")("frame")
                If frameTok Is Nothing Then Return ""
                Return FindFrameIdInTree(tree("frameTree"), targetName, targetSrc)
            End If

            Dim nodeName As String = JTokStr(frameTok("name"))
            Dim nodeUrl As String = JTokStr(frameTok("url"))
            Dim nodeId As String = JTokStr(frameTok("id"))

            ' 匹配条件：name 非空且与目标一致
            If Not String.IsNullOrEmpty(targetName) AndAlso nodeName = targetName Then
                Return nodeId
            End If
            ' 匹配条件：src 非空且 url 包含目标 src（忽略大小写）
            If Not String.IsNullOrEmpty(targetSrc) AndAlso Not String.IsNullOrEmpty(nodeUrl) Then
                ' A case-insensitive substring test, so "login.html" matches a url ending
                ' "/LOGIN.html?x=1".
                If nodeUrl.IndexOf(targetSrc, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return nodeId
                End If
            End If
            ' 两者均为空：直接返回当前节点 id
            If String.IsNullOrEmpty(targetName) AndAlso String.IsNullOrEmpty(targetSrc) AndAlso Not String.IsNullOrEmpty(nodeId) Then
                Return nodeId
            End If

            ' 递归搜索子树
            Dim childFrames As Newtonsoft.Json.Linq.JToken = tree("childFrames")
            If childFrames IsNot Nothing Then
                For Each child As Newtonsoft.Json.Linq.JToken In childFrames
                    ' The first child subtree that yields a non-empty id ends the search.
                    Dim found As String = FindFrameIdInTree(child, targetName, targetSrc)
                    If Not String.IsNullOrEmpty(found) Then Return found
                Next
            End If

            ' 两者均为空：返回当前节点 id
            If String.IsNullOrEmpty(targetName) AndAlso String.IsNullOrEmpty(targetSrc) AndAlso Not String.IsNullOrEmpty(nodeId) Then
                Return nodeId
            End If
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try
        Return ""
    End Function


    ' ==================== JS 参数传递与脚本执行 ====================

    ''' <summary>将 args 数组序列化为 JS 变量注入前缀字符串，使脚本内可通过 arg0、arguments 访问</summary>
    Private Function BuildArgsPrefix(args As Object) As String
        ' Nothing gives "", so the script runs without any arg variables. An empty array also
        ' gives "".
        If args Is Nothing Then Return ""

        Dim sb As New System.Text.StringBuilder()

        ' Example: {"a", 5} produces "var __arguments = new Array(2);", then "__arguments[0] =
        ' \"a\";" and "var arg0 = __arguments[0];", the same pair for index 1, and finally "var
        ' arguments = __arguments;". A List is not an Array, so it becomes a single JSON-array
        ' arg0.
        If TypeOf args Is Array Then
            Dim arr As Array = CType(args, Array)
            If arr.Length > 0 Then
                sb.AppendLine($"var __arguments = new Array({arr.Length});")
                For i As Integer = 0 To arr.Length - 1
                    Dim item As String = SerializeJsArgument(arr.GetValue(i))
                    sb.AppendLine($"__arguments[{i}] = {item};")
                    sb.AppendLine($"var arg{i} = __arguments[{i}];")
                Next
                sb.AppendLine("var arguments = __arguments;")
            End If
        Else
            Dim item As String = SerializeJsArgument(args)
            sb.AppendLine($"var __arguments = [{item}]; var arg0 = __arguments[0]; var arguments = __arguments;")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>将单个参数序列化为 JS 字面量字符串（支持 string/bool/int/long/double，其他类型用 JSON 序列化）</summary>
    Private Function SerializeJsArgument(arg As Object) As String
        If arg Is Nothing Then
            Return "null"
        ElseIf TypeOf arg Is String Then
            ' JsonConvert.ToString adds the quotes and escapes the content, so He said "hi"
            ' becomes "He said \"hi\"" as a JS string literal.
            Return JsonConvert.ToString(CStr(arg))
        ElseIf TypeOf arg Is Boolean Then
            Return If(CBool(arg), "true", "false")
        ElseIf TypeOf arg Is Integer OrElse TypeOf arg Is Long OrElse TypeOf arg Is Double Then
            ' Only Integer, Long and Double take this path. Other numeric types such as Single or
            ' Decimal go through JSON serialization below.
            Return arg.ToString()
        Else
            ' Example: a Dictionary becomes a JSON object literal and a Date becomes a quoted
            ' string.
            Return JsonConvert.SerializeObject(arg)
        End If
    End Function


    ' ==================== 脚本自动解压（元素脚本方法用）====================

    ''' <summary>为元素脚本方法准备脚本：保留复杂脚本原样；对简单脚本自动解包 return 关键字并移除末尾分号</summary>
    Private Function PrepareScriptForElementExecution(script As String) As String
        ' script must not be Nothing, because Trim is called on it directly.
        Dim s As String = script.Trim()
        ' Trailing semicolons end the statement and do not make the script complex, so
        ' "return a.b;" gives "a.b".
        If IsComplexScript(s.TrimEnd(";"c)) Then Return s
        ' Matches "return " with exactly one trailing space, in any case. "return(x)" is left
        ' unchanged.
        If s.ToLower().StartsWith("return ") Then
            s = s.Substring(7).Trim()
        End If
        ' Example: "  return a.b;;  " becomes "a.b".
        Return s.TrimEnd(";"c)
    End Function

    ''' <summary>判断脚本是否为复杂脚本（IIFE/function/多语句），true 则不解压 return 直接原样传递</summary>
    Private Function IsComplexScript(script As String) As Boolean
        ' The lower-cased copy is used only for the function-prefix test. The keyword regex below
        ' runs on the original text, so it matches keywords case-sensitively.
        Dim s As String = script.Trim().ToLower()

        ' 检查是否以 (function 开头（IIFE）
        If s.StartsWith("(function") OrElse s.StartsWith("function") Then
            Return True
        End If

        ' 检查是否包含分号（多语句）
        If script.Contains(";") Then
            Return True
        End If

        ' 检查是否包含关键字（var, let, const, function, if, for, while, try）
        If Regex.IsMatch(script, "\b(var|let|const|function|if|for|while|try)\b") Then
            Return True
        End If

        Return False
    End Function


#End Region
#Region "事件"

    ''' <summary>导航完成事件（参数：导航完成后的页面 URL、是否成功）</summary>
    Public Event NavigationCompleted As NavigationCompletedEventHandler

    ''' <summary>子框架创建事件（参数：子框架名称，即 HTML name 属性）</summary>
    ''' <remarks>框架创建后必须执行 SwitchToFrame 才能操作其内部 DOM</remarks>
    Public Event FrameCreatedEvent As FrameCreatedEventEventHandler

    ''' <summary>子框架销毁事件（参数：被销毁的子框架名称）</summary>
    Public Event FrameDestroyedEvent As FrameDestroyedEventEventHandler

#End Region
End Class
End Namespace
