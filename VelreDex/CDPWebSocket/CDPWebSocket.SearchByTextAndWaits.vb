' Locates page elements and waits on page state over a Chrome DevTools Protocol session. The
' text-search methods build a JavaScript function as text, splice JSON-encoded arguments into it
' with String.Format, run it through ExecuteScript, and turn the CSS path or paths it returns into
' .NET strings. Lookups inside a parent element go through Runtime.callFunctionOn. A script
' returns a remote array, and that array's objectId is then indexed one element at a time so each
' node can be wrapped as a WebElement. The waits poll in a loop: WaitForElement resolves its
' selector once and then checks for existence until a deadline, and WaitForNetworkIdle reads the
' shared _inFlightReqs and _lastNetActivityMs state after making sure network monitoring is on.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Linq
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Collections.Generic

Imports SuperSocket.ClientEngine
Imports WebSocket4Net

Namespace CDPWebSocket

    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket


#Region "增加元素定位"

        ''' <summary>
        ''' Returns one CSS path (or bare id) for the element under baseSelector whose text best
        ''' matches searchText, or Nothing when nothing matches, the script yields nothing, or an
        ''' exception occurs.
        ''' </summary>
        Public Function FindSelectorSearchByText(baseSelector As String, searchText As String, Optional returnIdOnly As Boolean = False, Optional 返回searchText对应元素 As String = "") As String Implements ICDPWebSocket.FindSelectorSearchByText
            Try

                ' JsonConvert.ToString produces a quoted, escaped JavaScript string literal, so
                ' quotes or backslashes in the selector or text cannot end the literal inside the
                ' script; for example a"b becomes "a\"b".
                Dim baseJson As String = Newtonsoft.Json.JsonConvert.ToString(baseSelector)
                Dim searchJson As String = Newtonsoft.Json.JsonConvert.ToString(searchText)
                ' Boolean.ToString gives "True"/"False"; lower-casing yields the JavaScript
                ' literals true/false that the script expects as its third argument.
                Dim returnIdJson As String = returnIdOnly.ToString().ToLower()

                ' In the wrapper, {0} takes the whole function text and {1}-{3} take the encoded
                ' arguments. Doubled braces there are literal braces, while the function body
                ' enters as an argument, so its single braces are never read as format items. In
                ' the page, jQuery :contains runs first and each hit is scored on normalized
                ' lowercase text: exact 100, prefix 80, suffix 70, substring 60. The first highest
                ' scorer wins and is used only if it scores 50 or more. Otherwise native passes
                ' try an exact textContent match, then a substring match, then the element's value
                ' or its input/textarea/select descendants' values.
                Dim script As String = String.Format("
            (function() {{
                const func = {0};
                const result = func({1}, {2}, {3});
                return result;
            }})()", "
            function(baseSelector, searchText, returnIdOnly) {
                // 生成选择器路径
                function generatePath(el, idOnly) {
                    if (!el) return null;
                    if (idOnly && el.id) return '#' + el.id;
                
                    const path = [];
                    while (el && el.nodeType === 1) {
                        let selector = el.tagName.toLowerCase();
                    
                        if (el.id) {
                            selector += '#' + el.id;
                            path.unshift(selector);
                            break;
                        }
                    
                        let sibling = el;
                        let sameTagCount = 1;
                        while (sibling = sibling.previousElementSibling) {
                            if (sibling.tagName === el.tagName) sameTagCount++;
                        }
                    
                        if (sameTagCount > 1) selector += ':nth-of-type(' + sameTagCount + ')';
                        path.unshift(selector);
                        el = el.parentElement;
                    }
                    return path.join(' > ');
                }
            
                // 文本规范化
                function normalizeText(text) {
                    return (text || '').toString()
                        .replace(/[\s\u00A0]+/g, ' ')
                        .trim()
                        .toLowerCase();
                }
            
                try {
                    const normalizedSearchText = normalizeText(searchText);
                
                    // 方法1：优先使用jQuery :contains
                    if (window.jQuery) {
                        try {
                            // 转义特殊字符
                            const escapedText = searchText.replace(/[\\'""]/g, '\\$&');
                            const selector = baseSelector + ':contains(\""' + escapedText + '\"")';
                            const $result = $(selector);
                        
                            if ($result.length > 0) {
                                // 选择最匹配的
                                let bestMatch = $result[0];
                                let bestScore = 0;
                            
                                $result.each(function() {
                                    const text = normalizeText($(this).text());
                                    const searchText = normalizedSearchText;
                                    let score = 0;
                                
                                    if (text === searchText) score = 100;
                                    else if (text.startsWith(searchText)) score = 80;
                                    else if (text.endsWith(searchText)) score = 70;
                                    else if (text.includes(searchText)) score = 60;
                                
                                    if (score > bestScore) {
                                        bestScore = score;
                                        bestMatch = this;
                                    }
                                });
                            
                                if (bestScore >= 50) {
                                    return generatePath(bestMatch, returnIdOnly);
                                }
                            }
                        } catch (e) {
                            console.warn('jQuery failed:', e);
                        }
                    }
                
                    // 方法2：原生实现
                    const elements = document.querySelectorAll(baseSelector);
                
                    // 精确匹配
                    for (let i = 0; i < elements.length; i++) {
                        const el = elements[i];
                        const text = normalizeText(el.textContent);
                    
                        if (text === normalizedSearchText) {
                            return generatePath(el, returnIdOnly);
                        }
                    }
                
                    // 包含匹配
                    for (let i = 0; i < elements.length; i++) {
                        const el = elements[i];
                        const text = normalizeText(el.textContent);
                    
                        if (text.includes(normalizedSearchText)) {
                            return generatePath(el, returnIdOnly);
                        }
                    }
                
                    // 检查表单值
                    for (let i = 0; i < elements.length; i++) {
                        const el = elements[i];
                    
                        if (el.value !== undefined && el.value !== null) {
                            const value = normalizeText(el.value);
                            if (value.includes(normalizedSearchText)) {
                                return generatePath(el, returnIdOnly);
                            }
                        }
                    
                        // 检查后代
                        const inputs = el.querySelectorAll('input,textarea,select');
                        for (let j = 0; j < inputs.length; j++) {
                            if (inputs[j].value) {
                                const value = normalizeText(inputs[j].value);
                                if (value.includes(normalizedSearchText)) {
                                    return generatePath(el, returnIdOnly);
                                }
                            }
                        }
                    }
                
                    return null;
                
                } catch (error) {
                    console.error('Error:', error);
                    return null;
                }
            }", baseJson, searchJson, returnIdJson)

                ' generatePath walks up from the match. It adds tag:nth-of-type(n) when earlier
                ' siblings share the tag and stops at the first ancestor with an id, so the second
                ' li under div#menu > ul gives "div#menu > ul > li:nth-of-type(2)". A JavaScript
                ' null and an empty string both count as no match below.
                Dim jsResult As Object = ExecuteScript(script, Nothing, 15000, False)
                If jsResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(jsResult.ToString()) Then
                    Dim selector As String = jsResult.ToString()
                    ' With returnIdOnly the script yields '#id' only when the matched element
                    ' itself has an id, and stripping '#' gives the bare id ("#submit" becomes
                    ' "submit"). An element without an id still returns a full path unchanged, so
                    ' the result is not guaranteed to be an id.
                    If returnIdOnly AndAlso selector.StartsWith("#") Then
                        selector = selector.Substring(1)
                    End If
                    Return selector
                End If

            Catch ex As Exception
                ' The exception is only written to the console and the method falls through to
                ' return Nothing, the same value as "not found".
                Console.WriteLine("执行脚本时出错: " & ex.Message)
            End Try
            ' Reached on no match, a blank script result, or an exception.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every matching CSS path (or bare id) rather than one best match, optionally
        ''' capped by maxResults, and never returns Nothing.
        ''' </summary>
        Public Function FindSelectorsSearchByText(baseSelector As String, searchText As String, Optional returnIdOnly As Boolean = False, Optional maxResults As Integer = 0, Optional 返回searchText对应元素 As String = "") As String() Implements ICDPWebSocket.FindSelectorsSearchByText
            ' A blank base selector returns an empty array without running any script.
            If String.IsNullOrWhiteSpace(baseSelector) Then Return New String() {}

            ' 空/纯空白 searchText：仅匹配 baseSelector，不叠加文本过滤
            Dim searchJson As String = Newtonsoft.Json.JsonConvert.ToString(If(String.IsNullOrWhiteSpace(searchText), "*", searchText))
            ' A literal searchText of "*" reaches the script the same way a blank one does, so it
            ' also takes the match-all branch.
            Try
                Dim baseJson As String = Newtonsoft.Json.JsonConvert.ToString(baseSelector)
                Dim returnIdJson As String = returnIdOnly.ToString().ToLower()

                ' Matches collect in a list guarded by a Set, so an element found both by jQuery
                ' and by the native pass appears once. jQuery hits come first in jQuery's order,
                ' and native additions follow in document order. The native pass accepts a
                ' substring of textContent or of the element's own value, with no scoring and no
                ' descendant-input scan. Because textContent includes descendants, an ancestor
                ' matching baseSelector is listed alongside the element that holds the text. Paths
                ' are joined with '\n', and any script exception returns ''.
                Dim script As String = String.Format("
                            (function() {{
                                const func = {0};
                                const result = func({1}, {2}, {3});
                                return result;
                            }})()", "
                        function(baseSelector, searchText, returnIdOnly) {
                            // 生成选择器路径
                            function generatePath(el, idOnly) {
                                if (!el) return null;
                                if (idOnly && el.id) return '#' + el.id;
        
                                const path = [];
                                while (el && el.nodeType === 1) {
                                    let selector = el.tagName.toLowerCase();
            
                                    if (el.id) {
                                        selector += '#' + el.id;
                                        path.unshift(selector);
                                        break;
                                    }
            
                                    let sibling = el;
                                    let sameTagCount = 1;
                                    while (sibling = sibling.previousElementSibling) {
                                        if (sibling.tagName === el.tagName) sameTagCount++;
                                    }
            
                                    if (sameTagCount > 1) selector += ':nth-of-type(' + sameTagCount + ')';
                                    path.unshift(selector);
                                    el = el.parentElement;
                                }
                                return path.join(' > ');
                            }
    
                            // 文本规范化
                            function normalizeText(text) {
                                return (text || '').toString()
                                    .replace(/[\s\u00A0]+/g, ' ')
                                    .trim()
                                    .toLowerCase();
                            }
    
                            try {
                                const normalizedSearchText = normalizeText(searchText);
                                const matchedElements = [];
                                const seen = new Set();
        
                                // 空文本分支：返回所有匹配元素
                                if (searchText === '*') {
                                    const elements = document.querySelectorAll(baseSelector);
                                    elements.forEach(el => {
                                        if (!seen.has(el)) {
                                            seen.add(el);
                                            matchedElements.push(el);
                                        }
                                    });
                                } else {
                                    // 方法1：优先使用jQuery :contains（直接匹配元素自身）
                                    if (window.jQuery) {
                                        try {
                                            const escapedText = searchText.replace(/[\\'""]/g, '\\$&');
                                            // 关键修复：移除 *，直接匹配 baseSelector 自身
                                            const selector = baseSelector + ':contains(\""' + escapedText + '\"")';
                                            const $results = $(selector);
                    
                                            $results.each(function() {
                                                if (!seen.has(this)) {
                                                    seen.add(this);
                                                    matchedElements.push(this);
                                                }
                                            });
                                        } catch (e) {
                                            console.warn('jQuery :contains failed:', e);
                                        }
                                    }
            
                                    // 方法2：原生实现 - 直接检查元素自身
                                    const elements = document.querySelectorAll(baseSelector);
                                    elements.forEach(el => {
                                        if (seen.has(el)) return;
                
                                        // 检查元素自身的文本内容
                                        const text = normalizeText(el.textContent);
                                        if (text.includes(normalizedSearchText)) {
                                            seen.add(el);
                                            matchedElements.push(el);
                                            return;
                                        }
                
                                        // 检查表单元素的value
                                        if (el.value !== undefined && el.value !== null) {
                                            const value = normalizeText(el.value);
                                            if (value.includes(normalizedSearchText)) {
                                                seen.add(el);
                                                matchedElements.push(el);
                                                return;
                                            }
                                        }
                                    });
                                }
        
                                // 生成选择器数组
                                const selectors = [];
                                matchedElements.forEach(el => {
                                    const selector = generatePath(el, returnIdOnly);
                                    if (selector) selectors.push(selector);
                                });
        
                                return selectors.join('\n');
        
                            } catch (error) {
                                console.error('Error:', error);
                                return '';
                            }
                        }", baseJson, searchJson, returnIdJson)

                ' Under Option Strict Off the script result converts implicitly to String, and a
                ' Nothing result stays Nothing, so it lands in the empty-result path below.
                Dim jsResult As String = ExecuteScript(script, Nothing, 15000, False)

                Dim results As New List(Of String)
                If Not String.IsNullOrEmpty(jsResult) Then
                    ' Splitting on both CR and LF with RemoveEmptyEntries handles either newline
                    ' form, e.g. "a\r\nb" gives ["a", "b"] with no blank entry between.
                    results = jsResult.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()

                    If returnIdOnly Then
                        ' Only bare-id entries start with '#'; full paths always begin with a tag
                        ' name, so they pass through untouched.
                        results = results.Select(Function(s) If(s.StartsWith("#"), s.Substring(1), s)).ToList()
                    End If

                    If maxResults > 0 Then
                        ' A maxResults of 0 or below means no limit. The cap is applied after the
                        ' whole page has been searched, so it does not shorten the script's work.
                        results = results.Take(maxResults).ToList()
                    End If
                End If

                Return results.ToArray()

            Catch ex As Exception
                ' Errors yield an empty array, matching the blank-selector case, so callers can
                ' test Length instead of checking for Nothing.
                Console.WriteLine($"执行脚本时出错: {ex.Message}")
                Return New String() {}
            End Try
        End Function
#End Region


#Region "公共方法定位"

        ''' <summary>
        ''' 构建查找单个元素的脚本（自动判断jQuery/原生）
        ''' </summary>
        ''' <param name="selector">选择器字符串</param>
        Private Function BuildFindElementScript(selector As String) As String
            ' Classification only chooses which lookup form is emitted; the selector is
            ' JSON-encoded in both forms, so quotes in it cannot end the script's string literal.
            Dim isJQuery = IsJQuerySelector(selector)
            Dim selectorJson = JsonConvert.ToString(selector)
            Dim script As String

            ' When $ is not defined on the page, the jQuery branch falls back to querySelector and
            ' returns null if the selector is not valid CSS. Both branches return the DOM node
            ' itself, which only a by-reference result can carry.
            If isJQuery Then
                ' jQuery选择器：使用jQuery的方式查找第一个元素
                script = $"(function(){{
                        if (typeof $ !== 'undefined') {{
                            var $element = $({selectorJson});
                            return $element.length > 0 ? $element[0] : null;
                        }}
                        try {{ return document.querySelector({selectorJson}); }} catch (e) {{ return null; }}
                    }})()"
            Else
                ' CSS选择器：使用原生方法
                script = $"(function(){{
                        return document.querySelector({selectorJson});
                    }})()"
            End If

            ' The script is an expression-style immediately invoked function with no leading
            ' 'return'. That suits whole-script evaluation, not the function-body wrapping that
            ' ExecuteScriptOnElementAndGetId applies.
            Return script
        End Function

        ''' <summary>
        ''' 构建查找元素数量的脚本（自动判断jQuery/原生）
        ''' </summary>
        Private Function BuildFindElementCountScript(selector As String) As String
            ' Builds a script whose result is a status sentence rather than a number: three
            ' matches in the main document read '主文档中找到 3 个元素', and failures return other
            ' sentences instead of throwing.
            Dim isJQuery = IsJQuerySelector(selector)
            Dim selectorJson = JsonConvert.ToString(selector)

            ' When a frame is selected, the iframe is found through top.document, so
            ' _currentFrameSelector is resolved against the top-level page no matter which frame
            ' the script runs in.
            If Not String.IsNullOrEmpty(_currentFrameSelector) Then
                Dim iframeJson = JsonConvert.ToString(_currentFrameSelector)

                ' The in-frame jQuery form uses the frame's own $ and, when that frame lacks
                ' jQuery, reports it instead of falling back to querySelectorAll. Access blocked
                ' by the same-origin policy throws and ends in the catch branch's '错误: ' message.
                If isJQuery Then
                    ' jQuery多元素查找（框架内）
                    Return $"(function(){{
                try {{
                    var iframe = top.document.querySelector({iframeJson});
                    if (!iframe || !iframe.contentWindow) return '框架不可用';
                    var frame = iframe.contentWindow;
                    if (typeof frame.$ !== 'undefined') {{
                        var count = frame.$({selectorJson}).length;
                        return '框架内找到 ' + count + ' 个元素';
                    }} else {{
                        return '框架内jQuery不可用';
                    }}
                }} catch(e) {{
                    return '错误: ' + e.message;
                }}
            }})()"
                Else
                    ' 原生多元素查找（框架内）
                    Return $"(function(){{
                try {{
                    var iframe = top.document.querySelector({iframeJson});
                    if (!iframe || !iframe.contentWindow) return '框架不可用';
                    var count = iframe.contentWindow.document.querySelectorAll({selectorJson}).length;
                    return '框架内找到 ' + count + ' 个元素';
                }} catch(e) {{
                    return '错误: ' + e.message;
                }}
            }})()"
                End If
            Else
                ' Unlike BuildFindElementScript, the main-document jQuery form has no
                ' querySelectorAll fallback when $ is undefined.
                If isJQuery Then
                    ' jQuery多元素查找（主文档）
                    Return $"(function(){{
                try {{
                    if (typeof $ !== 'undefined') {{
                        var count = $({selectorJson}).length;
                        return '主文档中找到 ' + count + ' 个元素';
                    }} else {{
                        return '主文档jQuery不可用';
                    }}
                }} catch(e) {{
                    return '错误: ' + e.message;
                }}
            }})()"
                Else
                    ' 原生多元素查找（主文档）
                    Return $"(function(){{
                try {{
                    var count = document.querySelectorAll({selectorJson}).length;
                    return '主文档中找到 ' + count + ' 个元素';
                }} catch(e) {{
                    return '错误: ' + e.message;
                }}
            }})()"
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns the first element matching selector under parent, or searches the whole document
        ''' when parent is Nothing; Nothing means not found or failed.
        ''' </summary>
        Public Function FindElementOnElement(ByVal parent As WebElement, selector As String) As IWebElement
            Try
                ' 如果parent为Nothing，在整个文档中查找
                If parent Is Nothing Then
                    ' The document-wide fallback delegates to FindElementByCss; only the selector
                    ' comes from the caller, and the remaining arguments are passed as the
                    ' literals shown.
                    Return FindElementByCss(selector, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                End If

                ' 在指定父元素内查找子元素
                Dim elements = FindElementsOnElement(parent, selector)
                ' Both a Nothing and an empty array from FindElementsOnElement map to Nothing.
                If elements Is Nothing OrElse elements.Count = 0 Then
                    Return Nothing
                End If

                ' Index 0 is the first match in querySelectorAll order, which is document order
                ' beneath the parent.
                Return elements(0)

            Catch ex As Exception
                ' Exceptions are logged and mapped to Nothing, so callers cannot tell a failure
                ' from an absent element.
                DebugLog($"FindElementOnElement异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 判断选择器是否为jQuery选择器
        ''' </summary>
        ''' <param name="selector">选择器字符串</param>
        ''' <returns>True如果是jQuery选择器，False如果是CSS选择器</returns>
        Function IsJQuerySelector(selector As String) As Boolean Implements ICDPWebSocket.IsJQuerySelector
            ' Null or empty input counts as plain CSS.
            If String.IsNullOrEmpty(selector) Then Return False

            ' jQuery特有的选择器模式
            Dim jqueryPatterns As String() = {
                "^\$",              ' 以$开头
                ":has\(",           ' :has()选择器
                ":contains\(",      ' :contains()选择器
                ":first$",          ' :first伪类
                ":last$",           ' :last伪类
                ":eq\(",            ' :eq()选择器
                ":gt\(",            ' :gt()选择器
                ":lt\(",            ' :lt()选择器
                ":even$",           ' :even伪类
                ":odd$",            ' :odd伪类
                ":not\(",           ' :not()选择器
                ":input$",          ' :input伪类
                ":text$",           ' :text伪类
                ":password$",       ' :password伪类
                ":radio$",          ' :radio伪类
                ":checkbox$",       ' :checkbox伪类
                ":submit$",         ' :submit伪类
                ":image$",          ' :image伪类
                ":reset$",          ' :reset伪类
                ":button$",         ' :button伪类
                ":file$",           ' :file伪类
                ":hidden$",         ' :hidden伪类
                ":visible$",        ' :visible伪类
                ":checked$",        ' :checked伪类
                ":selected$",       ' :selected伪类
                ":disabled$",       ' :disabled伪类
                ":enabled$",        ' :enabled伪类
                "\[.*\~.*\]",       ' [attr~=value]属性包含
                "\[.*\|.*\]",       ' [attr|=value]属性开头
                "\[.*\^.*\]",       ' [attr^=value]属性以...开头
                "\[.*\$.*\]",       ' [attr$=value]属性以...结尾
                "\[.*\*.*\]"        ' [attr*=value]属性包含
            }

            ' 检查是否包含jQuery特有模式
            For Each pattern In jqueryPatterns
                ' Patterns are tried in order and the first hit decides. Those ending in $ match
                ' only when the pseudo-class ends the selector, so "input:checked" is True but
                ' "input:checked + label" is not caught by that pattern. The bracket patterns fire
                ' on any ~, |, ^, $ or * inside brackets, so "a[href^='x']" is classed as jQuery.
                If Regex.IsMatch(selector, pattern) Then
                    Return True
                End If
            Next

            ' 检查逗号分隔的多个选择器（CSS也支持逗号，但jQuery更常用）
            If selector.Contains(",") AndAlso selector.Split(","c).Length > 1 Then
                ' Any comma makes the selector count as jQuery, e.g. "h1, h2" returns True.
                Return True
            End If

            ' 其余情况认为是CSS选择器
            Return False
        End Function

        ''' <summary>
        ''' 在父元素上下文中查找所有匹配的子元素
        ''' </summary>
        ''' <param name="parent">父元素</param>
        ''' <param name="selector">子元素选择器</param>
        ''' <returns>子元素数组</returns>
        Friend Function FindElementsOnElement(ByVal parent As WebElement, selector As String) As IWebElement()
            ' Returns an empty array, never Nothing, when there is no match or an error.
            Try
                ' 如果parent为Nothing，使用FindElementsFixed在整个文档中查找
                If parent Is Nothing Then
                    Dim rootCollection = FindElementsFixed(selector)
                    ' The array is sized Count - 1; with Count 0 this declares rootResult(-1), a
                    ' zero-length array, so an empty collection returns an empty result.
                    Dim rootResult(rootCollection.Count - 1) As IWebElement
                    For i = 0 To rootCollection.Count - 1
                        rootResult(i) = rootCollection(i, "")
                    Next
                    Return rootResult
                End If

                ' 在父元素上下文中查找子元素
                ' 策略：使用父元素作为根节点进行相对查询

                DebugLog($"在父元素上查找多个子元素: {selector}")

                ' 构建相对查询脚本，使用 .querySelectorAll()
                Dim selectorJson = JsonConvert.ToString(selector)
                ' The text starts with 'return' because ExecuteScriptOnElementAndGetId wraps it as
                ' a function body and runs it with the parent object as 'this'; .call(this) hands
                ' that parent on to the inner function. The loop stops at 1000 elements, which is
                ' the same bound GetElementsFromArray uses.
                Dim resultScript As String = $"return (function(){{
                                        var elements = this.querySelectorAll({selectorJson});
                                        var result = [];
                                        for (var i = 0; i < elements.length && i < 1000; i++) {{
                                            result.push(elements[i]);
                                        }}
                                        return result;
                                    }}).call(this)"

                ' 执行查询获取数组
                Dim resultObjId As String = ExecuteScriptOnElementAndGetId(parent._remoteObjId, resultScript)

                ' An empty id means no remote array came back, either because the call failed or
                ' because the result was not an object, so no children are returned.
                If String.IsNullOrEmpty(resultObjId) Then
                    DebugLog("未找到子元素数组")
                    Return New IWebElement() {}
                End If

                DebugLog($"找到子元素数组，objectId: {resultObjId}")

                ' 从数组获取每个元素
                Return GetElementsFromArray(resultObjId, selector)

            Catch ex As Exception
                DebugLog($"在元素上查找多个子元素异常: {ex.Message}")
                Return New IWebElement() {}
            End Try
        End Function

        ''' <summary>
        ''' 从数组对象中提取所有元素
        ''' </summary>
        ''' <param name="arrayObjId">数组的objectId</param>
        ''' <param name="selector">原始选择器（用于创建WebElement）</param>
        ''' <returns>元素数组</returns>
        Private Function GetElementsFromArray(arrayObjId As String, selector As String) As IWebElement()
            ' Each element costs its own Runtime.callFunctionOn round trip, so N matches take N +
            ' 1 commands here (length plus one per index).
            Try
                Dim elements As New List(Of IWebElement)

                ' 获取数组长度
                Dim lengthScript As String = "return (function(){
                                        return this.length;
                                    }).call(this)"
                ' The length is read as text, and a reply that cannot be parsed leaves length at
                ' 0, which returns an empty array.
                Dim lengthStr As String = ExecuteScriptOnElement(arrayObjId, lengthScript)
                Dim length As Integer = 0
                Integer.TryParse(lengthStr, length)

                DebugLog($"数组长度: {length}")

                If length = 0 Then
                    Return elements.ToArray()
                End If

                ' 获取每个元素的objectId
                For i As Integer = 0 To Math.Min(length - 1, 999)
                    ' The upper bound of 999 matches the script-side limit of 1000 pushed
                    ' elements.
                    Dim indexScript As String = $"return (function(){{
                                                return this[{i}];
                                            }}).call(this)"
                    Dim elementObjId As String = ExecuteScriptOnElementAndGetId(arrayObjId, indexScript)

                    ' Indices without an objectId are skipped, so the result can be shorter than
                    ' the reported length.
                    If Not String.IsNullOrEmpty(elementObjId) Then
                        ' Every wrapped element keeps the original selector, not a path unique to
                        ' that element.
                        elements.Add(New WebElement(Me, elementObjId, selector))
                    End If
                Next

                DebugLog($"从数组提取到 {elements.Count} 个元素")
                Return elements.ToArray()

            Catch ex As Exception
                DebugLog($"从数组获取元素异常: {ex.Message}")
                Return New IWebElement() {}
            End Try
        End Function

        ''' <summary>
        ''' 从API返回结果中提取WebElement
        ''' </summary>
        ''' <param name="resultJson">Runtime.callFunctionOn的返回结果</param>
        ''' <param name="selector">选择器（可选）</param>
        ''' <returns>WebElement对象，失败返回Nothing</returns>
        Private Function ExtractWebElementFromResult(resultJson As JObject, Optional selector As String = Nothing) As IWebElement
            ' Expects a command reply shaped like {result: {result: {type, objectId}}}, so it
            ' reads the RemoteObject nested under the reply's result wrapper.
            Try
                If resultJson Is Nothing Then Return Nothing

                ' 检查result存在
                Dim resultToken = resultJson.SelectToken("result.result")
                If resultToken Is Nothing Then
                    DebugLog("未找到result.result")
                    Return Nothing
                End If

                ' 检查type
                Dim typeToken = resultToken("type")
                If typeToken Is Nothing Then
                    DebugLog("未找到type")
                    Return Nothing
                End If

                Dim elementType As String = typeToken.ToString()
                ' Primitive results carry a value but no objectId, so any that get past this type
                ' check stop at the objectId check below.
                If elementType = "undefined" Or elementType = "null" Then
                    DebugLog("元素未找到，返回undefined或null")
                    Return Nothing
                End If

                ' 获取objectId
                Dim objectIdToken = resultToken("objectId")
                If objectIdToken Is Nothing Then
                    DebugLog("未找到objectId")
                    Return Nothing
                End If

                Dim objectId As String = objectIdToken.ToString()
                If String.IsNullOrEmpty(objectId) Then
                    DebugLog("objectId为空")
                    Return Nothing
                End If

                DebugLog($"找到元素，objectId: {objectId}")
                ' The selector may be Nothing when the caller passed none.
                Return New WebElement(Me, objectId, selector)

            Catch ex As Exception
                DebugLog($"提取WebElement异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 在指定元素上下文中执行脚本并获取结果的objectId
        ''' </summary>
        ''' <param name="elementObjId">元素的objectId</param>
        ''' <param name="script">要执行的脚本</param>
        ''' <returns>新创建对象的objectId，失败返回空字符串</returns>
        Friend Function ExecuteScriptOnElementAndGetId(elementObjId As String, script As String) As String
            Try
                ' An empty id logs the same warning as a failed call, so both cases look identical
                ' in the log.
                If String.IsNullOrEmpty(elementObjId) Then
                    DebugLog("[WARN:ExecuteScriptOnElementAndGetId] 执行失败，返回空字符串")
                    Return ""
                End If

                ' 使用Runtime.callFunctionOn在元素上下文中执行
                Dim command As New JObject() From {
                    {"objectId", elementObjId},
                    {"functionDeclaration", $"function(){{ {script} }}"},
                    {"returnByValue", False}
                }

                ' returnByValue False makes CDP return a remote reference with an objectId instead
                ' of a serialized copy, which is what DOM nodes and arrays need here. The script
                ' is inserted as a function body and called on the object named by objectId, so it
                ' must contain its own 'return' and can use 'this'.
                Dim result = SendCommandSync("Runtime.callFunctionOn", command, CALLFUNCTION_TIMEOUT_MS)
                ' A Nothing reply (failure or no answer within CALLFUNCTION_TIMEOUT_MS) becomes an
                ' empty string, the same as a missing id.
                If result Is Nothing Then
                    DebugLog("[WARN:ExecuteScriptOnElementAndGetId] 执行失败，返回空字符串")
                    Return ""
                End If

                ' 从结果中提取objectId
                Return ExtractObjectIdFromResult(result)

            Catch ex As Exception
                DebugLog($"在元素上执行脚本并获取ID异常: {ex.Message}")
                Return ""
            End Try
        End Function

#End Region




#Region "旺表单"

        ''' <summary>
        ''' 等待元素出现
        ''' </summary>
        Public Function WaitForElement(baseSelector As String, Optional timeoutSeconds As Single = 10.0, Optional searchText As String = "", Optional preSleepMs As Integer = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63_1 As String = "") As Boolean Implements ICDPWebSocket.WaitForElement
            ' Returns True once the resolved selector matches an element before the deadline, and
            ' False on timeout, unresolvable input or exception.
            Try
                ' The pre-sleep happens before the selector is resolved, so it delays resolution
                ' as well as polling.
                If preSleepMs > 0 Then System.Threading.Thread.Sleep(preSleepMs)
                ' The selector is resolved once from baseSelector, searchText, mode and multi, and
                ' the same resolved string is then polled; an empty result means nothing could be
                ' built, and the method fails immediately.
                Dim baseSelectorr = GetDefaultSelector(baseSelector, searchText, -1, 1, 2, "", mode, multi, "")
                If baseSelectorr = "" Then Return False
                ' _pubInfo is a shared field holding the last resolved selector, and every call
                ' overwrites it.
                _pubInfo = baseSelectorr


                Dim sw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()

                ' The deadline is timeoutSeconds * 1000 ms, so 10 gives 10000. A value of 0 or
                ' below skips the loop and returns False without a single check.
                While sw.ElapsedMilliseconds < (timeoutSeconds * 1000)
                    ' An exception from the existence check is caught below and ends the wait with
                    ' False rather than continuing to poll.
                    If ElementExistsForEle(baseSelectorr, "") Then
                        Return True
                    End If

                    ' 前1秒：50ms轮询；之后：200ms轮询
                    System.Threading.Thread.Sleep(If(sw.ElapsedMilliseconds < 1000, 50, 200))
                End While

                ' Reached only after the deadline passes with no match.
                Return False
            Catch ex As Exception
                DebugLog($"WaitForElement异常: {ex.Message}")
                Return False
            End Try
        End Function

#Region "等页面"
        ''' <summary>
        ''' Blocking form of the scene wait: ParseSceneParameter turns scene, enum or string, into a
        ''' ws value, then WaitAsyncInternal runs with the other arguments.
        ''' </summary>
        Function WaitAsync(scene As Object, Optional arg As String = "", Optional timeoutSeconds As Single = 30,
                   Optional preSleepMs As Integer = 200, Optional pollIntervalMs As Integer = 200,
                   Optional Reconnect As Boolean = False, Optional scene即ws枚举值等待场景 As String = "") As Boolean Implements ICDPWebSocket.WaitAsync
            ' 解析场景参数（支持枚举或字符串）
            Dim sceneEnum As ws = ParseSceneParameter(scene)
            ' .Result blocks the calling thread until the task finishes, and an exception from the
            ' task surfaces wrapped in an AggregateException, which this method does not catch.
            Return Me.WaitAsyncInternal(sceneEnum, arg, timeoutSeconds, preSleepMs, pollIntervalMs, Reconnect).Result
        End Function
#End Region

#End Region

#Region "网络空闲等待 + 网速模拟"

        ''' <summary>
        ''' 等页面静默: Fetch/XHR 在途=0 且 距最后一次网络活动 >= idleTimeMS 即视为加载完成
        ''' </summary>
        Public Function WaitForNetworkIdle(Optional timeoutSeconds As Single = 30.0, Optional idleTimeMS As Integer = 300, Optional preSleepMs As Integer = 100) As Boolean Implements ICDPWebSocket.WaitForNetworkIdle
            ' Returns True on idle, and False on timeout, disconnection, a long-stalled request
            ' count or exception.
            Try
                ' A non-positive timeout returns False before network monitoring is touched.
                If timeoutSeconds <= 0 Then Return False
                If idleTimeMS < 100 Then idleTimeMS = 100 ' 静默阈值下限100ms，避免过早判定

                ' Fractional seconds carry over, e.g. 2.5 gives 2500 ms.
                Dim timeoutMs As Long = CLng(timeoutSeconds * 1000)

                ' 确保网络监控已启用（幂等），使 _inFlightReqs / _lastNetActivityMs 生效
                If Not _networkDomainEnabledForSession Then EnsureNetworkMonitoring()

                ' The pre-sleep comes after monitoring is enabled, so requests that start during
                ' the sleep are already counted.
                If preSleepMs > 0 Then Thread.Sleep(preSleepMs)

                Dim sw As Stopwatch = Stopwatch.StartNew()
                Dim lastInflightCount As Integer = -1 ' 用于检测请求数是否在进展
                Dim lastInflightChangeMs As Long = 0L ' 在途数量最后一次变化时间
                While True
                    ' 连接检查：已断开的会话直接失败，以免空转
                    If Not IsConnected("") Then
                        ' The connection is checked on every poll, so a dropped session fails
                        ' within about one 50 ms cycle rather than at the timeout.
                        DebugLog("WaitForNetworkIdle: 连接已断开，判定失败")
                        Return False
                    End If

                    ' 1) 清理超过2分钟的僵尸在途请求，避免 Idle 永远不发生
                    PurgeStaleInFlight(120000)

                    ' 2) 在途计数 & 最后活动间隔（均读自事件推送，无 CDP 轮询）
                    Dim inflightCount As Integer = _inFlightReqs.Count ' ConcurrentDictionary 为实时精确值
                    ' The subtraction is meaningful only while _lastNetActivityMs holds a reading
                    ' of the same _netClock.
                    Dim nowMs As Long = _netClock.ElapsedMilliseconds
                    ' CompareExchange(x, 0, 0) is an atomic 64-bit read: it writes 0 only when the
                    ' value is already 0, so the stored value never changes, and a concurrent
                    ' writer cannot produce a torn Long.
                    Dim sinceLastMs As Long = nowMs - System.Threading.Interlocked.CompareExchange(_lastNetActivityMs, 0L, 0L)

                    ' 3) 判定空闲
                    If inflightCount = 0 AndAlso sinceLastMs >= idleTimeMS Then
                        ' Both conditions must hold. With idleTimeMS 300, zero requests in flight
                        ' and 250 ms since the last activity keeps polling, and the first poll at
                        ' 300 ms or later returns True.
                        Return True
                    End If

                    ' 4) 长时间挂起的在途请求视为失败: 在途数连续且不变化超过60秒
                    If inflightCount <> lastInflightCount Then
                        ' lastInflightCount starts at -1, so the first poll always lands here and
                        ' starts the stall timer at the current time.
                        lastInflightCount = inflightCount
                        lastInflightChangeMs = nowMs
                    ElseIf inflightCount > 0 AndAlso (nowMs - lastInflightChangeMs) > 60000 Then
                        ' A count that stays unchanged and above zero for more than 60 s fails
                        ' even when timeoutSeconds is longer; any change, such as 2 to 3 to 2,
                        ' restarts the 60 s.
                        DebugLog($"WaitForNetworkIdle: {inflightCount} 个在途请求挂起超60秒")
                        Return False
                    End If

                    ' 5) 总超时
                    If sw.ElapsedMilliseconds >= timeoutMs Then
                        ' The timeout is checked after the idle test, so an idle state seen on the
                        ' final poll still wins.
                        DebugLog($"WaitForNetworkIdle: 超时({timeoutSeconds}s)，在途={inflightCount}，静默={sinceLastMs}ms")
                        Return False
                    End If

                    ' The 50 ms poll means idle is recognized up to about 50 ms after it begins.
                    Thread.Sleep(50) ' 轻量轮询
                End While

            Catch ex As Exception
                DebugLog($"WaitForNetworkIdle 异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 模拟网速
        ''' </summary>
        Public Function NetEmulateLatency(latencyMs As Integer) As Boolean
            ' Applies the given latency to the session with throughput left unthrottled, and the
            ' setting stays in force until another emulateNetworkConditions call changes it.
            Try
                ' offline=False 表示网络在线；吞吐 -1 表示不限制
                Dim cond As New JObject() From {
                    {"offline", False},
                    {"latency", latencyMs},
                    {"downloadThroughput", -1},
                    {"uploadThroughput", -1}
                }
                ' The reply is not inspected; only an exception counts as failure.
                SendCommandSync("Network.emulateNetworkConditions", cond, 3000)
                DebugLog($"[INFO:NetEmulateLatency] latency={latencyMs}ms")
                ' True means the command went out without an exception, not that the browser
                ' accepted the setting.
                Return True
            Catch ex As Exception
                DebugLog($"[WARN:NetEmulateLatency] {ex.Message}")
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace
