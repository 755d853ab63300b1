' Turns caller JavaScript into Chrome DevTools Protocol Runtime.evaluate or Runtime.callFunctionOn
' requests and converts the replies into plain text, COM dictionaries and lists, type labels or
' element handles. ExecuteScript is the central path. It declares any arguments and rewrites bare
' arguments[ references. IsComplexScript then picks WrapSimpleExpression or WrapComplexScript, and
' BuildScriptWithFrameContext wraps the result again when _currentFrameSelector is set. Finally it
' sends the request and turns exceptionDetails into a "__JSERR__:" text, or the value into text
' through ExtractScriptResult. Most converters parse that text. ExecuteScriptWithResult and
' FindElementByCss instead keep returnByValue off so the reply carries an objectId, which
' WebElement and the callFunctionOn helpers reuse.
Imports System.Xml
Imports VelreDex.CDPWebSocket
Imports VelreDex.SuperSocketICP
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SuperSocket.ClientEngine
Imports System.Drawing
Imports System.Management.Instrumentation
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports WebSocket4Net
Imports System.Web
Imports System.Windows.Forms

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    
#Region "============= 脚本执行 ============="

    ''' <summary>
    ''' 将单个参数序列化为 JavaScript 字面量
    ''' </summary>
    Private Function SerializeArgument(arg As Object) As String
        ' Produces source text that evaluates to the same value in JavaScript. Nothing becomes the
        ' literal null. Strings are quoted and escaped, so a"b becomes "a\"b". Anything unmatched
        ' goes through JSON serialization.
        If arg Is Nothing Then
            Return "null"
        ElseIf TypeOf arg Is String Then
            Return JsonConvert.ToString(CStr(arg))
        ElseIf TypeOf arg Is Boolean Then
            Return If(CBool(arg), "true", "false")
        ElseIf TypeOf arg Is Integer OrElse TypeOf arg Is Long OrElse TypeOf arg Is Short OrElse TypeOf arg Is Double Then
            ' Invariant culture keeps a Double such as 1.5 as "1.5" even where the local decimal
            ' separator is a comma, which would otherwise split the literal into two values.
            ' Single, Decimal and Byte are not listed here and take the JSON branch.
            Return Convert.ToString(arg, System.Globalization.CultureInfo.InvariantCulture)
        Else
            ' 其他类型用 JSON 序列化
            Return JsonConvert.SerializeObject(arg)
        End If
    End Function

    ''' <summary>
    ''' Applies the same simple-or-complex choice as ExecuteScript, but without argument
    ''' declarations or frame wrapping.
    ''' </summary>
    Private Function PrepareScriptForElementExecution(script As String) As String
        If IsComplexScript(script) Then
            Return WrapComplexScript(script)
        Else
            Return WrapSimpleExpression(script)
        End If
    End Function
    ''' <summary>
    ''' Forwards every parameter unchanged to ExecuteScript.
    ''' </summary>
    Public Function Exec(script As String, Optional args As Object = Nothing, Optional timeoutMs As Integer = 15000, Optional wait As Boolean = False) As String Implements ICDPWebSocket.Exec
        Return ExecuteScript(script, args, timeoutMs, wait)
    End Function
    ''' <summary>
    ''' Returns "" when there is no connection, no response or a .NET exception. Returns
    ''' "__JSERR__:" plus a message when the protocol reports a JavaScript exception. Otherwise it
    ''' returns the text from ExtractScriptResult. An error caught inside the wrapper comes back as
    ''' the string value '__JSERR__:' plus the message, so both error routes share one prefix.
    ''' </summary>
    Public Function ExecuteScript(script As String, Optional args As Object = Nothing, Optional timeoutMs As Integer = 15000, Optional wait As Boolean = False) As String Implements ICDPWebSocket.ExecuteScript
        Try
            If Not EnsureConnected() Then Return ""

            ' A Nothing script throws here and is turned into "" by the outer Catch.
            Dim processedScript = script.Trim()

            ' ---------- 处理多参数 ----------
            Dim argumentsDeclaration As String = ""
            ' For args = {"x", 5} this emits var __arguments = new Array(2);, then __arguments[0]
            ' = "x"; var arg0 = __arguments[0];, the same pair for index 1 with 5, and finally var
            ' arguments = __arguments;. An empty array declares nothing.
            If TypeOf args Is Array Then
                Dim argArray = DirectCast(args, Array)
                If argArray.Length > 0 Then
                    Dim sb As New StringBuilder()
                    sb.AppendLine($"var __arguments = new Array({argArray.Length});")
                    Dim i As Integer = 0
                    For Each argVal In argArray
                        Dim serialized = SerializeArgument(argVal)
                        sb.AppendLine($"__arguments[{i}] = {serialized};")
                        ' 标准化变量名 arg0, arg1, ...
                        sb.AppendLine($"var arg{i} = __arguments[{i}];")
                        i += 1
                    Next
                    ' 绑定 arguments
                    sb.AppendLine("var arguments = __arguments;")
                    argumentsDeclaration = sb.ToString()
                End If
            ElseIf TypeOf args Is String Then
                ' 兼容原 string 参数
                Dim escaped = JsonConvert.SerializeObject(CStr(args))
                ' A single string becomes arg0 and __arguments[0]. A single value-type args value
                ' is declared the same way; any other non-array value declares nothing, yet still
                ' enables the rewrite below.
                argumentsDeclaration = $"var __arguments = [{escaped}]; var arg0 = __arguments[0]; var arguments = __arguments;"
            ElseIf TypeOf args Is ValueType Then
                ' A Date is a value type too; it reaches SerializeArgument's JSON branch and is
                ' declared as a quoted date string.
                argumentsDeclaration = $"var __arguments = [{SerializeArgument(args)}]; var arg0 = __arguments[0]; var arguments = __arguments;"
            End If
            
            ' The script later runs inside a wrapper function, and inside any function the name
            ' arguments means that function's own, empty, arguments object, which hides the outer
            ' var arguments. Rewriting arguments[ to __arguments[ keeps the script reading the
            ' declared values. A script that already mentions __arguments[ is left untouched.
            If args IsNot Nothing Then
                ' 只处理裸 arguments 的情况（不是 __arguments）
                If Not processedScript.Contains("__arguments[") AndAlso processedScript.Contains("arguments[") Then
                    processedScript = _argumentsRegex.Replace(processedScript, "__arguments[")
                    DebugLog("已替换 arguments[ 为 __arguments[")
                End If
            End If

            ' ---------- 包装脚本 ----------
            Dim finalScript As String
            ' The same classification is used by ExecuteScriptWithResult, so both entry points
            ' wrap a given script identically.
            If IsComplexScript(processedScript) Then
                finalScript = WrapComplexScript(processedScript)
            Else
                finalScript = WrapSimpleExpression(processedScript)
            End If

            ' 插入参数声明（如果有）
            If Not String.IsNullOrEmpty(argumentsDeclaration) Then
                ' Without a frame the declarations run as top-level statements before the wrapper,
                ' and Runtime.evaluate reports the completion value of the last statement, which
                ' is the wrapper's result. With a frame, BuildScriptWithFrameContext may place the
                ' script after "var result =", which accepts only an expression. That is why the
                ' next branch folds everything into one function expression.
                If String.IsNullOrEmpty(_currentFrameSelector) Then
                    finalScript = argumentsDeclaration & finalScript
                Else
                    ' With a frame, the declarations and the wrapped script form one function expression.
                    finalScript = $"(function(){{ {argumentsDeclaration} return {finalScript}" & vbLf & "})()"
                End If
            End If

            ' 添加框架上下文
            If Not String.IsNullOrEmpty(_currentFrameSelector) Then
                ' The script passed in is already wrapped, so it is a single expression. That
                ' suits both of BuildScriptWithFrameContext's forms: assignment in the top
                ' document, or eval inside the frame.
                finalScript = BuildScriptWithFrameContext(finalScript, True)
            End If

            ' Logs the caller's original script, not the rewritten one.
            DebugLog($"执行脚本 (超时: {timeoutMs}ms): {script}")
            ' Only scripts longer than 500 characters get this extra log line, which shows the
            ' first 500 characters of the final text.
            If finalScript.Length > 500 Then
                DebugLog($"处理后脚本(前500字符): {finalScript.Substring(0, Math.Min(500, finalScript.Length))}...")
            End If

            ' 发送命令
            Dim parameters As New JObject From {
            {"expression", finalScript},
            {"returnByValue", True},
            {"awaitPromise", True},
            {"userGesture", True}
        }

            ' returnByValue makes objects and arrays come back as JSON values instead of remote
            ' handles. awaitPromise makes an async wrapper resolve before the reply. userGesture
            ' marks the evaluation as user-initiated. The caller's timeout goes to
            ' SendCommandSync.
            Dim rsp = SendCommandSync("Runtime.evaluate", parameters, timeoutMs)
            If rsp Is Nothing Then
                DebugLog("执行脚本无响应")
                Return ""
            End If

            ' 优先检测 JS 异常
            Dim exceptionToken = rsp.SelectToken("result.exceptionDetails")
            ' exceptionDetails appears only when the throw escapes the wrapper's own try/catch. A
            ' syntax error in the script is one case: the whole expression fails to parse, so the
            ' in-script catch never runs.
            If exceptionToken IsNot Nothing Then
                Dim textToken = exceptionToken("text")
                If textToken IsNot Nothing Then DebugLog($"JS执行异常: {textToken.ToString()}")
                Dim errorMsg As String = ""
                Try
                    ' Takes exception.description first, then exceptionDetails.text, then the
                    ' compact JSON of the whole details object. If there is no exception entry,
                    ' indexing it throws and the Catch falls back to the compact JSON.
                    Dim exceptionObj = TryCast(rsp("result")("exceptionDetails"), JObject)
                    If exceptionObj IsNot Nothing Then
                        Dim ex = exceptionObj("exception")
                        Dim desc = ex("description")
                        If desc Is Nothing Then desc = exceptionObj("text")
                        If desc IsNot Nothing Then
                            errorMsg = desc.ToString()
                        Else
                            errorMsg = exceptionObj.ToString(Newtonsoft.Json.Formatting.None)
                        End If
                    Else
                        errorMsg = rsp("result")("exceptionDetails").ToString(Newtonsoft.Json.Formatting.None)
                    End If
                Catch
                    errorMsg = rsp("result")("exceptionDetails").ToString(Newtonsoft.Json.Formatting.None)
                End Try
                DebugLog($"[ExecuteScript] JS异常: {errorMsg}")
                ' ExecuteScriptToDicListCOM checks this same prefix to turn errors into Nothing.
                Return "__JSERR__:" & errorMsg
            End If

            Dim result = ExtractScriptResult(rsp)
            ' The result is captured before waiting, so the wait only delays the return and never
            ' changes the value.
            If wait Then
                WaitForNetworkIdle(30.0F, 300, 100)
            End If
            Return result

        Catch ex As Exception
            DebugLog($"执行脚本异常: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Maps the protocol's result object to text by its type. A boolean true arrives as True and is
    ''' lowered to "true". Numbers keep their JSON form, so 42 gives "42". Strings are returned
    ''' without quotes. An object value is returned as JSON text from JToken.ToString, which is
    ''' indented. Types with no value fall back to the description text.
    ''' </summary>
    Private Function ExtractScriptResult(rsp As JObject) As String
        Try
            Dim resultToken = rsp.SelectToken("result.result")
            If resultToken Is Nothing Then
                DebugLog("未找到 result.result")
                Return ""
            End If

            Dim typeToken = resultToken("type")
            If typeToken Is Nothing Then
                DebugLog("未找到 type")
                Return ""
            End If

            ' Lowercasing makes the Select below insensitive to the case of the type name.
            Dim type = typeToken.ToString().ToLower()
            DebugLog($"返回值类型: {type}")

            Select Case type
                Case "undefined"
                    ' 注意：正常情况下 WrapSimpleExpression 不允许出现 undefined，
                    ' 这个分支保留用于其他外部调用可能导致的 undefined
                    Return ""
                Case "null"
                    Return "null"
                Case "boolean"
                    Dim valueToken = resultToken("value")
                    If valueToken IsNot Nothing Then
                        Return valueToken.ToString().ToLower()
                    Else
                        Return ""
                    End If
                Case "number", "string"
                    Dim valueToken = resultToken("value")
                    If valueToken IsNot Nothing Then
                        Return valueToken.ToString()
                    Else
                        Return ""
                    End If
                Case "object"
                    Dim valueToken = resultToken("value")
                    If valueToken IsNot Nothing Then
                        Return valueToken.ToString()
                    Else
                        Dim descToken = resultToken("description")
                        If descToken IsNot Nothing Then
                            Return descToken.ToString()
                        Else
                            Return ""
                        End If
                    End If
                ' Types not listed above, such as function, return the protocol's description
                ' text, or "" when there is none.
                Case Else
                    Dim descToken = resultToken("description")
                    If descToken IsNot Nothing Then
                        Return descToken.ToString()
                    Else
                        Return ""
                    End If
            End Select
        Catch ex As Exception
            DebugLog($"提取结果异常: {ex.Message}")
            Return ""
        End Try
    End Function
#End Region

#Region "--- 元素查询 ---"
    ''' <summary>
    ''' Classifies a script by text heuristics only. "document.title" is simple: no semicolon, no
    ''' keyword and one line. "var a=1; return a" is complex because of the semicolon. Each keyword
    ''' check needs a space on both sides, so a keyword at the very start of the trimmed text, as in
    ''' "if(a)", is not matched by those checks.
    ''' </summary>
    Private Function IsComplexScript(script As String) As Boolean
        Dim s As String = script.Trim()
        Dim sLower As String = s.ToLower()

        ' 检测明显的多行/复杂结构（如 (function(){...})()）
        If sLower.StartsWith("(function") Or sLower.StartsWith("function") Or
           sLower.StartsWith("(async") Then
            Return True
        End If

        ' 包含分号表示可能包含多条语句
        If s.Contains(";") Then
            Return True
        End If

        If sLower.Contains(" var ") Then Return True
        If sLower.Contains(" let ") Then Return True
        If sLower.Contains(" const ") Then Return True
        If sLower.Contains(" if ") Then Return True
        If sLower.Contains(" for ") Then Return True
        If sLower.Contains(" while ") Then Return True
        If sLower.Contains(" switch ") Then Return True
        If sLower.Contains(" try ") Then Return True
        If sLower.Contains(" catch ") Then Return True
        If sLower.Contains(" finally ") Then Return True

        ' 包含换行符通常表示多行脚本
        Dim lines() As String = s.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If lines.Length > 1 Then Return True

        Return False
    End Function
    ''' <summary>
    ''' Removes every trailing semicolon and a leading "return " of 7 characters, matched in any
    ''' case, then returns the expression from a try block. For example, "return document.title;"
    ''' becomes (function(){ try { return (document.title); } catch(e) {...} })(). The parentheses
    ''' let object literals and comma expressions be returned whole. A runtime error becomes the
    ''' string value '__JSERR__:' plus the message.
    ''' </summary>
    Private Function WrapSimpleExpression(expression As String) As String
        ' 移除末尾分号
        Dim expr = expression.Trim().TrimEnd(";"c)
        ' 移除开头的 "return "（如果有）
        If expr.ToLower().StartsWith("return ") Then
            expr = expr.Substring(7).Trim()
        End If
        ' 改进的包装方式
        Return $"(function(){{ try {{ return ({expr}); }} catch(e) {{ console.error('脚本错误:', e); return '__JSERR__:'+e.message; }} }})()"
    End Function
    ''' <summary>
    ''' Function-shaped scripts lose trailing semicolons and whitespace. They get "()" appended only
    ''' when they do not already end with ")", so "(function(){ return 1; })()" is returned as is.
    ''' Any other script is pasted directly into a try block, so its own return statements return
    ''' from the wrapper.
    ''' </summary>
    Private Function WrapComplexScript(script As String) As String

        Dim s = script.Trim()
        Dim lower = s.ToLower()

        ' 如果已经是函数形式，则直接返回（末尾不是 ")" 时补 "()" 调用）
        If lower.StartsWith("(function") Or lower.StartsWith("function") Or lower.StartsWith("(async") Then
            s = s.TrimEnd(";"c).TrimEnd()
            If Not s.EndsWith(")") Then
                s = s & "()"
            End If
            Return s
        End If

        ' 包装为 IIFE；如果没有 "return"，脚本整体作为语句执行并返回 undefined
        ' 检查是否包含 'return'
        Dim containsReturn = lower.Contains("return ")
        If containsReturn Then
            Return $"(function(){{ try {{ {s} }} catch(e) {{ console.error('脚本错误:', e); return '__JSERR__:'+e.message; }} }})()"
        Else
            Return $"(function(){{ try {{ {s} }} catch(e) {{ console.error('脚本错误:', e); }} }})()"
        End If
    End Function
    ''' <summary>
    ''' 为脚本添加框架上下文
    ''' </summary>
    ''' <param name="script">原始脚本</param>
    ''' <param name="isUserScript">是否为用户脚本（true表示需要SetFrame设置的框架，false表示特定上下文）</param>
    ''' <returns>包装后的脚本</returns>
    Friend Function BuildScriptWithFrameContext(script As String, Optional isUserScript As Boolean = True) As String
        ' With no frame selected the script is returned unchanged. The selector is quoted as a
        ' JavaScript string and looked up from top.document each time the script runs.
        If String.IsNullOrEmpty(_currentFrameSelector) Then Return script

        Dim selectorJson = JsonConvert.ToString(_currentFrameSelector)
        Dim trimmed = script.Trim()

        ' 简化：只判断是否包含"frame."
        If trimmed.Contains("frame.") Then
            ' 脚本已经包含 frame. 前缀 - 只获取上下文，不创建 frame 变量
            Return $" (function(){{ try {{ var iframe = top.document.querySelector({selectorJson}); if (!iframe || !iframe.contentWindow) {{ console.error('框架未找到: ' + {selectorJson}); return null; }} var frame = iframe.contentWindow; var result = {script}; return result; }} catch(e) {{ console.error('框架内执行错误:', e.message); return '__JSERR__:frame:' + e.message; }} }})()"
        Else
            ' 不包含 frame. - 将脚本注入到框架中执行
            Return $" (function(){{ try {{ var iframe = top.document.querySelector({selectorJson}); if (!iframe || !iframe.contentWindow) {{ console.error('框架未找到: ' + {selectorJson}); return null; }} var frame = iframe.contentWindow; var doc = iframe.contentWindow.document; if (!doc) {{ console.error('框架文档未加载'); return null; }} var result = frame.eval({JsonConvert.ToString(script)}); return result; }} catch(e) {{ console.error('框架上下文错误:', e.message); return '__JSERR__:frame:' + e.message; }} }})()"
        End If
    End Function
    ''' <summary>
    ''' 从执行结果中提取 objectId（用于元素查询）
    ''' </summary>
    Friend Function ExtractObjectIdFromResult(resultJson As JObject) As String
        ' Returns the objectId only when result.result exists, its type is present and is not
        ' undefined or null, and the objectId is non-empty. A reply sent with returnByValue set to
        ' true never carries an objectId, so the result is "".
        Try
            Dim resultToken = resultJson.SelectToken("result.result")
            If resultToken Is Nothing Then
                Return ""
            End If
            Dim typeToken = resultToken("type")
            If typeToken Is Nothing OrElse String.IsNullOrEmpty(typeToken.ToString()) Then
                Return ""
            End If
            Dim type = typeToken.ToString()
            If type = "undefined" OrElse type = "null" Then
                Return ""
            End If
            Dim objIdToken = resultToken("objectId")
            If objIdToken Is Nothing OrElse String.IsNullOrEmpty(objIdToken.ToString()) Then
                Return ""
            End If
            Return objIdToken.ToString()
        Catch ex As Exception
            DebugLog($"提取objectId异常: {ex.Message}")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' 在指定的元素上执行脚本（已有 objectId）
    ''' </summary>
    Friend Function ExecuteScriptOnElement(elementObjId As String, script As String) As String
        ' Sends the script as the body of function(){ ... }, and callFunctionOn binds this to the
        ' element. The script therefore has to use return, for example "return this.tagName;".
        ' Without a return the result is undefined, which gives "".
        Try
            ' 使用 Runtime.callFunctionOn 在元素上执行函数
            Dim paramsObj As New JObject()
            paramsObj.Add("objectId", elementObjId)
            paramsObj.Add("functionDeclaration", $"function(){{ {script} }}")
            paramsObj.Add("returnByValue", True)
            Dim rsp = SendCommandSync("Runtime.callFunctionOn", paramsObj, SW_NO_RANGE_MAX)
            If rsp Is Nothing Then
                DebugLog("[WARN:ExecuteScriptOnElement] 执行失败，返回空字符串")
                Return ""
            End If
            Return ExtractScriptResult(rsp)
        Catch ex As Exception
            DebugLog($"在元素上执行脚本异常: {ex.Message}")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' 在元素上执行脚本（带重试）
    ''' </summary>
    Friend Function ExecuteScriptOnElementWithRetry(elementObjId As String, script As String) As String
        Try
            Dim result = ExecuteScriptOnElement(elementObjId, script)
            ' An empty result gets a second run after 100 ms only when the handle no longer
            ' answers as an element in the document, so a script that legitimately returns '' or
            ' undefined runs once.
            If Not String.IsNullOrEmpty(result) OrElse ExecuteScriptOnElement(elementObjId, "return this.isConnected;") = "true" Then Return result

            ' 如果失败，等待100ms后重试一次
            Thread.Sleep(100)
            ' The second attempt's result is returned as is, even if it is empty again.
            result = ExecuteScriptOnElement(elementObjId, script)
            Return result
        Catch ex As Exception
            DebugLog($"带重试的元素脚本执行异常: {ex.Message}")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' 执行脚本并返回 JObject（用于元素查询等需要原始结果的场景）
    ''' 不自动解包，返回完整的 CDP 响应
    ''' </summary>
    Public Function ExecuteScriptWithResult(script As String) As JObject Implements ICDPWebSocket.ExecuteScriptWithResult
        ' Skips argument handling and exception parsing. The raw reply goes back to the caller,
        ' who must check exceptionDetails. Because the wrappers return caught errors as string
        ' values, such an error arrives as a string result with no objectId.
        If Not IsConnected("") Then Return Nothing

        Dim processedScript = script.Trim()

        ' 包装脚本（简单表达式 / 复杂脚本）
        Dim finalScript As String
        If IsComplexScript(processedScript) Then
            finalScript = WrapComplexScript(processedScript)
        Else
            finalScript = WrapSimpleExpression(processedScript)
        End If

        ' 如果有框架上下文，包裹框架代码
        If Not String.IsNullOrEmpty(_currentFrameSelector) Then
            finalScript = BuildScriptWithFrameContext(finalScript, True)
        End If

        ' 发送命令，不自动解包
        Dim parameters As New JObject From {
            {"expression", finalScript},
            {"returnByValue", False},  ' 重要：必须设为 False 以获取 objectId
            {"awaitPromise", True}
        }

        ' Uses the longer EVALUATE_LONG_TIMEOUT_MS instead of a caller-supplied timeout.
        Return SendCommandSync("Runtime.evaluate", parameters, EVALUATE_LONG_TIMEOUT_MS)
    End Function

    Public Function ExecuteScriptAsync(script As String) As Task(Of String) Implements ICDPWebSocket.ExecuteScriptAsync
        ' Runs ExecuteScript on the thread pool with its defaults: no arguments, 15000 ms and no
        ' network wait.
        Return Task.Run(Function() ExecuteScript(script))
    End Function

    ''' <summary>
    ''' Both branches call ExecuteScript the same way. Its text goes to mJson.ParseJson unchanged,
    ''' including "" and "__JSERR__:" results.
    ''' </summary>
    Public Function ExecuteScriptToDicColl(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False, Optional 可返回vba的数组字典对象 As String = "") As Object Implements ICDPWebSocket.ExecuteScriptToDicColl
        Try
            Dim result As String
            If args Is Nothing Then
                result = ExecuteScript(script, , , wait)
            Else
                result = ExecuteScript(script, args, , wait)
            End If
            Return mJson.ParseJson(result, "", 0, False, vbTab, vbCrLf, "")
        Catch ex As Exception
            DebugLog($"ExecuteScriptToDicColl 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function
    Public Function ExecToObject(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False, Optional 返回COM字典数组及简单值 As String = "") As Object Implements ICDPWebSocket.ExecToObject
        ' Forwards to ExecuteScriptToDicListCOM with an empty last argument.
        Return ExecuteScriptToDicListCOM(script, args, wait, "")
    End Function
    Public Function ExecuteScriptToDicListCOM(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False, Optional 返回COM字典数组及简单值 As String = "") As Object Implements ICDPWebSocket.ExecuteScriptToDicListCOM
        Try
            ' A string result comes back unquoted, so text such as abc fails JToken.Parse and is
            ' returned as the text itself. Only text that is itself JSON parses. For example, "42" gives
            ' the string "42", "true" gives Boolean True, and "null" or "" gives Nothing.
            Dim result As String = ExecuteScript(script, args, , wait)

            ' 先解析 JSON 判断类型
            Dim token As JToken
            Try
                ' Because strings arrive unquoted, a JavaScript string whose text is itself JSON,
                ' such as "[1,2]", cannot be told apart from a real array and is returned as a
                ' list.
                token = JToken.Parse(result)
            Catch parseEx As JsonReaderException
                If String.IsNullOrEmpty(result) OrElse result.StartsWith("__JSERR__:") Then Return Nothing
                Return result
            End Try

            ' 根据 JSON 类型直接调用对应的扩展方法
            Select Case token.Type
                ' Objects and arrays are parsed a second time from the same text by the mJson
                ' helpers rather than built from token.
                Case JTokenType.Object
                    ' 对象类型 -> 调用 JsonToDictionaryCOM
                    Return mJson.JsonToDictionaryCOM(result, "")

                Case JTokenType.Array
                    ' 数组类型 -> 调用 JsonToListCOM
                    Return mJson.JsonToListCOM(result)

                Case Else
                    ' 简单类型（字符串、数字、布尔）-> 直接返回原始值
                    Select Case token.Type
                        Case JTokenType.String
                            Return token.Value(Of String)()
                        Case JTokenType.Integer, JTokenType.Float
                            ' 数字类型返回字符串形式（避免精度问题）
                            Return token.ToString(Newtonsoft.Json.Formatting.None)
                        Case JTokenType.Boolean
                            Return token.Value(Of Boolean)()
                        Case JTokenType.Date
                            Return token.Value(Of DateTime)()
                        Case JTokenType.Null, JTokenType.Undefined
                            Return Nothing
                        Case Else
                            Return token.ToString()
                    End Select
            End Select

        Catch ex As Exception
            DebugLog($"ExecuteScriptToDicListCOM 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' 执行脚本，返回一个字典（IDictionaryCOM）
    ''' 如果结果不是对象，返回 Nothing
    ''' </summary>
    Public Function ExecuteScriptToDicCOM(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As IDictionaryCOM Implements ICDPWebSocket.ExecuteScriptToDicCOM
        Try
            Dim result As String
            ' Both branches call ExecuteScript the same way. Whatever text it returns, including
            ' "" or a "__JSERR__:" message, goes straight to JsonToDictionaryCOM.
            If args Is Nothing Then
                result = ExecuteScript(script, , , wait)
            Else
                result = ExecuteScript(script, args, , wait)
            End If
            ' JsonToDictionaryCOM 应处理各种 JSON，如果不是对象返回 Nothing
            Return mJson.JsonToDictionaryCOM(result, "")
        Catch ex As Exception
            DebugLog($"ExecuteScriptToDicColl 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 执行脚本，返回一个列表（IListCOM）
    ''' 如果结果不是数组，返回 Nothing
    ''' </summary>
    Public Function ExecuteScriptToListCOM(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As IListCOM Implements ICDPWebSocket.ExecuteScriptToListCOM
        Try
            Dim result As String
            ' The text from ExecuteScript, including "" or an error text, goes straight to
            ' JsonToListCOM.
            If args Is Nothing Then
                result = ExecuteScript(script, , , wait)
            Else
                result = ExecuteScript(script, args, , wait)
            End If
            Return mJson.JsonToListCOM(result)
        Catch ex As Exception
            DebugLog($"ExecuteScriptToDicColl 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 获取脚本执行结果的类型
    ''' </summary>
    ''' <param name="script">要执行的JavaScript代码（可以是表达式或语句块）</param>
    ''' <returns>
    ''' 返回类型字符串：
    ''' - "string"   : 字符串
    ''' - "number"   : 数值
    ''' - "boolean"  : 布尔值
    ''' - "element"  : 单个DOM元素
    ''' - "elements" : 多个DOM元素（数组、NodeList或HTMLCollection）
    ''' - "object"   : 普通JS对象
    ''' - "null"     : 空值或空集合
    ''' - "error:xxx": 执行错误，xxx是错误信息
    ''' </returns>
    ''' <param name="只能轻量判断">哪怕有人把参数塞进来，也只能造成死的事态，比如参数结构和投参数内容都是未知的；不能获取视图信息、不能处理带有inner_text的参数、无论什么脚本都只能轻量判断，conn_chrome + 只能轻量判断企图越权提升判断能力的都不来根本解决问题，只会造成更多问题；世界上没有任何办法推断出外部脚本什么时候会‘失灵’，只能表面看起来像；判断一个需要js执行的脚本必须使用js的解决方案，不是外部的任何办法。</param>
    Public Function GetScriptType(script As String, Optional args As Object = Nothing, Optional 只能轻量判断 As String = "") As String Implements ICDPWebSocket.GetScriptType
        ' Tries ConnectCurrent once when not connected and gives "error:not_connected" if that
        ' does not help. The detector's labels are lowercased, so an error such as 'error:Foo'
        ' comes back as "error:foo". A script that runs as a block without return gives
        ' "undefined", a label the summary above does not list.
        Try
            If Not IsConnected("") Then
                ConnectCurrent(False)
            End If

            If Not IsConnected("") Then Return "error:not_connected"

            ' 附加变量声明（如果提供了 args，确保 arg0~arg2 和 __arguments 被正确定义）
            Dim pre As String
            If args IsNot Nothing Then
                pre = BuildArgsPrefix(args)
            Else
                ' Declaring arg0 to arg2 and an empty __arguments lets scripts that mention them
                ' evaluate without a ReferenceError.
                pre = "var arg0=undefined, arg1=undefined, arg2=undefined, __arguments=[];"
            End If

            ' Statement detection uses word boundaries. "document.querySelectorAll('a')" stays an
            ' expression, while "var x=1; return x" becomes a function body whose return gives the
            ' value.
            Dim codeTrim = script.Trim().TrimEnd(";"c).TrimEnd()
            ' 判断原始脚本是否需要作为语句块（包含; var if 等）
            Dim isStmtBlock As Boolean = codeTrim.Contains(";") OrElse
                                     codeTrim.Contains(vbCr) OrElse codeTrim.Contains(vbLf) OrElse
                                     Regex.IsMatch(codeTrim, "\b(var|let|const|function|if|for|while|try)\b")

            Dim userExpr As String
            If isStmtBlock Then
                ' 用户代码作为 IIFE
                userExpr = $"(function(){{ {codeTrim} }})()"
            Else
                ' 单一表达式处理返回值用法
                If codeTrim.ToLower().StartsWith("return ") Then codeTrim = codeTrim.Substring(7).Trim()
                userExpr = codeTrim.TrimEnd(";"c)
            End If

            ' 将 userExpr 做 JSON 转义字符串化，便于塞入侦测脚本
            Dim userExprEsc = JsonConvert.ToString(userExpr)

            ' 侦测脚本（始终为 IIFE，因此无需括号）
            Dim detectorCode = $"
                            (function(){{
                            try {{
                                {pre}
    
                                // 执行脚本
                                var result = eval({userExprEsc});
    
                                // ========== 类型判断逻辑（保持不变） ==========
                                if (result === null) return 'null';
                                if (result === undefined) return 'undefined';
    
                                // jQuery 对象判断
                                if (result && result.jquery) {{
                                    if (result.length === 0) return 'null';
                                    if (result.length === 1) {{
                                        return (result[0] && result[0].nodeType === 1) ? 'element' : 'object';
                                    }}
                                    return 'elements';
                                }}
    
                                // DOM 元素
                                if (result && result.nodeType === 1) return 'element';
    
                                // 文本节点
                                if (result && result.nodeType === 3) return 'string';
    
                                // NodeList / HTMLCollection
                                if (result && typeof result.length === 'number' && result.item !== undefined) {{
                                    if (result.length === 0) return 'null';
                                    if (result.length === 1) return 'element';
                                    return 'elements';
                                }}
    
                                // 数组
                                if (Array.isArray(result)) {{
                                    if (result.length === 0) return 'null';
                                    var allElements = true;
                                    for (var i = 0; i < Math.min(result.length, 3); i++) {{
                                        if (!result[i] || result[i].nodeType !== 1) {{
                                            allElements = false;
                                            break;
                                        }}
                                    }}
                                    return allElements ? 'elements' : 'object';
                                }}
    
                                // 原始类型
                                var t = typeof result;
                                if (t === 'string') return 'string';
                                if (t === 'number') return 'number';
                                if (t === 'boolean') return 'boolean';
                                if (t === 'object') return 'object';
                                return 'string';
    
                            }} catch(e) {{
                                return 'error:' + e.message;
                            }}
                            }})()"

            ' 执行侦测脚本
            Dim typeStr = ExecuteScript(detectorCode, Nothing, 3000, False)
            ' The detector text starts with "(function" after ExecuteScript trims it and ends with
            ' ")", so WrapComplexScript returns it unchanged and its label comes back as plain
            ' text. An empty reply from ExecuteScript stays "".
            typeStr = typeStr.Trim().ToLower()

            ' Both branches return the same value; this one only adds a log line.
            If typeStr.StartsWith("error:") Then
                DebugLog($"GetScriptType 探测到错误: {typeStr}")
                Return typeStr
            End If

            Return typeStr

        Catch ex As Exception
            DebugLog($"GetScriptType 异常: {ex.Message}")
            Return "error:" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' For "(function(){ return 1; })()" the first "{" is at index 11 and the text between it and
    ''' the last "})()" is "return 1;". Text already starting with "return " is kept. Anything else
    ''' becomes "return (...)", so "document.title" gives "return (document.title)". A "(function"
    ''' without both markers is returned trimmed.
    ''' </summary>
    Private Function PrepareScriptForDetect(script As String) As String
        Dim trimmed = script.Trim()

        If trimmed.StartsWith("(function") Then
            ' 已经被包装的 IIFE，提取内部代码
            ' 找到第一个 { 和最后一个 })()
            Dim startIdx = trimmed.IndexOf("{")
            Dim endIdx = trimmed.LastIndexOf("})()")

            If startIdx > 0 AndAlso endIdx > startIdx Then
                Return trimmed.Substring(startIdx + 1, endIdx - startIdx - 1).Trim()
            Else
                Return trimmed
            End If
        ElseIf trimmed.ToLower().StartsWith("return ") Then
            ' 原始代码就是 return
            Return trimmed
        Else
            ' 默认：尝试作为表达式，加上 return 让它输出
            Return $"return ({trimmed})"
        End If
    End Function

    Public Function FE(Optional baseSelector As String = "11",
                    Optional searchText As String = "",
                    Optional index As Integer = 0,
                    Optional R As Integer = 1,
                    Optional C As Integer = 2,
                    Optional base2 As String = "",
                    Optional waitS As Single = 0,
                    Optional mode As Integer = 0,
                    Optional multi As String = "and或or",
                    Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "",
                    Optional index限制基础选择器 As String = "") As IWebElement Implements ICDPWebSocket.FE
        ' Forwards to FindElementByCss with the last two arguments replaced by "".
        Return FindElementByCss(baseSelector, searchText, index, R, C, base2, waitS, mode, multi, "", "")
    End Function

    Public Function FindElementByCss(Optional baseSelector As String = "11",
                Optional searchText As String = "",
                Optional index As Integer = 0,
                Optional R As Integer = 1,
                Optional C As Integer = 2,
                Optional base2 As String = "",
                Optional waitS As Single = 0,
                Optional mode As Integer = 0,
                Optional multi As String = "and或or",
                Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "",
                Optional index限制基础选择器 As String = "") As IWebElement Implements ICDPWebSocket.FindElementByCss
        Try
            DebugLog($"查找单个元素: {baseSelector}")

            If Not _connected Then ConnectCurrent(False)

            ' 1. 检测 baseSelector 是否为数字，如果是数字，则使用GetDefaultSelector
            Dim selector As String
            ' A numeric baseSelector, including the default "11", or any positive mode builds the
            ' selector with GetDefaultSelector. Otherwise the selector is used as given, or
            ' refined by FindSelectorSearchByText when searchText is not blank.
            If IsNumeric(baseSelector) Or mode > 0 Then
                selector = GetDefaultSelector(baseSelector, searchText, index, R, C, base2, mode, multi, "")
            Else
                selector = If(String.IsNullOrWhiteSpace(searchText), baseSelector, FindSelectorSearchByText(baseSelector, searchText, False, ""))
            End If

            If selector = "" Then Return Nothing
            ' 2. 提前等待直到元素可见
            PreWaitElement(selector, waitS)
            ' The resolved selector is kept in _pubInfo before the lookup runs, so it is set even
            ' when no element is found.
            _pubInfo = selector
            ' 3. 构建JS脚本，但不调用callFunctionOn
            Dim script = BuildFindElementScript(selector)

            ' 4. 执行脚本，获取JSON响应
            Dim rsp As JObject = ExecuteScriptWithResult(script) ' 不自动解包

            ' Each missing piece of the reply returns Nothing. A script error caught by the
            ' wrapper arrives as a string value with no objectId and is stopped at the objectId
            ' check. These early returns leave LastFoundElement as it was; only the Catch clears
            ' it.
            If rsp Is Nothing Then
                DebugLog("查找元素返回空结果")
                Return Nothing
            End If

            ' 5. 检查是否有异常
            Dim ex = rsp.SelectToken("result.exceptionDetails")
            If ex IsNot Nothing Then
                Dim textToken = ex("text")
                If textToken IsNot Nothing Then
                    DebugLog($"查找元素异常: {textToken.ToString()}")
                End If
                Return Nothing
            End If

            ' 6. 提取 result.result 字段
            Dim resultToken = rsp.SelectToken("result.result")
            If resultToken Is Nothing Then
                DebugLog("未找到result.result")
                Return Nothing
            End If

            ' 7. 检查类型
            Dim typeToken = resultToken("type")
            If typeToken Is Nothing Then
                DebugLog("未找到type")
                Return Nothing
            End If

            Dim type = typeToken.ToString()
            DebugLog($"元素类型: {type}")

            ' 如果元素未找到，返回Nothing
            If type = "undefined" OrElse type = "null" Then
                DebugLog("元素未找到，返回undefined或null")
                Return Nothing
            End If

            ' 8. 提取 objectId
            Dim objIdToken = resultToken("objectId")
            If objIdToken Is Nothing Then
                DebugLog("未找到objectId")
                Return Nothing
            End If

            Dim elementObjId = objIdToken.ToString()
            If String.IsNullOrEmpty(elementObjId) Then
                DebugLog("objectId为空")
                Return Nothing
            End If

            DebugLog($"找到元素，objectId: {elementObjId}")

            ' 9. 创建WebElement对象返回
            Dim element = New WebElement(Me, elementObjId, selector)
            ' 保存最后一次找到的元素
            LastFoundElement = element
            Return element

        Catch ex As Exception
            DebugLog($"FindElement异常: {ex.Message}")
            ' 清空以避免误用旧值
            LastFoundElement = Nothing
            Return Nothing
        End Try
    End Function

#End Region
End Class
End Namespace
