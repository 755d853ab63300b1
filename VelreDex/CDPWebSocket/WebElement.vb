' Wraps one DOM node of a page driven over the DevTools protocol, held as a remote object id, and
' exposes it to COM through IWebElement. Most reads and writes send short JavaScript bodies
' through ExecuteOnElement. It runs them with this bound to the node. When the answer is empty and
' the node has left the document, it lets RefreshElement re-find the node by the saved selector
' and confirm its identity before one retry. Exec and ExecAll run caller scripts from the node and
' wrap each returned element through WithOwnPath, so it carries an "#id" or ancestor path as its
' selector. Typed text becomes Input commands, and the WaitFor methods poll by refreshing and
' re-reading until a deadline.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.ComponentModel
Imports BrowserUtils
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Permissions
Imports iTextSharp.text.pdf
Imports System.Management

Namespace CDPWebSocket
    ''' <summary>
    ''' ClassInterfaceType.None together with ComDefaultInterface means no class interface is
    ''' generated for COM, so COM callers reach the object through the IWebElement members.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("B2C3D4E5-F6A7-4B5C-8D9E-7F6A5B4C3D2E")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    <System.Runtime.InteropServices.ComDefaultInterface(GetType(IWebElement))>
    Public Class WebElement
        Implements IWebElement

        ' ==================== 基础成员 ====================
        Friend _remoteObjId As String
        ''' <summary>
        ''' _cdp is the connection every command goes through, and it is handed unchanged to
        ''' elements created by Exec, ExecAll and WithOwnPath. _remoteObjId above is the only link
        ''' to the browser node, and RefreshElement overwrites it when the node is re-found.
        ''' </summary>
        Friend _cdp As CDPWebSocket
        ' ==================== 新增：保存选择器用于刷新 ====================
        Private ReadOnly _selector As String

        ' ==================== 属性实现 ====================
        Private _objectId As String
        Public ReadOnly Property ObjectId As String
            Get
                Return _objectId
            End Get
        End Property


        ' ==================== 构造函数，保存选择器 ====================
        Friend Sub New(ByVal cdp As CDPWebSocket, ByVal remoteObjId As String, Optional selector As String = Nothing)
            ' A selector of Nothing is allowed. Such an element never refreshes, because
            ' RefreshElement returns False at its first check. ExecuteOnElement then makes no
            ' retry, and every WaitFor method keeps failing its poll until the timeout.
            _cdp = cdp
            _remoteObjId = remoteObjId
            _objectId = Me.ObjectId
            ' _selector is ReadOnly and set only here, so every refresh re-finds the node with the
            ' same selector for the life of the object, even after the handle has been replaced.
            _selector = selector   ' 保存创建时使用的选择器
        End Sub

        ''' <summary>
        ''' An element reached through a script or an XPath has no CSS lookup of its own, so its
        ''' GetIdOrPath ("#id" or an ancestor path) becomes the selector that RefreshElement,
        ''' GetIndex and asFormToQuery look up.
        ''' </summary>
        Friend Shared Function WithOwnPath(ByVal cdp As CDPWebSocket, ByVal remoteObjId As String) As WebElement
            ' The inner element exists only to compute the path and has no selector, so an empty
            ' answer inside it never triggers a refresh. Example: a returned node with id "login"
            ' gets the selector "#login". One with id "2col", or with no id, gets an ancestor path
            ' from GetIdOrPath, or its lower-case tag name when no path can be built.
            Return New WebElement(cdp, remoteObjId, New WebElement(cdp, remoteObjId).GetIdOrPath())
        End Function


        ' ==================== 在当前元素上下文中执行脚本 ====================
#Region "在当前元素上下文中执行脚本"

        ''' <summary>
        ''' Exec returns Nothing, not an empty element, for an empty script, an empty handle, a
        ''' script that yields no element, and any exception. The script text is spliced in as the
        ''' right side of var result = ..., so it must be a single expression evaluated with this as
        ''' the current node, for example "this.querySelector('a')".
        ''' </summary>
        Public Function Exec(script As String, Optional wait As Boolean = False) As IWebElement Implements IWebElement.Exec
            Try
                If String.IsNullOrEmpty(script) OrElse String.IsNullOrEmpty(Me._remoteObjId) Then
                    Return Nothing
                End If

                ' 执行用户提供的 JavaScript 代码，this 已代表当前元素
                Dim wrappedScript As String
                ' The jQuery wrapper is chosen by a plain substring test. Any script containing a
                ' dollar sign, even inside a quoted string, therefore goes through the typeof $
                ' check and yields null on a page without jQuery.
                If script.Contains("$") Then
                    ' Inside the wrapper a jQuery set is reduced to its first DOM node, and any
                    ' other value with a positive length to its item 0, so that a single node can
                    ' come back.
                    wrappedScript = $"
                            try {{
                                if (typeof $ === 'undefined') {{
                                    console.error('jQuery is not loaded in current context');
                                    return null;
                                }}
                                var result = {script};
                                // 如果是jQuery对象，自动取第一个DOM元素
                                if (result && result.jquery && result.length > 0) return result[0];
                                // 如果是数组/NodeList，取第一个
                                if (result && result.length > 0) return result[0];
                                return result;
                            }} catch(e) {{
                                console.error('Exec error:', e.message);
                                return null;
                            }}"
                Else
                    ' This is the same reduction without the jQuery test. Errors thrown by the
                    ' script are caught in the page and turned into null, so they surface here
                    ' only as an empty id.
                    wrappedScript = $"
                            try {{
                                var result = {script};
                                // 如果是数组/NodeList，取第一个元素
                                if (result && result.length > 0) return result[0];
                                return result;
                            }} catch(e) {{
                                console.error('Exec error:', e.message);
                                return null;
                            }}"
                End If

                ' The wrapper and the current handle go to ExecuteScriptOnElementAndGetId, and
                ' what comes back is used as the new node's object id. Exec does not release it,
                ' because the new WebElement keeps using it as its own handle.
                Dim newObjId As String = _cdp.ExecuteScriptOnElementAndGetId(_remoteObjId, wrappedScript)

                ' An empty id covers both null results and scripts that failed inside the wrapper;
                ' the caller sees either one only as Nothing.
                If String.IsNullOrEmpty(newObjId) Then
                    DebugLog($"Exec: 未返回有效元素，脚本: {script}")
                    Return Nothing
                End If

                ' The wait happens after the element is obtained, which suits scripts with side
                ' effects. It uses the same WaitForNetworkIdle arguments as Click, SendKeys,
                ' SendKeysClear and ExecAll.
                If wait Then
                    _cdp.WaitForNetworkIdle(30.0F, 300, 100)
                End If
                ' WithOwnPath adds round trips for each element: at least one to read the id, and
                ' another for the ancestor path when the id is empty or starts with a digit.
                Return WithOwnPath(_cdp, newObjId)

            Catch ex As Exception
                DebugLog($"Exec 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' ExecAll never returns Nothing. Bad input, an empty result, a zero or unreadable length,
        ''' and any exception all give an empty collection. The caller's script is again spliced in
        ''' as one expression with this bound to the current node.
        ''' </summary>
        Public Function ExecAll(script As String, Optional wait As Boolean = False) As IWebElementCollection Implements IWebElement.ExecAll
            Try
                If String.IsNullOrEmpty(script) OrElse String.IsNullOrEmpty(_remoteObjId) Then
                    Return New WebElementCollection(New IWebElement() {}, "")
                End If

                ' 执行用户提供的 JavaScript 代码，this 已代表当前元素
                Dim wrappedScript As String
                If script.Contains("$") Then
                    ' Both wrappers flatten whatever the script yields into a plain JavaScript
                    ' array. The length call and the this[i] calls below then work the same for
                    ' jQuery sets, NodeLists, HTMLCollections, arrays and single nodes. A falsy
                    ' result becomes [].
                    wrappedScript = $"
                            try {{
                                if (typeof $ === 'undefined') {{
                                    console.error('jQuery is not loaded in current context');
                                    return [];
                                }}
                                var result = {script};
                                var arr = [];
                                // 处理jQuery对象：遍历所有元素
                                if (result && result.jquery) {{
                                    result.each(function(idx, el) {{ arr.push(el); }});
                                    return arr;
                                }}
                                // 处理NodeList/HTMLCollection
                                if (result && typeof result.length === 'number') {{
                                    for (var i = 0; i < result.length; i++) arr.push(result[i]);
                                    return arr;
                                }}
                                // 处理普通数组
                                if (Array.isArray(result)) return result;
                                // 单个元素包装为数组
                                if (result) return [result];
                                return [];
                            }} catch(e) {{
                                console.error('ExecAll error:', e.message);
                                return [];
                            }}"
                Else
                    wrappedScript = $"
                        try {{
                            var result = {script};
                            var arr = [];
                            // 处理NodeList/HTMLCollection
                            if (result && typeof result.length === 'number') {{
                                for (var i = 0; i < result.length; i++) arr.push(result[i]);
                                return arr;
                            }}
                            // 处理普通数组
                            if (Array.isArray(result)) return result;
                            // 单个元素包装为数组
                            if (result) return [result];
                            return [];
                        }} catch(e) {{
                            console.error('ExecAll error:', e.message);
                            return [];
                        }}"
                End If

                ' collObjId is a handle to that array in the page. It has to outlive the loop,
                ' because every item is read from it by index.
                Dim collObjId As String = _cdp.ExecuteScriptOnElementAndGetId(_remoteObjId, wrappedScript)

                If String.IsNullOrEmpty(collObjId) Then
                    Return New WebElementCollection(New IWebElement() {}, "")
                End If

                ' The length comes back by value as a number, read from result.result.value of the
                ' response; for example, three matched nodes give 3.
                Dim lenParams As New JObject From {
                    {"objectId", collObjId},
                    {"functionDeclaration", "function() { return this.length; }"},
                    {"returnByValue", True}
                }

                Dim lenResp = _cdp.SendCommandSync("Runtime.callFunctionOn", lenParams, CALLFUNCTION_TIMEOUT_MS)
                Dim length As Integer = 0

                If lenResp IsNot Nothing Then
                    Dim lengthToken = lenResp.SelectToken("result.result.value")
                    If lengthToken IsNot Nothing Then
                        ' TryParse leaves length at 0 when the token is missing or is not an
                        ' integer, which sends the method down the empty-collection path.
                        Integer.TryParse(lengthToken.ToString(), length)
                    End If
                End If

                If length = 0 Then
                    ' The array handle is released before the early return, so the page does not
                    ' keep holding it.
                    _cdp.SendCommandSync("Runtime.releaseObject", New JObject From {{"objectId", collObjId}}, RELEASE_OBJECT_TIMEOUT_MS)
                    Return New WebElementCollection(New IWebElement() {}, "")
                End If

                Dim resultList As New List(Of IWebElement)
                ' At most 1000 items are wrapped. For a result of 2500 nodes, only indices 0 to
                ' 999 are read, and the rest are dropped without notice.
                Dim max As Integer = Math.Min(length, 1000)

                For i As Integer = 0 To max - 1
                    Try
                        Dim getParams As New JObject()
                        getParams.Add("objectId", collObjId)
                        ' Each item is fetched by its own Runtime.callFunctionOn with
                        ' returnByValue False, so the response holds an object id for the node
                        ' instead of a serialized copy. The index is written into the function
                        ' text, e.g. return this[4];.
                        getParams.Add("functionDeclaration", $"function() {{ return this[{i}]; }}")
                        getParams.Add("returnByValue", False)

                        Dim getResp = _cdp.SendCommandSync("Runtime.callFunctionOn", getParams, CALLFUNCTION_TIMEOUT_MS)
                        If getResp Is Nothing Then Continue For

                        ' A missing response skips the index. An item from which no object id can
                        ' be extracted, such as a primitive in the array, is skipped too, so the
                        ' collection can hold fewer items than length.
                        Dim elemObjId = _cdp.ExtractObjectIdFromResult(getResp)

                        If Not String.IsNullOrEmpty(elemObjId) Then
                            ' Each kept item goes through WithOwnPath, which adds its own id and
                            ' path lookups to the cost of the loop.
                            resultList.Add(WithOwnPath(_cdp, elemObjId))
                        End If

                    Catch ex As Exception
                        ' A failure on one index is logged and the loop moves on, so one bad item
                        ' does not lose the others.
                        DebugLog($"ExecAll: 获取元素[{i}]异常: {ex.Message}")
                    End Try
                Next

                ' The release comes only after the loop, since every item read needs the array
                ' handle. The item handles are not released here, because the returned elements
                ' use them.
                _cdp.SendCommandSync("Runtime.releaseObject", New JObject From {{"objectId", collObjId}}, RELEASE_OBJECT_TIMEOUT_MS)

                If wait Then
                    _cdp.WaitForNetworkIdle(30.0F, 300, 100)
                End If
                Return New WebElementCollection(resultList.ToArray(), "")

            Catch ex As Exception
                DebugLog($"ExecAll 异常: {ex.Message}")
                Return New WebElementCollection(New IWebElement() {}, "")
            End Try
        End Function


        ''' <summary>
        ''' ExecValue returns text, not an element. It calls Runtime.callFunctionOn directly instead
        ''' of ExecuteOnElement, so an empty answer never triggers a refresh or retry. The script is
        ''' spliced in as one expression. Objects come back as JSON, null and undefined as "", and
        ''' other values through String().
        ''' </summary>
        Public Function ExecValue(script As String) As String Implements IWebElement.ExecValue
            Try
                ' 检查输入
                If String.IsNullOrEmpty(script) OrElse String.IsNullOrEmpty(_remoteObjId) Then
                    DebugLog("ExecValue: script 或 remoteObjId 为空")
                    Return ""
                End If

                ' ========== 处理 $ 符号 ==========
                Dim wrappedScript As String
                ' In the jQuery branch a set is turned into text in this order: "" for an empty
                ' set, then val() when it is neither null nor undefined, then text(), then html().
                ' Example: $(this).find('input') over an input holding "abc" gives "abc".
                If script.Contains("$") Then
                    ' 如果包含 $，生成安全的jQuery包装（参考 Exec）
                    wrappedScript = $"try {{
    if (typeof $ === 'undefined') {{
        console.error('jQuery not loaded');
        return 'Error: jQuery not loaded';
    }}
    var result = {script};
    if (result && result.jquery) {{
        if (result.length === 0) return '';
        var val = result.val();
        if (val !== undefined && val !== null) return String(val);
        return result.text() || result.html() || '';
    }}
    if (result === null || result === undefined) return '';
    if (typeof result === 'object') return JSON.stringify(result);
    return String(result);
}} catch(e) {{
    console.error('ExecValue error:', e.message);
    return 'Error: ' + e.message;
}}"
                Else
                    ' 如果是纯JS，直接包装为返回字符串的函数
                    wrappedScript = $"try {{
    var result = {script};
    if (result === null || result === undefined) return '';
    if (typeof result === 'object') return JSON.stringify(result);
    return String(result);
}} catch(e) {{
    console.error('ExecValue error:', e.message);
    return 'Error: ' + e.message;
}}"
                End If

                ' 包装为函数声明，使用 function() { ... } 格式
                Dim functionDeclaration As String = "function() { " & wrappedScript & " }"

                ' 构建参数，同时设置 silent = false 以允许副作用
                Dim evalParams As New JObject()
                ' The body is wrapped as function() { ... } and called on the current handle. A
                ' script error caught inside the wrapper comes back as an ordinary value starting
                ' with "Error: ", so a caller that needs to tell failure apart has to check for
                ' that prefix.
                evalParams.Add("objectId", _remoteObjId)
                evalParams.Add("functionDeclaration", functionDeclaration)
                evalParams.Add("returnByValue", True)
                ' silent False asks the protocol to report exceptions rather than suppress them.
                ' That lets the exceptionDetails check below see errors that escape the in-page
                ' try, such as a script that does not parse.
                evalParams.Add("silent", False)

                DebugLog($"ExecValue: 执行脚本，RemoteObjectId={_remoteObjId}")
                Dim result As JObject = _cdp.SendCommandSync("Runtime.callFunctionOn", evalParams, CALLFUNCTION_TIMEOUT_MS)

                If result Is Nothing Then
                    DebugLog("ExecValue: SendCommandSync 返回 Nothing")
                    Return ""
                End If

                DebugLog($"ExecValue: 响应={result.ToString()}")

                ' 检查是否有异常
                Dim exceptionToken As JToken = result.SelectToken("result.exceptionDetails")
                ' exceptionDetails sits under result in the response. The message is taken from
                ' exception.description first, then from text; in every case ExecValue returns "",
                ' and the message is only logged.
                If exceptionToken IsNot Nothing Then
                    Dim exMsgToken As JToken = exceptionToken.SelectToken("exception.description")
                    Dim exText2 As JToken = exceptionToken.SelectToken("text")
                    Dim errorMsg As String
                    If exMsgToken IsNot Nothing Then
                        errorMsg = exMsgToken.ToString()
                    ElseIf exText2 IsNot Nothing Then
                        errorMsg = exText2.ToString()
                    Else
                        errorMsg = "未知错误"
                    End If
                    DebugLog($"ExecValue 执行错误: {errorMsg}")
                    Return ""
                End If

                ' 获取返回值
                Dim valueToken As JToken = result.SelectToken("result.result.value")
                ' A missing value with an objectId present means the page returned a reference.
                ' The wrapper converts results to strings, so this path and the no-value path both
                ' end in "".
                If valueToken Is Nothing Then
                    ' 检查是否有 objectId（表示返回了 DOM 对象）
                    valueToken = result.SelectToken("result.result.objectId")
                    If valueToken IsNot Nothing Then
                        DebugLog("ExecValue: 返回了对象引用而非值")
                        Return ""
                    End If
                    DebugLog("ExecValue: 未找到 result.result.value")
                    Return ""
                End If

                ' ToString on a string token yields the raw text without JSON quotes. For example,
                ' a page value of 42 arrives as the string "42", because the wrapper already
                ' applied String().
                Dim returnValue As String = valueToken.ToString()
                DebugLog($"ExecValue: 成功返回值={returnValue}")
                Return returnValue

            Catch ex As Exception
                DebugLog($"ExecValue 异常: {ex.ToString()}")
                Return ""
            End Try
        End Function


#End Region


        ' ==================== 内部辅助方法（已实现） ====================

        Friend Sub DebugLog(ByVal msg As String)
        End Sub


#Region " 元素的属性设置和响应事件 "

        ''' <summary>
        ''' 尝试重新定位元素（当 remoteObjId 失效时调用）
        ''' </summary>
        Private Function RefreshElement() As Boolean
            ' RefreshElement re-finds the node with _selector and adopts the new handle only when
            ' the found node looks like the same element. It needs both a selector and a
            ' connection; an element created without a selector returns False here on every call.
            If String.IsNullOrEmpty(_selector) OrElse _cdp Is Nothing Then
                DebugLog("刷新失败：缺少选择器或CDP实例")
                Return False
            End If

            Try
                DebugLog($"准备刷新元素，当前ObjectId={_remoteObjId}，选择器={_selector}")

                ' 1. 获取当前元素的特征（ID、name、class、tagName、文本内容摘要）
                Dim currentFeatures As New Dictionary(Of String, String)
                ' Features of the old node are read through _cdp directly, not through
                ' ExecuteOnElement, so reading them cannot start a nested refresh. Each feature is
                ' a separate round trip, and ten such reads happen before the comparison.
                currentFeatures("id") = _cdp.ExecuteScriptOnElement(_remoteObjId, "return this.id || '';")
                currentFeatures("name") = _cdp.ExecuteScriptOnElement(_remoteObjId, "return this.getAttribute('name') || '';")
                currentFeatures("class") = _cdp.ExecuteScriptOnElement(_remoteObjId, "return this.className || '';")
                currentFeatures("tag") = _cdp.ExecuteScriptOnElement(_remoteObjId, "return this.tagName.toLowerCase() || '';")
                ' The text feature is the first 100 characters of textContent (or innerText),
                ' trimmed after cutting. A 300-character paragraph is therefore compared on its
                ' leading 100 characters only.
                currentFeatures("text") = _cdp.ExecuteScriptOnElement(_remoteObjId, "return (this.textContent || this.innerText || '').substring(0,100).trim();")

                DebugLog($"当前元素特征: ID={currentFeatures("id")}, Name={currentFeatures("name")}, " &
                         $"Class={currentFeatures("class")}, Tag={currentFeatures("tag")}")

                ' 2. 用同样选择器查询新元素，获取新的特征
                Dim newElem As IWebElement = _cdp.FindElementByCss(_selector, "", 0, 1, 2, "", 0.0F, 0, "and或or", "", "")
                If newElem Is Nothing Then
                    DebugLog("刷新失败：未找到匹配元素")
                    Return False
                End If

                ' Only a WebElement carries a handle that can be adopted. Any other IWebElement,
                ' or a WebElement with an empty handle, ends the refresh.
                Dim newWe As WebElement = TryCast(newElem, WebElement)
                If newWe Is Nothing OrElse String.IsNullOrEmpty(newWe._remoteObjId) Then
                    DebugLog("刷新失败：新元素无效")
                    Return False
                End If

                Dim newFeatures As New Dictionary(Of String, String)
                newFeatures("id") = _cdp.ExecuteScriptOnElement(newWe._remoteObjId, "return this.id || '';")
                newFeatures("name") = _cdp.ExecuteScriptOnElement(newWe._remoteObjId, "return this.getAttribute('name') || '';")
                newFeatures("class") = _cdp.ExecuteScriptOnElement(newWe._remoteObjId, "return this.className || '';")
                newFeatures("tag") = _cdp.ExecuteScriptOnElement(newWe._remoteObjId, "return this.tagName.toLowerCase() || '';")
                newFeatures("text") = _cdp.ExecuteScriptOnElement(newWe._remoteObjId, "return (this.textContent || this.innerText || '').substring(0,100).trim();")

                DebugLog($"新找到元素特征: ID={newFeatures("id")}, Name={newFeatures("name")}, " &
                         $"Class={newFeatures("class")}, Tag={newFeatures("tag")}")

                ' 3. 验证身份：如果原元素有 ID，则 ID 必须相同。
                ' 如果没有 ID，则比较 文本、Class、Tag 是否一致（这些属性在同一个逻辑元素中通常保持不变）
                Dim isValid As Boolean = False
                ' Identity is decided by the strongest feature the old node has. Example: old id
                ' "q" needs new id "q". Old id "" with name "user" needs an equal name, class and
                ' tag. With neither id nor name, text, class and tag must all match.
                If Not String.IsNullOrEmpty(currentFeatures("id")) Then
                    isValid = (currentFeatures("id") = newFeatures("id"))
                    If Not isValid Then
                        DebugLog($"身份验证失败：ID不匹配 (原={currentFeatures("id")}, 新={newFeatures("id")})")
                    End If
                ElseIf Not String.IsNullOrEmpty(currentFeatures("name")) Then
                    ' 有 name 的表单元素，验证 name + 标签 + class 是否一致
                    isValid = (currentFeatures("name") = newFeatures("name")) AndAlso
                              (currentFeatures("class") = newFeatures("class")) AndAlso
                              (currentFeatures("tag") = newFeatures("tag"))
                    If Not isValid Then
                        DebugLog("身份验证失败：Name/Class/Tag不匹配")
                    End If
                Else
                    ' 无 ID 也无 name，比较文本、class、tag
                    isValid = (currentFeatures("text") = newFeatures("text")) AndAlso
                              (currentFeatures("class") = newFeatures("class")) AndAlso
                              (currentFeatures("tag") = newFeatures("tag"))
                    If Not isValid Then
                        DebugLog("身份验证失败：Text/Class/Tag不匹配")
                    End If
                End If

                If Not isValid Then
                    DebugLog($"警告：拒绝刷新！选择器 '{_selector}' 匹配到了不同的元素。" &
                             "原元素可能是 DOM 中的第 N 个匹配项，但 FindElementByCss 返回了第 1 个。")
                    Return False
                End If

                ' 进行刷新
                _remoteObjId = newWe._remoteObjId
                ' After the handle is replaced, the cached tag name is re-read from the new node
                ' so TagName stays in step; _tagNameInitialized is not touched.
                _tagName = GetTagNameInternal()
                DebugLog($"刷新成功：ObjectId 已更新为 {_remoteObjId}")
                Return True
            Catch ex As Exception
                DebugLog($"刷新元素异常: {ex.Message}")
                Return False
            End Try
        End Function

        ' 内部函数：直接调用 CDP 获取标签名（不会触发刷新）
        Private Function GetTagNameInternal() As String
            ' GetTagNameInternal calls _cdp directly and bypasses ExecuteOnElement, because
            ' RefreshElement calls it and a refresh must not start another refresh. An empty or
            ' failed read gives "".
            Try
                Dim jsCode As String = "return this.tagName ? this.tagName.toLowerCase() : '';"
                Dim result As String = _cdp.ExecuteScriptOnElement(_remoteObjId, jsCode)
                Return If(String.IsNullOrEmpty(result), "", result)
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 执行JavaScript代码在当前元素上（包装了元素失效时的自动刷新逻辑）
        ''' </summary>
        Private Function ExecuteOnElement(jsCode As String) As String
            ' ExecuteOnElement is the common path for scripts run against the node. jsCode is a
            ' function body that may use return and sees the node as this. Results come back as
            ' strings, so callers compare booleans as "true" or "false".
            Try
                ' 1. 先检查 _remoteObjId 是否有效
                If String.IsNullOrEmpty(_remoteObjId) Then
                    DebugLog("[WARN:ExecuteOnElement] 执行失败，返回空字符串")
                    Return ""
                End If

                ' 2. 正常执行
                Dim result As String = _cdp.ExecuteScriptOnElement(_remoteObjId, jsCode)

                ' 3. 如果返回空，可能元素已失效，尝试刷新并重试
                If String.IsNullOrEmpty(result) Then
                    ' An empty result refreshes and reruns the script only when the handle no
                    ' longer answers or its element has left the document. A live element that
                    ' legitimately gives "", or a side-effect script that returns nothing, such
                    ' as "this.value = '';", runs once.
                    If _cdp.ExecuteScriptOnElement(_remoteObjId, "return this.isConnected;") <> "true" AndAlso RefreshElement() Then
                        ' The retry runs once, on the handle RefreshElement has just installed; if
                        ' it also gives "", that is what gets returned.
                        result = _cdp.ExecuteScriptOnElement(_remoteObjId, jsCode)
                    End If
                End If
                ' Nothing becomes "", so callers never test for Nothing. An empty string therefore
                ' stands for both a real empty value and a failure.
                Return If(result Is Nothing, "", result)
            Catch ex As Exception
                DebugLog($"[WARN:ExecuteOnElement] Catch块静默返回: {ex.Message}")
                Return ""
            End Try
        End Function

        '————————————————————————————————————————————————————————————
        '        点击、发送文本（适用于各种表单元素)
        '————————————————————————————————————————————————————————————
        Public Function Click(Optional wait As Boolean = False) As IWebElement Implements IWebElement.Click
            ' The script clicks the node, then focuses it, and returns true. Any other answer,
            ' including "" from a node that is gone and cannot be re-found, counts as failure and
            ' gives Nothing.
            Try
                Dim result As String = ExecuteOnElement("this.click(); this.focus(); return true;")
                If result = "true" Then
                    If wait Then
                        _cdp.WaitForNetworkIdle(30.0F, 300, 100)
                    End If
                    ' On success this element is recorded as LastFoundElement on the connection
                    ' and is returned, so calls can be chained.
                    _cdp.LastFoundElement = Me
                    Return Me

                End If
                DebugLog("Click操作未返回true")
                Return Nothing
            Catch ex As Exception
                DebugLog($"Click异常: {ex.Message}")
                _cdp.LastFoundElement = Me
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' 发送文本到元素（支持文字、特殊键、组合键）
        ''' </summary>
        Public Function SendKeys(text As String, Optional delayMs As Integer = 5,
                        Optional wait As Boolean = False, Optional clearBeforeInput As Boolean = True) As IWebElement Implements IWebElement.SendKeys
            ' SendKeys returns Me for empty text without clearing or focusing, and Nothing when
            ' there is no handle. Otherwise it optionally clears the field, focuses it, splits the
            ' text into parts and sends them in order. It returns Me even if some keys failed,
            ' since the key senders swallow their own errors.
            Try
                If String.IsNullOrEmpty(text) Then Return Me
                If String.IsNullOrEmpty(_remoteObjId) Then Return Nothing

                DebugLog($"SendKeys 开始: '{text}'")


                ' 清空原有内容
                If clearBeforeInput Then
                    ' Clearing sets value directly and dispatches no event, so listeners first
                    ' learn of the change from the keys that follow.
                    ExecuteOnElement("this.value = '';")
                End If


                ' 确保获得焦点
                EnsureFocus("")
                ' 解析并发送每个令牌（支持混合文本，如 "hello{Enter}world"、"^a{Delete}"）
                ' 使用状态机扫描，实现从左到右处理：普通字符批量输入，遇到{...}/^{...}/+{...}/%{...}时拆分后单独处理
                Dim parts As New List(Of Tuple(Of Boolean, String)) ' Item1: True=特殊键令牌(完整形式), False=普通字符串

                ' The scan splits the text into plain runs and brace tokens, left to right.
                ' Example: "ab^{a}c{Enter}" gives plain "ab", token "^{a}", plain "c" and token
                ' "{Enter}". A prefix character ^, +, % or # counts only when "{" follows it.
                Dim idx As Integer = 0
                While idx < text.Length
                    ' 在 idx 处向前查找，寻找最早的特殊令牌起始位置
                    Dim specialStart As Integer = -1
                    Dim isCombo As Boolean = False
                    ' The inner loop stops at the first token start at or after idx, and
                    ' everything before that point is a plain run. At each position the prefix
                    ' test runs before the bare-brace test, so "^{" is taken as one combined
                    ' start.
                    For i As Integer = idx To text.Length - 1
                        If i < text.Length - 1 Then
                            If text(i) = "^"c AndAlso text(i + 1) = "{"c Then
                                specialStart = i : isCombo = True : Exit For
                            ElseIf text(i) = "+"c AndAlso text(i + 1) = "{"c Then
                                specialStart = i : isCombo = True : Exit For
                            ElseIf text(i) = "%"c AndAlso text(i + 1) = "{"c Then
                                specialStart = i : isCombo = True : Exit For
                            ElseIf text(i) = "#"c AndAlso text(i + 1) = "{"c Then
                                specialStart = i : isCombo = True : Exit For
                            End If
                        End If
                        ' A bare "{" right after a prefix character is not taken as a start,
                        ' because that pair was already claimed by the prefix test one position
                        ' earlier. At i = idx it is accepted, because the prefix lies before the
                        ' scan window.
                        If text(i) = "{"c AndAlso (i = idx OrElse (text(i - 1) <> "^"c AndAlso text(i - 1) <> "+"c AndAlso text(i - 1) <> "%"c AndAlso text(i - 1) <> "#"c)) Then
                            specialStart = i : isCombo = False : Exit For
                        End If
                    Next

                    If specialStart = -1 Then
                        ' 没有更多特殊令牌，剩余全部作为普通文本
                        If idx < text.Length Then
                            parts.Add(Tuple.Create(False, text.Substring(idx)))
                        End If
                        Exit While
                    End If

                    ' specialStart 前面有普通文本，先添加
                    If specialStart > idx Then
                        parts.Add(Tuple.Create(False, text.Substring(idx, specialStart - idx)))
                    End If

                    ' 找到闭合 }
                    Dim bracePos As Integer = If(isCombo, specialStart + 2, specialStart + 1)
                    Dim closeBrace As Integer = text.IndexOf("}"c, bracePos)

                    ' The search for "}" starts after the opening brace. When there is none, only
                    ' the first character of the would-be token is emitted as plain text, and
                    ' scanning resumes after it. Example: "^{x" ends up as plain "^", plain "{"
                    ' and plain "x", each typed as its own character.
                    If closeBrace > specialStart Then
                        Dim fullToken As String = text.Substring(specialStart, closeBrace - specialStart + 1)
                        ' A closed token is kept whole, braces included. "{}" is kept too and
                        ' later reaches SendSpecialKeyViaJS with an empty key; reading key(0)
                        ' throws inside that method's own Try, so nothing is sent for it.
                        parts.Add(Tuple.Create(True, fullToken))
                        idx = closeBrace + 1
                    Else
                        ' 没有闭合 }，当作普通文本
                        parts.Add(Tuple.Create(False, text.Substring(specialStart, 1)))
                        idx = specialStart + 1
                    End If
                End While

                ' 按顺序发送每个部分
                For Each part In parts
                    ' Prefix tokens lose their braces but keep the prefix: "^{a}" becomes "^a" and
                    ' "+{Home}" becomes "+Home". Bare tokens lose only the braces, so "{Enter}"
                    ' becomes "Enter".
                    If part.Item1 Then
                        ' 特殊键令牌（完整形式如 ^{X}、{Enter}、%{Down}）
                        Dim fullToken As String = part.Item2
                        DebugLog($"混合模式发送特殊键: {fullToken}")

                        ' 分离前缀和键名，拼成令牌供 SendSpecialKeyViaJS 处理
                        ' SendSpecialKeyViaJS 期望格式：^A / +Home / Enter
                        If fullToken.StartsWith("^{") OrElse fullToken.StartsWith("+{") OrElse fullToken.StartsWith("%{") OrElse fullToken.StartsWith("#{") Then
                            ' 前缀形式：^{A} / +{Home} / %{Down}，需要拼回完整令牌
                            Dim prefix As String = fullToken.Substring(0, 1)
                            Dim keyInBraces As String = fullToken.Substring(2, fullToken.Length - 3) ' 提取 {} 内的内容
                            Dim combinedToken As String = prefix & keyInBraces
                            SendSpecialKeyViaJS(combinedToken, delayMs)
                        Else
                            ' 无前缀形式：{Enter}
                            Dim inner As String = fullToken.Substring(1, fullToken.Length - 2) ' 去掉外层 {}
                            SendSpecialKeyViaJS(inner, delayMs)
                        End If
                    Else
                        ' 普通文本
                        Dim normalText As String = part.Item2
                        ' A plain run of two or more characters is sent as one Input.insertText
                        ' for all but the last character, which fires no key events. The last
                        ' character then gets a real keyDown/keyUp, so key listeners see at least
                        ' one keystroke. Example: "hello" inserts "hell" and types "o". A
                        ' one-character run is only typed.
                        If normalText.Length > 1 Then
                            ' 优化：除了最后一个字符外，其余用 insertText 快速填充
                            Dim bulkPart As String = normalText.Substring(0, normalText.Length - 1)
                            Dim insertParams As New JObject From {
                                {"text", bulkPart}
                            }
                            _cdp.SendCommandSync("Input.insertText", insertParams, INPUT_COMMAND_TIMEOUT_MS)
                            Dim finalPart As String = normalText.Substring(normalText.Length - 1)
                            SendCharViaCDP(finalPart, delayMs)
                            ' This pause comes after the keyUp and adds to the one SendCharViaCDP
                            ' takes between keyDown and keyUp, so each typed character costs about
                            ' twice delayMs.
                            If delayMs > 0 Then Thread.Sleep(delayMs)
                        ElseIf normalText.Length = 1 Then
                            SendCharViaCDP(normalText, delayMs)
                            If delayMs > 0 Then Thread.Sleep(delayMs)
                        End If
                    End If
                Next

                ' 输入结束后，触发 blur 事件，关闭依赖 blur 触发的下拉搜索框（如部分 autocomplete）
                ' 如果最后一项是特殊键令牌，不再触发 autocomplete 关闭，
                ' 因为后续操作大概率是按 Enter 选择列表项，blur 事件会破坏表单状态
                If parts.Count > 0 AndAlso Not parts.Last().Item1 Then
                    TriggerAutocompleteClose()
                End If

                If wait Then
                    _cdp.WaitForNetworkIdle(30.0F, 300, 100)
                End If
                Return Me
            Catch ex As Exception
                DebugLog($"SendKeys 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' 确保元素获得焦点
        ''' </summary>
        Public Sub EnsureFocus(Optional 获取焦点并取消全选 As String = "") Implements IWebElement.EnsureFocus
            ' The focus script is wrapped in a function called on this, so it can return a value.
            ' Setting the selection range to the value's length puts the caret at the end, so
            ' typed characters are appended. A 20 ms pause follows before control returns.
            Dim focusScript As String = "(function(){
                    this.focus();
                    this.scrollIntoViewIfNeeded();
                    if (this.tagName === 'INPUT' || this.tagName === 'TEXTAREA') {
                        this.setSelectionRange(this.value.length, this.value.length);
                    }
                    return 'focused';
                }).call(this);"
            ExecuteOnElement(focusScript)
            Thread.Sleep(20)
        End Sub

        ''' <summary>
        ''' 使元素失去焦点（触发 blur 和 change 事件）
        ''' </summary>
        Public Sub Blur() Implements IWebElement.Blur
            ' blur() removes focus from the node, so the page's blur handlers run. Like
            ' EnsureFocus, it then pauses 20 ms.
            ExecuteOnElement("this.blur()")
            Thread.Sleep(20)
        End Sub

        ''' <summary>
        ''' 触发 input 事件（如 toggle、contentEditable 的输入）
        ''' </summary>
        Private Sub TriggerInputEvent()
            ExecuteOnElement("this.dispatchEvent(new Event('input', {bubbles: true, composed: true}));")
        End Sub

        ''' <summary>
        ''' 触发 autocomplete 下拉框关闭（通过 blur 和 re-focus 触发 React/Vue 的 onBlur 处理器）
        ''' </summary>
        Private Sub TriggerAutocompleteClose()
            ' blur：触发 onBlur/onClose 处理器（React Select 在此时关闭下拉框）
            ExecuteOnElement("this.blur();")
            ' Only 5 ms separate the blur from the re-focus, so the field ends up focused again
            ' for any keys that follow.
            Thread.Sleep(5)
            ' re-focus：因 blur 事件已被 JS 处理，focus 时 React 可能重新检查状态
            ' 但通常 React Select 在 dropdownIsOpen=false 时 focus 不再打开
            ExecuteOnElement("this.focus();")
        End Sub

        ''' <summary>
        ''' 判断是否为特殊键（以 { 开头的令牌或单修饰键+普通字符）
        ''' </summary>
        Private Function IsSpecialKey(text As String) As Boolean
            ' 以 { 开头的视为特殊键令牌
            If text.StartsWith("{") AndAlso text.EndsWith("}") Then
                Return True
            End If
            ' 单个修饰键等（如 ^, +, %）后面接普通字符，如 ^a, +{Enter} 等
            If (text.StartsWith("^") OrElse text.StartsWith("+") OrElse text.StartsWith("%")) AndAlso
               text.Contains("{") AndAlso text.Contains("}") Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' 通过 Input.dispatchKeyEvent 发送单个普通字符
        ''' 使用 keyDown → keyUp 配对，包含完整的 key/code/text/unmodifiedText 字段
        ''' </summary>
        Private Sub SendCharViaCDP(charStr As String, delayMs As Integer)
            ' Only the first character of charStr is typed. Both virtual key codes carry the
            ' character's UTF-16 value, and code comes from GetCodeForChar; for "a" that is key
            ' "a", code "KeyA" and 97 for both codes. Only keyDown carries text. Failures are
            ' logged and swallowed, so one bad character does not stop SendKeys.
            Try
                Dim charCode As Integer = AscW(charStr(0))
                Dim codeStr As String = GetCodeForChar(charStr(0))

                ' keyDown：带 key/code/text/unmodifiedText
                Dim keyDownParams As New JObject From {
                    {"type", "keyDown"},
                    {"key", charStr},
                    {"code", codeStr},
                    {"windowsVirtualKeyCode", charCode},
                    {"nativeVirtualKeyCode", charCode},
                    {"text", charStr},
                    {"unmodifiedText", charStr},
                    {"autoRepeat", False},
                    {"isKeypad", False},
                    {"location", 0}
                }
                _cdp.SendCommandSync("Input.dispatchKeyEvent", keyDownParams, INPUT_COMMAND_TIMEOUT_MS)

                ' delayMs is the hold time between keyDown and keyUp; a value of 0 or less skips
                ' the pause.
                If delayMs > 0 Then Thread.Sleep(delayMs)

                ' keyUp：必须包含 key/code，否则部分框架（React/Vue/AngularJs）不执行字符录入
                Dim keyUpParams As New JObject From {
                    {"type", "keyUp"},
                    {"key", charStr},
                    {"code", codeStr},
                    {"windowsVirtualKeyCode", charCode},
                    {"nativeVirtualKeyCode", charCode},
                    {"location", 0}
                }
                _cdp.SendCommandSync("Input.dispatchKeyEvent", keyUpParams, INPUT_COMMAND_TIMEOUT_MS)
            Catch ex As Exception
                DebugLog($"SendCharViaCDP 失败 '{charStr}': {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' 通过 Input.dispatchKeyEvent 发送特殊键（含修饰键组合）
        ''' </summary>
        Private Sub SendSpecialKeyViaJS(token As String, delayMs As Integer)
            ' The token is an optional single prefix followed by a key name: ^ Control, + Shift, %
            ' Alt, # Meta. The bits follow the protocol's Input.dispatchKeyEvent modifier mask
            ' (Alt 1, Control 2, Meta 4, Shift 8). Only one prefix is read, so "^+a" gives Control
            ' with the key "+a", which GetKeyCode does not list.
            Try
                ' 解析修饰键和键名
                Dim key As String = token
                Dim modifiers As Integer = 0
                ' 判断前缀（单前缀格式："^"/"+"/"%"/"#"）
                If token.StartsWith("^") Then
                    modifiers = modifiers Or 2   ' Control
                    key = token.Substring(1)
                ElseIf token.StartsWith("+") Then
                    modifiers = modifiers Or 8 ' Shift
                    key = token.Substring(1)
                ElseIf token.StartsWith("%") Then
                    modifiers = modifiers Or 1   ' Alt
                    key = token.Substring(1)
                ElseIf token.StartsWith("#") Then
                    modifiers = modifiers Or 4   ' Meta
                    key = token.Substring(1)
                End If

                ' 将键名转为 Windows 虚拟键码和 code 属性
                Dim keyUpper As String = key.ToUpper()
                ' GetKeyCode gives 0 for names it does not list, and that 0 is still sent as the
                ' virtual key code.
                Dim keyCode As Integer = GetKeyCode(keyUpper)
                ' Named keys (KeysCOM gives {ENTER}, {TAB}, {ARROWUP} ...) go out under their DOM key
                ' spelling (Enter, Tab, ArrowUp, " " for SPACE); other names are sent as given.
                For Each domName In {"Enter", "Tab", "Backspace", "Delete", "Escape", "ArrowUp", "ArrowDown", "ArrowLeft", "ArrowRight", "Home", "End", "PageUp", "PageDown", "Insert"}
                    If domName.ToUpper() = keyUpper Then key = domName
                Next
                ' Worked example for "^a": modifiers 2, key "a", keyUpper "A", keyCode 65, text
                ' "a". For "SPACE" the key becomes " " and the code 32; because " " is neither a
                ' letter nor a digit, no text is sent.
                If keyUpper = "SPACE" Then key = " "
                ' Text is set for a single letter or digit, and for Enter the carriage return a real
                ' Enter types. Other named keys such as Tab or F5 carry none, while "^a" carries "a".
                Dim textVal As String = If(key.Length = 1 AndAlso Char.IsLetterOrDigit(key(0)), key, If(key = "Enter", vbCr, ""))

                ' 日志：发送前打印 token 和最终键码
                DebugLog($"发送组合键: token={token}, key={key}, modifiers={modifiers}, keyCode={keyCode}")

                ' 先聚焦当前元素，确保事件能被接收
                ExecuteOnElement("this.focus(); this.scrollIntoViewIfNeeded();")
                ' Every special key re-focuses and scrolls the node first, costing one extra
                ' script round trip plus 10 ms per key. Keys therefore land on this element even
                ' if focus moved since the last one.
                Thread.Sleep(10)

                ' ---- Key Down ----
                Dim keyDownParams As New JObject From {
                    {"type", "keyDown"},
                    {"modifiers", modifiers},
                    {"windowsVirtualKeyCode", keyCode},
                    {"nativeVirtualKeyCode", keyCode},
                    {"key", key},
                    {"code", GetCodeForChar(key(0))},
                    {"text", textVal},
                    {"autoRepeat", False},
                    {"location", 0}
                }
                ' A Nothing response is only logged; the keyUp below is sent regardless.
                Dim downResult As JObject = _cdp.SendCommandSync("Input.dispatchKeyEvent", keyDownParams, INPUT_COMMAND_TIMEOUT_MS)
                If downResult Is Nothing Then DebugLog("keyDown 发送失败")

                ' 延迟
                Thread.Sleep(delayMs)

                ' ---- Key Up ----
                Dim keyUpParams As New JObject From {
                    {"type", "keyUp"},
                    {"modifiers", modifiers},
                    {"windowsVirtualKeyCode", keyCode},
                    {"nativeVirtualKeyCode", keyCode},
                    {"key", key},
                    {"code", GetCodeForChar(key(0))},
                    {"location", 0}
                }
                Dim upResult As JObject = _cdp.SendCommandSync("Input.dispatchKeyEvent", keyUpParams, INPUT_COMMAND_TIMEOUT_MS)
                If upResult Is Nothing Then DebugLog("keyUp 发送失败")

                DebugLog($"组合键 {token} 发送完成")
            Catch ex As Exception
                DebugLog($"SendSpecialKeyViaJS 异常: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' 将键名转换为 Windows 虚拟键码
        ''' </summary>
        Private Function GetKeyCode(keyName As String) As Integer
            ' Letters and digits map to their upper-case ASCII codes, e.g. "a" gives 65 and "7"
            ' gives 55, and F1 to F12 run from 112 to 123. Short aliases such as "ESC", "DEL" and
            ' "PGUP" share the codes of the long names. Anything else, including punctuation and
            ' "F13", gives 0.
            Select Case keyName.ToUpper()
                Case "A" : Return 65
                Case "B" : Return 66
                Case "C" : Return 67
                Case "D" : Return 68
                Case "E" : Return 69
                Case "F" : Return 70
                Case "G" : Return 71
                Case "H" : Return 72
                Case "I" : Return 73
                Case "J" : Return 74
                Case "K" : Return 75
                Case "L" : Return 76
                Case "M" : Return 77
                Case "N" : Return 78
                Case "O" : Return 79
                Case "P" : Return 80
                Case "Q" : Return 81
                Case "R" : Return 82
                Case "S" : Return 83
                Case "T" : Return 84
                Case "U" : Return 85
                Case "V" : Return 86
                Case "W" : Return 87
                Case "X" : Return 88
                Case "Y" : Return 89
                Case "Z" : Return 90
                Case "0" : Return 48
                Case "1" : Return 49
                Case "2" : Return 50
                Case "3" : Return 51
                Case "4" : Return 52
                Case "5" : Return 53
                Case "6" : Return 54
                Case "7" : Return 55
                Case "8" : Return 56
                Case "9" : Return 57
                Case "F1" : Return 112
                Case "F2" : Return 113
                Case "F3" : Return 114
                Case "F4" : Return 115
                Case "F5" : Return 116
                Case "F6" : Return 117
                Case "F7" : Return 118
                Case "F8" : Return 119
                Case "F9" : Return 120
                Case "F10" : Return 121
                Case "F11" : Return 122
                Case "F12" : Return 123
                Case "ENTER" : Return 13
                Case "TAB" : Return 9
                Case "BACKSPACE", "BS" : Return 8
                Case "SPACE" : Return 32
                Case "ESCAPE", "ESC" : Return 27
                Case "DELETE", "DEL" : Return 46
                Case "INSERT", "INS" : Return 45
                Case "UP", "ARROWUP" : Return 38
                Case "DOWN", "ARROWDOWN" : Return 40
                Case "LEFT", "ARROWLEFT" : Return 37
                Case "RIGHT", "ARROWRIGHT" : Return 39
                Case "HOME" : Return 36
                Case "END" : Return 35
                Case "PAGEUP", "PGUP" : Return 33
                Case "PAGEDOWN", "PGDN" : Return 34
                Case Else : Return 0
            End Select
        End Function

        ''' <summary>
        ''' DOM KeyboardEvent.code 规范字符串
        ''' 用于发送事件时同时提供 code 属性
        ''' </summary>
        Private Function GetCodeForChar(c As Char) As String
            ' The names follow the physical key on a US layout, so shifted symbols map to the
            ' digit key they share: "@" gives "Digit2" and "(" gives "Digit9". Any letter,
            ' including non-ASCII ones, gives "Key" plus its upper-case form. Unlisted characters
            ' come back as themselves, so "?" gives "?".
            If c = " "c Then Return "Space"
            If Char.IsLetter(c) Then Return "Key" & Char.ToUpper(c).ToString()
            If Char.IsDigit(c) Then Return "Digit" & c.ToString()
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
                Case "_"c, "+"c, "|"c, ":"c, """"c,
                     "<"c, ">"c, "?"c : Return c.ToString().ToUpper()
            End Select
            Return c.ToString().ToUpper()
        End Function


        ''' <summary>
        ''' [选中元素后的下个指令用]清空元素的值，但不改变焦点.注意：必须在清空元素之前先选中目标元素。
        ''' </summary>
        Public Function SendKeysClear(Optional wait As Boolean = False) As IWebElement Implements IWebElement.SendKeysClear
            ' SendKeysClear clears the field and announces the change with synthetic events in a
            ' single script. value is set to "" first; then focus, Delete keydown/keypress/keyup,
            ' input, change (only if there was a value) and blur are dispatched. These events
            ' notify listeners but do not move real focus or edit text themselves.
            Try
                DebugLog("[SendKeysClear] 清空元素并触发事件")

                ' 1. 清空元素值并触发一系列 DOM 事件（input、change、blur）
                '   关键：必须触发 change 事件，否则某些组件（如 autocomplete）的清空不会生效
                ' 2. 使用 KeyboardEvent.dispatchEvent(new KeyboardEvent(...)) 模拟 Delete 键
                Dim clearScript As New System.Text.StringBuilder()
                clearScript.AppendLine("(function() {")
                clearScript.AppendLine("    var el = this;")
                clearScript.AppendLine("    if (!el) return false;")
                ' hadValue is captured before value is cleared and decides whether change fires,
                ' so clearing an already empty field sends no change event.
                clearScript.AppendLine("    var hadValue = el.value && el.value.length > 0;")
                clearScript.AppendLine("    var oldValue = el.value || '';")
                clearScript.AppendLine("    ")
                clearScript.AppendLine("    // 清空值")
                clearScript.AppendLine("    el.value = '';")
                clearScript.AppendLine("    ")
                clearScript.AppendLine("    // 触发焦点事件")
                clearScript.AppendLine("    el.dispatchEvent(new Event('focus', {bubbles: true}));")
                clearScript.AppendLine("    ")
                clearScript.AppendLine("    // 模拟 Delete 键的键盘事件（表明是删除操作）")
                clearScript.AppendLine("    var keyEventInit = {")
                clearScript.AppendLine("        bubbles: true, cancelable: true,")
                clearScript.AppendLine("        key: 'Delete', code: 'Delete',")
                clearScript.AppendLine("        keyCode: 46, which: 46, charCode: 0")
                clearScript.AppendLine("    };")
                clearScript.AppendLine("    el.dispatchEvent(new KeyboardEvent('keydown', keyEventInit));")
                clearScript.AppendLine("    el.dispatchEvent(new KeyboardEvent('keypress', keyEventInit));")
                clearScript.AppendLine("    el.dispatchEvent(new KeyboardEvent('keyup', keyEventInit));")
                clearScript.AppendLine("    ")
                clearScript.AppendLine("    // 触发 input 事件（值已改变）")
                clearScript.AppendLine("    el.dispatchEvent(new Event('input', {bubbles: true}));")
                clearScript.AppendLine("    ")
                clearScript.AppendLine("    // 如果之前有值，触发 change 事件（blur时才会触发change，这里模拟）")
                clearScript.AppendLine("    if (hadValue) {")
                clearScript.AppendLine("        el.dispatchEvent(new Event('change', {bubbles: true}));")
                clearScript.AppendLine("    }")
                clearScript.AppendLine("    // 【新增】触发 blur 事件关闭 autocomplete 下拉框")
                clearScript.AppendLine("    el.dispatchEvent(new Event('blur', {bubbles: true}));")
                clearScript.AppendLine("    ")
                clearScript.AppendLine("    return true;")
                clearScript.AppendLine("}).call(this);")

                ' The script's result is not checked, so SendKeysClear returns Me even when the
                ' node could not be reached; only an exception gives Nothing.
                Dim result As String = ExecuteOnElement(clearScript.ToString())
                If wait Then
                    _cdp.WaitForNetworkIdle(30.0F, 300, 100)
                End If

                Return Me
            Catch ex As Exception
                DebugLog($"[SendKeysClear] 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 循环下拉录入：自动获取当前值，依次循环录入参数列表中的下一个值
        ''' 列表中有当前值 → 录入下一个；列表最后一个 → 回到列表第一个
        ''' </summary>
        ''' <param name="values">字符串（逗号分隔）或数组（自动区分）</param>
        ''' <param name="wait">是否等待网络空闲</param>
        ''' <returns>操作后的元素对象，失败返回 Nothing</returns>
        Public Function SendKeysNextValue(values As Object, Optional wait As Boolean = False) As IWebElement Implements IWebElement.SendKeysNextValue
            ' SendKeysNextValue picks the entry after the current value and types it with
            ' SendKeys, clearing first. The current value matches the first entry that contains
            ' it, ignoring case, so partial text counts as a match.
            Try
                ' 1. 解析参数列表（支持字符串/数组自动区分）
                Dim valueList As List(Of String) = ParseValueList(values)
                If valueList.Count = 0 Then
                    DebugLog("[SendKeysNextValue] 参数值为空")
                    Return Nothing
                End If

                ' 2. 获取当前元素值
                Dim currentValue As String = GetCurrentValueForLoop()

                ' 3. 确定下一个值（循环逻辑：列表最后一个 → 回到列表第一个）
                Dim nextValue As String = ""
                If String.IsNullOrEmpty(currentValue) Then
                    ' 元素为空，录入起点值
                    nextValue = valueList(0)
                    DebugLog($"[SendKeysNextValue] 当前值为空，录入起点值: {nextValue}")
                Else
                    ' 在列表中找到包含当前值的项，取下一个
                    Dim currentIndex As Integer = valueList.FindIndex(Function(x) x.IndexOf(currentValue, StringComparison.OrdinalIgnoreCase) >= 0)
                    ' Example: with the list "apple,banana,cherry", a current value of "NAN"
                    ' matches "banana" at index 1, so "cherry" is typed. A current value of
                    ' "cherry" wraps around to "apple", and an empty or unmatched value types
                    ' "apple".
                    If currentIndex >= 0 Then
                        ' 当前值在列表中，取下一个（末尾循环回首）
                        Dim nextIndex As Integer = (currentIndex + 1) Mod valueList.Count
                        nextValue = valueList(nextIndex)
                        DebugLog($"[SendKeysNextValue] 当前值[{currentValue}]索引{currentIndex}，录入下一个[{nextValue}]索引{nextIndex}")
                    Else
                        ' 当前值不在列表中，录入起点值
                        nextValue = valueList(0)
                        DebugLog($"[SendKeysNextValue] 当前值[{currentValue}]不在列表中，录入起点值: {nextValue}")
                    End If
                End If

                ' 4. 录入下一个值
                Return SendKeys(nextValue, 5, wait, clearBeforeInput:=True)

            Catch ex As Exception
                DebugLog($"[SendKeysNextValue] 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function


        '————————————————————————————————————————————————————————————
        '        对元素赋值、取值、取文本
        '————————————————————————————————————————————————————————————
#Region " 对元素赋值、取值、取文本 "

        ''' <summary>
        ''' 设置表单值（value）
        ''' </summary>
        Public Sub SetValue(ByVal [value] As String, Optional IsSendkeys As Boolean = False) Implements IWebElement.SetValue
            ' With IsSendkeys True the text goes through SendKeys with a 5 ms delay, clearing
            ' first and always waiting for network idle. Otherwise value is assigned directly,
            ' with no input or change event. Either way the element becomes LastFoundElement.
            If IsSendkeys Then
                SendKeys([value], 5, True, True)
            Else
                ' 创建安全的 JSON 字符串字面量
                ExecuteOnElement($"this.value = {JsonConvert.ToString([value])};")
            End If
            _cdp.LastFoundElement = Me
        End Sub

        ''' <summary>
        ''' 设置文本内容（兼容VB6）
        ''' </summary>
        Public Function SetText(ByVal [value] As String, Optional IsSendkeys As Boolean = False) As IWebElement Implements IWebElement.SetText
            ' SetText behaves like SetValue, including the direct value assignment, but returns Me
            ' so calls can be chained.
            If IsSendkeys Then
                SendKeys([value], 5, True, True)
            Else
                ExecuteOnElement($"this.value = {JsonConvert.ToString([value])};")
            End If
            _cdp.LastFoundElement = Me
            Return Me
        End Function

        ''' <summary>
        ''' 设置布尔值（复选框等）- 支持轮询等待
        ''' </summary>
        ''' <param name="value">要设置的值，默认 "true"</param>
        ''' <param name="timeoutMs">超时时间（毫秒），默认 0 表示不轮询，单次尝试即返回</param>
        ''' <returns>最终状态是否与期望一致</returns>
        Public Function SetBool(Optional value As String = "true", Optional timeoutMs As Integer = 0, Optional 仅给选项赋值 As String = "") As Boolean Implements IWebElement.SetBool
            ' 转换输入为布尔值
            Dim targetState As Boolean = value.ToLower() <> "false" AndAlso value <> "0" AndAlso Not String.IsNullOrEmpty(value)
            ' Any value except "false" (in any case), "0" or "" counts as true, so "no" and "off"
            ' both check the box.
            Dim targetStr As String = If(targetState, "true", "false")

            ' 构建属性设置 JS（复用 ExecuteOnElement，自动享有元素重新定位能力）
            Dim setJs As String = $"this.checked = {targetStr}; this.dispatchEvent(new Event('change', {{bubbles: true}}));"
            ' 构建状态检查 JS
            Dim checkJs As String = "return this.checked.toString();"

            Dim startTime As DateTime = DateTime.Now

            ' Each pass assigns checked, dispatches a bubbling change event, waits 10 ms and reads
            ' checked back. With timeoutMs of 0 or less there is one pass. Otherwise passes
            ' repeat, with sleeps of at most 100 ms, until the state matches or the time is used
            ' up; 250 ms allows about three passes.
            Do
                Try
                    ' 设置属性（通过 ExecuteOnElement 自动处理元素有效性）
                    ExecuteOnElement(setJs)
                    Thread.Sleep(10)  ' 短暂等待生效

                    Dim stateStr As String = ExecuteOnElement(checkJs)
                    ' The read-back goes through ExecuteOnElement, so a stale handle may be
                    ' refreshed here. A failed read gives "", which counts as false.
                    Dim currentState As Boolean = (stateStr.ToLower() = "true")

                    If currentState = targetState Then
                        Return True
                    End If

                    ' 未匹配且无轮询，直接返回
                    If timeoutMs <= 0 Then
                        Return False
                    End If

                    ' 继续轮询
                    Dim elapsed As Integer = CInt((DateTime.Now - startTime).TotalMilliseconds)
                    If elapsed >= timeoutMs Then
                        Return False
                    End If
                    ' The sleep never runs past the deadline: with 30 ms left, it sleeps 30 ms
                    ' rather than 100.
                    Thread.Sleep(Math.Min(100, timeoutMs - elapsed))

                Catch ex As Exception
                    ' 异常且无轮询：直接返回
                    If timeoutMs <= 0 Then
                        Return False
                    End If
                    Dim elapsed As Integer = CInt((DateTime.Now - startTime).TotalMilliseconds)
                    If elapsed >= timeoutMs Then
                        Return False
                    End If
                    ' After an exception the loop sleeps a fixed 50 ms and retries, under the same
                    ' deadline.
                    Thread.Sleep(50)
                End Try
            Loop
        End Function

        ''' <summary>
        ''' 循环赋值：自动获取当前text值，依次循环设置参数列表中的下一个值
        ''' 列表中有当前值 → 设置下一个；列表最后一个 → 回到列表第一个
        ''' </summary>
        ''' <param name="values">字符串（逗号分隔）或数组（自动区分）</param>
        Public Sub SetNextValue(values As Object) Implements IWebElement.SetNextValue
            ' SetNextValue uses the same list parsing and wrap-around as SendKeysNextValue but
            ' needs an exact match, ignoring case. With the list "a,b" and a current value of "A"
            ' it sets "b". A current value of "ab" matches nothing, so it sets "a".
            Try
                ' 1. 解析参数列表（支持字符串/数组自动区分）
                Dim valueList As List(Of String) = ParseValueList(values)
                If valueList.Count = 0 Then
                    DebugLog("[SetNextValue] 参数值为空")
                    Return
                End If

                ' 2. 获取当前元素值
                Dim currentValue As String = GetCurrentValueForLoop()

                ' 3. 确定下一个值（循环逻辑：列表最后一个 → 回到列表第一个）
                Dim nextValue As String = ""
                If String.IsNullOrEmpty(currentValue) Then
                    ' 元素为空，设置起点值
                    nextValue = valueList(0)
                    DebugLog($"[SetNextValue] 当前值为空，设置起点值: {nextValue}")
                Else
                    ' 在列表中找到当前值，取下一个
                    Dim currentIndex As Integer = valueList.FindIndex(Function(x) x.Equals(currentValue, StringComparison.OrdinalIgnoreCase))
                    If currentIndex >= 0 Then
                        ' 当前值在列表中，取下一个（末尾循环回首）
                        Dim nextIndex As Integer = (currentIndex + 1) Mod valueList.Count
                        nextValue = valueList(nextIndex)
                        DebugLog($"[SetNextValue] 当前值[{currentValue}]索引{currentIndex}，设置下一个[{nextValue}]索引{nextIndex}")
                    Else
                        ' 当前值不在列表中，设置起点值
                        nextValue = valueList(0)
                        DebugLog($"[SetNextValue] 当前值[{currentValue}]不在列表中，设置起点值: {nextValue}")
                    End If
                End If

                ' 4. 设置下一个值（TEXT赋值，无事件触发，不轮询）
                SetText(nextValue)
                _cdp.LastFoundElement = Me

            Catch ex As Exception
                DebugLog($"[SetNextValue] 异常: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' 解析参数列表：字符串（逗号分隔）或数组（自动区分）
        ''' </summary>
        Private Function ParseValueList(values As Object) As List(Of String)
            ' Nothing gives an empty list. A string is split on ASCII and full-width commas and
            ' semicolons, trimmed, and stripped of empty pieces, so "a, b;;c" gives a, b, c. Array
            ' items are converted with ToString and trimmed, with Nothing items dropped. Any other
            ' object becomes one untrimmed entry from its ToString. A conversion error gives an
            ' empty list.
            If values Is Nothing Then Return New List(Of String)
            Try
                If TypeOf values Is String Then
                    Dim s As String = CStr(values)
                    If String.IsNullOrWhiteSpace(s) Then Return New List(Of String)
                    ' 支持多种分隔符：逗号、分号（含全角）
                    Return s.Split({","c, "，"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries).
                                Select(Function(str) str.Trim()).
                                Where(Function(str) Not String.IsNullOrEmpty(str)).
                                ToList()
                ElseIf TypeOf values Is Array Then
                    Dim arr As Array = CType(values, Array)
                    Return arr.Cast(Of Object)().
                                Select(Function(x) If(x Is Nothing, "", x.ToString().Trim())).
                                Where(Function(str) Not String.IsNullOrEmpty(str)).
                                ToList()
                Else
                    Return New List(Of String) From {values.ToString()}
                End If
            Catch ex As Exception
                DebugLog($"[ParseValueList] 转换失败: {ex.Message}")
                Return New List(Of String)
            End Try
        End Function

        ''' <summary>
        ''' 获取当前元素的值或文本（供循环录入/赋值使用）
        ''' </summary>
        Private Function GetCurrentValueForLoop() As String
            ' value is tried first and trimmed. When it is empty, the trimmed textContent is used
            ' instead, so a span holding "  B " reads as "B".
            Try
                ' 优先使用 GetValue 获取表单值
                Dim val As String = GetValue()
                If Not String.IsNullOrEmpty(val) Then
                    Return val.Trim()
                End If
                ' 回退到 textContent
                Dim text As String = ExecuteOnElement("return (this.textContent || '').trim();")
                Return If(String.IsNullOrEmpty(text), "", text.Trim())
            Catch ex As Exception
                DebugLog($"[GetCurrentValueForLoop] 获取当前值失败: {ex.Message}")
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 获取元素的文本内容（支持更多元素类型）
        ''' </summary>
        ''' <param name="pureText">是否返回纯文本（去除空白等）</param>
        Public Property Text(Optional pureText As Boolean = False) As String Implements IWebElement.Text
            Get
                ' The getter picks its source by tag and input type. Text-like inputs, other input
                ' types, textarea and select give value; checkbox and radio give "true" or
                ' "false"; buttons give value, then text; everything else gives textContent or
                ' innerText. An input without a type attribute reads "" as its type and falls to
                ' the value branch.
                Try
                    Dim tag = Me.TagName().ToLower()
                    Dim result As String

                    Select Case tag
                        Case "input"
                            ' 对于 input，获取 value 属性（对于文本框是值，对于按钮是文本）
                            Dim type As String = Me.GetAttribute("type").ToLower()
                            Select Case type
                                Case "text", "password", "email", "number", "tel", "url", "search"
                                    ' 文本输入框：获取 value
                                    result = Me.GetValue()
                                Case "checkbox", "radio"
                                    ' 复选框/单选框：返回是否被选中的字符串
                                    result = If(Me.IsSelected(), "true", "false")
                                Case Else
                                    ' 其他类型：尝试获取 value
                                    result = Me.GetValue()
                            End Select

                        Case "textarea", "select"
                            ' 多行文本框和下拉框：获取 value
                            result = Me.GetValue()

                        Case "button", "submit", "reset"
                            ' 按钮：优先获取 value，如果没有 value 属性则获取文本节点
                            Dim val = Me.GetValue()
                            ' For a button, value comes first, and its text is used only when
                            ' value is empty.
                            result = If(String.IsNullOrEmpty(val), ExecuteOnElement("return this.textContent || this.innerText || '';"), val)

                        Case Else
                            ' 其他元素：获取文本内容（使用 textContent 或 innerText）
                            result = ExecuteOnElement("return this.textContent || this.innerText || '';")
                    End Select

                    ' pureText applies CleanTextCore with options 7, the same default GetPureText
                    ' uses.
                    If pureText Then
                        ' 纯文本模式：去除前后空白，并可能进行规范化
                        Return _cdp.CleanTextCore(result, 7)
                    Else
                        Return result
                    End If
                Catch ex As Exception
                    Debug.WriteLine($"获取元素 Text 属性失败: {ex.Message}")
                    Return ""
                End Try
            End Get
            Set(value As String)
                ' 设置文本内容（类似 Set text）
                Try
                    ' The setter mirrors the getter. Checkbox and radio treat "true", "checked"
                    ' (in any case) or "1" as checked, and anything else as unchecked. Other
                    ' inputs, textarea and select go through SetValue. Any other element has its
                    ' textContent replaced, which also removes its child elements.
                    Dim tag = Me.TagName().ToLower()
                    Select Case tag
                        Case "input"
                            Dim type As String = Me.GetAttribute("type").ToLower()
                            Select Case type
                                Case "checkbox"
                                    If value.ToLower() = "true" Or value = "1" Or value.ToLower() = "checked" Then
                                        ExecuteOnElement("this.checked = true;")
                                    Else
                                        ExecuteOnElement("this.checked = false;")
                                    End If
                                Case "radio"
                                    If value.ToLower() = "true" Or value = "1" Or value.ToLower() = "checked" Then
                                        ExecuteOnElement("this.checked = true;")
                                    Else
                                        ExecuteOnElement("this.checked = false;")
                                    End If
                                Case Else
                                    Me.SetValue(value)
                            End Select
                        Case "textarea", "select"
                            Me.SetValue(value)
                        Case Else
                            ' 其他元素：尝试设置 textContent（注意：可能不适合复杂HTML）
                            ExecuteOnElement($"this.textContent = {JsonConvert.ToString(value)};")
                    End Select

                Catch ex As Exception
                    Debug.WriteLine($"设置元素 Text 属性失败: {ex.Message}")
                End Try
            End Set
        End Property

        ''' <summary>默认属性：element(pureText) 即 Text(pureText)</summary>
        Default Public ReadOnly Property Item(pureText As Boolean) As String Implements IWebElement.Item
            Get
                ' This is the default property, so a COM caller can read element(True) to get the
                ' cleaned text.
                Return Text(pureText)
            End Get
        End Property

        ''' <summary>
        ''' 将 Text 的结果按 options 清理（1 Trim、2 去换行、4 去问号、8 去所有空白，可相加组合）
        ''' </summary>
        Public Function GetPureText(Optional ByVal options As Integer = 7,
                                    Optional options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部 As String = "") As String Implements IWebElement.GetPureText
            Try
                ' Text() is read without cleaning and then cleaned once here with the given
                ' options, so GetPureText(7) gives the same result as Text(True).
                Return _cdp.CleanTextCore(Me.Text(), options)
            Catch ex As Exception
                DebugLog($"GetPureText 异常: {ex.Message}")
                Return ""
            End Try
        End Function

#End Region

        '————————————————————————————————————————————————————————————
        '        获取元素的属性和状态
        '————————————————————————————————————————————————————————————
#Region " 获取元素的属性和状态 "


        ''' <summary>
        ''' An empty name and a missing handle both give "" before any script runs. An absent
        ''' attribute and an empty one also both read as "".
        ''' </summary>
        Public Function GetAttribute(Optional ByVal name As String = "id") As String Implements IWebElement.GetAttribute
            Try
                If String.IsNullOrEmpty(name) Then
                    DebugLog("[WARN:GetAttribute] 执行失败，返回空字符串")
                    Return ""
                End If
                If String.IsNullOrEmpty(_remoteObjId) Then
                    DebugLog("GetAttribute: _remoteObjId 为空，元素可能已失效")
                    Return ""
                End If
                ' The name is passed as a JSON literal, so quotes in it cannot end the string. A
                ' missing attribute gives "".
                Dim result As String = ExecuteOnElement($"try {{ return this.getAttribute({JsonConvert.ToString(name)}) || ''; }} catch(e) {{ return ''; }}")
                ' The literal string "null" is mapped to "" as well, so an attribute whose value
                ' is the text null reads as empty.
                Return If(result IsNot Nothing AndAlso result <> "null", result, "")
            Catch ex As Exception
                DebugLog($"[WARN:GetAttribute] Catch块静默返回: {ex.Message}")
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 设置元素的属性
        ''' </summary>
        Public Function SetAttribute(ByVal name As String, ByVal value As String) As Boolean Implements IWebElement.SetAttribute
            ' The result is True when the script answers true; any other answer gives False.
            Return (ExecuteOnElement($"this.setAttribute({JsonConvert.ToString(name)}, {JsonConvert.ToString(value)}); return true;") = "true")
        End Function

        '————————————————————————————————————————————————————————————
        '        获取元素的属性：基本类型直接返回文本，对象类型转换成json结构
        '————————————————————————————————————————————————————————————

        Public Function GetProperty(Optional ByVal attrName As String = "value",
                                    Optional value1text2textContent3innerText4_checked5cellIndex6rowIndex7_tagName8type9style10_nextElementSibling11previousElementSibling12parentElement13 As String = "") As String Implements IWebElement.GetProperty
            ' GetProperty reads a JavaScript property of the node, not an HTML attribute, and
            ' returns it as text. A numeric attrName picks a 1-based name from the list below: "1"
            ' is value, "5" is checked and "13" is parentElement. A number outside 1 to 13 fails
            ' the array lookup and returns "".
            Try
                ' 属性名称映射
                Dim str As String = "value,text,textContent,innerText,checked,cellIndex,rowIndex,tagName,type,style,nextElementSibling,previousElementSibling,parentElement"
                Dim arr() As String = str.Split(","c)
                If IsNumeric(attrName) Then
                    attrName = arr(CInt(attrName) - 1)
                End If

                If String.IsNullOrEmpty(attrName) Then
                    Return ""
                End If

                If String.IsNullOrEmpty(_remoteObjId) Then
                    Return ""
                End If

                ' 检查属性类型
                Dim safeName As String = attrName.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'")
                ' The name is escaped for use inside a single-quoted bracket accessor, so it's
                ' becomes it\'s. These reads go to _cdp directly, so a stale handle gives "" and
                ' no refresh.
                Dim typeCheckScript As String = $"return typeof this['{safeName}'];"
                ' typeof is read first to choose the formatting; "undefined" or an empty answer
                ' returns "" at once.
                Dim propType As String = _cdp.ExecuteScriptOnElement(_remoteObjId, typeCheckScript)

                If String.IsNullOrEmpty(propType) OrElse propType = "undefined" Then
                    Return ""
                End If

                Dim resultValue As String = ""

                Select Case propType
                    ' Strings, numbers and booleans come back through String(), so checked gives
                    ' "true" and a cellIndex of 2 gives "2".
                    Case "string", "number", "boolean"
                        ' 基本类型直接返回
                        Dim jsCode As String = $"return String(this['{safeName}']);"
                        resultValue = _cdp.ExecuteScriptOnElement(_remoteObjId, jsCode)

                    Case "object"
                        ' 对象类型处理
                        Dim nullCheckScript As String = $"return (this['{safeName}'] === null) ? 'null' : 'notnull';"
                        Dim nullCheck As String = _cdp.ExecuteScriptOnElement(_remoteObjId, nullCheckScript)

                        ' A null object property returns the text "null", unlike an undefined one,
                        ' which gives "".
                        If nullCheck = "null" Then
                            Return "null"
                        End If

                        ' 检查是否为DOM元素
                        Dim domCheckScript As String = "
                                    var val = this['" & safeName & "'];
                                    if (val && val.nodeType === 1) {
                                        var tag = val.tagName.toLowerCase();
                                        var id = val.id ? '#' + val.id : '';
                                        var cls = val.className && typeof val.className === 'string' ? 
                                                  '.' + val.className.split(' ').slice(0,3).join('.') : '';
                                        return tag + id + cls;
                                    }
                                    if (val && val.nodeType === 3) {
                                        return (val.textContent || '').substring(0,50);
                                    }
                                    if (val && val.nodeType === 9) {
                                        return '#document';
                                    }
                                    return 'not_dom';"

                        ' Node-valued properties are summarized. An element becomes its tag, #id
                        ' and up to three classes, so <div id="main" class="x y"> gives
                        ' "div#main.x.y". A text node becomes its first 50 characters, and the
                        ' document becomes "#document". Anything else answers "not_dom" and is
                        ' formatted below.
                        Dim domElementInfo As String = _cdp.ExecuteScriptOnElement(_remoteObjId, domCheckScript)

                        If domElementInfo = "not_dom" Then
                            ' 对于特殊属性的特殊处理
                            Select Case attrName.ToLower()
                                ' These four names get full JSON dumps and are matched ignoring
                                ' case: attributes as a name/value object, classlist as an array,
                                ' style as the inline declarations, and dataset as the data-*
                                ' values.
                                Case "attributes"
                                    ' 获取所有属性名值对
                                    Dim attrsScript As String = "
                                            var attrs = this.attributes;
                                            var result = {};
                                            if (attrs && attrs.length) {
                                                for (var i = 0; i < attrs.length; i++) {
                                                    var attr = attrs[i];
                                                    result[attr.name] = attr.value;
                                                }
                                            }
                                            return JSON.stringify(result);"
                                    resultValue = _cdp.ExecuteScriptOnElement(_remoteObjId, attrsScript)

                                Case "classlist"
                                    ' 获取所有class名称
                                    Dim classListScript As String = "
                                            var list = this.classList;
                                            var arr = [];
                                            if (list && list.length) {
                                                for (var i = 0; i < list.length; i++) {
                                                    arr.push(list[i]);
                                                }
                                            }
                                            return JSON.stringify(arr);"
                                    resultValue = _cdp.ExecuteScriptOnElement(_remoteObjId, classListScript)

                                Case "style"
                                    ' 获取样式属性
                                    Dim styleScript As String = "
                                            var style = this.style;
                                            var result = {};
                                            if (style) {
                                                for (var i = 0; i < style.length; i++) {
                                                    var prop = style[i];
                                                    result[prop] = style.getPropertyValue(prop);
                                                }
                                            }
                                            return JSON.stringify(result);"
                                    resultValue = _cdp.ExecuteScriptOnElement(_remoteObjId, styleScript)

                                Case "dataset"
                                    ' 获取data属性
                                    Dim datasetScript As String = "
                                            var data = this.dataset;
                                            var result = {};
                                            if (data) {
                                                for (var key in data) {
                                                    if (data.hasOwnProperty(key)) {
                                                        result[key] = data[key];
                                                    }
                                                }
                                            }
                                            return JSON.stringify(result);"
                                    resultValue = _cdp.ExecuteScriptOnElement(_remoteObjId, datasetScript)

                                ' Other objects get a capped preview. Arrays list up to 50 items
                                ' plus a "... (n more)" marker, and plain objects list up to 10
                                ' keys plus a "..." key. Nested elements show as tag#id, other
                                ' nested objects as "[Object]", and any item that throws as
                                ' "[Error]".
                                Case Else
                                    ' 普通对象或数组
                                    Dim regularObjScript As String = "
                                            var val = this['" & safeName & "'];
                                            if (val === null) return 'null';
                                            if (Array.isArray(val)) {
                                                var arr = [];
                                                for (var i = 0; i < Math.min(val.length, 50); i++) {
                                                    try {
                                                        var item = val[i];
                                                        if (item === null) arr.push(null);
                                                        else if (typeof item === 'object') {
                                                            if (item.nodeType === 1) {
                                                                var t = item.tagName.toLowerCase();
                                                                var id = item.id ? '#' + item.id : '';
                                                                var c = item.className && typeof item.className === 'string' ? 
                                                                        '.' + item.className.split(' ')[0] : '';
                                                                arr.push(t + id + c);
                                                            } else {
                                                                arr.push('[Object]');
                                                            }
                                                        } else {
                                                            arr.push(item);
                                                        }
                                                    } catch(e) {
                                                        arr.push('[Error]');
                                                    }
                                                }
                                                if (val.length > 50) arr.push('... (' + (val.length - 50) + ' more)');
                                                return JSON.stringify(arr);
                                            }
                                            try {
                                                var keys = Object.keys(val);
                                                if (keys.length === 0) return '{}';
                                                var preview = {};
                                                keys.slice(0, 10).forEach(function(k) {
                                                    try {
                                                        var v = val[k];
                                                        if (v === null) preview[k] = null;
                                                        else if (typeof v === 'object') {
                                                            if (v.nodeType === 1) preview[k] = v.tagName.toLowerCase() + (v.id ? '#' + v.id : '');
                                                            else preview[k] = '[Object]';
                                                        } else {
                                                            preview[k] = v;
                                                        }
                                                    } catch(e) {
                                                        preview[k] = '[Error]';
                                                    }
                                                });
                                                if (keys.length > 10) preview['...'] = '(' + (keys.length - 10) + ' more)';
                                                return JSON.stringify(preview);
                                            } catch(e) {
                                                return '[Object]';
                                            }"
                                    resultValue = _cdp.ExecuteScriptOnElement(_remoteObjId, regularObjScript)
                            End Select
                        Else
                            resultValue = domElementInfo
                        End If

                    Case "function"
                        ' Methods are not called; any function-valued property reads as
                        ' "[Function]".
                        resultValue = "[Function]"

                    Case Else
                        resultValue = _cdp.ExecuteScriptOnElement(_remoteObjId, $"return String(this['{safeName}']);")
                End Select

                ' 清理结果：移除末尾的点号
                resultValue = resultValue.TrimEnd("."c)

                ' resultValue has just been stripped of trailing dots. This removes the stray dot
                ' the element summary yields for a class ending in a space: class "x " gives
                ' "div.x.", then "div.x". It also shortens any other value ending in dots, so "1."
                ' becomes "1".
                Return If(resultValue, "")

            Catch ex As Exception
                DebugLog($"[WARN:未知方法] Catch块静默返回: {ex.Message}")
                Return ""
            End Try
        End Function
        ''' <summary>
        '''  获取元素在其选择器匹配的元素集合中的索引（0基）
        ''' </summary>
        Public Function GetIndex() As Integer Implements IWebElement.GetIndex
            ' GetIndex prefers the saved selector and otherwise builds one with GetIdOrPath;
            ' elements from WithOwnPath already hold such a path. The index comes from
            ' GetElementIndex on the connection. 0 is returned both for the first position and for
            ' every failure.
            Try
                ' 优先使用保存的选择器
                Dim selector As String = _selector
                If String.IsNullOrEmpty(selector) Then
                    selector = GetIdOrPath()   ' 备用方案
                End If
                If String.IsNullOrEmpty(selector) Then Return 0

                ' 调用 CDP 方法
                Return _cdp.GetElementIndex(selector)
            Catch ex As Exception
                DebugLog($"GetIndex 异常: {ex.Message}")
                Return 0
            End Try
        End Function


        ''' <summary>
        '''  获取元素在同标签名兄弟中的索引（0基）
        ''' </summary>
        Public Function GetIndexOfType() As Integer Implements IWebElement.GetIndexOfType
            ' This uses the same selector choice as GetIndex and passes it to
            ' GetElementIndexOfType; failures also give 0.
            Try
                ' 优先使用保存的选择器
                Dim selector As String = _selector
                If String.IsNullOrEmpty(selector) Then
                    selector = GetIdOrPath()   ' 备用方案
                End If
                If String.IsNullOrEmpty(selector) Then Return 0

                ' 调用 CDP 方法
                Return _cdp.GetElementIndexOfType(selector)
            Catch ex As Exception
                DebugLog($"GetIndexOfType 异常: {ex.Message}")
                Return 0
            End Try
        End Function

#Region " 子集查找 "
        Public Function FindElement(baseSelector As String,
                           Optional index As Integer = -1,
                           Optional R As Integer = 1,
                           Optional C As Integer = 2,
                           Optional base2 As String = "",
                           Optional mode As Integer = 0,
                           Optional multi As String = "and或or",
                           Optional mode_当前列表1指定RC行11指定RC列12_当前表单3文本input31_侧边栏41顶标签栏42顶标签栏关闭43 As String = "") As IWebElement Implements IWebElement.FindElement
            ' The selector is built by GetDefaultSelector and searched with jQuery's find from
            ' this node, so the page needs jQuery; without it, Exec's wrapper yields null and this
            ' returns Nothing. EscapeJsString keeps single quotes in the selector from closing the
            ' JavaScript string.
            Dim sel As String = _cdp.GetDefaultSelector(baseSelector, "", index, R, C, base2, mode, multi, "")
            If sel = "" Then Return Nothing
            Dim escaped = EscapeJsString(sel)
            Return Me.Exec($"$(this).find('{escaped}').first()[0]", False)
        End Function

        Public Function FindElements(baseSelector As String,
                            Optional index As Integer = -1,
                            Optional R As Integer = 1,
                            Optional C As Integer = 2,
                            Optional base2 As String = "",
                            Optional mode As Integer = 0,
                            Optional multi As String = "and或or",
                            Optional mode_当前列表1指定RC行11指定RC列12_当前表单3文本input31_侧边栏41顶标签栏42顶标签栏关闭43 As String = "") As IWebElementCollection Implements IWebElement.FindElements
            ' Selector building is the same as in FindElement, but all matches come back through
            ' ExecAll, capped at 1000. An empty selector gives an empty collection.
            Dim sel As String = _cdp.GetDefaultSelector(baseSelector, "", index, R, C, base2, mode, multi, "")
            If sel = "" Then Return New WebElementCollection(New IWebElement() {}, "")
            Dim escaped = EscapeJsString(sel)
            Return Me.ExecAll($"$(this).find('{escaped}')", False)
        End Function
#End Region

        '————————————————————————————————————————————————————————————
        '        获取元素的状态(TagName,OuterHtml,InnerHtml,IsDisplayed,IsEnabled,Value,IsSelected)
        '————————————————————————————————————————————————————————————
#Region " 获取元素的状态(TagName,OuterHtml,InnerHtml,IsDisplayed,IsEnabled,Value,IsSelected) "


        ''' <summary>
        ''' _tagName and _tagNameInitialized hold the lazily read tag name; RefreshElement writes
        ''' _tagName directly when it swaps the handle.
        ''' </summary>
        Private _tagName As String = Nothing
        Private _tagNameInitialized As Boolean = False
        ''' <summary>
        ''' The first call reads the tag and caches it even when the read returned "". A failed
        ''' first read therefore stays "" until a refresh rewrites _tagName.
        ''' </summary>
        Public Function TagName() As String Implements IWebElement.TagName
            ' 使用延迟初始化，避免每次都查询
            If Not _tagNameInitialized Then
                _tagName = GetTagNameInternal()
                _tagNameInitialized = True
            End If
            Return _tagName
        End Function

        Public Function OuterHtml() As String Implements IWebElement.OuterHtml
            Return ExecuteOnElement("return this.outerHTML || '';")
        End Function

        ''' <summary>
        ''' An element with nothing inside, such as an empty div, answers "", which makes
        ''' ExecuteOnElement check isConnected. A connected node is not refreshed, and "" is
        ''' returned.
        ''' </summary>
        Public Function InnerHtml() As String Implements IWebElement.InnerHtml
            Return ExecuteOnElement("return this.innerHTML || '';")
        End Function

        Public Function IsDisplayed() As Boolean Implements IWebElement.IsDisplayed
            ' Only the node's own computed display and visibility are checked; opacity, size and
            ' position are ignored. A node hidden by an ancestor with display:none keeps its own
            ' display value, so this can report true for it.
            Return ExecuteOnElement("return !!(window.getComputedStyle(this).display !== 'none' && window.getComputedStyle(this).visibility !== 'hidden');") = "true"
        End Function
        Public Function IsEnabled() As Boolean Implements IWebElement.IsEnabled
            ' 检查元素是否启用（未禁用）
            Dim disabled As Boolean = (ExecuteOnElement("return !!this.disabled;") = "true")
            ' readOnly counts as not enabled, so a read-only text field gives False. Each flag
            ' costs its own round trip.
            Dim readonly_ As Boolean = (ExecuteOnElement("return !!this.readOnly;") = "true")
            Return Not disabled AndAlso Not readonly_
        End Function


        ''' <summary>
        ''' GetValue also feeds Text for inputs, textarea and select, and the WaitForValue methods.
        ''' For a select it is the selected option's value.
        ''' </summary>
        Public Function GetValue() As String Implements IWebElement.GetValue
            ' "|| ''" turns undefined into "". Elements without a value property therefore give
            ' "".
            Return ExecuteOnElement("return this.value || '';")
        End Function


        Public Function IsSelected() As Boolean Implements IWebElement.IsSelected
            ' 适用于复选框、单选框
            Return ExecuteOnElement("return !!this.checked;") = "true"
        End Function

        Public Function GetCssClass() As String Implements IWebElement.GetCssClass
            Return ExecuteOnElement("return this.className || '';")
        End Function


        ''' <summary>
        ''' 检查元素是否具有指定属性
        ''' </summary>
        Public Function HasAttribute(name As String) As Boolean Implements IWebElement.HasAttribute
            Try
                If String.IsNullOrEmpty(name) Then Return False
                ' The name goes in as a JSON literal; a script error, such as one from an invalid
                ' name, gives false rather than an exception.
                Dim result As String = ExecuteOnElement($"try {{ return this.hasAttribute({JsonConvert.ToString(name)}); }} catch(e) {{ return false; }}")
                Return result = "true"
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 获取元素的计算样式（如 display, visibility等）
        ''' </summary>
        Public Function GetComputedStyle(propertyName As String) As String Implements IWebElement.GetComputedStyle
            Try
                If String.IsNullOrEmpty(propertyName) Then
                    DebugLog("[WARN:GetComputedStyle] 执行失败，返回空字符串")
                    Return ""
                End If
                ' getPropertyValue expects CSS property names in hyphenated form, e.g.
                ' "background-color"; a camelCase name such as "backgroundColor" reads as "".
                Dim result As String = ExecuteOnElement($"try {{ return window.getComputedStyle(this).getPropertyValue({JsonConvert.ToString(propertyName)}) || ''; }} catch(e) {{ return ''; }}")
                Return If(result, "")
            Catch ex As Exception
                DebugLog($"[WARN:GetComputedStyle] Catch块静默返回: {ex.Message}")
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 将表格序列化为JSON
        ''' </summary>
        Public Function asTableToJSON(Optional fieldList As String = "", Optional mode As Object = "visible", Optional mode_visible0_alldom1_alldata2 As String = "") As String Implements IWebElement.asTableToJSON
            ' With an id, the table goes to SerializeTable as "#id" together with fieldList and
            ' mode. Without one, it is read in the page by ParseTableViaDOMJSON, where fieldList
            ' and mode are not used.
            Dim elementId As String = ExecuteOnElement("return this.id || '';").ToString
            If String.IsNullOrEmpty(elementId) Then
                Return ParseTableViaDOMJSON()
            End If
            Return _cdp.SerializeTable("#" & elementId, "", "body", fieldList, False, mode, 1, 0.0F, "", "", "", "")
        End Function

        ''' <summary>
        ''' 将表格序列化为2D
        ''' </summary>
        ''' <param name="fieldList"></param>
        ''' <param name="mode"></param>
        ''' <param name="mode_visible0_alldom1_alldata2"></param>
        ''' <returns></returns>
        Public Function asTableTo2DArray(Optional fieldList As String = "", Optional mode As Object = "visible", Optional mode_visible0_alldom1_alldata2 As String = "") As Object Implements IWebElement.asTableTo2DArray
            Dim jsonStr As String = asTableToJSON(fieldList, mode, "")
            ' The JSON is turned into an object by ParseJson. The only difference from
            ' asTableToColl is the third argument: 2 here, 0 there.
            Return _cdp.mJson.ParseJson(jsonStr, "", 2, False, vbTab, vbCrLf, "")
        End Function

        ''' <summary>
        ''' 将表格序列化为集合
        ''' </summary>
        ''' <param name="fieldList"></param>
        ''' <param name="mode"></param>
        ''' <param name="mode_visible0_alldom1_alldata2"></param>
        ''' <returns></returns>
        Public Function asTableToColl(Optional fieldList As String = "", Optional mode As Object = "visible", Optional mode_visible0_alldom1_alldata2 As String = "") As Object Implements IWebElement.asTableToColl
            Dim jsonStr As String = asTableToJSON(fieldList, mode, "")
            Return _cdp.mJson.ParseJson(jsonStr, "", 0, False, vbTab, vbCrLf, "")
        End Function

        ''' <summary>
        ''' 将表单序列化为JSON
        ''' </summary>
        ''' <param name="fieldList"></param>
        ''' <param name="includeHidden"></param>
        ''' <param name="includeDisabled"></param>
        ''' <returns></returns>
        Public Function asFormToJSON(Optional fieldList As String = "",
                                        Optional includeHidden As Boolean = True,
                                        Optional includeDisabled As Boolean = True) As String Implements IWebElement.asFormToJSON
            Dim elementId As String = ExecuteOnElement("return this.id || '';").ToString
            ' The form is addressed as "#" plus the id read from the node, and is passed with the
            ' field list and both include flags to SerializeForm.
            Return _cdp.SerializeForm("#" & elementId, "", fieldList, includeHidden, includeDisabled, 0.0F, "")
        End Function

        ''' <summary>
        ''' 将表单序列化为Dict
        ''' </summary>
        ''' <param name="fieldList"></param>
        ''' <param name="includeHidden"></param>
        ''' <param name="includeDisabled"></param>
        ''' <returns></returns>
        Public Function asFormToDict(Optional fieldList As String = "",
                                         Optional includeHidden As Boolean = True,
                                         Optional includeDisabled As Boolean = True) As Object Implements IWebElement.asFormToDict
            Dim elementId As String = ExecuteOnElement("return this.id || '';").ToString
            Dim str As String = _cdp.SerializeForm("#" & elementId, "", fieldList, includeHidden, includeDisabled, 0.0F, "")
            ' This is the same serialization as asFormToJSON, then parsed by ParseJson with the
            ' arguments asTableToColl uses.
            Return _cdp.mJson.ParseJson(str, "", 0, False, vbTab, vbCrLf, "")
        End Function

        ''' <summary>
        ''' 将表单序列化为IFormQuery
        ''' </summary>
        ''' <returns></returns>
        Public Function asFormToQuery() As IFormQuery Implements IWebElement.asFormToQuery
            ' 尝试使用ID或选择器
            Dim id As String = ExecuteOnElement("return this.id || '';").ToString()
            ' Selector priority is the node's own id, then the saved selector, then a fresh
            ' data-cdp-bridge attribute written onto the node for QueryForm to find it by CSS.
            Dim selector As String
            If Not String.IsNullOrEmpty(id) Then
                selector = "#" & id
            ElseIf Not String.IsNullOrEmpty(_selector) Then
                selector = _selector
            Else
                Dim bridgeSelector As String = TagElementWithBridge()
                selector = bridgeSelector
            End If
            Return _cdp.QueryForm(selector)
        End Function

        ''' <summary>
        ''' 将表格序列化为ITableQuery
        ''' </summary>
        ''' <returns></returns>
        Public Function asTableToQuery() As ITableQuery Implements IWebElement.asTableToQuery
            ' 尝试使用ID或选择器
            Dim id As String = ExecuteOnElement("return this.id || '';").ToString()
            ' This uses the same selector priority as asFormToQuery and hands the result to
            ' QueryTable.
            Dim selector As String
            If Not String.IsNullOrEmpty(id) Then
                selector = "#" & id
            ElseIf Not String.IsNullOrEmpty(_selector) Then
                selector = _selector
            Else
                Dim bridgeSelector As String = TagElementWithBridge()
                selector = bridgeSelector
            End If
            Return _cdp.QueryTable(selector, "")
        End Function

        Private Function TagElementWithBridge() As String
            ' The tag value is the first 12 hex digits of a new Guid in N format, so repeated
            ' calls tag the node with different values. The attribute is written through
            ' ExecuteOnElement and stays on the node afterwards.
            Dim tempId As String = Guid.NewGuid().ToString("N").Substring(0, 12)
            ExecuteOnElement($"this.setAttribute('data-cdp-bridge','{tempId}');")
            Return $"[data-cdp-bridge='{tempId}']"
        End Function


#Region "asTableToNext2D"
        Private Function ParseTableViaDOMJSON() As String
            ' The table becomes a JSON array whose item 0 is the row count and whose rows each
            ' start with their column count. Two rows of cells a b c and d e f give
            ' [2,[3,"a","b","c"],[3,"d","e","f"]]. The column count comes from the first row and
            ' is used for every row; cell text is innerText, trimmed.
            Dim str As String = ExecuteOnElement($"return (function(t){{
                    var R=t.rows, C=R[0]?R[0].cells.length:0, arr=new Array(R.length+1);
                    arr[0]=R.length;
                    for(var i=0;i<R.length;i++){{
                        arr[i+1]=new Array(C+1);
                        arr[i+1][0]=C;
                        for(var j=0;j<C;j++){{
                            arr[i+1][j+1]=R[i].cells[j].innerText.trim();
                        }}
                    }}
                    return JSON.stringify(arr);
                }})(this);")
            Return str
        End Function

        ' 辅助函数：转义 JavaScript 字符串中的特殊字符
        Private Function EscapeJsString(str As String) As String
            ' Backslashes are doubled before quotes are escaped, so the added backslashes are not
            ' doubled again: a[title='x'] becomes a[title=\'x\']. Nothing and "" are returned
            ' unchanged, and the navigation methods read that as no filter.
            If String.IsNullOrEmpty(str) Then Return str
            Return str.Replace("\", "\\").Replace("'", "\'")
        End Function

#End Region

#Region " 获取附近的元素 "

        ''' <summary>
        ''' 获取父元素（可选CSS过滤）
        ''' </summary>
        Public Function Parent(Optional expr As String = Nothing, Optional 最近的一层父元素_可CSS过滤 As String = "") As IWebElementCollection Implements IWebElement.Parent
            ' With no filter, the immediate parent is returned as a one-item collection. With a
            ' filter, jQuery's parent(selector) returns the parent only if it matches; otherwise
            ' the collection is empty.
            Dim escaped = EscapeJsString(expr)
            ' 无过滤时直接使用 .parent()
            If String.IsNullOrEmpty(escaped) Then
                Return Me.ExecAll("$(this).parent()")
            Else
                Return Me.ExecAll($"$(this).parent('{escaped}')")
            End If
        End Function

        ''' <summary>
        ''' 获取所有祖先元素（可选CSS过滤）
        ''' </summary>
        Public Function Parents(Optional expr As String = Nothing, Optional 所有祖先_可过滤 As String = "") As IWebElementCollection Implements IWebElement.Parents
            ' parents() walks every ancestor up to the html element, nearest first, optionally
            ' filtered by the CSS expression.
            Dim escaped = EscapeJsString(expr)
            If String.IsNullOrEmpty(escaped) Then
                Return Me.ExecAll("$(this).parents()")
            Else
                Return Me.ExecAll($"$(this).parents('{escaped}')")
            End If
        End Function

        ''' <summary>
        ''' 获取直接子元素
        ''' </summary>
        Public Function Children(Optional expr As String = Nothing, Optional 直接子元素_可过滤 As String = "") As IWebElementCollection Implements IWebElement.Children
            ' children() returns element children only.
            Dim escaped = EscapeJsString(expr)
            If String.IsNullOrEmpty(escaped) Then
                Return Me.ExecAll("$(this).children()")
            Else
                Return Me.ExecAll($"$(this).children('{escaped}')")
            End If
        End Function

        ''' <summary>
        ''' 获取所有子节点（包括文本和注释节点，jQuery无过滤参数）
        ''' </summary>
        Public Function Contents(Optional 所有含含文本节点的子节点 As String = "") As IWebElementCollection Implements IWebElement.Contents
            ' contents() also yields text and comment nodes, and ExecAll wraps each item it can
            ' get an object id for.
            Return Me.ExecAll($"$(this).contents()")
        End Function

        ''' <summary>
        ''' 获取前一个兄弟元素（可选CSS过滤）
        ''' </summary>
        Public Function [Prev](Optional expr As String = Nothing, Optional 紧邻的前一个兄弟元素 As String = "") As IWebElement Implements IWebElement.Prev
            ' Without a filter, only the immediate previous sibling is returned. With one,
            ' prevAll(...).first() gives the nearest earlier sibling that matches, skipping
            ' non-matching siblings in between, which differs from jQuery's own prev(selector).
            Dim escaped = EscapeJsString(expr)
            If String.IsNullOrEmpty(escaped) Then
                ' 无过滤时使用 .prev()
                Return Me.Exec("$(this).prev()[0]")
            Else
                ' 有过滤时，利用 .prevAll() 配合过滤，取第一个结果（即最近的匹配兄弟）
                Return Me.Exec($"$(this).prevAll('{escaped}').first()[0]")
            End If
        End Function

        ''' <summary>
        ''' 获取所有前面的兄弟元素（可选CSS过滤）
        ''' </summary>
        Public Function PrevAll(Optional expr As String = Nothing, Optional 前面所有兄弟元素 As String = "") As IWebElementCollection Implements IWebElement.PrevAll
            Dim escaped = EscapeJsString(expr)
            If String.IsNullOrEmpty(escaped) Then
                Return Me.ExecAll("$(this).prevAll()")
            Else
                Return Me.ExecAll($"$(this).prevAll('{escaped}')")
            End If
        End Function

        ''' <summary>
        ''' 获取后一个兄弟元素（可选CSS过滤）
        ''' </summary>
        Public Function [Next](Optional expr As String = Nothing, Optional 紧邻的后一个兄弟元素 As String = "") As IWebElement Implements IWebElement.Next
            ' This mirrors Prev: next() gives the immediate sibling, and nextAll(...).first()
            ' gives the nearest later match.
            Dim escaped = EscapeJsString(expr)
            If String.IsNullOrEmpty(escaped) Then
                Return Me.Exec("$(this).next()[0]")
            Else
                Return Me.Exec($"$(this).nextAll('{escaped}').first()[0]")
            End If
        End Function

        ''' <summary>
        ''' 获取所有后面的兄弟元素（可选CSS过滤）
        ''' </summary>
        Public Function NextAll(Optional expr As String = Nothing, Optional 后面所有兄弟元素 As String = "") As IWebElementCollection Implements IWebElement.NextAll
            Dim escaped = EscapeJsString(expr)
            If String.IsNullOrEmpty(escaped) Then
                Return Me.ExecAll("$(this).nextAll()")
            Else
                Return Me.ExecAll($"$(this).nextAll('{escaped}')")
            End If
        End Function

        ''' <summary>
        ''' 获取所有兄弟元素（不含自身，可选CSS过滤）
        ''' </summary>
        Public Function Siblings(Optional expr As String = Nothing, Optional 所有不含自己的兄弟 As String = "") As IWebElementCollection Implements IWebElement.Siblings
            Dim escaped = EscapeJsString(expr)
            If String.IsNullOrEmpty(escaped) Then
                Return Me.ExecAll("$(this).siblings()")
            Else
                Return Me.ExecAll($"$(this).siblings('{escaped}')")
            End If
        End Function

        ''' <summary>
        ''' 在当前元素内查找子孙元素（CSS选择器）
        ''' </summary>
        Public Function Find(expr As String, Optional 在当前元素执行querySelectorAll As String = "") As IWebElementCollection Implements IWebElement.Find
            ' An empty expression returns an empty collection without touching the page. Otherwise
            ' it runs jQuery find over the descendants, so jQuery must be present in the page.
            Dim escaped = EscapeJsString(expr)
            If String.IsNullOrEmpty(escaped) Then Return New WebElementCollection(New IWebElement() {}, "")
            Return Me.ExecAll($"$(this).find('{escaped}')")
        End Function
#End Region

        '════════════════════ 焦点管理 ════════════════════
#Region "焦点管理"

        ''' <summary>
        ''' 获取元素的唯一标识：优先返回ID（如果ID合法），否则返回包含祖先层级的路径
        ''' 路径格式："div#main > ul > li:nth-child(3) > a.active"
        ''' 过滤规则：
        ''' - ID：以数字开头的忽略
        ''' - Class：忽略纯数字和常见动态 class，取第一个有意义的 class
        ''' </summary>
        Public Function GetIdOrPath() As String Implements IWebElement.GetIdOrPath
            ' An id is used as is when it does not start with a digit, since a CSS id selector
            ' cannot begin with an unescaped digit. Otherwise an ancestor path is built in the
            ' page.
            Try
                ' 尝试获取ID，并验证合法性
                Dim id As String = GetAttribute("id")

                If Not String.IsNullOrEmpty(id) AndAlso Not Char.IsDigit(id(0)) Then
                    Return "#" & id
                End If

                ' 构建包含祖先层级的完整路径
                With Me
                    ' The path climbs at most 8 levels and stops at the first ancestor with a
                    ' usable id. Each step is the tag, the first class that is neither numeric nor
                    ' a state word such as active, and the 1-based position among all element
                    ' children. Example: the third li, class "item active", in the first ul inside
                    ' div#main gives "#main > ul:nth-child(1) > li.item:nth-child(3)".
                    Dim fullPathScript As String = "
                                var el = this;
                                if (!el || el.nodeType !== 1) return '';
            
                                var path = [];
                                var curr = el;
                                var maxLevels = 8;
            
                                while (curr && curr.nodeType === 1 && maxLevels-- > 0) {
                                    var tag = curr.tagName.toLowerCase();
                                    var selector = tag;
                
                                    // 如果有ID，使用ID并停止遍历（ID应该唯一）
                                    if (curr.id && curr.id.length > 0 && !/^\d/.test(curr.id)) {
                                        path.unshift('#' + curr.id);
                                        break;
                                    }
                
                                    // 添加有意义的 class（非动态生成）
                                    if (curr.className && typeof curr.className === 'string') {
                                        var classes = curr.className.split(/\s+/).filter(function(c) {
                                            // 过滤掉空字符串、纯数字、常见动态 class
                                            return c && c.length > 0 && 
                                                   !/^\d+$/.test(c) && 
                                                   !/^(active|selected|hover|focus|disabled|checked)$/i.test(c);
                                        });
                                        if (classes.length > 0) {
                                            // 使用第一个有意义的 class
                                            selector += '.' + classes[0];
                                        }
                                    }
                
                                    // 计算 nth-child（在所有子元素中的位置，不是同标签中的位置）
                                    var parent = curr.parentElement;
                                    if (parent) {
                                        var allChildren = parent.children;
                                        var myIndex = -1;
                                        for (var i = 0; i < allChildren.length; i++) {
                                            if (allChildren[i] === curr) {
                                                myIndex = i + 1;  // 1-based index
                                                break;
                                            }
                                        }
                                        if (myIndex > 0) {
                                            selector += ':nth-child(' + myIndex + ')';
                                        }
                                    }
                
                                    path.unshift(selector);
                                    curr = curr.parentElement;
                                }
            
                                return path.join(' > ');
                            "

                    ' 添加元素失效处理
                    Dim path As String = _cdp.ExecuteScriptOnElement(_remoteObjId, fullPathScript)

                    ' 如果路径为空（元素失效），尝试刷新后重试
                    If String.IsNullOrEmpty(path) Then
                        ' An empty path, from a dead handle or from a node that is not an element,
                        ' leads to one refresh and one retry, as in ExecuteOnElement.
                        If RefreshElement() Then
                            path = _cdp.ExecuteScriptOnElement(_remoteObjId, fullPathScript)
                        End If
                    End If

                    If String.IsNullOrEmpty(path) Then
                        ' The fallback is the lower-case tag name, e.g. "td", which can match many
                        ' nodes.
                        Return TagName().ToLower()
                    End If

                    Return path

                End With

            Catch ex As Exception
                DebugLog($"GetIdOrPath 异常: {ex.Message}")
                Return TagName().ToLower()
            End Try
        End Function


#End Region

#Region " 等待元素状态 "
        ''' <summary>
        ''' 等待元素变为可见状态
        ''' </summary>
        Public Function WaitForVisible(Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200) As Boolean Implements IWebElement.WaitForVisible
            Try
                DebugLog($"等待元素可见，超时: {timeoutSeconds}秒，轮询: {pollIntervalMs}毫秒")
                ' Each poll calls RefreshElement, which re-finds the node by the saved selector
                ' and adopts the match when its features agree; only then is visibility read. A
                ' failed refresh just waits for the next poll, so a node without a selector always
                ' runs to the timeout. Each poll makes more than ten round trips.
                Dim sw As Stopwatch = Stopwatch.StartNew()

                ' timeoutSeconds is compared in milliseconds, so 0.5 gives 500 ms. A timeout of 0
                ' or less skips the loop and returns False without checking; 10 s at 200 ms allows
                ' at most 50 polls.
                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        If Me.IsDisplayed() Then
                            DebugLog("元素已变为可见")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败，可能元素已不存在")
                        ' 继续等待（元素可能还不存在）
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待元素可见超时 ({timeoutSeconds}秒)")
                Return False

            Catch ex As NullReferenceException
                DebugLog("元素对象为Nothing，无法等待")
                Return False
            Catch ex As Exception
                DebugLog($"等待元素可见异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素变为不可见状态
        ''' </summary>
        Public Function WaitForHidden(Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200) As Boolean Implements IWebElement.WaitForHidden
            Try
                DebugLog($"等待元素不可见，超时: {timeoutSeconds}秒，轮询: {pollIntervalMs}毫秒")
                ' This is the same loop as WaitForVisible with the test inverted. A node that
                ' cannot be re-found never counts as hidden; the method only keeps waiting.
                Dim sw As Stopwatch = Stopwatch.StartNew()

                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        If Not Me.IsDisplayed() Then
                            DebugLog("元素已变为不可见")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败，可能元素已不存在")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待元素不可见超时 ({timeoutSeconds}秒)")
                Return False

            Catch ex As NullReferenceException
                DebugLog("元素对象为Nothing，无法等待")
                Return False
            Catch ex As Exception
                DebugLog($"等待元素不可见异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素变为可用状态（未禁用）
        ''' </summary>
        Public Function WaitForEnabled(Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200) As Boolean Implements IWebElement.WaitForEnabled
            DebugLog($"等待元素可用，超时: {timeoutSeconds}秒，轮询: {pollIntervalMs}毫秒")
            ' IsEnabled treats read-only as not enabled, so waiting on a read-only field keeps
            ' polling until it loses readOnly as well as disabled.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Try

                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        If Me.IsEnabled() Then
                            DebugLog("元素已变为可用")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败，可能元素已不存在")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待元素可用超时 ({timeoutSeconds}秒)")
                Return False

            Catch ex As Exception
                DebugLog($"等待元素可用异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素变为不可用状态（已禁用）
        ''' </summary>
        Public Function WaitForDisabled(Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200) As Boolean Implements IWebElement.WaitForDisabled
            DebugLog($"等待元素不可用，超时: {timeoutSeconds}秒，轮询: {pollIntervalMs}毫秒")
            ' A read-only field already counts as disabled here, so the method returns True at the
            ' first poll whose refresh succeeds.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Try

                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        If Not Me.IsEnabled() Then
                            DebugLog("元素已变为不可用")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败，可能元素已不存在")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待元素不可用超时 ({timeoutSeconds}秒)")
                Return False

            Catch ex As Exception
                DebugLog($"等待元素不可用异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素文本等于指定值
        ''' </summary>
        Public Function WaitForTextEquals(expectedText As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False, Optional pureText As Boolean = False) As Boolean Implements IWebElement.WaitForTextEquals
            DebugLog($"等待元素文本等于 '{expectedText}'，超时: {timeoutSeconds}秒")
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Try

                ' Unless caseSensitive is set, both sides are lowercased before comparing.
                ' pureText applies the same cleaning as Text(True) first, so text such as "  Done"
                ' matches "Done" only with pureText.
                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        Dim currentText As String = Me.Text(pureText)
                        Dim match As Boolean = If(caseSensitive,
                                             currentText = expectedText,
                                             currentText.ToLower() = expectedText.ToLower())

                        If match Then
                            DebugLog($"元素文本已匹配: '{currentText}'")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待文本匹配超时，当前文本: '{Me.Text()}'")
                Return False

            Catch ex As Exception
                DebugLog($"等待文本异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素文本不等于指定值
        ''' </summary>
        Public Function WaitForTextNotEquals(unexpectedText As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False, Optional pureText As Boolean = False) As Boolean Implements IWebElement.WaitForTextNotEquals
            DebugLog($"等待元素文本不等于 '{unexpectedText}'，超时: {timeoutSeconds}秒")
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Try

                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    ' The method returns on the first poll whose text differs, so if the text
                    ' already differs the wait ends at once.
                    If RefreshElement() Then
                        Dim currentText As String = Me.Text(pureText)
                        Dim notMatch As Boolean = If(caseSensitive,
                                             currentText <> unexpectedText,
                                             currentText.ToLower() <> unexpectedText.ToLower())

                        If notMatch Then
                            DebugLog($"元素文本已变为: '{currentText}'")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待文本变化超时，当前文本仍为: '{Me.Text()}'")
                Return False

            Catch ex As Exception
                DebugLog($"等待文本变化异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素文本匹配模式（支持通配符*）
        ''' </summary>
        Public Function WaitForTextMatches(pattern As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements IWebElement.WaitForTextMatches
            ' An empty pattern counts as matched immediately, with no read. Only * is a wildcard;
            ' a pattern without one is a plain equality test, so "Saved" matches "saved" unless
            ' caseSensitive is set.
            If String.IsNullOrEmpty(pattern) Then
                DebugLog("模式为空，直接返回True")
                Return True
            End If

            DebugLog($"等待元素文本匹配模式 '{pattern}'，超时: {timeoutSeconds}秒")
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim hasWildcard As Boolean = pattern.Contains("*")
            Try

                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        Dim currentText As String = Me.Text(False)
                        ' 使用模式匹配
                        Dim match As Boolean = False
                        If hasWildcard Then
                            match = WildcardMatch(currentText, pattern, caseSensitive)
                        Else
                            ' 无通配符，等同于相等比较
                            match = If(caseSensitive,
                                   currentText = pattern,
                                   currentText.ToLower() = pattern.ToLower())
                        End If

                        If match Then
                            DebugLog($"元素文本已匹配模式: '{currentText}'")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待文本匹配超时，当前文本: '{Me.Text()}'")
                Return False

            Catch ex As Exception
                DebugLog($"等待文本匹配异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素文本不匹配模式（支持通配符*）
        ''' </summary>
        Public Function WaitForTextNotMatches(pattern As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements IWebElement.WaitForTextNotMatches
            If String.IsNullOrEmpty(pattern) Then
                DebugLog("模式为空，直接返回True")
                Return True
            End If

            ' The checks are the same as in WaitForTextMatches; this method returns on the first
            ' poll whose text does not match.
            DebugLog($"等待元素文本不匹配模式 '{pattern}'，超时: {timeoutSeconds}秒")
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim hasWildcard As Boolean = pattern.Contains("*")
            Try

                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        Dim currentText As String = Me.Text()
                        ' 使用模式匹配
                        Dim match As Boolean = False
                        If hasWildcard Then
                            match = WildcardMatch(currentText, pattern, caseSensitive)
                        Else
                            ' 无通配符，等同于相等比较
                            match = If(caseSensitive,
                                   currentText = pattern,
                                   currentText.ToLower() = pattern.ToLower())
                        End If

                        If Not match Then
                            DebugLog($"元素文本已变为不匹配模式: '{currentText}'")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待文本变化超时，当前文本仍匹配模式: '{Me.Text()}'")
                Return False

            Catch ex As Exception
                DebugLog($"等待文本不匹配异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 通配符匹配核心逻辑
        ''' </summary>
        Private Function WildcardMatch(input As String, pattern As String, Optional caseSensitive As Boolean = False) As Boolean
            ' * stands for any run of characters, including none. An empty pattern matches
            ' anything, and empty input matches only "*". Example: "order*shipped" against "Order
            ' 42 Shipped" lowercases both, checks the prefix "order" and the suffix "shipped",
            ' then finds the pieces in order.
            If String.IsNullOrEmpty(pattern) Then Return True
            If String.IsNullOrEmpty(input) Then Return pattern = "*"

            ' 统一大小写处理
            If caseSensitive = False Then
                input = input.ToLower()
                pattern = pattern.ToLower()
            End If

            ' 连续的 `*` 压缩为单个 `*`
            Dim cleanedPattern As New System.Text.StringBuilder()
            ' lastCharIsStar holds the last appended character, so "a**b" collapses to "a*b".
            Dim lastCharIsStar As Char = ChrW(0)
            For Each c As Char In pattern
                If c = "*"c AndAlso lastCharIsStar = "*"c Then
                Else
                    cleanedPattern.Append(c)
                    lastCharIsStar = c
                End If
            Next
            pattern = cleanedPattern.ToString()

            If pattern = "*" Then Return True ' 整个模式为 `*`，直接返回 `True`

            ' 将模式拆分为多个子模式
            Dim subPatterns As String() = pattern.Split("*"c)

            ' 检查模式起始位置匹配
            If Not pattern.StartsWith("*") Then
                ' These are the anchor checks. Without a leading *, the input must start with the
                ' first piece; without a trailing *, it must end with the last piece.
                If Not input.StartsWith(subPatterns(0)) Then Return False
            End If

            ' 检查模式结束位置匹配
            If Not pattern.EndsWith("*") Then
                If Not input.EndsWith(subPatterns(subPatterns.Length - 1)) Then Return False
            End If

            ' 逐个匹配子模式
            Dim startIndex As Integer = 0
            ' Pieces are then found left to right, each searched from where the previous one
            ' ended, so they cannot overlap. "a*a" against "a" passes both anchors but fails here,
            ' because the second "a" is searched from index 1.
            For Each subPatt As String In subPatterns
                If String.IsNullOrEmpty(subPatt) Then
                    Continue For
                End If

                Dim index As Integer = input.IndexOf(subPatt, startIndex)
                If index = -1 Then
                    Return False
                End If

                startIndex = index + subPatt.Length
            Next

            Return True
        End Function


        ''' <summary>
        ''' 等待元素值等于指定值
        ''' </summary>
        Public Function WaitForValueEquals(expectedValue As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements IWebElement.WaitForValueEquals
            ' 空值处理：如果期望值为空，直接返回True
            If String.IsNullOrEmpty(expectedValue) Then
                ' An empty expectedValue is treated as met right away, even when the field
                ' currently holds text.
                DebugLog("期望值为空，直接返回True")
                Return True
            End If

            DebugLog($"等待元素值等于 '{expectedValue}'，超时: {timeoutSeconds}秒")
            Dim sw As Stopwatch = Stopwatch.StartNew()

            Try
                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        ' GetValue returns "" for elements without a value property, so only
                        ' form-like nodes can meet a non-empty expectation.
                        Dim currentValue As String = Me.GetValue()
                        Dim match As Boolean = If(caseSensitive,
                                          currentValue = expectedValue,
                                          currentValue.ToLower() = expectedValue.ToLower())

                        If match Then
                            DebugLog($"元素值已匹配: '{currentValue}'")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待值匹配超时，当前值: '{Me.GetValue()}'")
                Return False

            Catch ex As Exception
                DebugLog($"等待值异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素值不等于指定值
        ''' </summary>
        Public Function WaitForValueNotEquals(unexpectedValue As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements IWebElement.WaitForValueNotEquals
            DebugLog($"等待元素值不等于 '{unexpectedValue}'，超时: {timeoutSeconds}秒")
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Try

                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        ' There is no empty-value shortcut here: waiting for a value other than ""
                        ' ends as soon as the field holds any text.
                        Dim currentValue As String = Me.GetValue()
                        Dim notMatch As Boolean = If(caseSensitive,
                                             currentValue <> unexpectedValue,
                                             currentValue.ToLower() <> unexpectedValue.ToLower())

                        If notMatch Then
                            DebugLog($"元素值已变为: '{currentValue}'")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待值变化超时，当前值仍为: '{Me.GetValue()}'")
                Return False

            Catch ex As Exception
                DebugLog($"等待值变化异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素属性值等于指定值
        ''' </summary>
        Public Function WaitForAttributeEquals(attributeName As String, expectedValue As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements IWebElement.WaitForAttributeEquals
            ' 空值处理
            If String.IsNullOrEmpty(attributeName) Then
                DebugLog("属性名为空，返回False")
                Return False
            End If

            DebugLog($"等待属性 '{attributeName}' 等于 '{expectedValue}'，超时: {timeoutSeconds}秒")
            Dim sw As Stopwatch = Stopwatch.StartNew()

            Try
                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        ' An absent attribute reads as "", so an expectedValue of "" is met both
                        ' by an empty attribute and by a missing one.
                        Dim attrValue As String = Me.GetAttribute(attributeName)
                        Dim match As Boolean = If(caseSensitive,
                                          attrValue = expectedValue,
                                          attrValue.ToLower() = expectedValue.ToLower())

                        If match Then
                            DebugLog($"属性值已匹配: '{attrValue}'")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待属性匹配超时，当前值: '{Me.GetAttribute(attributeName)}'")
                Return False

            Catch ex As Exception
                DebugLog($"等待属性异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素属性值不等于指定值
        ''' </summary>
        Public Function WaitForAttributeNotEquals(attributeName As String, unexpectedValue As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements IWebElement.WaitForAttributeNotEquals
            ' 空值处理
            If String.IsNullOrEmpty(attributeName) Then
                DebugLog("属性名为空，返回False")
                Return False
            End If

            DebugLog($"等待属性 '{attributeName}' 不等于 '{unexpectedValue}'，超时: {timeoutSeconds}秒")
            Dim sw As Stopwatch = Stopwatch.StartNew()

            Try
                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        ' A missing attribute reads as "", so waiting for it to differ from ""
                        ' ends once the attribute gets any non-empty value.
                        Dim attrValue As String = Me.GetAttribute(attributeName)
                        Dim notMatch As Boolean = If(caseSensitive,
                                             attrValue <> unexpectedValue,
                                             attrValue.ToLower() <> unexpectedValue.ToLower())

                        If notMatch Then
                            DebugLog($"属性值已变为: '{attrValue}'")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待属性变化超时，当前值仍为: '{Me.GetAttribute(attributeName)}'")
                Return False

            Catch ex As Exception
                DebugLog($"等待属性变化异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待元素满足自定义JavaScript条件
        ''' </summary>
        ''' <param name="jsCondition">返回布尔值的JavaScript代码，如 "return this.className.includes('active')"</param>
        Public Function WaitForCondition(jsCondition As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200) As Boolean Implements IWebElement.WaitForCondition
            If String.IsNullOrEmpty(jsCondition) Then
                DebugLog("JavaScript条件为空，返回False")
                Return False
            End If

            DebugLog($"等待自定义条件，超时: {timeoutSeconds}秒，条件: {jsCondition}")
            Dim sw As Stopwatch = Stopwatch.StartNew()

            Try
                Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    If RefreshElement() Then
                        ' 包装条件代码为立即执行函数
                        Dim wrappedJs As String = $"return (function(){{ {jsCondition} }}).call(this);"
                        Dim result As String = ExecuteOnElement(wrappedJs)

                        If result?.ToLower() = "true" Then
                            DebugLog("自定义条件已满足")
                            Return True
                        End If
                    Else
                        DebugLog("刷新元素失败")
                    End If
                    Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog("等待自定义条件超时")
                Return False

            Catch ex As Exception
                DebugLog($"等待自定义条件异常: {ex.Message}")
                Return False
            End Try
        End Function


#End Region


#End Region

#End Region

#End Region

    End Class

End Namespace
