' Runs JavaScript in a WebView2 page, in the main document or in a selected frame, and turns the
' results into strings, JSON objects, COM dictionaries or lists, or element wrappers backed by
' DevTools RemoteObject ids. Frame targeting depends on shared state: _currentFrameSelector,
' _currentFrame and a cached execution context id. The script methods read that state to choose
' between CoreWebView2Frame.ExecuteScriptAsync, a contentWindow.eval wrapper and the main
' CoreWebView2. Element lookups get an objectId through ExecuteScriptWithResult, then use
' Runtime.callFunctionOn, with EnsureExecutionContextId adding the frame context. Synchronous
' callers wait by polling tasks while pumping WinForms messages.
Imports System.Threading
Imports System.Windows.Forms
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms


Namespace SWWebView2
Partial Public Class SWWebView2Core


#Region "字段"
    ''' <summary>
    ''' Captured UI context; SerializeTable compares it with SynchronizationContext.Current to
    ''' decide whether it is on that thread and must pump messages instead of blocking.
    ''' </summary>
    Private _syncContext As SynchronizationContext  ' 同步上下文，用于跨线程调用

    ' === 当前框架上下文（用于在 iframe/frame 中执行 JS） ===
    ' 线程安全访问 —— 对 _currentFrameSelector / _currentFrame 的读写通过 _frameStateLock 保护
    Public _currentFrameSelector As String ' 当前目标框架的 CSS 选择器（空 = 主文档）
    Public _currentFrame As CoreWebView2Frame         ' 当前跨域框架引用（通过 SwitchToFrame 获取）
    ''' <summary>
    ''' Zero means no usable context id is known; EnsureExecutionContextId only sends values greater
    ''' than zero and tries a refresh when it reads zero.
    ''' </summary>
    Public _frameExecutionContextId As Long   ' 缓存的 V8 上下文 id（用于 JS 执行上下文切换）
    ''' <summary>
    ''' Locks are taken only around individual reads and writes of the frame fields, never across a
    ''' DevTools call or a refresh.
    ''' </summary>
    Public ReadOnly _frameStateLock As Object  ' _currentFrame/_currentFrameSelector 线程安全锁

    ' === 元素搜索 ===
    Public LastFoundElement As ISWWebElement                              ' 最后查找的单个元素
    ''' <summary>
    ''' Both fields are overwritten by ExecuteScriptToElement and ExecuteScriptToElements on success
    ''' and on exception, but not on their early empty or Nothing returns.
    ''' </summary>
    Public LastFoundElements As ISWWebElementCollection          ' 最后查找的元素集合

    ' === 网络缓冲 ===
    ' === jQuery 自动注入标志 ===
    Private Shared _jqueryReady As Boolean         ' 首次调用时注入 jQuery，避免每次检查的开销

#End Region

#Region "内部方法"
    ''' <summary>在指定 DOM 元素上执行 JS，返回该元素作为 objectId（用于元素缓存）。
    ''' 返回 String objectId 替代 JObject。</summary>
    Friend Function ExecuteScriptOnElementAndGetId(objectId As String, script As String) As String
        Try
            ' Without an element handle there is nothing to bind `this` to, so no DevTools command
            ' is sent.
            If String.IsNullOrEmpty(objectId) Then Return ""
            ' The script becomes the body of a function invoked with the element as `this`;
            ' returnByValue False makes DevTools return a RemoteObject handle instead of a
            ' serialized value, so an element result yields a new objectId.
            Dim callParams As New JObject From {
                {"objectId", objectId},
                {"functionDeclaration", $"function(){{ {script} }}"},
                {"returnByValue", False}
            }
            EnsureExecutionContextId(callParams)
            ' EnsureExecutionContextId has already tried to refresh the id. If a frame is active
            ' but the id is still 0, the call stops here instead of running against the default
            ' context.
            If _currentFrame IsNot Nothing AndAlso _frameExecutionContextId = 0 Then
                Log("[ExecuteScriptOnElementAndGetId] 错误：框架上下文 ID 不可用")
                Return ""
            End If
            Dim result = SendCommandSync("Runtime.callFunctionOn", callParams, 5000)
            If result Is Nothing Then Return ""
            ' An undefined or null script result, or a non-object result, ends up as an empty
            ' string.
            Return ExtractObjectIdFromResult(result)
        Catch ex As Exception
            Log("[ExecuteScriptOnElementAndGetId] 异常: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>从 callFunctionOn 返回的 JSON 中提取 DOM 元素的 objectId。
    ''' 返回 String（objectId 即 JSON 中的 objectId 字段值）。
    ''' 先查 result.result，没有时回退到 result。
    ''' 返回空字符串表示未找到 objectId。</summary>
    Friend Function ExtractObjectIdFromResult(resultJson As JObject) As String
        Try
            ' 路径 1：V8 标准格式，result.result.objectId
            Dim objId = resultJson.SelectToken("result.result")
            If objId Is Nothing Then
                ' 回退：SendCommandSync 返回的脱壳格式
                objId = resultJson.SelectToken("result")
            End If
            If objId Is Nothing Then Return ""
            ' 检查是否是 undefined/null 返回（WebView2/CDP 返回 type=undefined 时）
            Dim resultType = objId("type")
            ' A RemoteObject whose type is undefined or null never carries an objectId, so it is
            ' rejected before the lookup.
            If resultType IsNot Nothing AndAlso
               (resultType.ToString() = "undefined" OrElse resultType.ToString() = "null") Then
                Return ""  ' undefined/null 不是有效的 objectId
            End If
            ' 从返回中直接读取 objectId（callFunctionOn 返回 DOM 元素时会分配新的 RemoteObject ID）
            Dim oid = objId("objectId")
            ' Primitive results, such as a string wrapped by ExecuteScriptWithResult, have no
            ' objectId field and fall through to the empty return.
            If oid IsNot Nothing Then
                Return oid.ToString()  ' 有效的 objectId
            End If
            Return ""
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>将用户脚本包装在目标 frame 的 contentWindow 中执行。
    ''' 主文档（_currentFrameSelector 为空）或已通过 SwitchToFrame 获取跨域 frame（_currentFrame 非空）
    ''' 时直接返回原始脚本。仅当 _currentFrameSelector 有值且 _currentFrame 为空时才做 contentWindow 包装。
    ''' 包装后的脚本在目标 frame 的 V8 上下文中执行，可访问该 frame 的 document。</summary>
    ''' <param name="isUserScript">保留参数（所有脚本已统一使用 contentWindow 包装，不再需要 isUserScript 区分）。</param>
    Friend Function BuildScriptWithFrameContext(script As String, Optional isUserScript As Boolean = True) As String
        ' An empty selector means the main document, so the script passes through unchanged.
        If String.IsNullOrEmpty(_currentFrameSelector) Then Return script
        ' 跨域 frame (SwitchToFrame) 场景：_currentFrame 已设置。
        ' 跳过 contentWindow 包装，调用方应使用 _currentFrame.ExecuteScriptAsync() 在目标 frame 上下文中执行。
        If _currentFrame IsNot Nothing Then
            Log("[BuildScriptWithFrameContext] 检测到跨域 frame，跳过 contentWindow 包装")
            Return script
        End If
        ' CSS 选择器场景：通过 contentWindow.eval 在 iframe 的 V8 上下文中执行
        Dim selectorJson As String = JsonConvert.ToString(_currentFrameSelector)
        Dim trimmedScript As String = script.Trim()
        ' iframe 未加载或访问异常（跨域等）时返回 null。
        Return $"(function(){{ try{{ var iframe=top.document.querySelector({selectorJson}); if(!iframe||!iframe.contentWindow){{ return null; }} var result=iframe.contentWindow.eval({JsonConvert.ToString(script)}); return result; }}catch(e){{ return null; }} }})()"
    End Function

    ''' <summary>Runtime.callFunctionOn 的场景下，注入 executionContextId 使操作作用于 iframe 上下文。
    ''' 未设置 _currentFrame 或 _currentFrameSelector 时不做任何处理。</summary>
    Friend Sub EnsureExecutionContextId(params As JObject)
        Dim hasFrameContext As Boolean = False
        ' Both a frame reference and a selector are required. With only a selector, ExecuteScript
        ' handles targeting itself by wrapping the script, so no context id is injected.
        SyncLock _frameStateLock
            hasFrameContext = _currentFrame IsNot Nothing AndAlso
                              Not String.IsNullOrEmpty(_currentFrameSelector)
        End SyncLock
        If Not hasFrameContext Then Return
        Dim ctxId As Long = 0
        SyncLock _frameStateLock
            ctxId = _frameExecutionContextId
        End SyncLock
        ' A cached id is used as is, which avoids a refresh round trip on every callFunctionOn.
        If ctxId > 0 Then
            params("executionContextId") = ctxId
            Return
        End If
        ' RefreshFrameExecutionContextId is expected to update _frameExecutionContextId. The value
        ' is read again under the lock afterwards.
        RefreshFrameExecutionContextId()
        Dim ctxId2 As Long = 0
        SyncLock _frameStateLock
            ctxId2 = _frameExecutionContextId
        End SyncLock
        ' If the refresh still leaves 0, params are left untouched and the command runs in the
        ' object's own context.
        If ctxId2 > 0 Then
            params("executionContextId") = ctxId2
        End If
    End Sub

#End Region

#Region "EnsureJQueryAndExecuteJS - 执行JS脚本"

    ''' <summary>确保 jQuery 已加载到页面。
    ''' 脚本包含 typeof $ 时由 ExecuteJS/ExecuteScript/ExecuteScriptWithResult 调用。
    ''' 首次执行时通过 JS 注入 jQuery 脚本，注入后轮询等待加载完成。
    ''' 注入失败（离线环境无 CDN 访问）时不标记 _jqueryReady，下次调用会再次尝试。</summary>
    Public Sub EnsureJQuery()
        ' _jqueryReady is Shared, so once any instance confirms jQuery, no instance checks again.
        If _jqueryReady Then Return
        Try
            ' The first probe, with a 1500 ms budget, skips injection on pages that already load
            ' jQuery.
            Dim checkResult = PumpWaitAsync(Function() ExecuteJSAsync("typeof jQuery === 'function'"), 1500)
            If checkResult = "true" Then
                _jqueryReady = True
                Return
            End If
            ' Appending a script tag only starts an asynchronous download; the return value is not
            ' inspected, and readiness is decided by the polling loop below.
            Dim injectScript = "(function(){ if (typeof jQuery === 'function') return 'yes'; var s=document.createElement('script'); s.src='https://cdn.jsdelivr.net/npm/jquery@3.6.0/dist/jquery.min.js'; document.head.appendChild(s); return 'injected'; })()"
            PumpWaitAsync(Function() ExecuteJSAsync(injectScript), 3000)
            ' Up to 10 probes, each with a 1000 ms budget, separated by 200 ms sleeps on the
            ' calling thread.
            Dim retries As Integer = 0
            Do
                Dim checkResult2 = PumpWaitAsync(Function() ExecuteJSAsync("typeof jQuery === 'function'"), 1000)
                If checkResult2 = "true" Then
                    _jqueryReady = True
                    Log("[EnsureJQuery] jQuery 注入成功")
                    Return
                End If
                Thread.Sleep(200)
                retries += 1
            Loop While retries < 10
            ' The flag stays False, so the next script containing "typeof $" tries the whole
            ' sequence again.
            Log("[EnsureJQuery] jQuery 注入失败（离线环境），jQuery 伪类选择器将不可用")
        Catch ex As Exception
            Log("[EnsureJQuery] 异常: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 执行JS脚本返回字符串结果
    ''' </summary>
    Public Function ExecuteJS(script As String) As String
        Try
            ' Only scripts containing the literal text "typeof $" trigger the jQuery check; other
            ' scripts run as they are.
            If script IsNot Nothing AndAlso script.Contains("typeof $") Then EnsureJQuery()
            ' Any exception is logged and turned into an empty string, so callers cannot tell a
            ' failure from an empty result.
            Return PumpWaitAsync(Function() ExecuteJSAsync(script), 8000)
        Catch ex As Exception
            Log("[ExecuteJS异常] " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 执行JS脚本返回布尔值。
    ''' </summary>
    Public Function ExecuteJSBool(script As String) As Boolean
        Try
            ' Exceptions map to False, so a failed check looks the same as a false result;
            ' WaitForNetworkIdle relies on this and treats failures as "not idle".
            Return PumpWaitAsync(Function() ExecuteJSBoolAsync(script), 8000)
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Wraps the script in an IIFE with try/catch, sends it to the frame or document chosen by the
    ''' current frame state, waits up to timeoutMs while pumping messages, and decodes the JSON
    ''' result into a plain string. Every failure path returns an empty string.
    ''' </summary>
    Public Function ExecuteScript(script As String, Optional args As Object = Nothing, Optional timeoutMs As Integer = 15000, Optional wait As Boolean = False) As String
        ' Without a CoreWebView2 there is nowhere to run the script.
        If _core Is Nothing Then Return ""

        Try
            If script IsNot Nothing AndAlso script.Contains("typeof $") Then EnsureJQuery()

            Dim trimmed = script.Trim()
            Dim argsPrefix As String = ""
            If args IsNot Nothing Then
                ' An array becomes positional variables. For two values the prefix declares
                ' __arguments of length 2, assigns __arguments[0] and __arguments[1], defines arg0
                ' and arg1, then rebinds arguments to __arguments.
                If TypeOf args Is Array Then
                    Dim arrArgs = CType(args, Array)
                    If arrArgs.Length > 0 Then
                        Dim sb As New StringBuilder()
                        sb.AppendLine($"var __arguments = new Array({arrArgs.Length});")
                        For idx = 0 To arrArgs.Length - 1
                            Dim serialized = SerializeJsArgument(arrArgs.GetValue(idx))
                            sb.AppendLine($"__arguments[{idx}] = {serialized};")
                            sb.AppendLine($"var arg{idx} = __arguments[{idx}];")
                        Next
                        sb.AppendLine("var arguments = __arguments;")
                        argsPrefix = sb.ToString()
                    End If
                ElseIf TypeOf args Is String Then
                    ' A single string argument is JSON-serialized into a one-element array, so the
                    ' script can read it as arg0 or arguments[0]. Arguments of other non-array
                    ' types produce no prefix.
                    Dim strArg = CStr(args)
                    Dim jsonStrEscaped = JsonConvert.SerializeObject(strArg)
                    argsPrefix = $"var __arguments = [{jsonStrEscaped}]; var arg0 = __arguments[0]; var arguments = __arguments;"
                End If
            End If

            ' __arguments 作用域保护：传入参数时，
            ' 将裸 arguments[ 重定向到 __arguments[，防止用户脚本中的 arguments
            ' 被外层 IIFE 作用域遮蔽。检查 __arguments[ 避免重复替换 argsPrefix 生成的代码。
            If args IsNot Nothing AndAlso Not trimmed.Contains("__arguments[") AndAlso trimmed.Contains("arguments[") Then
                ' The word boundary stops `__arguments[` from being rewritten, because `_` is a
                ' word character. For example, `arguments[1]` becomes `__arguments[1]`.
                trimmed = System.Text.RegularExpressions.Regex.Replace(trimmed, "\barguments\[", "__arguments[", System.Text.RegularExpressions.RegexOptions.Compiled)
            End If

            Dim wrappedScript As String
            ' Scripts that IsComplexScript classifies as statements are inserted as a body and
            ' must return their own value. Other scripts are treated as expressions and wrapped in
            ' `return (...)`. A thrown error comes back as a string prefixed with __ERR__.
            If IsComplexScript(trimmed) Then
                wrappedScript = $"(function(){{ try{{ {argsPrefix}{trimmed} }}catch(e){{ return '__ERR__'+e.message; }} }})()"
            Else
                wrappedScript = $"(function(){{ try{{ return ({argsPrefix}{trimmed}); }}catch(e){{ return '__ERR__'+e.message; }} }})()"
            End If

            Dim jsResult As String

            ' ★ CoreWebView2Frame.ExecuteScriptAsync 直接在指定 frame 中执行
            ' 不走 BuildScriptWithFrameContext 的 contentWindow 包装
            If _currentFrame IsNot Nothing AndAlso Not String.IsNullOrEmpty(_currentFrameSelector) Then
                ' With both a frame reference and a selector, the script runs natively in that
                ' frame. Each wait loop polls every 10 ms with DoEvents so WebView2 callbacks on
                ' the UI thread can complete the task.
                Dim frameTask As Task(Of String) = _currentFrame.ExecuteScriptAsync(wrappedScript)
                Dim frameSw = Stopwatch.StartNew()
                Do While Not frameTask.IsCompleted
                    If frameSw.ElapsedMilliseconds > timeoutMs Then
                        Log("[ExecuteScript] 框架执行超时")
                        Return ""
                    End If
                    Application.DoEvents()
                    Thread.Sleep(10)
                Loop
                ' The first inner exception is rethrown, so the outer catch logs the real cause
                ' and returns an empty string.
                If frameTask.IsFaulted Then Throw frameTask.Exception.InnerExceptions(0)
                jsResult = frameTask.Result
            ElseIf Not String.IsNullOrEmpty(_currentFrameSelector) Then
                ' 有选择器但尚无 frame 引用时，先用选择器重新 SwitchToFrame；
                ' 失败时在主文档中用 contentWindow.eval() 包装执行
                If SwitchToFrame(False, _currentFrameSelector, Nothing) AndAlso _currentFrame IsNot Nothing Then
                    ' SwitchToFrame has re-established _currentFrame from the stored selector, so
                    ' execution proceeds as in the native frame path.
                    Dim frameTask2 As Task(Of String) = _currentFrame.ExecuteScriptAsync(wrappedScript)
                    Dim frameSw2 = Stopwatch.StartNew()
                    Do While Not frameTask2.IsCompleted
                        If frameSw2.ElapsedMilliseconds > timeoutMs Then
                            Log("[ExecuteScript] 框架重连后执行超时")
                            Return ""
                        End If
                        Application.DoEvents()
                        Thread.Sleep(10)
                    Loop
                    If frameTask2.IsFaulted Then Throw frameTask2.Exception.InnerExceptions(0)
                    jsResult = frameTask2.Result
                Else
                    ' 切换失败，用 BuildScriptWithFrameContext 做 contentWindow 包装继续尝试
                    wrappedScript = BuildScriptWithFrameContext(wrappedScript, True)
                    ' The script, already wrapped for errors, is wrapped a second time in the
                    ' contentWindow.eval form and run on the top-level document.
                    Dim selectorTask = _core.ExecuteScriptAsync(wrappedScript)
                    Dim injSw3 = Stopwatch.StartNew()
                    Do While Not selectorTask.IsCompleted
                        If injSw3.ElapsedMilliseconds > timeoutMs Then
                            Log("[ExecuteScript] 主文档执行超时")
                            Return ""
                        End If
                        Application.DoEvents()
                        Thread.Sleep(10)
                    Loop
                    If selectorTask.IsFaulted Then Throw selectorTask.Exception.InnerExceptions(0)
                    jsResult = selectorTask.Result
                End If
            Else
                ' 主文档执行：无 frame 上下文
                Dim selectorTask = _core.ExecuteScriptAsync(wrappedScript)
                ' No selector is set, so the script runs in the main document. A frame reference
                ' held without a selector is ignored here.
                Dim injSw4 = Stopwatch.StartNew()
                Do While Not selectorTask.IsCompleted
                    If injSw4.ElapsedMilliseconds > timeoutMs Then
                        Log("[ExecuteScript] 主文档执行超时")
                        Return ""
                    End If
                    Application.DoEvents()
                    Thread.Sleep(10)
                Loop
                If selectorTask.IsFaulted Then Throw selectorTask.Exception.InnerExceptions(0)
                jsResult = selectorTask.Result
            End If

            ' ExecuteScriptAsync returns JSON text, so a JavaScript null or undefined arrives as
            ' the literal "null"; it is mapped to an empty string here, before parsing.
            If String.IsNullOrEmpty(jsResult) OrElse jsResult = "null" OrElse jsResult = "undefined" Then Return ""

            ' JSON strings are unquoted: the result `"abc"` becomes abc. Numbers, booleans, arrays
            ' and objects come back as their JSON text, for example 42 becomes 42.
            Dim tokenized = JToken.Parse(jsResult)
            If tokenized.Type = JTokenType.String Then
                Dim strVal = CStr(tokenized)
                ' The prefix "__ERR__" is 7 characters, so Substring(7) leaves just the JavaScript
                ' error message.
                If strVal.StartsWith("__ERR__") Then
                    Log("[JS错误] " & strVal.Substring(7))
                    Return ""
                End If
                Return strVal
            Else
                Return tokenized.ToString()
            End If

        Catch ex As Exception
            Log("[ExecuteScript异常] " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs the script in the current frame or the main document and returns a RemoteObject-like
    ''' JObject, { result: {...} }, for ExtractObjectIdFromResult to read. It returns Nothing on
    ''' timeout, fault, null or exception.
    ''' </summary>
    Public Function ExecuteScriptWithResult(script As String) As JObject
        If _core Is Nothing Then Return Nothing

        Try
            If script IsNot Nothing AndAlso script.Contains("typeof $") Then EnsureJQuery()

            Dim trimmed = script.Trim()
            Dim wrapped As String
            ' Scripts that already start with "(function" are returned as an expression even if
            ' they look complex. JavaScript errors become null, which turns into Nothing below.
            If IsComplexScript(trimmed) AndAlso Not trimmed.StartsWith("(function") Then
                wrapped = $"(function(){{ try{{ {trimmed} }}catch(e){{ return null; }} }})()"
            Else
                wrapped = $"(function(){{ try{{ return ({trimmed}); }}catch(e){{ return null; }} }})()"
            End If

            ' 有当前 frame 时用 CoreWebView2Frame.ExecuteScriptAsync 直接在该 frame 中执行，
            ' 否则在主文档中执行；返回值用 JToken.Parse 解析。

            ' L11/L17/D2-NEW: 用 SyncLock 保护 _currentFrame 读取（与 SwitchToFrame/SwitchToMainFrame 的写入锁一致）
            Dim currentFrame As CoreWebView2Frame = Nothing
            ' The frame reference is copied under the lock, so a concurrent SwitchToFrame cannot
            ' swap it between the null check and the call.
            SyncLock _frameStateLock
                currentFrame = _currentFrame
            End SyncLock
            Dim output As String = ""
            If currentFrame IsNot Nothing Then
                Dim frameExecTask As Task(Of String) = currentFrame.ExecuteScriptAsync(wrapped)
                Dim sw = Stopwatch.StartNew()
                Do While Not frameExecTask.IsCompleted
                    ' The 10 s budget is fixed here and does not follow ExecuteScript's timeoutMs.
                    If sw.ElapsedMilliseconds > 10000 Then Log("[ExecuteScriptWithResult] Frame.ExecuteScriptAsync 超时") : Return Nothing
                    Application.DoEvents() : Thread.Sleep(10)
                Loop
                If frameExecTask.IsFaulted Then Log("[ExecuteScriptWithResult] Frame 执行失败: " & frameExecTask.Exception.InnerExceptions(0).Message) : Return Nothing
                output = frameExecTask.Result
            Else
                Dim evalTask = _core.ExecuteScriptAsync(wrapped)
                Dim injSw6 = Stopwatch.StartNew()
                Do While Not evalTask.IsCompleted
                    If injSw6.ElapsedMilliseconds > 10000 Then Return Nothing
                    Application.DoEvents() : Thread.Sleep(10)
                Loop
                If evalTask.IsFaulted Then Return Nothing
                output = evalTask.Result
            End If

            ' Only an empty string or the literal "null" counts as no result; "undefined" is kept
            ' and falls through to parsing.
            If String.IsNullOrEmpty(output) OrElse output = "null" Then Return Nothing

            Dim jsResult As New JObject()
            Try
                Dim parsed = JToken.Parse(output)
                ' Output is passed through as the result only when it is a JSON object that
                ' carries an objectId; that is the only case where ExtractObjectIdFromResult later
                ' finds an id.
                If parsed.Type = JTokenType.Object AndAlso parsed("objectId") IsNot Nothing Then
                    ' JSON 是 RemoteObject（含 objectId），直接作为 result
                    jsResult("result") = parsed
                Else
                    ' 其他值 wrap 为 { type, value } 格式
                    Dim wrapped2 As New JObject()
                    ' The stored value is the raw JSON text, so a string result `"x"` is kept with
                    ' its quotes and typed "string". Numbers, arrays and plain objects are all
                    ' typed "object".
                    wrapped2("type") = If(parsed.Type = JTokenType.String, "string", "object")
                    wrapped2("value") = output
                    jsResult("result") = wrapped2
                End If
                Return jsResult
            Catch ex As Exception
                ' output 不是有效 JSON，按 string 处理
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                ' Output that cannot be parsed is kept verbatim as a string result, so callers
                ' still get a non-Nothing object.
                jsResult = New JObject()
                jsResult("result") = New JObject() From {
                    {"type", "string"},
                    {"value", output}
                }
                Return jsResult
            End Try
        Catch ex As Exception
            Log("[ExecuteScriptWithResult异常] " & ex.Message)
            Return Nothing
        End Try
    End Function
    Public Function ExecuteScriptToDicListCOM(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As Object
        Try
            ' ExecuteScript has already unquoted string results. Only text that itself parses as
            ' JSON, such as the output of JSON.stringify({a:1}), reaches the type dispatch below;
            ' other text throws in JToken.Parse and yields Nothing.
            Dim jsonResult As String = ExecuteScript(script, args, 15000, wait)
            Dim token = JToken.Parse(jsonResult)

            ' Objects and arrays are converted into COM dictionaries or lists. Numbers stay as
            ' compact JSON text, booleans become Boolean, and any other token type returns its
            ' JSON text.
            If token.Type = JTokenType.Object Then
                Return JsonToDictionaryCOM(jsonResult)
            ElseIf token.Type = JTokenType.Array Then
                Return JsonToListCOM(jsonResult)
            ElseIf token.Type = JTokenType.String Then
                Return CStr(token)
            ElseIf token.Type = JTokenType.Integer OrElse token.Type = JTokenType.Float Then
                Return token.ToString(Formatting.None)
            ElseIf token.Type = JTokenType.Boolean Then
                Return CBool(token)
            Else
                Return token.ToString()
            End If
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the script to one DOM element and wraps the element's RemoteObject id in an
    ''' SWWebElement. The original script text is kept on the element.
    ''' </summary>
    Public Function ExecuteScriptToElement(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As ISWWebElement
        Try
            Dim argsPrefix = BuildArgsPrefix(args)
            Dim executeExpr = PrepareScriptForElementExecution(script)
            ' A jQuery result or an array is reduced to its first item, and any thrown error
            ' becomes null, so at most one value reaches ExecuteScriptWithResult.
            Dim wrapped = $"(function(){{ try{{ {argsPrefix} var result={executeExpr}; if(result&&result.jquery&&result.length>0) return result[0]; if(Array.isArray(result)&&result.length>0) return result[0]; return result; }}catch(e){{ return null; }} }})()"

            Dim jsonObj = ExecuteScriptWithResult(wrapped)
            If jsonObj Is Nothing Then Return Nothing

            ' An empty id means the result was not an object handle, for example a primitive, or a
            ' null from an empty match.
            Dim objId = ExtractObjectIdFromResult(jsonObj)
            If String.IsNullOrEmpty(objId) Then Return Nothing

            ' LastFoundElement is replaced only once a real objectId exists.
            Dim elem = New SWWebElement(Me, objId, script)
            LastFoundElement = elem
            ' The page must stay idle for 300 ms.
            If wait Then WaitForNetworkIdle(30, 300, 200)
            Return elem
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            LastFoundElement = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the script to an array of elements in the page, then fetches each item through
    ''' DevTools as its own RemoteObject so every element gets an independent objectId.
    ''' </summary>
    Public Function ExecuteScriptToElements(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As ISWWebElementCollection
        Try
            Dim argsPrefix = BuildArgsPrefix(args)
            Dim executeExpr = PrepareScriptForElementExecution(script)
            ' jQuery objects, NodeList-like objects with length and item, plain arrays and single
            ' values are all normalized into a real array; a missing result or an error gives [].
            Dim wrapped = $"(function(){{ try{{ {argsPrefix} var result={executeExpr}; var arr=[]; if(result&&result.jquery){{ result.each(function(){{ arr.push(this); }}); return arr; }} if(result&&typeof result.length==='number'&&typeof result.item==='function'){{ for(var i=0;i<result.length;i++) arr.push(result[i]); return arr; }} if(Array.isArray(result)) return result; if(result) return [result]; return []; }}catch(e){{ return []; }} }})()"

            Dim jsonObj = ExecuteScriptWithResult(wrapped)
            If jsonObj Is Nothing Then Return New SWWebElementCollection(New ISWWebElement() {})

            Dim objId = ExtractObjectIdFromResult(jsonObj)
            If String.IsNullOrEmpty(objId) Then Return New SWWebElementCollection(New ISWWebElement() {})
            ' returnByValue True gives the length as a plain number under result.result.value, and
            ' no further handle is created.
            Dim lengthParams As New JObject From {
                {"objectId", objId},
                {"functionDeclaration", "function() { return this.length; }"},
                {"returnByValue", True}
            }
            EnsureExecutionContextId(lengthParams)
            Dim lengthResult = SendCommandSync("Runtime.callFunctionOn", lengthParams, 3000)
            Dim length As Integer = 0
            If lengthResult IsNot Nothing Then
                Dim valToken = lengthResult.SelectToken("result.result.value")
                ' If the length cannot be read or parsed, length stays 0 and the collection is
                ' empty.
                If valToken IsNot Nothing Then Integer.TryParse(valToken.ToString(), length)
            End If

            ' The array handle is released before the early return, because no element needs it.
            If length = 0 Then
                SendCommandSync("Runtime.releaseObject", New JObject From {{"objectId", objId}}, 1000)
                Return New SWWebElementCollection(New ISWWebElement() {})
            End If

            Dim list As New List(Of ISWWebElement)
            ' At most 1000 elements are fetched. For a length of 1500, indices 0 to 999 are
            ' requested, one callFunctionOn each.
            For i As Integer = 0 To Math.Min(length, 1000) - 1
                Try
                    Dim getParams As New JObject From {
                        {"objectId", objId},
                        {"functionDeclaration", $"function() {{ return this[{i}]; }}"},
                        {"returnByValue", False}
                    }
                    EnsureExecutionContextId(getParams)
                    Dim elemResult = SendCommandSync("Runtime.callFunctionOn", getParams, 3000)
                    If elemResult IsNot Nothing Then
                        Dim newId = ExtractObjectIdFromResult(elemResult)
                        If Not String.IsNullOrEmpty(newId) Then
                            ' Items that fail or are not objects are skipped, so the collection
                            ' can be shorter than length and indices are not renumbered. Each
                            ' element's label is the script plus its index, for example
                            ' "$('a')[3]".
                            list.Add(New SWWebElement(Me, newId, $"{script}[{i}]"))
                        End If
                    End If
                Catch ex As Exception
                    Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                End Try
            Next

            ' The array handle is released only after every item has its own objectId, so the
            ' element handles stay valid.
            SendCommandSync("Runtime.releaseObject", New JObject From {{"objectId", objId}}, 1000)

            Dim collection = New SWWebElementCollection(list.ToArray())
            ' Only a successful lookup records the collection, including one where every item was
            ' skipped.
            LastFoundElements = collection
            If wait Then WaitForNetworkIdle(30, 300, 200)
            Return collection
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            LastFoundElements = New SWWebElementCollection(New ISWWebElement() {})
            Return New SWWebElementCollection(New ISWWebElement() {})
        End Try
    End Function

#End Region

#Region "SerializeTable"

    ''' <summary>
    ''' 将表格行序列化为 JSON 字符串（同步调用 SerializeTableAsync，最长等待 15 秒）。
    ''' 超时或出错时返回含 error/Error 键的 JSON。
    ''' </summary>
    Public Function SerializeTable(
        Optional baseSelector As String = "table[id][style]",
        Optional searchText As String = "",
        Optional part As String = "body",
        Optional fieldList As String = "",
        Optional useDisplayTitle As Boolean = False,
        Optional mode As Object = "alldata",
        Optional No2 As Integer = 1,
        Optional waitS As Single = 0,
        Optional baseSelector_当前列表1税费单列表2 As String = "",
        Optional No2_所有行1选中行2 As String = "",
        Optional mode_visible0_alldom1_alldata2 As String = "",
        Optional part_header_body_all As String = ""
    ) As String
        Try
            Dim t = SerializeTableAsync(baseSelector, searchText, part, fieldList, useDisplayTitle, mode,
                                        No2, waitS, baseSelector_当前列表1税费单列表2, No2_所有行1选中行2,
                                        mode_visible0_alldom1_alldata2, part_header_body_all)

            ' 等待异步任务完成：在 UI 同步上下文中泵消息等待，其他线程直接阻塞等待
            Dim isM = (_syncContext IsNot Nothing AndAlso SynchronizationContext.Current Is _syncContext)
            ' On the captured UI context, blocking would stop the callbacks the task needs, so the
            ' loop polls with DoEvents for up to 15000 ms.
            If isM Then
                Dim sw = Stopwatch.StartNew()
                Do While Not t.IsCompleted
                    If sw.ElapsedMilliseconds > 15000 Then Return "{""error"":""SerializeTable 超时""}"
                    Application.DoEvents()
                    Thread.Sleep(10)
                Loop
            Else
                ' Off the UI thread, Wait blocks directly. A faulted task makes Wait throw, so
                ' that case is reported through the catch below under the "Error" key, not
                ' "error".
                If Not t.Wait(15000) Then Return "{""error"":""SerializeTable 超时""}"
            End If

            ' The message is concatenated without JSON escaping, so a message containing quotes
            ' yields text that is not valid JSON.
            If t.IsFaulted Then
                Return "{""error"":""" & t.Exception.InnerExceptions(0).Message & """}"
            End If
            Return t.Result
        Catch ex As Exception
            ' The key here is "Error" with a capital E, while timeouts and task faults use
            ' "error".
            Return $"{{""Error"":""{ex.Message}""}}"
        End Try
    End Function
#End Region

#Region "WaitForNetworkIdle"
    ''' <summary>
    ''' Returns True once the page has reported idle continuously for at least idleTimeMS, or False
    ''' when timeoutSeconds passes first or an exception occurs.
    ''' </summary>
    Public Function WaitForNetworkIdle(Optional timeoutSeconds As Single = 30, Optional idleTimeMS As Integer = 300, Optional preSleepMs As Integer = 200) As Boolean
        Try
            ' 同步预睡，强制消息泵运行，给首个 XHR 提交时间
            SwEmbedPumpSleep(preSleepMs)

            ' 启用 Network 域
            SendCommandSync("Network.enable", New JObject(), 2000)

            ' The idle window counts from the start, so even an immediately idle page must be seen
            ' idle again at least idleTimeMS later before returning.
            Dim lastIdleTime As DateTime = DateTime.Now
            Dim sw As New Stopwatch()
            sw.Start()
            ' timeoutSeconds is a Single, so fractional values work. For example, 0.5 allows about
            ' 500 ms of polling.
            While sw.ElapsedMilliseconds < (timeoutSeconds * 1000)
                ' 检查页面是否有进行中的 AJAX 请求（jQuery.active）和浏览器 loading 状态
                Dim checkScript = "return (typeof jQuery !== 'undefined' ? jQuery.active : 0) === 0 && document.readyState === 'complete';"

                ' Idle means jQuery.active is 0, or jQuery is absent, and document.readyState is
                ' complete. A failed check counts as busy.
                Dim isIdle As Boolean = ExecuteJSBool(checkScript)

                ' Example with idleTimeMS 300: busy at 0.4 s resets the mark; idle at 0.6 s is
                ' only 200 ms later, so polling continues; idle at 0.8 s reaches 400 ms and
                ' returns True.
                If isIdle Then
                    ' 页面处于空闲状态
                    If (DateTime.Now - lastIdleTime).TotalMilliseconds >= idleTimeMS Then
                        Return True
                    End If
                Else
                    ' 页面仍在活跃，重置空闲时间
                    lastIdleTime = DateTime.Now
                End If

                ' Each cycle takes about 200 ms plus the time the check script needs, so with the
                ' defaults at least two idle reads are needed.
                SwEmbedPumpSleep(200)
            End While

            ' Reached only when every poll in the window was busy, or when no idle streak lasted
            ' idleTimeMS.
            Return False
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False  ' 异常时返回 False 表示未在 timeout 内确认 idle
        End Try
    End Function
#End Region

End Class
End Namespace
