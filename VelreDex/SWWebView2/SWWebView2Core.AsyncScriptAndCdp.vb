' Runs JavaScript and Chrome DevTools Protocol commands against the WebView2 core, either in the
' currently selected frame or in the main document. The frame state (_currentFrame,
' _currentFrameSelector, _frameExecutionContextId, _currentFrameInternalId) is shared between
' these methods: a non-empty selector puts execution into frame mode, and the cached frame object
' is used when present. ExecuteJSAsync wraps caller script in a try/catch IIFE and turns the JSON
' result into a plain string. AttachCdpAsync enables the Runtime domain and subscribes the
' execution-context handlers. SwEmbedReadyCheckAsync runs a readiness probe and gives up after a
' timeout.
Option Strict On
Option Explicit On
Imports System.Drawing.Imaging
Imports Microsoft.Web.WebView2.Core
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Namespace SWWebView2
    Partial Public Class SWWebView2Core


        ''' <summary>
        ''' 在当前 frame 上下文中执行 js 代码
        ''' <para>frame 缓存丢失时尝试重新获取；重新获取失败则清除 frame 引用并在主文档中执行。</para>
        ''' </summary>
        ''' <param name="script"></param>
        ''' <returns></returns>
        ''' 
        Public Async Function ExecuteScriptInFrameContextAsync(script As String) As Task(Of String)
            ' Both a cached frame and a selector are needed for the fast path; the selector alone
            ' means the frame object was lost.
            If _currentFrame IsNot Nothing AndAlso Not String.IsNullOrEmpty(_currentFrameSelector) Then
                Return Await _currentFrame.ExecuteScriptAsync(script)
            End If

            ' frame 丢失时尝试重新获取
            If Not String.IsNullOrEmpty(_currentFrameSelector) AndAlso _currentFrame Is Nothing Then
                Log("[ExecuteScriptInFrameContextAsync] 缓存丢失，尝试重新获取 frame")
                ' Tries to rebuild the frame from the stored selector before falling back to the
                ' main document.
                Dim reacquired As Boolean = Await SwitchToFrameAsync(False, _currentFrameSelector, Nothing)
                If reacquired AndAlso _currentFrame IsNot Nothing Then
                    Return Await _currentFrame.ExecuteScriptAsync(script)
                End If

                ' 清除残留 frame 引用
                _currentFrameSelector = ""
                _currentFrame = Nothing
                _frameExecutionContextId = 0
                _currentFrameInternalId = ""
                Return Await _core.ExecuteScriptAsync(script)
            End If

            ' No selector means no frame mode, so the script runs in the main document.
            Return Await _core.ExecuteScriptAsync(script)
        End Function

        ''' <summary>
        ''' 外置嵌入就绪探针：执行探针脚本并回读结果，超时返回空。
        ''' </summary>
        <ComVisible(False)>
        Public Async Function SwEmbedReadyCheckAsync(Optional timeoutMs As Integer = 2000) As Task(Of String)
            Try
                If _core Is Nothing Then Return "0|未初始化"
                Dim probeTask As Task(Of String) = Nothing
                Try
                    ' A synchronous throw from ExecuteScriptAsync is reported as a start failure;
                    ' failure results use the "0|reason" form.
                    probeTask = _core.ExecuteScriptAsync(SwEmbedReadyProbeJs())
                Catch
                    Return "0|启动失败"
                End Try
                If probeTask Is Nothing Then Return "0|启动失败"

                ' Races the probe against a delay. With timeoutMs = 2000, a probe still running
                ' after 2 s yields "", and the probe task is left to finish on its own.
                Dim completed As Task = Await Task.WhenAny(probeTask, Task.Delay(timeoutMs))
                If completed IsNot probeTask OrElse Not probeTask.IsCompleted Then Return "" ' 超时，返回空让 JS 轮询

                ' Fault is checked before reading Result, which would otherwise rethrow the script
                ' error.
                If probeTask.IsFaulted Then Return "0|脚本异常"
                Dim raw As String = SwEmbedUnwrapEval(probeTask.Result)
                If String.IsNullOrEmpty(raw) Then Return "0|返回空"
                Return raw
            Catch ex As Exception
                Log("[外置就绪探针] 异常: " & ex.Message)
                Return "0|" & ex.Message
            End Try
        End Function

        Public Async Function AttachCdpAsync() As Task

            ' A snapshot of the core is taken so a replacement during the awaits below can be
            ' detected.
            Dim coreSnapshot As CoreWebView2 = _core
            If coreSnapshot Is Nothing Then
                Return
            End If
            Try

                ' Runtime.enable
                Dim sw As Stopwatch = Stopwatch.StartNew()
                ' This call is not in the inner try, so if Runtime.enable fails the outer catch
                ' runs and no events are subscribed.
                Await coreSnapshot.CallDevToolsProtocolMethodAsync("Runtime.enable", "{}")
                Log("[AttachCdp] Runtime.enable 完成: " & sw.ElapsedMilliseconds & "ms")

                ' Network.enable —— 资源请求监听用，失败不影响主流程
                Try
                    Await coreSnapshot.CallDevToolsProtocolMethodAsync("Network.enable", "{}")
                    Log("[AttachCdp] Network.enable 完成")
                Catch ex As Exception
                    Log("[AttachCdp] Network.enable 失败（不影响主流程）: " & ex.Message)
                End Try
                ' Subscribing on a core that was swapped or released during the awaits would
                ' attach handlers to a stale instance.
                If _core Is Nothing OrElse Not Object.ReferenceEquals(_core, coreSnapshot) Then
                    Log("[AttachCdp] Core 在启用 Runtime 后被替换/释放，跳过事件订阅")
                    Return
                End If

                ' These three receivers feed the handlers that track frame execution contexts as
                ' they are created, destroyed or cleared.
                Dim execCreated = coreSnapshot.GetDevToolsProtocolEventReceiver("Runtime.executionContextCreated")
                AddHandler execCreated.DevToolsProtocolEventReceived, AddressOf OnExecutionContextCreated
                Dim execDestroyed = coreSnapshot.GetDevToolsProtocolEventReceiver("Runtime.executionContextDestroyed")
                AddHandler execDestroyed.DevToolsProtocolEventReceived, AddressOf OnExecutionContextDestroyed
                Dim execCleared = coreSnapshot.GetDevToolsProtocolEventReceiver("Runtime.executionContextsCleared")
                AddHandler execCleared.DevToolsProtocolEventReceived, AddressOf OnExecutionContextsCleared
                Log("[AttachCdp] CDP 事件订阅完成")
            Catch ex As Exception
                Log("[AttachCdp] CDP 订阅异常: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 外部接口：执行 CDP 命令（如 Network.enable、DOMSnapshot.captureSnapshot）
        ''' </summary>

        <ComVisible(False)>
        Public Async Function CallCdpAsync(methodName As String, paramsJson As String) As Task(Of String)
            ' Returns the CDP response JSON unchanged, or "" when there is no core.
            If _core Is Nothing Then Return ""
            Return Await _core.CallDevToolsProtocolMethodAsync(methodName, paramsJson)
        End Function

        ''' <summary>
        ''' 执行 JS 并自动解包 CDP 返回 + 清理 WebView2.null
        ''' </summary>

        <ComVisible(False)>
        Public Async Function ExecuteJSAsync(script As String) As Task(Of String)
            If _core Is Nothing Then Return ""

            Dim trimmed = script.Trim()

            ' ===== 按脚本形态包裹为 IIFE，并捕获异常 =====
            Dim wrapped As String
            ' The checks run in order. "return x" and multi-statement text become the function
            ' body as written. "document.title" becomes return (document.title). "a=1; b" returns
            ' undefined unless it has its own return, and the resulting "null" becomes "".
            If trimmed.ToLower().StartsWith("return ") Then
                ' 已含 return，直接放入函数体
                wrapped = $"(function(){{ try{{ {trimmed} }}catch(e){{ return '__ERR__'+e.message; }} }})()"
            ElseIf trimmed.ToLower().StartsWith("function") OrElse trimmed.ToLower().StartsWith("(function") Then
                ' 函数表达式，返回其值
                wrapped = $"(function(){{ try{{ return ({trimmed}); }}catch(e){{ return '__ERR__'+e.message; }} }})()"
            ElseIf trimmed.Contains(";") OrElse trimmed.Contains(vbCr) OrElse trimmed.Contains(vbLf) Then
                ' 多语句：用户需自行 return 返回值
                wrapped = $"(function(){{ try{{ {trimmed} }}catch(e){{ return '__ERR__'+e.message; }} }})()"
            Else
                ' 单表达式：自动返回值
                wrapped = $"(function(){{ try{{ return ({trimmed}); }}catch(e){{ return '__ERR__'+e.message; }} }})()"
            End If

            ' ===== 执行 =====
            Dim raw As String
            ' Same frame precedence as ExecuteScriptInFrameContextAsync, but with no reacquire: a
            ' lost frame is reached from the main document through BuildScriptWithFrameContext.
            If _currentFrame IsNot Nothing AndAlso Not String.IsNullOrEmpty(_currentFrameSelector) Then
                raw = Await _currentFrame.ExecuteScriptAsync(wrapped)
                ' frame 丢失时按 frame 选择器在主文档中构建上下文执行
            ElseIf Not String.IsNullOrEmpty(_currentFrameSelector) Then
                wrapped = BuildScriptWithFrameContext(wrapped, True)
                raw = Await _core.ExecuteScriptAsync(wrapped)
            Else
                raw = Await _core.ExecuteScriptAsync(wrapped)
            End If

            ' raw = JSON 格式的返回值
            ' 直接值：1，字符串："Search Web"（带引号）
            ' 无返回值的语句：null

            ' ===== 处理 null/undefined/WebView2.null 清理 =====
            If raw = "null" OrElse raw = "undefined" Then
                Return ""
            End If

            ' ===== 尝试 JSON 解析 =====
            Try
                ' A JSON string such as "\"__ERR__x is not defined\"" is unquoted; the 7-character
                ' marker added by the wrapper's catch is stripped, the message is logged, and ""
                ' is returned.
                Dim parsed As JToken = JToken.Parse(raw)
                If parsed.Type = JTokenType.String Then
                    Dim str = parsed.Value(Of String)()
                    If str.StartsWith("__ERR__") Then
                        Log("[JS错误] " & str.Substring(7))
                        Return ""
                    End If
                    Return str  ' 纯字符串值直接返回
                End If
                ' Booleans keep the raw "true"/"false"; numbers and objects go through
                ' JToken.ToString, which gives indented JSON for objects.
                Return If(parsed.Type = JTokenType.Boolean, raw, parsed.ToString())  ' 数值/布尔/对象等保持原值
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                ' Text that is not valid JSON is returned unchanged.
                Return raw  ' 非 JSON 格式原值返回
            End Try
        End Function

    End Class
End Namespace
