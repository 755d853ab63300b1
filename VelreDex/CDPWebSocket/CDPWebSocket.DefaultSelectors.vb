' Builds CSS selector strings for a browser session and runs them to collect elements. A request
' can be a numeric mode template, a literal selector, or a text search. FindElementsByCss, which
' FEs forwards to, sends numeric or mode-driven requests through GetDefaultSelector. That function
' picks a base selector, may replace it with a cached "#id", moves between the main document and a
' visible named iframe for some modes, and fills a per-mode template in RouteByTemplate or
' BuildMultiSelector. PreWaitElement can also change the frame before each lookup, so the frame
' that is current decides where elements are found and which BaseResolveCache key is used;
' ClearAllCaches empties that shared cache.
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    ''' <summary>预等待指定元素：超时时间=0或未指定，则不等待，直接返回</summary>
    Private Sub PreWaitElement(selector As String, Optional waitS As Single = 0)
        ' With waitS of zero or below nothing happens, so the frame context stays as it is.
        If waitS > 0 Then
            ' When the wait fails, the code makes one attempt to look in the other context.
            Dim WaitResult = WaitForElement(selector, waitS, "", 0, 0, "and或or", "")
            If Not WaitResult Then
                ' An empty _currentFrameSelector is treated as being in the main document, so the
                ' first visible named iframe is tried.
                If _currentFrameSelector = "" Then
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    ' If the element is not in the iframe either, the code goes back to the
                    ' document. Whichever frame ends up current is where the following
                    ' FindElementsFixed call searches.
                    If Not ElementExists(selector) Then SwitchToDocument()
                Else
                    ' From inside a frame the document is tried first.
                    SwitchToDocument()
                    ' The re-entry uses the generic visible-iframe selector, which may pick a
                    ' different iframe from the one the code was in before.
                    If Not ElementExists(selector) Then SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' 自动切换框架
    ''' </summary>
    Public Function FEs(
                Optional baseSelector As String = "11",
                Optional searchText As String = "",
                Optional index As Integer = -1,
                Optional R As Integer = 1,
                Optional C As Integer = 2,
                Optional base2 As String = "",
                Optional waitS As Single = 0,
                Optional mode As Integer = 0,
                Optional multi As String = "and或or", '逻辑符号，and、或or
                Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "",
                Optional index限制基础选择器 As String = ""
    ) As IWebElementCollection Implements ICDPWebSocket.FEs
        ' Everything is forwarded except the trailing mode-description parameter and index限制基础选择器;
        ' FindElementsByCss receives empty strings in their place, so neither affects the result.
        Return FindElementsByCss(baseSelector, searchText, index, R, C, base2, waitS, mode, multi, "", "")
    End Function

    ''' <summary>
    ''' 根据基础选择器和文本内容查找元素集合（按文本查找时逐个选择器执行，结果按元素签名去重）
    ''' </summary>
    Public Function FindElementsByCss(
                Optional baseSelector As String = "11",
                Optional searchText As String = "",
                Optional index As Integer = -1,
                Optional R As Integer = 1,
                Optional C As Integer = 2,
                Optional base2 As String = "",
                Optional waitS As Single = 0,
                Optional mode As Integer = 0,
                Optional multi As String = "and或or", '逻辑符号，and、或or
                Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "",
                Optional index限制基础选择器 As String = ""
    ) As IWebElementCollection Implements ICDPWebSocket.FindElementsByCss

        Try

            ' A numeric baseSelector such as "11" (the default) or any positive mode goes through
            ' GetDefaultSelector. Otherwise baseSelector is used as a literal CSS selector.
            If IsNumeric(baseSelector) Or mode > 0 Then
                Dim selector As String = GetDefaultSelector(baseSelector, searchText, index, R, C, base2, mode, multi, "")
                ' An empty generated selector ends the call with Nothing and leaves
                ' LastFoundElements unchanged. GetDefaultSelector returns "" when it throws.
                If selector = "" Then Return Nothing
                ' The wait runs after the selector is built, so any frame switch made inside
                ' GetDefaultSelector happens first, and PreWaitElement may then switch again.
                PreWaitElement(selector, waitS)
                Dim WebElementCollection = FindElementsFixed(selector)
                LastFoundElements = WebElementCollection
                Return WebElementCollection
            ElseIf String.IsNullOrWhiteSpace(searchText) Then
                ' Without search text the literal selector is waited on and run unchanged;
                ' searchText made only of whitespace counts as no text.
                PreWaitElement(baseSelector, waitS)
                Dim collection = FindElementsFixed(baseSelector)
                LastFoundElements = collection
                Return collection
            Else

                ' 使用单一值索引
                Dim searchTextSelectors() As String = FindSelectorsSearchByText(baseSelector, searchText, False, 0, "")
                ' The joined list is stored so that a later debug dump can show which selectors
                ' the text search produced.
                _pubInfo = String.Join(" , ", searchTextSelectors) '只是为了在 DebugPrintVariables 输出，检查查找有没有出错

                ' 逐个执行选择器（最多50个）并合并结果
                Dim uniqueElements As New Dictionary(Of String, IWebElement) ' 用元素签名做key
                Dim filteredCount As Integer = 0

                ' At most the first 50 selectors run. Each one gets its own wait, so the total
                ' delay can grow with the number of selectors.
                For Each selector As String In searchTextSelectors.Take(50)
                    Try
                        PreWaitElement(selector, waitS)
                        Dim tmpCollection As IWebElementCollection = FindElementsFixed(selector)
                        ' More than ten matches is only logged. The selector still contributes its
                        ' first element.
                        If tmpCollection.Elements.Count > 10 Then DebugLog($"[警告] 选择器返回元素过多({tmpCollection.Elements.Count}个)，可能不够精确: {selector}")

                        ' 结果会数量不同，排序也不同，无法直接计算交集。故：
                        ' 用元素唯一签名检测重复
                        For Each elem In tmpCollection.Elements.Take(1) ' 目前只取每个选择器找到的第一个元素
                            ' 获取元素的签名（可能是id, name, class, tag等组合）
                            Dim signature As String = GetElementSignature(elem)
                            If String.IsNullOrEmpty(signature) Then
                                ' 如果签名获取失败，使用随机值（会被当成唯一元素）
                                signature = $"fallback_{Guid.NewGuid()}"
                            End If

                            ' 检查是否已存在
                            If Not uniqueElements.ContainsKey(signature) Then
                                ' The key is the signature and the value is the first element seen
                                ' with it. For example, signatures "id:a", "id:a" and
                                ' "td.cell_Total" give a collection of two elements.
                                uniqueElements.Add(signature, elem)
                                filteredCount += 1
                            Else
                                ' The logged signature is cut to at most 50 characters.
                                DebugLog($"[去重] 跳过重复元素，签名: {signature.Substring(0, Math.Min(50, signature.Length))}")
                            End If
                        Next

                    Catch ex As Exception
                        ' A failing selector is logged and skipped; the loop continues with the
                        ' next one.
                        DebugLog($"处理选择器失败 [{selector}]: {ex.Message}")
                    End Try
                Next

                ' The collection receives the caller's original baseSelector, not the generated
                ' selectors.
                Dim WebElementCollection = New WebElementCollection(uniqueElements.Values.ToArray(), Me, "", baseSelector)
                LastFoundElements = WebElementCollection
                Return WebElementCollection

            End If

        Catch ex As Exception
            DebugLog($"FindElementsByCss异常: {ex.Message}")
            ' On an unexpected error LastFoundElements becomes an empty collection while the
            ' caller gets Nothing, so callers must handle Nothing.
            LastFoundElements = New WebElementCollection(New IWebElement() {}, "")
            Return Nothing
        End Try
    End Function

    ' 获取元素的唯一签名
    Private Function GetElementSignature(elem As IWebElement) As String
        Try
            Dim webElem = TryCast(elem, WebElement)
            ' Every element that is not a WebElement, or has no remote object id, gets the same
            ' "invalid" signature. FindElementsByCss therefore keeps only the first such element.
            If webElem Is Nothing OrElse String.IsNullOrEmpty(webElem._remoteObjId) Then
                Return "invalid"
            End If

            ' 批量获取 id、name、class（以及 tag、text）
            Dim attrsJson As JObject = GetElementAttributesBatch(webElem._remoteObjId, "id", "name", "class")
            ' tag and text are not requested here but are added by the script in
            ' GetElementAttributesBatch. When the script reports an error or the batch call fails,
            ' all five values are Nothing.
            Dim id As String = attrsJson("id")?.ToString()
            Dim name As String = attrsJson("name")?.ToString()
            Dim classValue As String = attrsJson("class")?.ToString()
            Dim tagName As String = attrsJson("tag")?.ToString()
            Dim textValue As String = attrsJson("text")?.ToString()

            ' 优先使用 id（最唯一）
            If Not String.IsNullOrEmpty(id) Then
                ' An id wins even when several elements share it, so those elements collapse into
                ' one.
                Return "id:" & id
            End If

            ' 其次 name
            If Not String.IsNullOrEmpty(name) Then
                Return "name:" & name
            End If

            ' 最后用 tag + class + text（给空值默认字符串）
            If String.IsNullOrEmpty(classValue) Then classValue = ""
            If String.IsNullOrEmpty(tagName) Then tagName = "unknown"
            ' Example: <td class="cell">Total</td> with no id or name gives "td.cell:Total".
            ' Removing line breaks and replacing colons turns this into "td.cell_Total". The text
            ' is at most 30 characters, so elements sharing tag, class and those characters
            ' collide.
            Dim signature As String = tagName & "." & classValue & ":" & textValue

            ' 去掉换行，冒号替换为下划线
            signature = signature.Replace(vbCr, "").Replace(vbLf, "").Replace(":", "_")
            ' With class and text both empty the string is tag + ".:", which becomes tag + "._",
            ' for example "td._". Appending the hash code keeps such elements apart whenever their
            ' hash codes differ.
            If signature = tagName & "._" Then ' 如果class为空，文本也为空
                ' 使用元素的hashcode作为最后保障
                signature = signature & "_" & elem.GetHashCode().ToString()
            End If

            Return signature

        Catch ex As Exception
            ' Any failure gives a random signature, so the element is counted as new.
            Return "error_" & Guid.NewGuid().ToString()
        End Try
    End Function


    ''' <summary>
    ''' 获取元素属性
    ''' </summary>
    ''' <param name="elementObjId">元素的Runtime ObjectId</param>
    ''' <param name="attributeNames">需要获取的属性名数组，如 {"id", "name", "class"}</param>
    ''' <returns>JSON对象，包含所请求的属性以及 tag、text</returns>
    Private Function GetElementAttributesBatch(elementObjId As String, ParamArray attributeNames As String()) As JObject
        Try
            ' An empty object id returns an empty JObject, so callers read Nothing for every key.
            If String.IsNullOrEmpty(elementObjId) Then Return New JObject()
            ' Serializing the names into a JSON array embeds them in the script as quoted, escaped
            ' string literals.
            Dim attributesJson = Newtonsoft.Json.JsonConvert.SerializeObject(attributeNames)                ' 生成 JS 数组：["id", "name", "class"]
            ' JS脚本：在元素上下文中获取所有属性
            Dim js As String = $"
                                    (function(){{
                                        try {{
                                            var el = this;
                                            var attrs = {attributesJson};
                                            var result = {{}};
                                            // 批量获取自定义属性
                                            for(var i=0; i<attrs.length; i++){{
                                                try {{ result[attrs[i]] = el.getAttribute(attrs[i]) || ''; }} 
                                                catch(e) {{ result[attrs[i]] = ''; }}
                                            }}
                                            // 获取标签名
                                            result.tag = el.tagName ? el.tagName.toLowerCase() : '';
                                            // 获取部分文本用于签名
                                            result.text = (el.textContent || '').substring(0, 30);
                                            return JSON.stringify(result);
                                        }} catch(e) {{
                                            return JSON.stringify({{ error: e.message }});
                                        }}
                                    }})()
                                    "
            ' The script reads the element from this. Missing attributes become empty strings, tag
            ' is lower-cased, and text is the first 30 characters of textContent. If the script
            ' throws, the result holds only an error key.
            Dim resultJson As String = ExecuteScriptOnElement(elementObjId, js)
            If String.IsNullOrEmpty(resultJson) Then Return New JObject()
            ' A result that is not a JSON object makes Parse throw; the catch below then returns
            ' an empty JObject.
            Return JObject.Parse(resultJson)
        Catch ex As Exception
            DebugLog($"批量获取属性异常: {ex.Message}")
            Return New JObject()
        End Try
    End Function


    '7. ============================== SEL ============================================
    ''' <summary>获取默认选择器（公共接口）</summary>
    Public Function GetSel(
        Optional baseSelector As String = "",
        Optional searchText As String = "",
        Optional index As Integer = -1,
        Optional R As Integer = 1,
        Optional C As Integer = 2,
        Optional base2 As String = "",
        Optional mode As Integer = 0,
        Optional multi As String = "and或or", 'and或or 逻辑符号
        Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = ""
    ) As String Implements ICDPWebSocket.GetSel

        ' Returns only the string and drops the trailing mode parameter. Building the string can
        ' still switch frames and write BaseResolveCache.
        Return GetDefaultSelector(baseSelector, searchText, index, R, C, base2, mode, multi, "")
    End Function

    ' ==================== GetDefaultSelector 辅助常量与缓存 ====================

    ' 需要遍历判断唯一性的两档身份选择器

    ' mode 51-56 一档的上限

    ' 基础选择器解析缓存
    ' Key 格式：$"{_targetId}|{_currentFrameSelector}|{baseSel}" → Value 格式：$"{detectedUrl}↔{resolvedId}"

    ' 其它 mode 的基础选择器静态映射

    ''' <summary>
    ''' 根据基础选择器、文本内容和 mode 生成默认选择器
    ''' </summary>
    Public Function GetDefaultSelector(
        Optional baseSelector As String = "",
        Optional searchText As String = "",
        Optional index As Integer = -1,
        Optional R As Integer = 1,
        Optional C As Integer = 2,
        Optional base2 As String = "",
        Optional mode As Integer = 0,
        Optional multi As String = "and或or", '逻辑符号，and、或or
        Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = ""
    ) As String Implements ICDPWebSocket.GetDefaultSelector
        Try
            ' 允许调用方写 GetDefaultSelector("16") 代替 GetDefaultSelector("", "", -1, 1, 2, "", 16)
            If IsNumeric(baseSelector) Then
                ' Example: "16" sets mode to 16 and clears the base, overriding any mode the
                ' caller passed.
                mode = CInt(baseSelector)
                baseSelector = ""
            End If

            ' Only modes 110 and 16 change R, C or mode before the templates are filled.
            Select Case mode
                Case 110
                    ' 指定表头名称模式：baseSelector=表格选择器，searchText=列标题文本
                    ' 直接通过标题文本计算列号，无需用户指定C
                    If Not String.IsNullOrEmpty(searchText) Then
                        Dim tableSel As String = baseSelector
                        ' The column lookup uses the given table or, when none is given, the
                        ' mode-1 base selector. The final selector takes its base from the
                        ' mode-110 entry at the base lookup further down.
                        If String.IsNullOrEmpty(tableSel) Then tableSel = GetBaseSelectorFast(1)

                        ' Here searchText only chooses the column; template 110 ignores the
                        ' :contains part. Example: with header cells "No.", "Name", "Qty" and
                        ' searchText "Qty", C becomes 3, giving td:nth-child(3). When no header
                        ' matches, C stays 0 and td:nth-child(0) is produced.
                        C = GetColumnIndex(tableSel, searchText)
                        If C = 0 Then DebugLog($"[GetDefaultSelector] mode=110: 未找到列标题 '{searchText}'")
                    End If
                ' Mode 16 turns into mode 11 with no row or column filter. Its base comes from the
                ' mode-11 map entry, giving base + b2 + " tbody > tr > td" plus any :contains or
                ' :eq.
                Case 16
                    ' 当前列表整表：不限制行和列
                    R = -1
                    C = -1
                    mode = 11
            End Select

            ' An index of -1 adds nothing; an index of 0 adds ":eq(0)".
            Dim eq As String = If(index = -1, "", $":eq({index})")
            ' Example: R = 3 and C = 2 give "tr:nth-child(3)" and "td:nth-child(2)". A value of -1
            ' drops that filter.
            Dim tr As String = If(R = -1, "tr", $"tr:nth-child({R})")
            Dim td As String = If(C = -1, "td", $"td:nth-child({C})")

            ' The map is consulted only when the caller gave no base. A mode with no entry leaves
            ' the base empty, so templates begin with b2 or a space.
            If String.IsNullOrEmpty(baseSelector) Then baseSelector = GetBaseSelectorFast(mode)

            ' ==================== 基础选择器自解析缓存 ====================
            ' 首次：执行 JS 探测，若基础选择器命中带 id 的元素，则缓存 "检测URL ↔ #id"
            ' 之后：校验 URL 与元素是否仍存在，命中则直接使用 #id
            If New Integer() {31, 32, 33, 34, 35, 36, 61, 62, 63}.Contains(mode) Then SwitchToDocument()
            ' Resolution is skipped for an empty base, a base already starting with "#", a base2
            ' starting with ":eq(", and modes from 51 up to INVT_MERGE_HEAD_END.
            If Not String.IsNullOrEmpty(baseSelector) AndAlso Not baseSelector.StartsWith("#") AndAlso
               Not base2.StartsWith(":eq(") AndAlso
               (mode < 51 OrElse mode > INVT_MERGE_HEAD_END) Then
                ' The key includes the target and the current frame selector, so the same base in
                ' another tab or frame is resolved separately.
                Dim fullKey As String = _targetId & "|" & _currentFrameSelector & "|" & baseSelector
                Dim cachedResult As String = Nothing
                If BaseResolveCache.TryGetValue(fullKey, cachedResult) Then
                    ' The check sep > 0 requires a non-empty stored URL before the entry is
                    ' trusted.
                    Dim sep As Integer = cachedResult.IndexOf("↔"c)
                    If sep > 0 Then
                        Dim cachedUrl As String = cachedResult.Substring(0, sep)
                        Dim cachedId As String = cachedResult.Substring(sep + 1)
                        ' 校验仍在同一URL下，且DOM中该id仍存在
                        Dim verifyJs As String = "(function(){try{if (location.href !== " & Newtonsoft.Json.JsonConvert.ToString(cachedUrl) & ") return '';var el = document.querySelector(" & Newtonsoft.Json.JsonConvert.ToString(cachedId) & ");if (el && el.id) return " & Newtonsoft.Json.JsonConvert.ToString(cachedId) & ";return '';}catch(e){return '';}})()"
                        ' The check script returns the cached id only if location.href still
                        ' equals the stored URL and querySelector still finds an element with an
                        ' id there. Otherwise it returns an empty string.
                        Dim verifyResult As String = ExecuteScript(verifyJs, Nothing, 800, False)
                        ' On a mismatch the old entry stays and detection runs. Detection replaces
                        ' the entry only if it finds an acceptable id.
                        If Not String.IsNullOrEmpty(verifyResult) AndAlso verifyResult.StartsWith("#") Then
                            baseSelector = verifyResult                        ' 缓存命中：直接回填，不执行探测 JS
                            GoTo BaseCacheDone
                        End If
                    End If
                End If
                ' 无缓存或缓存失效：执行探测并缓存
                Dim detectJs As String = $"(function(){{ try {{ var el = document.querySelector('{baseSelector.Replace("'", "\'")}'); if (el && el.id && !/^\d+$/.test(el.id) && !el.id.match(/[a-f0-9]{{8,}}/i)) {{ return JSON.stringify({{u:location.href, s:'#'+el.id}}); }} return ''; }} catch(e) {{ return ''; }} }})()"
                ' The first match is accepted only if its id is not all digits and has no run of
                ' eight or more hex characters. For example, "queryTable" is kept, while "12345"
                ' and "grid_a3f9c2d8" are rejected. Single quotes are escaped because the base
                ' sits inside a single-quoted JS string.
                Dim detectResult As String = ExecuteScript(detectJs, Nothing, 500, False)
                If Not String.IsNullOrEmpty(detectResult) AndAlso detectResult.StartsWith("{") Then
                    Try
                        Dim detectObj As JObject = JObject.Parse(detectResult)
                        Dim foundId As String = If(detectObj("s") IsNot Nothing, detectObj("s").ToString(), "")
                        Dim detectedUrl As String = If(detectObj("u") IsNot Nothing, detectObj("u").ToString(), "")
                        If foundId.StartsWith("#") Then
                            ' Example: base "table[id][style]" matching id queryTable stores
                            ' "<url>↔#queryTable" and continues with "#queryTable".
                            BaseResolveCache(fullKey) = detectedUrl & "↔" & foundId
                            DebugLog($"[基础选择器解析+缓存] {baseSelector} → {foundId}")
                            baseSelector = foundId
                        End If
                    Catch
                        ' JSON解析失败，忽略缓存，继续使用原始选择器
                    End Try
                End If
            End If
' This point is reached after a verified cache hit and also after detection, whether or not
' detection succeeded.
BaseCacheDone:
            ' ==================== 基础选择器自解析缓存 End ====================

            Select Case mode
                ' Building a selector for these modes moves the session to the main document, and
                ' modes 51 to 56 move it into the visible named iframe, so even GetSel changes the
                ' frame context. For modes 31 to 36 and 61 to 63 the main document was already
                ' made current before the cache key above was taken.
                Case 31, 32, 33, 34, 35, 36, 61, 62, 63
                    SwitchToDocument()
                Case 51 To INVT_MERGE_HEAD_END
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            End Select

            ' 多个文本且指定了逻辑符号时，生成多选择器
            If Not String.IsNullOrEmpty(multi) AndAlso
               multi <> "and或or" AndAlso
               (searchText.Contains(",") OrElse searchText.Contains("|")) Then
                ' The multi path runs only when multi differs from its placeholder default and the
                ' text has "," or "|". Text separated only by full-width commas skips it and
                ' becomes one :contains, even though BuildMultiSelector would split on that comma.
                Dim resText As String = BuildMultiSelector(mode, baseSelector, base2, eq, tr, td, searchText, multi)
                _pubInfo = resText
                Return resText
            End If

            ' 单个值的传统处理
            Dim searchResult As String = If(String.IsNullOrEmpty(searchText), "", $":contains('{searchText.Replace("'", "\'")}')")
            Dim defaultSelector As String = RouteByTemplate(mode, baseSelector, base2, eq, searchResult, tr, td, searchText)

            _pubInfo = defaultSelector
            Return defaultSelector
        Catch ex As Exception
            DebugLog($"GetDefaultSelector异常: {ex.Message}")
            ' Any exception yields an empty string, which FindElementsByCss turns into Nothing.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 按 mode 应用模板化选择器构建
    ''' </summary>
    Private Function RouteByTemplate(mode As Integer, base As String, b2 As String, eq As String, cont As String, tr As String, td As String, rawText As String) As String
        ' Example for mode 11: base "#queryTable", empty b2 and eq, tr "tr:nth-child(2)", td
        ' "td:nth-child(3)" and cont ":contains('A')" give "#queryTable tbody > tr:nth-child(2) >
        ' td:nth-child(3):contains('A')".
        Select Case mode
            Case 1 : Return $"{base}{b2}{cont}{eq}"                                         ' 当前列表
            Case 10 : Return SW_TRV_TABLE_SEL                                                ' 基础table
            Case 11 : Return $"{base}{b2} tbody > {tr} > {td}{cont}{eq}"                     ' 指定行列
            Case 110 : Return $"{base}{b2} tbody > {tr} > {td}{eq}"                          ' 指定行名称列
            Case 12 : Return $"{base}{b2} tbody > {tr} > {td}{cont} > a{eq}"                 ' 指定行列链接
            Case 13 : Return $"{base}{b2} thead > tr > th{cont}{eq}"                         ' 列表抬头名称
            ' The two alternatives match links containing the text, or cells containing it that
            ' hold no link, so a linked cell is reached through its a.
            Case 14 : Return $"{base}{b2} a{cont}{eq}, {base}{b2} td{cont}:not(:has(a)){eq}" ' 报关查询列表
            Case 15 : Return $"{base} a{cont}{eq},{base} td{cont}{eq}"                       ' 报关单表体列表
            Case 2 : Return $"{base}{b2}{cont}{eq}"                                          ' 当前表单
            Case 20 : Return SW_TRV_FORM_SEL                                                 ' 基础form
            Case 21 : Return $"{base}{b2} input[id][type='text']{eq}"                        ' 文本input
            Case 24 : Return $"{base}{b2} div.itswLable{cont} + div[class] input[type='text']{eq}, {base}{b2} input[type='radio']:has(+ i{cont}){eq},{base} ~ div {b2} button{cont}{eq}" ' 报关查询表单元素
            Case 25 : Return $"{base}{b2} label[class]{cont} + input[type='text']{eq},{base}{b2} button{cont}{eq}" ' 税费表单元素
            Case 27, 28 : Return $"{base}{b2} tbody>tr>td{cont} + td input[type='text']{eq}" ' 报关详情表头文本框 / 商品信息文本框
            ' Mode 31 matches the raw text against the title attribute instead of using :contains.
            ' From BuildMultiSelector's or branch it gets one split text; otherwise the whole searchText.
            Case 31 : Return $"{base}{b2} #menu_li li > a[class*=""J_menuItem""][title*=""{rawText}""]{eq}" ' 侧边栏
            Case 32 : Return $"{base} .page-tabs-content a{cont}{b2}{eq}"                    ' 顶标签栏
            Case 33 : Return $"{base} .page-tabs-content a{cont} > i{b2}{eq}"                ' 顶标签栏关闭
            Case 34 : Return $"{base} .page-tabs-content a[class*='active']{b2}{eq}"         ' 当前顶标签
            Case 35 : Return $"{base}{b2} #menu_li > a{eq}"                                  ' 侧边栏主模块名
            Case 36 : Return $"{base} .page-tabs-content a[class*='active']{cont} > i{b2}{eq}" ' 当前顶标签关闭
            ' Modes 41 to 44 join the page and dialog variants with ", ", so a layer of either
            ' type matches.
            Case 41 : Return GetLayerSelector("page", base, cont, b2, eq, "", "") & ", " & GetLayerSelector("dialog", base, cont, b2, eq, "", "")                 ' 弹窗主体
            Case 42 : Return GetLayerSelector("page", base, cont, b2, eq, "title", "") & ", " & GetLayerSelector("dialog", base, cont, b2, eq, "title", "")       ' 弹窗标题
            Case 43 : Return GetLayerSelector("page", base, cont, b2, eq, "content", "") & ", " & GetLayerSelector("dialog", base, cont, b2, eq, "content", "")   ' 弹窗内容
            Case 44 : Return GetLayerSelector("page", base, cont, b2, eq, "", "a") & ", " & GetLayerSelector("dialog", base, cont, b2, eq, "", "a")               ' 弹窗按钮
            ' Modes 51 to 56 and 61 to 62 use only the base prefix plus a fixed id; text, b2 and
            ' eq are ignored.
            Case 51 : Return $"{base} #cusCiqNo"                                             ' 统一编号
            Case 52 : Return $"{base} #entryId"                                              ' 海关编号
            Case 53 : Return $"{base} #billNo"                                               ' 提运单号
            Case 54 : Return $"{base} #gName"                                                ' 商品名称
            Case 55 : Return $"{base} #codeTs"                                               ' 商品编码
            Case 56 : Return $"{base} #gModel"                                               ' 规格型号
            Case 61 : Return $"{base} #userInfo"                                             ' 公司名称
            Case 62 : Return $"{base} #applyDate"                                            ' 介质有效期
            ' Mode 63 returns a constant and ignores every argument.
            Case 63 : Return "iframe[name]:not([style*=""display: none;""])"                 ' 当前框架
        End Select

        ' 默认返回
        Return $"{base}{b2}{eq}"
    End Function

    ''' <summary>
    ''' 获取列的索引位置（第一个包含某文本的列号，mode=110使用，1-based，0=未找到）
    ''' </summary>
    ''' <param name="tableSelector">表格选择器，如 "table[id][style]"</param>
    ''' <param name="headerText">目标列的标题文本（只需包含即可）</param>
    Public Function GetColumnIndex(Optional tableSelector As String = "table[id][style]", Optional headerText As String = "") As Integer Implements ICDPWebSocket.GetColumnIndex
        Try
            ' A missing table or header text returns 0 without running a script.
            If String.IsNullOrEmpty(tableSelector) OrElse String.IsNullOrEmpty(headerText) Then
                Return 0
            End If

            ' The table selector is embedded in a single-quoted JS string, hence the escaping.
            ' JsonConvert.ToString makes the header text a complete quoted JS literal.
            Dim escapedTable As String = tableSelector.Replace("'", "\'")
            Dim escapedText As String = Newtonsoft.Json.JsonConvert.ToString(headerText)

            ' 先在 thead 的第一行查找，再退回 tbody 的第一行
            Dim js As String = $"(function(){{
                                    var table = document.querySelector('{escapedTable}');
                                    if (!table) return 0;
                                    var headers = table.querySelectorAll('thead tr:first-child th, thead tr:first-child td');
                                    if (headers.length === 0) {{
                                        headers = table.querySelectorAll('tbody tr:first-child th, tbody tr:first-child td');
                                    }}
                                    for (var i = 0; i < headers.length; i++) {{
                                        var text = (headers[i].textContent || '').trim();
                                        if (text.indexOf({escapedText}) !== -1) {{
                                            return i + 1;
                                        }}
                                    }}
                                    return 0;
                                }})()"

            ' The script returns the 1-based position of the first header cell whose trimmed text
            ' contains headerText. With "No.", "Name", "Qty", asking for "N" gives 1, because
            ' "No." also contains N.
            Dim result As String = ExecuteScript(js, Nothing, 15000, False)
            Dim colIndex As Integer = 0
            ' A result that cannot be parsed leaves colIndex at 0, the same value as "not found".
            Integer.TryParse(result, colIndex)
            Return colIndex
        Catch ex As Exception
            DebugLog($"GetColumnIndex 异常: {ex.Message}")
            Return 0
        End Try
    End Function

    ''' <summary>Layer 弹窗选择器构建</summary>
    Private Function GetLayerSelector(typeName As String, base As String, cont As String, b2 As String, eq As String, Optional childClass As String = "", Optional childTag As String = "") As String
        ' Example: childClass "title", empty base, cont and b2, and type "page" give `
        ' div[id*="layui-layer"][type="page"]>[class*="title"]`.
        Dim typeAttr As String = If(String.IsNullOrEmpty(childClass), "", $">[class*=""{childClass}""]")
        Dim tagSel As String = If(String.IsNullOrEmpty(childTag), "", childTag)
        ' cont and b2 apply to the layer div itself, before the child class or tag is appended.
        Return $"{base} div[id*=""layui-layer""][type=""{typeName}""]{cont}{b2}{typeAttr}{tagSel}{eq}"
    End Function

    ''' <summary>查询基础选择器静态映射</summary>
    Private Function GetBaseSelectorFast(mode As Integer) As String
        Dim selector As String = Nothing
        ' A mode with no map entry yields an empty string.
        If BaseSelectorMap.TryGetValue(mode, selector) Then
            Return selector
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' 构建多选择器（and 用 :contains() 链式拼接，其它用 , 连接）
    ''' </summary>
    Private Function BuildMultiSelector(mode As Integer, base As String, b2 As String, eq As String, tr As String, td As String, searchText As String, logic As String) As String
        ' 支持半角逗号、全角逗号和竖线分隔
        Dim separators() As Char = {","c, "，"c, "|"c}

        ' Example: "A, B|A" with logic "or", mode 1 and base "X" splits into A, B, A, then trims
        ' and removes duplicates to A and B. The result is "X:contains('A'), X:contains('B')".
        Dim texts() As String = searchText.Split(separators, StringSplitOptions.RemoveEmptyEntries)

        ' 去空白，转义单引号，去空，去重
        Dim textList As List(Of String) = texts.
            Select(Function(t) t.Trim().Replace("'", "\'")).
            Where(Function(t) Not String.IsNullOrEmpty(t)).
            Distinct().
            ToList()

        ' Zero texts give no :contains; one text behaves like the single-value path. In both cases
        ' rawText stays the full original searchText.
        If textList.Count <= 1 Then ' 只有1个值时，按单值处理
            Dim searchResultX As String = If(textList.Count = 0, "", $":contains('{textList(0)}')")
            Return RouteByTemplate(mode, base, b2, eq, searchResultX, tr, td, searchText)
        End If

        ' 多个文本
        Select Case logic.ToUpper()
            ' With AND the :contains filters are chained, so one element must contain every text,
            ' for example "X:contains('A'):contains('B')". The comparison is case-insensitive
            ' because logic is upper-cased.
            Case "AND" ' 输出示例：div:contains('文本1'):contains('文本2')
                Dim separator As String = ""
                Dim sContent As String = String.Join(separator, textList.Select(Function(t) $":contains('{t}')"))
                Return RouteByTemplate(mode, base, b2, eq, sContent, tr, td, searchText)
            Case Else ' 输出示例：td:contains('AAA'), td:contains('BBB')
                ' 每个文本生成一个完整选择器
                Dim selectors = textList.Select(Function(text) RouteByTemplate(mode, base, b2, eq, $":contains('{text}')", tr, td, text))
                Return String.Join(", ", selectors)
        End Select
    End Function

    ''' <summary>
    ''' 重置所有缓存（BaseResolveCache 与 jQuery 探测）
    ''' </summary>
    Public Sub ClearAllCaches() Implements ICDPWebSocket.ClearAllCaches
        ' Both the resolve cache and _jqueryOkKey are reset together, so the next
        ' GetDefaultSelector call runs detection again for every base.
        BaseResolveCache.Clear()
        _jqueryOkKey = Nothing
        DebugLog("[缓存系统] 缓存已清空（BaseResolveCache + jQuery探测）")
    End Sub
End Class
End Namespace
