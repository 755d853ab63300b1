' Finds page elements over a Chrome DevTools Protocol connection: visible text-bearing elements,
' anchors by their text, and nodes by XPath, plus a one-shot read of table pagination numbers.
' Each lookup builds a JavaScript snippet with arguments embedded as JSON string literals. When
' `_currentFrameSelector` is set, the snippet is rewritten or written to run inside that iframe.
' Remote object handles (`objectId`) that come back are wrapped as `WebElement` instances.
' Multi-element XPath lookups run a count script first and then fetch one node per call.
' Pagination packs six numbers into one comma-separated string that `ReadPageInfo` parses with
' fallbacks.
Imports System.Text.RegularExpressions
Imports VelreDex.WebSocket
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports SuperSocket.ClientEngine
Imports System.Net.Http
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Net.Http.Headers
Imports VelreDex.DialogDetection
Imports mshtml
Imports VelreDex.Interceptor
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Runtime.InteropServices

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

#Region "获取当前页面所有可见文本"

    ''' <summary>
    ''' 获取当前页面所有可见文本元素（支持自定义容器）
    ''' </summary>
    ''' <param name="containerSelector">容器CSS选择器，默认 "body"（整页）</param>
    ''' <param name="unique">是否过滤掉文本相同（忽略大小写）的元素（默认 True）</param>
    ''' <returns>可见文本元素的 WebElement 集合</returns>
    <ComVisible(True)>
    Public Function GetVisibleTextElements(Optional containerSelector As String = "body", Optional unique As Boolean = True) As IWebElementCollection Implements ICDPWebSocket.GetVisibleTextElements
        ' Any exception from collection or wrapping is logged and turned into an empty collection,
        ' so callers never see a throw from this method.
        Try
            Dim items As List(Of VisibleItem) = CollectVisibleTextsAndElements(containerSelector)
            ' Nothing means the selector was blank or the script produced no remote array. An
            ' empty list means nothing visible had text. Both give the same empty result.
            If items Is Nothing OrElse items.Count = 0 Then
                Return New WebElementCollection(Array.Empty(Of IWebElement)(), "")
            End If

            ' 按文本过滤（若 unique 为 True 则去重）
            Dim filteredElements As New List(Of IWebElement)()
            ' OrdinalIgnoreCase makes "Login" and "LOGIN" the same key, so only the element met
            ' first in document order is kept.
            Dim seenText As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)  ' 忽略大小写去重

            For Each item In items
                Dim text As String = item.Text
                ' Whitespace-only text is dropped even when `unique` is False. Innertext is
                ' trimmed in the script, but input, textarea and select values are not, so a value
                ' of "   " can reach this point.
                If String.IsNullOrWhiteSpace(text) Then Continue For

                If unique Then
                    ' HashSet.Add returns False for a repeat, which is how later elements with an
                    ' already-seen text are skipped.
                    If seenText.Add(text) Then   ' 添加成功表示首次出现
                        filteredElements.Add(item.Element)
                    End If
                Else
                    ' Without de-duplication, nested elements often repeat the same text. For
                    ' example, a div wrapping only a span "OK" yields both the div and the span,
                    ' because the script visits every descendant.
                    filteredElements.Add(item.Element)
                End If
            Next

            Return New WebElementCollection(filteredElements.ToArray(), "")
        Catch ex As Exception
            DebugLog($"GetVisibleTextElements 异常: {ex.Message}")
            Return New WebElementCollection(Array.Empty(Of IWebElement)(), "")
        End Try
    End Function

    ''' <summary>
    ''' 收集指定容器内所有可见元素（及其可见文本）
    ''' </summary>
    ''' <param name="containerSelector">容器 CSS 选择器</param>
    ''' <returns>可见项列表（包含文本和 WebElement 对象）</returns>
    Private Function CollectVisibleTextsAndElements(ByVal containerSelector As String) As List(Of VisibleItem)
        ' A blank selector returns Nothing, which `GetVisibleTextElements` treats the same as
        ' finding nothing.
        If String.IsNullOrWhiteSpace(containerSelector) Then Return Nothing

        ' `querySelectorAll('*')` walks only descendants of the container, never the container
        ' itself. An element counts as visible unless its own computed display is none or its
        ' visibility is hidden, or both its offset sizes are zero. Form controls report their
        ' value and other elements their trimmed innerText.
        Dim js As String = $"
(function() {{
    var container = document.querySelector({JsonConvert.ToString(containerSelector)});
    if (!container) return [];

    // 可见性检测函数
    function isVisible(el) {{
        if (!el) return false;
        var style = window.getComputedStyle(el);
        if (style.display === 'none' || style.visibility === 'hidden') return false;
        if (el.offsetWidth === 0 && el.offsetHeight === 0) return false;
        return true;
    }}

    // 获取元素的文本（表单类取 value，普通元素取 innerText）
    function getElementText(el) {{
        var tag = el.tagName.toLowerCase();
        if (tag === 'input' || tag === 'textarea' || tag === 'select') {{
            return el.value || '';
        }} else {{
            return (el.innerText || '').trim();
        }}
    }}

    var result = [];
    var allElements = container.querySelectorAll('*');
    for (var i = 0; i < allElements.length; i++) {{
        var el = allElements[i];
        if (!isVisible(el)) continue;
        var text = getElementText(el);
        if (text === '') continue;
        result.push({{ text: text, element: el }});
    }}
    return result;
}})()"

        ' 处理 iframe 上下文
        Dim finalScript As String = js
        ' With an iframe selected, `BuildScriptWithFrameContext` rewrites the script so it runs
        ' against that frame.
        If Not String.IsNullOrEmpty(_currentFrameSelector) Then
            finalScript = BuildScriptWithFrameContext(js, True)
        End If

        ' 执行脚本，获取返回的数组对象
        Dim resultObj As JObject = ExecuteScriptWithResult(finalScript)
        ' The script's array comes back as a remote object. Its `objectId` is the handle every
        ' later `Runtime.callFunctionOn` uses, so without it there is nothing to iterate.
        If resultObj Is Nothing Then Return Nothing
        Dim arrayObjectId As String = ExtractObjectIdFromResult(resultObj)
        If String.IsNullOrEmpty(arrayObjectId) Then Return Nothing

        ' 获取数组长度
        Dim itemsList As New List(Of VisibleItem)()
        ' `returnByValue` True makes the length arrive as a plain number under
        ' result.result.value.
        Dim lengthParams As New JObject From {{"objectId", arrayObjectId}, {"functionDeclaration", "function() { return this.length; }"}, {"returnByValue", True}}
        Dim lengthResult = SendCommandSync("Runtime.callFunctionOn", lengthParams, CALLFUNCTION_TIMEOUT_MS)
        Dim length As Integer = 0
        If lengthResult IsNot Nothing Then
            Dim l = lengthResult.SelectToken("result.result.value")
            ' If the value is missing or unparsable, `length` stays 0 and the method takes the
            ' early-return path below.
            If l IsNot Nothing Then Integer.TryParse(l.ToString(), length)
        End If
        ' The array handle is released before the early return, so an empty result does not leave
        ' the remote array held.
        If length = 0 Then
            SendCommandSync("Runtime.releaseObject", New JObject() From {{"objectId", arrayObjectId}}, RELEASE_OBJECT_TIMEOUT_MS)
            Return itemsList
        End If

        ' 遍历数组元素
        For i As Integer = 0 To length - 1
            ' Each item costs up to four round trips: fetch the item, read its text, read its
            ' element, release the item. Fifty matches therefore mean roughly 200 commands.
            Try
                ' 获取第 i 个元素 {text, element}
                Dim getParams As New JObject From {{"objectId", arrayObjectId}, {"functionDeclaration", $"function() {{ return this[{i}]; }}"}, {"returnByValue", False}}
                Dim itemObj = SendCommandSync("Runtime.callFunctionOn", getParams, CALLFUNCTION_TIMEOUT_MS)
                If itemObj Is Nothing Then Continue For
                Dim itemObjectId As String = ExtractObjectIdFromResult(itemObj)
                ' An item whose handle cannot be obtained is skipped, so the returned list can be
                ' shorter than `length`.
                If String.IsNullOrEmpty(itemObjectId) Then Continue For

                ' 获取文本
                Dim textParams As New JObject From {{"objectId", itemObjectId}, {"functionDeclaration", "function() { return this.text; }"}, {"returnByValue", True}}
                Dim textResult = SendCommandSync("Runtime.callFunctionOn", textParams, CALLFUNCTION_TIMEOUT_MS)
                Dim text As String = ""
                If textResult IsNot Nothing Then
                    Dim t = textResult.SelectToken("result.result.value")
                    If t IsNot Nothing Then text = t.ToString()
                End If

                ' 获取元素对象
                Dim elemParams As New JObject From {{"objectId", itemObjectId}, {"functionDeclaration", "function() { return this.element; }"}, {"returnByValue", False}}
                Dim elemResult = SendCommandSync("Runtime.callFunctionOn", elemParams, CALLFUNCTION_TIMEOUT_MS)
                ' Only the item wrapper is released below. The element handle is kept because the
                ' new `WebElement` wraps it. If the text read failed, the item is still added with
                ' an empty string.
                Dim elemObjectId As String = ExtractObjectIdFromResult(elemResult)
                If Not String.IsNullOrEmpty(elemObjectId) Then
                    Dim wrapper As New WebElement(Me, elemObjectId, "")
                    itemsList.Add(New VisibleItem With {.Text = text, .Element = wrapper})
                End If

                ' 释放临时对象
                SendCommandSync("Runtime.releaseObject", New JObject() From {{"objectId", itemObjectId}}, RELEASE_OBJECT_TIMEOUT_MS)
            Catch ex As Exception
                DebugLog($"CollectVisibleTextsAndElements 处理元素[{i}]异常: {ex.Message}")
            End Try
        Next

        ' Releases the array handle once every index has been tried, including those that threw.
        SendCommandSync("Runtime.releaseObject", New JObject() From {{"objectId", arrayObjectId}}, RELEASE_OBJECT_TIMEOUT_MS)
        Return itemsList
    End Function
#End Region

#Region "1、本页面查找元素"

#Region "1.1 通过链接文本/部分链接文本查找元素"

    ''' <summary>
    ''' 通过链接文本查找元素<a></a>（精确匹配）
    ''' </summary>
    ''' <param name="linkText">链接文本（完全匹配）</param>
    ''' <returns>DOM元素</returns>
    Public Function FindElementByLinkText(linkText As String) As IWebElement Implements ICDPWebSocket.FindElementByLinkText '.NET暂时保留
        ' 转义 linkText 用于 JS 字符串
        Dim escapedText As String = JsonConvert.ToString(linkText)
        ' `escapedText` is already a quoted JS string literal. Exact matching is chosen, and
        ' `returnSingle` makes the script return `result[0]`, which is undefined when no anchor
        ' matches.
        Dim js As String = BuildLinkTextScript(escapedText, True, True)

        Dim result As JObject = ExecuteScriptWithResult(js)
        If result Is Nothing Then Return Nothing

        ' result.result is the remote-object description. An undefined result is an object with a
        ' type but no `objectId`, so it falls through to the final Return Nothing.
        Dim elementData As JToken = result.SelectToken("result.result")
        If elementData Is Nothing OrElse elementData.Type = JTokenType.Null Then Return Nothing

        If elementData.Type = JTokenType.Object Then
            Dim objectId As String = TryCast(elementData("objectId"), JValue)?.ToString()
            If Not String.IsNullOrEmpty(objectId) Then
                ' The `a:contains(...)` string is built from the raw, unescaped link text and
                ' stored with the element as its selector text.
                Return New WebElement(Me, objectId, $"a:contains('{linkText}')")
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' 通过部分链接文本查找元素（包含匹配）
    ''' </summary>
    ''' <param name="partialLinkText">包含的文本</param>
    ''' <returns>DOM元素</returns>
    Public Function FindElementByPartialLinkText(partialLinkText As String) As IWebElement Implements ICDPWebSocket.FindElementByPartialLinkText '.NET暂时保留
        ' Same flow as `FindElementByLinkText`, but with substring matching, so the first anchor
        ' in document order whose trimmed text contains the fragment wins.
        Dim escapedText As String = JsonConvert.ToString(partialLinkText)
        Dim js As String = BuildLinkTextScript(escapedText, False, True)

        Dim result As JObject = ExecuteScriptWithResult(js)
        If result Is Nothing Then Return Nothing

        Dim elementData As JToken = result.SelectToken("result.result")
        If elementData Is Nothing OrElse elementData.Type = JTokenType.Null Then Return Nothing

        If elementData.Type = JTokenType.Object Then
            Dim objectId As String = TryCast(elementData("objectId"), JValue)?.ToString()
            If Not String.IsNullOrEmpty(objectId) Then
                ' The stored selector text embeds the raw fragment, not the full link text of the
                ' element found.
                Return New WebElement(Me, objectId, $"a:contains('{partialLinkText}')")
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every anchor whose trimmed text equals `linkText` exactly, in document order.
    ''' </summary>
    Public Function FindElementsByLinkText(linkText As String) As IWebElementCollection Implements ICDPWebSocket.FindElementsByLinkText
        Dim escapedText As String = JsonConvert.ToString(linkText)
        Dim js As String = BuildLinkTextScript(escapedText, True, False)
        ' The script returns the links as one array, which ExecuteScriptToElements hands back as elements.
        Return ExecuteScriptToElements(js)
    End Function

    ''' <summary>
    ''' Returns every anchor whose trimmed text contains `partialLinkText`.
    ''' </summary>
    Public Function FindElementsByPartialLinkText(partialLinkText As String) As IWebElementCollection Implements ICDPWebSocket.FindElementsByPartialLinkText
        Dim escapedText As String = JsonConvert.ToString(partialLinkText)
        Dim js As String = BuildLinkTextScript(escapedText, False, False)
        ' The script returns the links as one array, which ExecuteScriptToElements hands back as elements.
        Return ExecuteScriptToElements(js)
    End Function

    ''' <summary>
    ''' 构建查找链接文本的 JS 脚本
    ''' </summary>
    ''' <param name="linkTextJson">JSON 转义后的文本</param>
    ''' <param name="exactMatch">是否精确匹配（False 时为包含匹配）</param>
    ''' <param name="returnSingle">是否只返回第一个匹配元素对象（True 返回元素，False 返回数组）</param>
    Private Function BuildLinkTextScript(linkTextJson As String, exactMatch As Boolean, returnSingle As Boolean) As String
        '访问所有的a元素  linkTextJson是要查找的属性值有双引号
        Dim condition As String
        ' The comparison is against trimmed text and is case-sensitive. An anchor reading "  Home
        ' " matches "Home" but not "home".
        If exactMatch Then
            condition = $"trimmedText === {linkTextJson}"
        Else
            ' `includes` is also case-sensitive. The fragment "Log" matches both "Login" and
            ' "Logout".
            condition = $"trimmedText.includes({linkTextJson})"
        End If
        ' textContent is tried before innerText, so text hidden by CSS inside a link still counts
        ' toward the match.
        Dim js As String = $"var allLinks = document.getElementsByTagName('a');var result = [];for (var i = 0; i < allLinks.length; i++) {{ var link = allLinks[i];var text = link.textContent|| link.innerText|| '';var trimmedText = text.trim();if ({condition}) {{result.push(link);}}}}return {If(returnSingle, "result[0]", "result")};"
        ' With no frame selected, the body is wrapped in an immediately invoked function so its
        ' `return` is legal. Otherwise the same wrapper is passed to
        ' `BuildScriptWithFrameContext`.
        If String.IsNullOrEmpty(_currentFrameSelector) Then
            Return $"(function(){{ {js} }})()"
        Else
            Return BuildScriptWithFrameContext($"(function(){{ {js} }})()", True)
        End If
    End Function
#End Region


#Region "1.2 通过Xpath查找元素"

    ''' <summary>
    ''' 通过XPath查找单个元素 - 使用 document.evaluate（支持 iframe 上下文）
    ''' </summary>
    ''' <param name="baseSelector">XPath 查询字符串</param>
    ''' <returns>DOM元素</returns>
    Public Function FindElementByXpath(baseSelector As String, Optional searchText As String = "") As IWebElement Implements ICDPWebSocket.FindElementByXpath
        ' Every failure path below returns Nothing. Only the exception path also clears
        ' `LastFoundElement`.
        Try
            DebugLog($"通过XPath查找单个元素: {baseSelector}")
            ' Connects on demand, so a call made before any connection still tries to reach the
            ' current page.
            If Not _connected Then ConnectCurrent(False)

            ' 如果提供了搜索文本，使用复合 XPath 在一步内完成文本过滤
            Dim xpath As String = baseSelector
            If Not String.IsNullOrWhiteSpace(searchText) Then
                ' The text filter becomes part of the XPath itself, so the browser applies it and
                ' the first filtered match is returned.
                xpath = BuildXpathWithTextSearch(baseSelector, searchText)
                DebugLog($"添加文本筛选后的XPath: {xpath}")
            End If

            ' 构建用于查找单个元素的脚本
            Dim jsScript As String = BuildFindElementScriptXPath(xpath)
            Dim result As JObject = ExecuteScriptWithResult(jsScript)

            If result Is Nothing Then
                DebugLog("查找元素返回空结果")
                Return Nothing
            End If

            ' 检查是否有异常
            Dim exceptionDetails As JToken = result.SelectToken("result.exceptionDetails")
            ' An invalid XPath is caught inside the script and yields null, which lands in the
            ' undefined/null branch below rather than here.
            If exceptionDetails IsNot Nothing Then
                Dim exceptionText As JToken = exceptionDetails("text")
                If exceptionText IsNot Nothing Then
                    DebugLog($"查找元素异常: {exceptionText.ToString()}")
                End If
                Return Nothing
            End If

            ' 获取元素数据
            Dim elementData As JToken = result.SelectToken("result.result")
            If elementData Is Nothing Then
                DebugLog("未找到result.result")
                Return Nothing
            End If

            Dim elementType As JToken = elementData("type")
            If elementType Is Nothing Then
                DebugLog("未找到type")
                Return Nothing
            End If

            Dim typeStr As String = elementType.ToString()
            DebugLog($"元素类型: {typeStr}")

            ' 元素未找到时返回undefined或null
            If typeStr = "undefined" OrElse typeStr = "null" Then
                ' The script returns `singleNodeValue || null`, so no match shows up as type
                ' "null".
                DebugLog("元素未找到，返回undefined或null")
                Return Nothing
            End If

            Dim objectId As JToken = elementData("objectId")
            If objectId Is Nothing Then
                DebugLog("未找到objectId")
                Return Nothing
            End If

            Dim objIdStr As String = objectId.ToString()
            If String.IsNullOrEmpty(objIdStr) Then
                DebugLog("objectId为空")
                Return Nothing
            End If

            ' `LastFoundElement` is only assigned on success. The not-found returns above leave
            ' any earlier value in place.
            DebugLog($"找到元素，objectId: {objIdStr}")

            ' 创建 WebElement，以其 GetIdOrPath（而非 XPath）为选择器
            Dim newElement As WebElement = WebElement.WithOwnPath(Me, objIdStr)

            ' 保存找到的元素
            LastFoundElement = newElement

            Return newElement

        Catch ex As Exception
            DebugLog($"FindElementByXpath异常: {ex.Message}")
            ' Clearing here keeps a stale element from looking like the result of a lookup that
            ' failed with an exception.
            LastFoundElement = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 通过XPath查找多个元素 - 使用数量迭代方式（避免 DevTools 下数据传输问题）
    ''' </summary>
    ''' <param name="baseSelector">XPath 查询字符串</param>
    ''' <returns>DOM元素集合</returns>
    Public Function FindElementsByXpath(baseSelector As String, Optional searchText As String = "") As IWebElementCollection Implements ICDPWebSocket.FindElementsByXpath
        Try
            ' 如果没有提供搜索文本，直接使用 XPath 迭代逻辑
            If String.IsNullOrWhiteSpace(searchText) Then
                ' Empty or whitespace `searchText` means the XPath is used unchanged.
                Return FindElementsFixedXpath(baseSelector)
            End If

            ' 如果提供了搜索文本，将文本过滤合并到 XPath 查询中
            Dim xpath As String = BuildXpathWithTextSearch(baseSelector, searchText)
            ' Both branches share `FindElementsFixedXpath`, which also updates
            ' `LastFoundElements`. The catch below does not touch it.
            DebugLog($"添加文本筛选后的XPath: {xpath}")

            Return FindElementsFixedXpath(xpath)

        Catch ex As Exception
            DebugLog($"FindElementsByXpath异常: {ex.Message}")
            Return New WebElementCollection(New IWebElement() {}, "")
        End Try
    End Function

    ''' <summary>
    ''' 通过 XPath 查找多个元素（负责数量查询 + 逐一迭代）
    ''' </summary>
    ''' <param name="xpath">XPath 查询字符串</param>
    ''' <returns>循环获取的 DOM 元素集合（不再过滤）</returns>
    Private Function FindElementsFixedXpath(xpath As String) As IWebElementCollection
        Try
            DebugLog($"通过XPath查找多个元素: {xpath}")

            ' 确保已连接到页面
            If Not IsConnected("") Then ConnectCurrent(False)

            ' `ep` gathers wrappers in snapshot order. Indexes that fail are left out rather than
            ' filled with placeholders.
            Dim ep As New List(Of IWebElement)()

            ' 第一步：获取元素数量
            Dim countScript As String = BuildFindElementCountScriptXPath(xpath)
            ' The count arrives as a string, and 15000 is the timeout passed for this single
            ' evaluation.
            Dim countResult As String = ExecuteScript(countScript, Nothing, 15000, False)

            DebugLog($"元素数量查询: {countResult}")

            Dim elementCount As Integer = 0
            ' Taking the first digit run tolerates a JSON-quoted reply such as "\"7\"" as well as
            ' a bare 7. A Nothing reply makes `Regex.Match` throw, which the outer catch turns
            ' into an empty collection.
            Dim match As Match = Regex.Match(countResult, "\d+")
            If match.Success Then
                Integer.TryParse(match.Value, elementCount)
            End If

            If elementCount = 0 Then
                DebugLog("未找到元素")
                ' An empty result also resets `LastFoundElements`, so it never holds matches from
                ' an earlier query.
                LastFoundElements = New WebElementCollection(New IWebElement() {}, "")
                Return New WebElementCollection(New IWebElement() {}, "")
            End If

            DebugLog($"找到 {elementCount} 个元素，开始逐个获取...")

            ' 第二步：逐个获取并保存元素
            For i = 0 To Math.Min(elementCount - 1, 99) ' 最多获取100个，避免过多操作
                ' `Math.Min` caps the indexes at 0..99. A count of 250 fetches 100 nodes, and a
                ' count of 3 fetches indexes 0, 1 and 2.
                Try
                    ' 每次执行 JS 脚本只获取单个元素，避免 DevTools 下数据传输问题；没找到时脚本返回 null
                    Dim getElementScript As String = BuildGetElementAtIndexScriptXPath(xpath, i)
                    ' Each index re-evaluates the whole XPath. If the page changes between calls,
                    ' nodes can shift position or vanish, which the `snapshotLength` guard turns
                    ' into null.
                    Dim result As JObject = ExecuteScriptWithResult(getElementScript)

                    If result Is Nothing Then
                        Continue For
                    End If

                    Dim elementData As JToken = result.SelectToken("result.result")
                    If elementData Is Nothing Then
                        DebugLog($"未找到result.result")
                        Continue For
                    End If

                    Dim elementType As JToken = elementData("type")
                    If elementType IsNot Nothing Then
                        Dim typeStr As String = elementType.ToString()
                        ' Null here means the index fell beyond the snapshot taken in this later
                        ' call, so that slot is simply skipped.
                        If typeStr = "undefined" OrElse typeStr = "null" Then
                            ' 元素不存在，这种情况应该不会出现 
                            Continue For
                        End If
                    End If

                    Dim objectId As JToken = elementData("objectId")
                    If objectId Is Nothing Then
                        DebugLog($"未找到objectId")
                        Continue For
                    End If

                    Dim objIdStr As String = objectId.ToString()
                    If String.IsNullOrEmpty(objIdStr) Then
                        DebugLog($"objectId为空")
                        Continue For
                    End If

                    ' 创建单个元素，以其 GetIdOrPath 为选择器
                    Dim element As WebElement = WebElement.WithOwnPath(Me, objIdStr)
                    ' Because skipped indexes add nothing, the final count can be lower than
                    ' `elementCount`.
                    ep.Add(element)

                    DebugLog($"添加元素[{i}]，objectId: {objIdStr}")

                Catch ex As Exception
                    DebugLog($"获取元素[{i}]异常: {ex.Message}")
                End Try
            Next

            DebugLog($"最终找到 {ep.Count} 个元素")

            ' The collection is stored in `LastFoundElements` as well as returned.
            Dim collection As New WebElementCollection(ep.ToArray(), "")
            LastFoundElements = collection
            Return collection

        Catch ex As Exception
            DebugLog($"FindElementsFixedXpath异常: {ex.Message}")
            LastFoundElements = New WebElementCollection(New IWebElement() {}, "")
            Return New WebElementCollection(New IWebElement() {}, "")
        End Try
    End Function

    ''' <summary>
    ''' 将 XPath 和搜索文本组合成一个复合 XPath 查询，在一步内完成文本过滤
    ''' </summary>
    Private Function BuildXpathWithTextSearch(baseSelector As String, searchText As String) As String
        ' XPath 1.0 字符串不能转义引号：按所含引号选择定界符，两种都有时用 concat()
        Dim escapedText As String
        ' The predicate matches an element if any descendant text node contains the text, or its
        ' value attribute does. Each text node is tested on its own, so "Hello World" will not
        ' match `Hello <b>World</b>`. `contains` is case-sensitive.
        If Not searchText.Contains("'") Then
            ' With no apostrophe, single quotes delimit safely: Save becomes 'Save'.
            escapedText = "'" & searchText & "'"
        ElseIf Not searchText.Contains("""") Then
            ' An apostrophe but no double quote uses double quotes: O'Brien becomes "O'Brien".
            escapedText = """" & searchText & """"
        Else
            ' With both kinds of quote, each apostrophe splits the text into pieces joined by
            ' concat. The input It's "x" becomes concat('It',"'",'s "x"').
            escapedText = "concat('" & searchText.Replace("'", "',""'"",'") & "')"
        End If

        ' 组合 XPath：元素节点下后代包含该文本，或 value 属性包含该文本
        ' .// 表示在当前节点的后代中查找
        Return $"({baseSelector})[.//text()[contains(., {escapedText})] or @value[contains(., {escapedText})]]"
    End Function

    ''' <summary>
    ''' 构建 XPath 查找单个元素的脚本（用于初始解析，返回 JS 元素）
    ''' </summary>
    Private Function BuildFindElementScriptXPath(xpath As String) As String
        ' `JsonConvert.ToString` yields a quoted, escaped JS literal, so quotes inside the XPath
        ' cannot break out of the script.
        Dim escapedXpath As String = JsonConvert.ToString(xpath)

        ' The frame is looked up from `top.document` and searched one level deep. Reading a
        ' cross-origin frame's document throws, which the catch turns into null.
        If Not String.IsNullOrEmpty(_currentFrameSelector) Then
            Dim escapedSelector As String = JsonConvert.ToString(_currentFrameSelector)
            Return $"(function(){{
                            try {{
                                var iframe = top.document.querySelector({escapedSelector});
                                if (!iframe || !iframe.contentWindow) return null;
                                var frameDoc = iframe.contentWindow.document;
                                var result = frameDoc.evaluate({escapedXpath}, frameDoc, null, XPathResult.FIRST_ORDERED_NODE_TYPE, null);
                                return result.singleNodeValue || null;
                            }} catch(e) {{
                                console.error('XPath查找错误:', e);
                                return null;
                            }}
                        }})()"
        Else
            ' FIRST_ORDERED_NODE_TYPE gives the first match in document order, matching what index
            ' 0 would return in the multi-element path.
            Return $"(function(){{
                            try {{
                                var result = document.evaluate({escapedXpath}, document, null, XPathResult.FIRST_ORDERED_NODE_TYPE, null);
                                return result.singleNodeValue || null;
                            }} catch(e) {{
                                console.error('XPath查找错误:', e);
                                return null;
                            }}
                        }})()"
        End If
    End Function

    ''' <summary>
    ''' 构建 XPath 查找元素数量的脚本
    ''' </summary>
    Private Function BuildFindElementCountScriptXPath(xpath As String) As String
        ' The count is returned as a string, and '0' is also returned for a missing frame or an
        ' XPath error. Callers cannot tell these apart from having no matches.
        Dim escapedXpath As String = JsonConvert.ToString(xpath)

        ' The frame branch has the same structure as `BuildFindElementScriptXPath`, so the count
        ' and the per-index fetch search the same document.
        If Not String.IsNullOrEmpty(_currentFrameSelector) Then
            Dim escapedSelector As String = JsonConvert.ToString(_currentFrameSelector)
            Return $"(function(){{
                            try {{
                                var iframe = top.document.querySelector({escapedSelector});
                                if (!iframe || !iframe.contentWindow) return '0';
                                var frameDoc = iframe.contentWindow.document;
                                var result = frameDoc.evaluate({escapedXpath}, frameDoc, null, XPathResult.ORDERED_NODE_SNAPSHOT_TYPE, null);
                                return result.snapshotLength.toString();
                            }} catch(e) {{
                                console.error('XPath计数错误:', e);
                                return '0';
                            }}
                        }})()"
        Else
            Return $"(function(){{
                            try {{
                                var result = document.evaluate({escapedXpath}, document, null, XPathResult.ORDERED_NODE_SNAPSHOT_TYPE, null);
                                return result.snapshotLength.toString();
                            }} catch(e) {{
                                console.error('XPath计数错误:', e);
                                return '0';
                            }}
                        }})()"
        End If
    End Function

    ''' <summary>
    ''' 构建获取指定位置元素的脚本，只返回单个对象，不使用数组（返回 JS 元素）
    ''' </summary>
    Private Function BuildGetElementAtIndexScriptXPath(xpath As String, index As Integer) As String
        ' The index is written into the script as a number literal. Each call builds and runs a
        ' fresh snapshot, and only the single node is returned, never an array.
        Dim escapedXpath As String = JsonConvert.ToString(xpath)

        ' Null is returned when the frame is missing, the index is out of range, or evaluation
        ' throws.
        If Not String.IsNullOrEmpty(_currentFrameSelector) Then
            Dim escapedSelector As String = JsonConvert.ToString(_currentFrameSelector)
            Return $"(function(){{
                            try {{
                                var iframe = top.document.querySelector({escapedSelector});
                                if (!iframe || !iframe.contentWindow) return null;
                                var frameDoc = iframe.contentWindow.document;
                                var result = frameDoc.evaluate({escapedXpath}, frameDoc, null, XPathResult.ORDERED_NODE_SNAPSHOT_TYPE, null);
                                if (result.snapshotLength > {index}) {{
                                    return result.snapshotItem({index});
                                }}
                                return null;
                            }} catch(e) {{
                                console.error('获取元素[{index}]错误:', e);
                                return null;
                            }}
                        }})()"
        Else
            Return $"(function(){{
                            try {{
                                var result = document.evaluate({escapedXpath}, document, null, XPathResult.ORDERED_NODE_SNAPSHOT_TYPE, null);
                                if (result.snapshotLength > {index}) {{
                                    return result.snapshotItem({index});
                                }}
                                return null;
                            }} catch(e) {{
                                console.error('获取元素[{index}]错误:', e);
                                return null;
                            }}
                        }})()"
        End If
    End Function

#End Region

#End Region

#Region "分页相关方法"

    ' 构建返回 "总记录数,当前页码,每页条数,总页数,最大每页条数,当前实际条数" 的 JS，用于分页与翻页
    ' 当前实际条数取 tableSelector 匹配的第一个可见表格（无可见时取第一个）tbody 中的行数，不计 no-records-found 行
    ' 所有信息一次执行完成，避免多次往返
    Private Function BuildPageInfoJs(containerSelector As String, tableSelector As String) As String
        ' A Nothing selector becomes the JS literal "", which is falsy. The container and table
        ' lookups are then skipped, and the defaults reach the output.
        Dim cs = JsonConvert.ToString(If(containerSelector, ""))
        Dim ts = JsonConvert.ToString(If(tableSelector, ""))
        ' The total comes from the first pattern that matches `.pagination-info`: the Chinese
        ' total, then "of N records", then any number before the count word. For "Showing 1 to 10
        ' of 53 records" with page size 10, total is 53 and pages is ceil(53/10) = 6. Max is the
        ' largest number among page-size options, or the size itself. Rows are counted in the
        ' tbody of the first table with a non-zero bounding box, or the first candidate if none
        ' has one.
        Return "(function(){try{var c=(" & cs & ")?document.querySelector(" & cs & "):null;var total=0,page=1,size=10,pages=1,max=0;if(c){var info=c.querySelector('.pagination-info');if(info){var tx=info.textContent||'';var m=tx.match(/总共\s*(\d+)\s*条/);if(!m){m=tx.match(/of\s+(\d+)\s+records/i);}if(!m){m=tx.match(/(\d+)\s*条/);}if(m)total=parseInt(m[1],10);}var sizeEl=c.querySelector('.page-size');if(sizeEl){var s=parseInt((sizeEl.textContent||'').replace(/\D/g,''),10);if(!isNaN(s)&&s>0)size=s;}var act=c.querySelector('.page-item.active:not(.page-pre):not(.page-next) a')||c.querySelector('.page-number.active a')||c.querySelector('.pagination li.active a');if(act){var p=parseInt((act.textContent||'').replace(/\D/g,''),10);if(!isNaN(p)&&p>0)page=p;}var opts=c.querySelectorAll('.page-list .dropdown-menu li a,.page-list .dropdown-menu li span,.page-size option');for(var i=0;i<opts.length;i++){var v=parseInt((opts[i].textContent||'').replace(/\D/g,''),10);if(!isNaN(v)&&v>max)max=v;}}if(max===0)max=size;pages=size>0?Math.ceil(total/size):1;if(pages<1)pages=1;if(pages===1&&total>size&&c){var pns=c.querySelectorAll('.page-item:not(.page-pre):not(.page-next):not(.page-first):not(.page-last)');if(pns.length){var lm=(pns[pns.length-1].textContent||'').replace(/\D/g,'');var lp=parseInt(lm,10);if(!isNaN(lp)&&lp>pages)pages=lp;}}var rows=0;var t=null;var cands=(" & ts & ")?document.querySelectorAll(" & ts & "):[];for(var i=0;i<cands.length;i++){var r=cands[i].getBoundingClientRect();if(r.width>0&&r.height>0){t=cands[i];break;}}if(!t&&cands.length)t=cands[0];if(t){var tb=t.querySelector('tbody');if(tb){var trs=tb.querySelectorAll('tr');for(var i=0;i<trs.length;i++){if(!trs[i].classList.contains('no-records-found'))rows++;}}}return total+','+page+','+size+','+pages+','+max+','+rows;}catch(e){return '0,1,10,1,0,0';}})()"
    End Function

    ' 将 "总,当1,每2,总3,最4,实5" 解析为 6 个 Integer，失败保底 0/1/10/1/0/0
    Private Function ReadPageInfo(containerSelector As String, tableSelector As String) As Integer()
        ' A new array is made per call, so filling it in place cannot leak values between calls.
        Dim def = {0, 1, 10, 1, 0, 0}
        Try
            ' 3000 is the timeout for this one script run. A Nothing or empty reply returns the
            ' defaults unchanged.
            Dim s = ExecuteScript(BuildPageInfoJs(containerSelector, tableSelector), Nothing, 3000, False)
            If String.IsNullOrEmpty(s) Then Return def
            Dim p = s.Split(","c)
            ' A well-formed reply looks like "53,2,10,6,50,10". Anything with fewer than six
            ' comma-separated parts is rejected whole.
            If p.Length < 6 Then Return def
            Integer.TryParse(p(0).Trim(), def(0))
            Integer.TryParse(p(1).Trim(), def(1))
            ' A failed `TryParse` writes 0 into its target, so these clamps are what restore page
            ' 1, size 10 and one page after a bad field.
            If def(1) < 1 Then def(1) = 1
            Integer.TryParse(p(2).Trim(), def(2))
            If def(2) < 1 Then def(2) = 10
            Integer.TryParse(p(3).Trim(), def(3))
            If def(3) < 1 Then def(3) = 1
            Integer.TryParse(p(4).Trim(), def(4))
            ' A missing or zero max falls back to the already-parsed page size. With size 20 and
            ' max 0, max becomes 20.
            If def(4) < 1 Then def(4) = def(2)
            ' Row count and total keep 0 on failure, since 0 is a meaningful value for both.
            Integer.TryParse(p(5).Trim(), def(5))
            Return def
        Catch ex As Exception
            DebugLog($"ReadPageInfo 异常: {ex.Message}")
            Return def
        End Try
    End Function

 

    ''' <summary>
    ''' 获取分页信息（兼容普通页面和弹窗页面）
    ''' </summary>
    ''' <param name="containerSelector">分页容器选择器，默认 ".fixed-table-pagination"</param>
    ''' <param name="tableSelector">表格选择器，用于统计当前实际条数，默认 "table[id][style]"</param>
    ''' <returns>数组(6): [0]=总记录数, [1]=当前页码, [2]=每页条数, [3]=总页数, [4]=最大每页条数, [5]=当前实际条数；失败保底 0/1/10/1/0/0</returns>
    Public Function SubPageInfo(Optional containerSelector As String = ".fixed-table-pagination",
                             Optional 返数组_0总记录数1当前页码2每页条数3总页数4最大每页条数5当前实际条数 As String = "",
                             Optional tableSelector As String = "table[id][style]") As Integer() Implements ICDPWebSocket.SubPageInfo
        ' All six numbers come from a single script run. `ReadPageInfo` guarantees a six-element
        ' array, falling back to 0/1/10/1/0/0 on any failure.
        Return ReadPageInfo(containerSelector, tableSelector)
    End Function

#End Region

End Class
End Namespace
