' Finds elements in the page of a browser session driven over the DevTools protocol, by building
' JavaScript strings, running them in the page and turning what they return into .NET objects.
' GetAllElementsInfo gets a JSON string of element descriptions and copies it into COM list and
' dictionary objects. FindElementsFixedInternal instead takes a remote array handle, lists its
' indexed entries with Runtime.getProperties and wraps each element's objectId in a WebElement.
' The FindTextFor* and FindElement(s)ByName methods hand fixed argument sets to FindElementByCss
' or FindElementsByCss. FindSelector(s)BaseByText return CSS path strings. _pubInfo and
' LastFoundElements hold the latest selector and collection for other members of the class.
Imports System.IO
Imports System.Net.Http
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SuperSocket.ClientEngine
Imports WebSocket4Net
Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' Walks querySelectorAll matches in document order and keeps at most maxElements of them. When
    ''' includeHidden is False, skipped hidden elements do not count toward the limit: with 800
    ''' matches of which 300 are hidden, all 500 visible ones are kept. Returns Nothing when not
    ''' connected, when the script yields nothing, or on any exception.
    ''' </summary>
    Public Function GetAllElementsInfo(Optional baseSelector As String = "body *", Optional includeHidden As Boolean = False, Optional maxElements As Integer = 500) As Object Implements ICDPWebSocket.GetAllElementsInfo
        Try
            ' The connection must be up before any script runs; unlike the FindTextFor* methods,
            ' no reconnect is attempted here.
            If Not EnsureConnected() Then
                DebugLog("GetAllElementsInfo: 未连接")
                Return Nothing
            End If
            ' baseSelector goes into a single-quoted JS literal, so it passes through
            ' EscapeJsString; the other two are written in as literals. An element counts as
            ' hidden when display is none, visibility is hidden, or its box has zero width or
            ' height. isVisible also needs a non-null offsetParent. Text-like fields are cut to
            ' 200 characters. A maxElements of 0 or less means the loop never runs, and the result
            ' is "[]".
            Dim js As String = "
                            (function(){
                                var selector = '" & EscapeJsString(baseSelector) & "';
                                var includeHidden = " & If(includeHidden, "true", "false") & ";
                                var maxElements = " & maxElements.ToString() & ";
                                var els = document.querySelectorAll(selector);
                                var result = [];
                                var count = 0;
                                for(var i=0; i<els.length && count<maxElements; i++){
                                    var el = els[i];
                                    var style = window.getComputedStyle(el);
                                    var rect = el.getBoundingClientRect();
                                    if(!includeHidden){
                                        if(style.display === 'none' || style.visibility === 'hidden' || rect.width === 0 || rect.height === 0) continue;
                                    }
                                    var info = {};
                                    info['tagName'] = el.tagName || '';
                                    info['id'] = el.id || '';
                                    info['name'] = el.name || '';
                                    info['className'] = (el.className || '').toString().substring(0, 200);
                                    info['text'] = (el.innerText || el.textContent || '').toString().substring(0, 200);
                                    info['value'] = (el.value || '').toString().substring(0, 200);
                                    info['type'] = el.type || '';
                                    info['placeholder'] = el.placeholder || '';
                                    info['title'] = el.title || '';
                                    info['href'] = el.href || '';
                                    info['src'] = el.src || '';
                                    info['fontFamily'] = style.fontFamily || '';
                                    info['fontSize'] = style.fontSize || '';
                                    info['color'] = style.color || '';
                                    info['backgroundColor'] = style.backgroundColor || '';
                                    info['width'] = Math.round(rect.width);
                                    info['height'] = Math.round(rect.height);
                                    info['left'] = Math.round(rect.left);
                                    info['top'] = Math.round(rect.top);
                                    info['isDisplayed'] = (style.display !== 'none' && style.visibility !== 'hidden');
                                    info['isEnabled'] = !el.disabled;
                                    info['isVisible'] = !!(el.offsetParent !== null && style.display !== 'none' && style.visibility !== 'hidden');
                                    result.push(info);
                                    count++;
                                }
                                return JSON.stringify(result);
                            })()
                            "
            ' The script ends in JSON.stringify, so the value returned is JSON text for an array
            ' of flat objects, not an element handle.
            Dim jsonText As String = ExecuteScript(js, Nothing, 15000, False)
            If String.IsNullOrEmpty(jsonText) Then
                DebugLog("GetAllElementsInfo: JS执行返回空")
                Return Nothing
            End If
            ' Each JSON object is copied key by key into a DictionaryCOM under the same 22 names.
            ' Numbers and booleans become strings through JToken.ToString, for example a width of
            ' 120 becomes "120". A key missing from the JSON becomes "" through the
            ' null-conditional call.
            Dim elements As New VelreDex.ListCOM.ListCOM()
            ' JArray.Parse throws on text that is not a JSON array; the outer Catch then logs the
            ' error and returns Nothing.
            Dim items As JArray = JArray.Parse(jsonText)
            For Each item As JToken In items
                Dim info As New VelreDex.DictionaryCOM.DictionaryCOM()
                info("tagName") = If(item("tagName")?.ToString(), "")
                info("id") = If(item("id")?.ToString(), "")
                info("name") = If(item("name")?.ToString(), "")
                info("className") = If(item("className")?.ToString(), "")
                info("text") = If(item("text")?.ToString(), "")
                info("value") = If(item("value")?.ToString(), "")
                info("type") = If(item("type")?.ToString(), "")
                info("placeholder") = If(item("placeholder")?.ToString(), "")
                info("title") = If(item("title")?.ToString(), "")
                info("href") = If(item("href")?.ToString(), "")
                info("src") = If(item("src")?.ToString(), "")
                info("fontFamily") = If(item("fontFamily")?.ToString(), "")
                info("fontSize") = If(item("fontSize")?.ToString(), "")
                info("color") = If(item("color")?.ToString(), "")
                info("backgroundColor") = If(item("backgroundColor")?.ToString(), "")
                info("width") = If(item("width")?.ToString(), "")
                info("height") = If(item("height")?.ToString(), "")
                info("left") = If(item("left")?.ToString(), "")
                info("top") = If(item("top")?.ToString(), "")
                info("isDisplayed") = If(item("isDisplayed")?.ToString(), "")
                info("isEnabled") = If(item("isEnabled")?.ToString(), "")
                info("isVisible") = If(item("isVisible")?.ToString(), "")
                elements.Add(info)
            Next
            DebugLog($"GetAllElementsInfo: 获取 {elements.Count} 个元素")
            Return elements
        Catch ex As Exception
            DebugLog($"GetAllElementsInfo 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes two attempts with the same base selector, text, index and multi. The first call passes
    ''' 24 as the eighth argument. Only when that yields Nothing does a second call run with 27.
    ''' Connects first if IsConnected reports no connection.
    ''' </summary>
    Public Function FindTextForInput(labelText As String, Optional baseSelector As String = "form[id]", Optional index As Integer = 0, Optional multi As String = "and或or") As IWebElement Implements ICDPWebSocket.FindTextForInput
        Try
            ' Reconnects only when needed; ConnectCurrent is called with False and its result is
            ' not checked.
            If Not IsConnected("") Then ConnectCurrent(False)
            Dim element As IWebElement = FindElementByCss(baseSelector, labelText, index, 1, 2, "", 0.0F, 24, multi, "", "")
            If element IsNot Nothing Then
                Return element
            End If
            ' The second attempt's result is returned as it is, so Nothing here means neither call
            ' found an element.
            Return FindElementByCss(baseSelector, labelText, index, 1, 2, "", 0.0F, 27, multi, "", "")
        Catch ex As Exception
            DebugLog($"FindTextForInput异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The same two-step lookup as FindTextForInput, but for collections. The fallback with 27 runs
    ''' only when the first result is Nothing. An empty collection that is not Nothing is returned
    ''' without trying 27.
    ''' </summary>
    Public Function FindTextForInputS(labelText As String, Optional baseSelector As String = "form[id]", Optional index As Integer = 0, Optional multi As String = "and或or") As IWebElementCollection Implements ICDPWebSocket.FindTextForInputS
        Try
            If Not IsConnected("") Then ConnectCurrent(False)
            Dim collection As IWebElementCollection = FindElementsByCss(baseSelector, labelText, index, 1, 2, "", 0.0F, 24, multi, "", "")
            If collection IsNot Nothing Then
                Return collection
            End If
            Return FindElementsByCss(baseSelector, labelText, index, 1, 2, "", 0.0F, 27, multi, "", "")
        Catch ex As Exception
            DebugLog($"FindTextForInputS异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' One lookup with 0 as the eighth argument. The default index of -1 is passed on unchanged,
    ''' and the defaults search "body button" for the text "查询".
    ''' </summary>
    Public Function FindTextForButton(Optional searchText As String = "查询", Optional baseSelector As String = "body button", Optional index As Integer = -1, Optional multi As String = "and或or") As IWebElement Implements ICDPWebSocket.FindTextForButton
        Try
            If Not IsConnected("") Then ConnectCurrent(False)
            Return FindElementByCss(baseSelector, searchText, index, 1, 2, "", 0.0F, 0, multi, "", "")
        Catch ex As Exception
            DebugLog($"FindTextForButton异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The table, row, column and text filtering is all put into the selector by
    ''' GetDefaultSelector, with 11 as its mode argument. The later query therefore passes empty
    ''' text and index -1, so nothing is filtered a second time.
    ''' </summary>
    Public Function FindTextForCells(Optional searchText As String = "", Optional R As Integer = -1, Optional C As Integer = -1, Optional index As Integer = -1, Optional baseSelector As String = "table[id][style]", Optional multi As String = "and或or") As IWebElementCollection Implements ICDPWebSocket.FindTextForCells
        Try
            If Not IsConnected("") Then ConnectCurrent(False)
            Dim selector As String = GetDefaultSelector(baseSelector, searchText, index, R, C, "", 11, multi, "")
            ' The built selector is saved in _pubInfo before the query, so it can be read even
            ' when the query throws.
            _pubInfo = selector
            Return FindElementsByCss(selector, "", -1, 1, 2, "", 0.0F, 0, "and或or", "", "")
        Catch ex As Exception
            DebugLog($"FindTextForCells异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds a label-like element inside the container whose trimmed text contains optionText.
    ''' Matching is a case-sensitive substring test. It then returns the nearest checkbox or radio
    ''' input tied to that element. The script uses jQuery: if $ is not defined, the ReferenceError
    ''' is caught inside the script and null is returned.
    ''' </summary>
    Public Function FindTextForOption(Optional optionText As String = "月", Optional baseSelector As String = "form[id]", Optional index As Integer = -1, Optional labelTag As String = "i") As IWebElement Implements ICDPWebSocket.FindTextForOption
        Try
            If Not IsConnected("") Then ConnectCurrent(False)
            ' An index of -1 and an index of 0 both pick the first matching label.
            Dim targetIndex As Integer = If(index = -1, 0, index)
            ' Backslashes are escaped first, so the backslashes added for quotes are not doubled
            ' again. Both values go into single-quoted JS literals.
            Dim escapedSelector As String = baseSelector.Replace("\", "\\").Replace("'", "\'").Replace("`", "\`")
            Dim escapedText As String = optionText.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'")
            ' An empty labelTag searches a broad set of text-bearing tags. Any other value is
            ' lowercased and used as the jQuery find selector as it stands, so a comma list also
            ' works.
            Dim tagName As String = If(String.IsNullOrEmpty(labelTag), "span,label,i,em,strong,a,p,div,td,th,li", labelTag.ToLower())
            ' The input search runs in a fixed order: preceding siblings, then following siblings,
            ' then anything inside the parent, then anything inside the closest div, label, td,
            ' li, tr or form ancestor. The first hit wins. If targetIdx is past the last
            ' candidate, eq gives an empty set and the script returns null.
            Dim js As String = $"(function(){{
                        try {{
                            var baseSel = '{escapedSelector}';
                            var text = '{escapedText}';
                            var targetIdx = {targetIndex};
                            var tagName = '{tagName}';
                            var $container = $(baseSel);
                            
                            if ($container.length === 0) return null;
                            
                            // 【策略1】在指定标签中查找包含目标文本的元素
                            var $candidates = $container.find(tagName).filter(function(){{
                                return $(this).text().trim().indexOf(text) !== -1;
                            }});
                            
                            if ($candidates.length === 0) return null;
                            
                            // 获取第targetIdx个匹配的元素
                            var $target = $candidates.eq(targetIdx);
                            if ($target.length === 0) return null;
                            
                            // 【策略2】在目标元素附近查找checkbox/radio（多种查找方式）
                            var $input = null;
                            
                            // 方式A：查找前面的兄弟checkbox（input在前，label在后的情况）
                            $input = $target.prevAll('input[type=""checkbox""], input[type=""radio""]').first();
                            if ($input.length > 0) return $input[0];
                            
                            // 方式B：查找后面的兄弟checkbox（label在前，input在后的情况）
                            $input = $target.nextAll('input[type=""radio""], input[type=""checkbox""]').first();
                            if ($input.length > 0) return $input[0];
                            
                            // 方式C：在父元素内查找（处理嵌套结构）
                            var $parent = $target.parent();
                            $input = $parent.find('input[type=""radio""], input[type=""checkbox""]').first();
                            if ($input.length > 0) return $input[0];
                            
                            // 方式D：向上查找祖先，然后在祖先范围内找checkbox
                            $input = $target.closest('div, label, td, li, tr, form').find('input[type=""radio""], input[type=""checkbox""]').first();
                            if ($input.length > 0) return $input[0];
                            
                            return null;
                            
                        }} catch(e) {{
                            console.error('FindTextForOption error:', e);
                            return null;
                        }}
                    }})()"
            ' When a frame selector is set, the script is rebuilt by BuildScriptWithFrameContext
            ' so the lookup applies to that frame rather than to the top document.
            If Not String.IsNullOrEmpty(_currentFrameSelector) Then js = BuildScriptWithFrameContext(js, True)
            ' The script yields either a DOM node or null, and ExecuteScriptToElement turns that
            ' into the returned IWebElement.
            Return ExecuteScriptToElement(js, Nothing, False)
        Catch ex As Exception
            DebugLog($"FindTextForOption异常: {ex.Message}")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Records the selector in _pubInfo and the collection in LastFoundElements after every search,
    ''' including ones with no matches.
    ''' </summary>
    Private Function FindElementsFixed(selector As String) As IWebElementCollection
        Dim collection As WebElementCollection = FindElementsFixedInternal(selector)
        _pubInfo = selector
        LastFoundElements = collection
        Return collection
    End Function

    ''' <summary>
    ''' 内部批量查找：通过 getProperties 提取数组元素（已内联数量校验）
    ''' </summary>
    Private Function FindElementsFixedInternal(selector As String) As WebElementCollection
        ' Never returns Nothing. Every failure path, including a thrown exception, gives an empty
        ' WebElementCollection for the same selector, so callers can read Elements without a null
        ' check.
        Try
            DebugLog($"[批量查找] 选择器: {selector}")
            If Not IsConnected("") Then ConnectCurrent(False)

            Dim js As String
            ' The jQuery route is used only when IsJQuerySelector accepts the selector and the
            ' page reports that $ is defined; the check compares the script's string result with
            ' "true". JsonConvert.ToString makes a quoted, escaped JS string literal. Both
            ' branches return a real array, not JSON text, so the protocol result carries a remote
            ' objectId for it.
            If IsJQuerySelector(selector) AndAlso ExecuteScript("return typeof $ !== 'undefined'", Nothing, 15000, False) = "true" Then
                js = $"(function(){{
                                var $els = $({JsonConvert.ToString(selector)}); 
                                return $els.length > 0 ? $els.get() : []; 
                            }})()"
            Else
                js = $"(function(){{
                                return Array.from(document.querySelectorAll({JsonConvert.ToString(selector)})); 
                            }})()"
            End If

            Dim result As JObject = ExecuteScriptWithResult(js)
            If result Is Nothing Then
                DebugLog("[批量查找] 执行脚本返回空")
                Return New WebElementCollection(New IWebElement() {}, Me, "", selector)
            End If

            ' An empty objectId means the script gave no remote array handle, for example when a
            ' primitive came back. This is treated as no matches.
            Dim arrayObjectId As String = ExtractObjectIdFromResult(result)
            If String.IsNullOrEmpty(arrayObjectId) Then
                DebugLog("[批量查找] 未获取到数组 objectId，可能选择器未匹配")
                Return New WebElementCollection(New IWebElement() {}, Me, "", selector)
            End If

            ' ownProperties limits the listing to the array's own entries, the numeric indices
            ' plus length. With generatePreview off, each entry comes back as a bare remote object
            ' reference.
            Dim getPropsParams As New JObject From {
                    {"objectId", arrayObjectId},
                    {"ownProperties", True},
                    {"generatePreview", False}
                }

            Dim propsResult As JObject = SendCommandSync("Runtime.getProperties", getPropsParams, SW_NO_RANGE_MAX)
            ' The array handle is released straight after its properties are read. That call
            ' releases the array's objectId only; the element objectIds taken from propsResult
            ' below are separate handles kept by each WebElement.
            SendCommandSync("Runtime.releaseObject", New JObject From {{"objectId", arrayObjectId}}, RELEASE_OBJECT_TIMEOUT_MS)   ' 释放数组引用

            If propsResult Is Nothing Then
                DebugLog("[批量查找] Runtime.getProperties 返回空")
                Return New WebElementCollection(New IWebElement() {}, Me, "", selector)
            End If

            ' Properties sit under result.result in the response returned by SendCommandSync.
            Dim resultToken = propsResult.SelectToken("result.result")
            If resultToken Is Nothing Then
                DebugLog("[批量查找] 未找到 result.result")
                Return New WebElementCollection(New IWebElement() {}, Me, "", selector)
            End If

            Dim elementList As New List(Of IWebElement)()
            Dim index = 0
            ' Only entries whose name parses as an integer are kept, which drops length and
            ' similar names. Each kept value must be of type "object" and carry an objectId. For a
            ' two-element array the entries "0", "1" and "length" give two WebElements described
            ' as selector[0] and selector[1].
            For Each propToken In resultToken
                ' An exception on one entry is swallowed by the empty Catch, so only that entry is
                ' dropped and the loop goes on.
                Try
                    Dim nameToken = propToken.SelectToken("name")
                    If nameToken Is Nothing Then Continue For
                    Dim nameStr = nameToken.ToString()
                    Dim itemIndex As Integer
                    If Not Integer.TryParse(nameStr, itemIndex) Then Continue For

                    Dim valueToken = propToken.SelectToken("value")
                    If valueToken Is Nothing Then Continue For
                    Dim typeToken = valueToken.SelectToken("type")
                    If typeToken Is Nothing OrElse typeToken.ToString() <> "object" Then Continue For
                    Dim elementIdToken = valueToken.SelectToken("objectId")
                    If elementIdToken Is Nothing Then Continue For
                    Dim elementId As String = elementIdToken.ToString()
                    If String.IsNullOrEmpty(elementId) Then Continue For

                    elementList.Add(New WebElement(Me, elementId, $"{selector}[{itemIndex}]"))
                    index += 1
                    ' index counts kept elements only, so at most 1000 are returned however many
                    ' the page matched.
                    If index >= 1000 Then Exit For
                Catch ex As Exception
                End Try
            Next

            DebugLog($"[批量查找] 成功提取 {elementList.Count} 个元素")
            Return New WebElementCollection(elementList.ToArray(), Me, "", selector)

        Catch ex As Exception
            DebugLog($"[批量查找] 异常: {ex.Message}")
            Return New WebElementCollection(New IWebElement() {}, Me, "", selector)
        End Try
    End Function

    ''' <summary>
    ''' Runs a fresh batch lookup for refreshing existing elements. It returns a bare array and,
    ''' unlike FindElementsFixed, leaves _pubInfo and LastFoundElements unchanged. Returns an empty
    ''' array rather than Nothing on failure.
    ''' </summary>
    Friend Function FindElementsByCssForRefresh(selector As String) As IWebElement()
        Try
            Dim collection = FindElementsFixedInternal(selector)
            If collection IsNot Nothing Then
                Return collection.Elements
            End If
            Return New IWebElement() {}
        Catch ex As Exception
            DebugLog($"[FindElementsByCssForRefresh] 异常: {ex.Message}")
            Return New IWebElement() {}
        End Try
    End Function

    ''' <summary>
    ''' baseSelector is the name value written into an attribute selector, so "user" becomes
    ''' [name=user]. Index 0 takes the first match. No connection check is made here.
    ''' </summary>
    Public Function FindElementByName(baseSelector As String, Optional searchText As String = "") As IWebElement Implements ICDPWebSocket.FindElementByName
        Return FindElementByCss($"[name={baseSelector}]", searchText, 0, 1, 2, "", 0.0F, 0, "and或or", "", "")
    End Function

    ''' <summary>
    ''' Same selector form as FindElementByName, with index -1 passed so the whole match set is
    ''' returned.
    ''' </summary>
    Public Function FindElementsByName(baseSelector As String, Optional searchText As String = "") As IWebElementCollection Implements ICDPWebSocket.FindElementsByName
        Return FindElementsByCss($"[name={baseSelector}]", searchText, -1, 1, 2, "", 0.0F, 0, "and或or", "", "")
    End Function


    ''' <summary>
    ''' 根据文本搜索返回选择器
    ''' </summary>
    Private Function BuildTextFilterSelector(baseSel As String, txt As String) As String
        ' Builds one compound selector. Within baseSel it matches either a form field whose value
        ' attribute contains txt case-insensitively (the i flag), or a non-form element that
        ' matches :contains(txt). Single quotes are backslash-escaped, so O'Neil becomes
        ' 'O\'Neil'.
        Return $":is({baseSel}):is(
                :is(input,textarea,select)[value*='{txt.Replace("'", "\'")}' i],
                :not(:is(input,textarea,select)):contains('{txt.Replace("'", "\'")}')
            )"
    End Function

    Public Function FindSelectorBaseByText(baseSelector As String, Optional searchText As String = "", Optional returnIdOnly As Boolean = False, Optional 返回baseSelector对应元素 As String = "") As String Implements ICDPWebSocket.FindSelectorBaseByText
        ' A blank base selector returns Nothing without running any script.
        If String.IsNullOrWhiteSpace(baseSelector) Then Return Nothing
        ' Blank search text becomes the sentinel "*", which takes the first candidate with no text
        ' test. A literal search for "*" takes the same branch.
        Dim jsSearchText As String = JsonConvert.ToString(If(String.IsNullOrWhiteSpace(searchText), "*", searchText))
        ' generateSelectorPath climbs from the element. Each step is the tag name plus
        ' :nth-of-type(n), where n counts earlier siblings with the same tag. It stops at the
        ' first ancestor with an id. For the third div under section#main it gives "section#main >
        ' div:nth-of-type(3)". With no id ancestor the path starts at html, because the loop ends
        ' when parentNode is the document. Candidates are tested in order: own value plus
        ' textContent, then descendant form values, then descendant textContent. All tests are
        ' case-insensitive, and the first match is returned.
        Dim js As String = $"(function(){{
                        /* ---------- 工具函数：生成 selector 路径 ---------- */
                        function generateSelectorPath(el, idOnly){{
                        if (!(el instanceof Element)) return null;
                        if (idOnly && el.id) return '#' + el.id;
                        const path = [];
                        while (el.nodeType === Node.ELEMENT_NODE){{
                        let selector = el.nodeName.toLowerCase();
                        if (el.id) {{
                        selector += '#' + el.id;
                        path.unshift(selector);
                        break;
                        }} else {{
                        let sibling = el, nth = 1;
                        while (sibling = sibling.previousElementSibling)
                        if (sibling.nodeName.toLowerCase() === selector) nth++;
                        if (nth !== 1) selector += ':nth-of-type(' + nth + ')';
                        }}
                        path.unshift(selector);
                        el = el.parentNode;
                        }}
                        return path.join(' > ');
                        }}
                        /* ---------- 取候选元素 ---------- */
                        const baseSelector = {JsonConvert.ToString(baseSelector)};
                        const searchText = {jsSearchText}.toLowerCase(); // "" * "" 代表空文本
                        const candidates = (typeof $ !== 'undefined' && $.fn && $.fn.jquery)
                        ? $(baseSelector)
                        : document.querySelectorAll(baseSelector);
                        if (!candidates || candidates.length === 0) return null;
                        /* ---------- 空文本分支：直接拿第一个 ---------- */
                        if (searchText === '*') {{
                        return generateSelectorPath(candidates[0], {returnIdOnly.ToString().ToLower()});
                        }}
                        /* ---------- 非空文本分支：遍历查找 ---------- */
                        for (let i = 0; i < candidates.length; i++){{
                        const c = candidates[i];
                        /* 1. 先检查自身文本或自身 value */
                        const selfText = (c.value !== undefined ? c.value : '') + (c.textContent || '');
                        if (selfText.toLowerCase().includes(searchText))
                        return generateSelectorPath(c, {returnIdOnly.ToString().ToLower()});
                        /* 2. 再检查后代表单值 (input value) */
                        let found = false;
                        c.querySelectorAll('input,textarea,select').forEach(function(inp){{
                        if (inp.value && inp.value.toLowerCase().includes(searchText)) found = true;
                        }});
                        if (found) return generateSelectorPath(c, {returnIdOnly.ToString().ToLower()});
                        /* 3. 检查后代所有文本 (修复标签类元素无法返回的问题) */
                        if (c.textContent && c.textContent.toLowerCase().includes(searchText)) {{
                            return generateSelectorPath(c, {returnIdOnly.ToString().ToLower()});
                        }}
                        }}
                        return null;
                        }})()"

        Try
            ' A null script result, whitespace-only text or an exception all fall through to the
            ' final Return Nothing.
            Dim result = ExecuteScript(js, Nothing, 15000, False)
            If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.ToString()) Then
                Dim selector = result.ToString()
                ' 根据参数决定是否只返回 ID
                If returnIdOnly AndAlso selector.StartsWith("#") Then
                    selector = selector.Substring(1)
                End If
                Return selector
            End If
        Catch ex As Exception
            DebugLog($"执行脚本时出错: {ex.Message}")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 根据文本搜索返回选择器数组 - 收集所有匹配项
    ''' </summary>
    Public Function FindSelectorsBaseByText(baseSelector As String, searchText As String, Optional returnIdOnly As Boolean = False, Optional maxResults As Integer = 0, Optional 返回baseSelector对应元素 As String = "") As String() Implements ICDPWebSocket.FindSelectorsBaseByText
        ' Collects every match rather than the first. The three checks are the same as in
        ' FindSelectorBaseByText, except that the own-text check uses innerText instead of
        ' textContent. A blank base selector gives an empty array.
        If String.IsNullOrWhiteSpace(baseSelector) Then Return {}
        Dim jsSearchText As String = JsonConvert.ToString(If(String.IsNullOrWhiteSpace(searchText), "*", searchText))
        ' The seen Set pushes each element's path only once. The paths are joined with newlines,
        ' so the .NET side gets a single string and splits it again.
        Dim js As String = $"
                        (function(){{
                            /* ---------- 工具函数 ---------- */
                            function generateSelectorPath(el, idOnly){{
                                if (!(el instanceof Element)) return null;
                                if (idOnly && el.id) return '#' + el.id;
                                const path = [];
                                while (el.nodeType === Node.ELEMENT_NODE){{
                                    let selector = el.nodeName.toLowerCase();
                                    if (el.id){{ selector += '#' + el.id; path.unshift(selector); break; }}
                                    let sibling = el, nth = 1;
                                    while (sibling = sibling.previousElementSibling)
                                        if (sibling.nodeName.toLowerCase() === selector) nth++;
                                    if (nth !== 1) selector += ':nth-of-type(' + nth + ')';
                                    path.unshift(selector);
                                    el = el.parentNode;
                                }}
                                return path.join(' > ');
                            }}

                            /* ---------- 取候选元素 ---------- */
                            const baseSelector = {JsonConvert.ToString(baseSelector)};
                            const searchText   = {jsSearchText}.toLowerCase();
                            const returnIdOnly = {returnIdOnly.ToString().ToLower()};

                            const candidates = (typeof $ !== 'undefined' && $.fn && $.fn.jquery)
                                               ? $(baseSelector)
                                               : document.querySelectorAll(baseSelector);
                            if (!candidates || candidates.length === 0) return [];

                            const matchedSelectors = [];
                            const seen = new Set();

                            /* ---------- 空文本分支：直接收集全部 ---------- */
                            if (searchText === '*'){{
                                for (let i = 0; i < candidates.length; i++){{
                                    const c = candidates[i];
                                    if (!seen.has(c)){{ seen.add(c); matchedSelectors.push(generateSelectorPath(c, returnIdOnly)); }}
                                }}
                            }} else {{
                                /* ---------- 非空文本分支：遍历过滤 ---------- */
                                for (let i = 0; i < candidates.length; i++){{
                                    const c = candidates[i];

                                    /* 1. 自身文本或自身 value */
                                    const selfText = (c.value !== undefined ? c.value : '') + (c.innerText || '');
                                    if (selfText.toLowerCase().includes(searchText)){{
                                        if (!seen.has(c)){{ seen.add(c); matchedSelectors.push(generateSelectorPath(c, returnIdOnly)); }}
                                        continue;
                                    }}

                                    /* 2. 后代表单 value */
                                    let found = false;
                                    c.querySelectorAll('input,textarea,select').forEach(function(inp){{
                                        if (inp.value && inp.value.toLowerCase().includes(searchText)) found = true;
                                    }});
                                    if (found){{
                                        if (!seen.has(c)){{ seen.add(c); matchedSelectors.push(generateSelectorPath(c, returnIdOnly)); }}
                                        continue;
                                    }}

                                    /* 3. 后代文本 */
                                    if (c.textContent && c.textContent.toLowerCase().includes(searchText)){{
                                        if (!seen.has(c)){{ seen.add(c); matchedSelectors.push(generateSelectorPath(c, returnIdOnly)); }}
                                    }}
                                }}
                            }}

                            return matchedSelectors.join('\n');
                        }})()
                        "
        Try
            Dim result = ExecuteScript(js, Nothing, 15000, False)
            Dim matchedSelectors As New List(Of String)
            If Not String.IsNullOrEmpty(result) Then
                ' Splitting on both CR and LF with RemoveEmptyEntries gives one path per entry.
                ' Generated paths contain no line breaks, so none is cut apart.
                matchedSelectors = result.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()

                If returnIdOnly Then
                    ' Same rule as the single version: only paths that start with # lose it, and
                    ' others stay whole.
                    matchedSelectors = matchedSelectors.Select(Function(s) If(s.StartsWith("#"), s.Substring(1), s)).ToList()
                End If
                If maxResults > 0 Then
                    ' The limit is applied after all matches are gathered in the page, keeping
                    ' document order. With maxResults 2 and five matches, the first two are
                    ' returned; 0 or less keeps all.
                    matchedSelectors = matchedSelectors.Take(maxResults).ToList()
                End If
            End If
            Return matchedSelectors.ToArray()
        Catch ex As Exception
            ' Errors here go to the console instead of DebugLog, and the caller gets an empty
            ' array, never Nothing.
            Console.WriteLine($"执行脚本时出错: {ex.Message}")
            Return Array.Empty(Of String)()
        End Try
    End Function


End Class
End Namespace
