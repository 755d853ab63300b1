' Reads form and table structure and values from the page in the connected browser: it builds
' JavaScript source strings, runs them through ExecuteScript and returns the JSON text they
' produce. The wrapper methods then pass that text to mJson or mDic. SerializeForm is the hub. It
' maps numeric selector shortcuts, can narrow by text and waits for the element. It then runs the
' jQuery script from BuildFormSerializationScript, and falls back to SerializeFormBackup, which
' also reads the shared _currentFrameSelector. GetUsername and its helpers fill the shared
' _username field, with a card lookup cached in _cardCompanyName and _cardCompanyDone as the last
' resort.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket

    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket


#Region "===== 表单 ====="
        ' ==================== 私有辅助方法 ====================


        ''' <summary>
        ''' 在指定上下文中切换到目标框架（支持 iframe 标签）
        ''' </summary>
        ''' <param name="context">框架上下文路径 ("top" 表示主文档)</param>
        ''' <param name="frameSelector">最终框架的选择器（如 "form[id]"），为空则仅切换到内层文档</param>
        ''' <returns>是否成功</returns>
        Private Function SwitchToFrameByContext(context As String, Optional ByVal frameSelector As String = "") As Boolean
            ' Every path ends in a Boolean: exceptions from parsing the path or switching are
            ' logged and reported as False instead of being thrown to the caller.
            Try
                ' An empty context or exactly "top" means the main document, so frameSelector is
                ' ignored in that case.
                If String.IsNullOrEmpty(context) OrElse context = "top" Then
                    Return SwitchToDocument()
                End If

                ' The context is a slash-separated path. parts(0) is taken to be "top" and is
                ' skipped by the loop below, whatever it contains.
                Dim parts As String() = context.Split("/"c)
                Dim selectors As New List(Of String)

                ' 从第二级开始（parts(0) 是 "top"）
                For i As Integer = 1 To parts.Length - 1
                    ' Only the first bracketed number in a segment is used, and segments without
                    ' one add nothing. Example: "top/iframe[0]/iframe[2]" with frameSelector
                    ' "form[id]" yields "iframe:nth-of-type(1) iframe:nth-of-type(3) form[id]".
                    Dim m = System.Text.RegularExpressions.Regex.Match(parts(i), "\[(\d+)\]")
                    If m.Success Then
                        ' The path index is zero-based while :nth-of-type is one-based, hence the
                        ' +1. A number too large for Integer makes CInt throw, and the catch then
                        ' returns False.
                        Dim index As Integer = CInt(m.Groups(1).Value) + 1
                        selectors.Add($"iframe:nth-of-type({index})")
                    End If
                Next

                ' 追加最终的 form 选择器
                If Not String.IsNullOrEmpty(frameSelector) Then
                    selectors.Add(frameSelector)
                End If

                ' The parts are joined with spaces into one descendant selector string, which
                ' SwitchToFrame receives whole.
                Dim finalSelector As String = String.Join(" ", selectors)
                ' If no segment carried an index and no frameSelector was given, nothing is left
                ' to target, so the call falls back to the top document instead of passing an
                ' empty selector.
                If String.IsNullOrEmpty(finalSelector) Then
                    Return SwitchToDocument()
                End If

                DebugLog($"SwitchToFrameByContext: 切换到 {finalSelector}")
                Return SwitchToFrame(False, finalSelector, Nothing)
            Catch ex As Exception
                DebugLog($"SwitchToFrameByContext异常: {ex.Message}")
                Return False
            End Try
        End Function
        ' ==================== 核心公开方法 ====================

        ''' <summary>
        ''' 获取表单空模板JSON（字段名为key，value全为空字符串）
        ''' 用于生成待填充的模板数据
        ''' </summary>
        ''' <param name="baseSelector">表单选择器，默认 "form[id]"</param>
        ''' <param name="fieldList">指定要提取的字段白名单（逗号分隔）。留空=提取所有字段</param>
        ''' <param name="includeHidden">是否包含隐藏域，默认 True</param>
        ''' <param name="includeDisabled">是否包含禁用字段，默认 True</param>
        ''' <returns>空模板JSON字符串，如 {"grbh":"","xm":"","sfzhm":""}</returns>
        ''' <remarks>
        ''' 应用场景：
        ''' 1. 生成待填充的表单模板
        ''' 2. 获取表单字段结构供模板设计
        ''' 3. 配合后续设值方法一次性批量填充
        ''' </remarks>
        Public Function GetFormEmptyJson(Optional ByVal baseSelector As String = "form[id]",
                                         Optional ByVal fieldList As String = "",
                                         Optional ByVal includeHidden As Boolean = True,
                                         Optional ByVal includeDisabled As Boolean = True) As String Implements ICDPWebSocket.GetFormEmptyJson
            Try
                ' Connects to the current target first when no connection is open, since the
                ' script below needs one to run.
                If Not IsConnected("") Then ConnectCurrent(False)

                ' The selector is placed inside a single-quoted JavaScript literal in the script,
                ' so it goes through EscapeJsString before interpolation.
                Dim safeSelector As String = EscapeJsString(baseSelector)
                Dim fieldsArr = New String() {}
                If Not String.IsNullOrWhiteSpace(fieldList) Then
                    ' Full-width and ASCII commas and semicolons all act as separators, and blank
                    ' entries are dropped. So "xm，sfzhm; grbh" becomes ["xm","sfzhm","grbh"]; an
                    ' empty array later means no whitelist.
                    fieldsArr = fieldList.Split({","c, "，"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries) _
                        .Select(Function(s) s.Trim()) _
                        .Where(Function(s) Not String.IsNullOrEmpty(s)) _
                        .ToArray()
                End If

                ' 读取当前页面表单结构，返回 {field:"", ...} 空模板
                Dim script As String = $"(function(){{
                                    try {{
                                        var selector = '{safeSelector}';
                                        var form = document.querySelector(selector);
                                        if (!form) return '{{}}';

                                        var wantFields = {JsonConvert.SerializeObject(fieldsArr)};
                                        var hasFilter = wantFields.length > 0;
                                        var result = {{}};
                                        var seen = new Set();

                                        var elements = form.querySelectorAll('input, select, textarea');
                                        for (var i = 0; i < elements.length; i++) {{
                                            var el = elements[i];
            
                                            // 可见性/状态过滤
                                            var style = window.getComputedStyle(el);
                                            var isHidden = (style.display === 'none' || style.visibility === 'hidden' || el.type === 'hidden');
                                            var isDisabled = el.disabled;
                                            if (!{includeHidden.ToString.ToLower} && isHidden) continue;
                                            if (!{includeDisabled.ToString.ToLower} && isDisabled) continue;

                                            // 取字段名：name优先，其次id
                                            var key = el.name || el.id;
                                            if (!key) continue;
            
                                            // 去重：同名radio/checkbox只取一次
                                            if (seen.has(key)) continue;
                                            seen.add(key);

                                            // 白名单过滤
                                            if (hasFilter && wantFields.indexOf(key) === -1) continue;

                                            result[key] = '';
                                        }}
        
                                        return JSON.stringify(result);
                                    }} catch(e) {{
                                        console.error('[GetFormEmptyJson] 错误:', e);
                                        return '{{}}';
                                    }}
                                }})()"

                ' The script reads the first element matching the selector and walks its inputs,
                ' selects and textareas in document order, keying each by name or else id. Hidden
                ' means display:none or visibility:hidden in the element's own computed style, or
                ' type hidden. A key is kept only the first time it appears, so a radio group
                ' named "sex" gives a single "sex" entry. A missing form or a script error returns
                ' "{}".
                Dim jsonResult As String = ExecuteScript(script, Nothing, 15000, False)
                ' An empty result from ExecuteScript is normalised to "{}" for the caller.
                Return If(String.IsNullOrEmpty(jsonResult), "{}", jsonResult)

            Catch ex As Exception
                ' Any exception, including one raised while connecting, is logged and turned into
                ' "{}" rather than propagated.
                DebugLog($"GetFormEmptyJson 异常: {ex.Message}")
                Return "{}"
            End Try
        End Function

        ''' <summary>
        ''' 获取表格列模板JSON（列名为key，返回一个空白行模板）
        ''' 用于生成待填充的表格模板
        ''' </summary>
        ''' <param name="baseSelector">表格选择器，默认 "table[id][style]"</param>
        ''' <param name="fieldList">指定要包含的列（逗号分隔），留空=所有列。用于白名单过滤</param>
        ''' <param name="useDisplayTitle">false=用 data-field 属性名 ; true=用表头display文本（默认False）</param>
        ''' <returns>空白行模板JSON，如 [{"JEBID":"","MC":"","YE":""}]</returns>
        ''' <remarks>
        ''' 应用场景：
        ''' 1. 生成待填充的表格模板行
        ''' 2. 获取表格列结构供模板设计
        ''' 3. 配合后续表格批量填充使用
        ''' </remarks>
        Public Function GetTableEmptyJson(Optional ByVal baseSelector As String = "table[id][style]",
                                          Optional ByVal fieldList As String = "",
                                          Optional ByVal useDisplayTitle As Boolean = False) As String Implements ICDPWebSocket.GetTableEmptyJson
            Try
                ' As in GetFormEmptyJson, a connection is opened first when none is present.
                If Not IsConnected("") Then ConnectCurrent(False)

                Dim safeSelector As String = EscapeJsString(baseSelector)
                Dim fieldsArr = New String() {}
                If Not String.IsNullOrWhiteSpace(fieldList) Then
                    ' Same separator rule as in GetFormEmptyJson: "A,B；C" gives ["A","B","C"], and
                    ' an empty array disables filtering.
                    fieldsArr = fieldList.Split({","c, "，"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries) _
                        .Select(Function(s) s.Trim()) _
                        .Where(Function(s) Not String.IsNullOrEmpty(s)) _
                        .ToArray()
                End If

                ' 多策略取列定义（避免jQuery空选择器/原生querySelectorAll的上下文差异）
                ' 返回 [{"field":""}] 空白行模板
                Dim script As String = $"(function(){{
                                    try {{
                                        var selector = '{safeSelector}';
                                        var useTitle = {useDisplayTitle.ToString.ToLower};
                                        var $table = $(selector).first();
        
                                        if (!$table.length) {{
                                            console.error('[GetTableEmptyJson] 未找到表格: ' + selector);
                                            return '[]';
                                        }}

                                        var fields = [];

                                        // 策略1：Bootstrap Table 列定义（最可靠）
                                        try {{
                                            var opts = $table.bootstrapTable('getOptions');
                                            if (opts && opts.columns && opts.columns[0]) {{
                                                opts.columns[0].forEach(function(c){{
                                                    if (c.field && c.field !== 'bs-checkbox' && c.field !== '0') fields.push(c.field);
                                                }});
                                            }}
                                        }} catch(e) {{}}

                                        // 策略2：原生表头 th[data-field]（jQuery 链式，避免原生 querySelectorAll 上下文差异）
                                        if (fields.length === 0) {{
                                            $table.find('thead th[data-field]').each(function(){{
                                                var f = $(this).attr('data-field');
                                                if (f && f !== 'bs-checkbox' && f !== '0') fields.push(f);
                                            }});
                                        }}

                                        // 策略3：兜底，用表头文本或索引
                                        if (fields.length === 0) {{
                                            $table.find('thead tr:first-child th').each(function(idx){{
                                                var f = $(this).attr('data-field');
                                                if (!f) f = useTitle ? ($(this).text() || '').trim() : ('col_' + idx);
                                                if (f && f !== 'bs-checkbox' && f !== '0') fields.push(f);
                                            }});
                                        }}

                                        // 白名单过滤
                                        var wantFields = {JsonConvert.SerializeObject(fieldsArr)};
                                        var hasFilter = wantFields.length > 0;
                                        if (hasFilter) {{
                                            fields = fields.filter(function(f){{
                                                return wantFields.indexOf(f) !== -1;
                                            }});
                                        }}

                                        // 组装空白行
                                        var blankRow = {{}};
                                        fields.forEach(function(f){{
                                            blankRow[f] = '';
                                        }});

                                        return JSON.stringify([blankRow]);
                                    }} catch(e) {{
                                        console.error('[GetTableEmptyJson] 错误:', e);
                                        return '[]';
                                    }}
                                }})()"

                ' The script needs jQuery's $ on the page and uses only the first match. Columns
                ' come from the first strategy that yields any: the Bootstrap Table options' first
                ' header row, then thead th[data-field], then the first header row's cells. In the
                ' last strategy, a cell without data-field becomes its trimmed text when
                ' useDisplayTitle is true, or "col_" plus its index otherwise, so the third
                ' unnamed cell is "col_2". The names "bs-checkbox" and "0" are skipped in every
                ' strategy.
                Dim jsonResult As String = ExecuteScript(script, Nothing, 15000, False)
                ' The whitelist filters after discovery and keeps discovery order, not list order.
                ' If no column survives, the result is [{}], which is non-empty and returned as
                ' is; "[]" comes only from a missing table, a script error or an empty result.
                Return If(String.IsNullOrEmpty(jsonResult), "[]", jsonResult)

            Catch ex As Exception
                ' Exceptions are logged and reported as "[]", matching the array shape of a normal
                ' result.
                DebugLog($"GetTableEmptyJson 异常: {ex.Message}")
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' 序列化表单（SerializeForm 的简写）
        ''' </summary>
        Public Function SF(Optional ByVal baseSelector As String = "form[id]",
                           Optional ByVal searchText As String = "",
                           Optional ByVal fieldList As String = "",
                           Optional ByVal includeHidden As Boolean = True,
                           Optional ByVal includeDisabled As Boolean = True,
                           Optional ByVal waitS As Single = 0,
                           Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "") As String Implements ICDPWebSocket.SF
            ' Forwards to SerializeForm with the same arguments, except that the final one is
            ' passed as an empty string.
            Return SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, waitS, "")
        End Function

        ''' <summary>
        ''' 序列化表单为JSON字符串（字段名为key）
        ''' </summary>
        ''' <param name="baseSelector">表单选择器；数字 1=当前表单，2=激活的 div</param>
        ''' <param name="searchText">结合baseSelector按文本搜索匹配的表单</param>
        ''' <param name="fieldList">指定要提取的字段（逗号分隔），留空=所有字段</param>
        ''' <param name="includeHidden">是否包含隐藏域</param>
        ''' <param name="includeDisabled">是否包含禁用字段</param>
        ''' <param name="waitS">等待元素出现的秒数</param>
        Public Function SerializeForm(Optional ByVal baseSelector As String = "form[id]",
                                      Optional ByVal searchText As String = "",
                                      Optional ByVal fieldList As String = "",
                                      Optional ByVal includeHidden As Boolean = True,
                                      Optional ByVal includeDisabled As Boolean = True,
                                      Optional ByVal waitS As Single = 0,
                                      Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "") As String Implements ICDPWebSocket.SerializeForm
            DebugLog($"VBA调用SerializeForm: selector={baseSelector}, 框架={_currentFrameSelector}")
            ' jQuery is ensured first because the main script relies on $ and otherwise returns an
            ' error object instead of field data.
            EnsureJQuery()
            ' A fieldList made of exactly two double-quote characters is treated as no whitelist,
            ' the same as an empty string.
            If fieldList = """""" Then fieldList = ""
            ' Numeric shortcuts: "1" becomes SW_TRV_FORM_SEL and "2" the div whose class contains
            ' "active". Any other number is left as literal selector text; CInt rounds, so "1.5"
            ' maps to 2.
            If IsNumeric(baseSelector) Then
                Select Case CInt(baseSelector)
                    Case 1
                        baseSelector = SW_TRV_FORM_SEL
                    Case 2
                        baseSelector = "div[class*='active']"
                End Select
            End If
            ' With search text, the base selector is replaced by what FindSelectorBaseByText
            ' returns for it. The wait and both scripts then use that replaced selector.
            If searchText <> "" Then baseSelector = FindSelectorBaseByText(baseSelector, searchText, False, "")
            ' PreWaitElement receives the final selector and waitS before any script runs, so the
            ' read happens after the wait.
            PreWaitElement(baseSelector, waitS)

            Dim script As String = BuildFormSerializationScript(baseSelector, fieldList, includeHidden, includeDisabled, False)
            Dim jsonResult As String = ExecuteScript(script, Nothing, 15000, False)
            ' Only an empty result, "{}" or "[]" triggers the backup. An error object such as
            ' {"error":"..."} from the main script matches none of these and is returned without
            ' trying the backup.
            If String.IsNullOrEmpty(jsonResult) OrElse jsonResult = "{}" OrElse jsonResult = "[]" Then
                DebugLog("主方法返回空，尝试备用方案")
                ' The backup reads only elements that have a name attribute, and it reports
                ' checkboxes and radios by value rather than checked state. Its JSON can therefore
                ' differ in shape from the main script's.
                jsonResult = SerializeFormBackup(baseSelector, fieldList, includeHidden, includeDisabled)
            End If
            ' An empty backup result is normalised to "{}".
            Return If(String.IsNullOrEmpty(jsonResult), "{}", jsonResult)
        End Function

        ''' <summary>
        ''' Returns False at once for an empty application name. Otherwise the result is exactly
        ''' that of mApi.CheckLicenseFast, which is told whether the current page is a single-window
        ''' URL.
        ''' </summary>
        Private Function GetSwValidateFast(appName As String) As Boolean
            If String.IsNullOrEmpty(appName) Then
                Return False
            Else
                ' Called for its side effect of refreshing _username before the check; the
                ' returned value is not used here.
                GetUsername("")
                Dim isSingleWindow As Boolean = IsSingleWindowURL(Nothing)
                If Not mApi.CheckLicenseFast(appName, 0, 0, False, isSingleWindow) Then
                    Return False
                Else
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' 获取当前使用帐户；传入非空值时直接设置
        ''' </summary>
        Public Function GetUsername(Optional ByVal username As String = "") As String Implements ICDPWebSocket.GetUsername
            ' A non-empty argument overrides detection: it is stored and echoed back without
            ' touching the page.
            If Not String.IsNullOrEmpty(username) Then
                _username = username
                Return username
            Else
                ' Detection branches on whether the current page is a single-window URL. Nothing
                ' is passed here, while GetUsernameFromAnyPage passes explicit URLs.
                Dim isSingleWindow As Boolean = IsSingleWindowURL(Nothing)
                If Not isSingleWindow Then
                    ' On a page that SwIsLocalSwPage accepts, the welcome reader is tried first,
                    ' and an empty result falls through to the card lookup.
                    If SwIsLocalSwPage(Url()) Then
                        _username = GetUsernameFromWelcome()
                        If String.IsNullOrEmpty(_username) Then _username = GetUsernameFromCard()
                    Else
                        ' Otherwise every browser page is scanned. GetUsernameFromAnyPage sets
                        ' _username itself on success, so only its failure needs the card fallback
                        ' here.
                        If Not GetUsernameFromAnyPage() Then _username = GetUsernameFromCard()
                    End If
                Else
                    Dim text As String = ""
                    Dim firstPart As String
                    Try
                        ' A failure to read the element is logged and leaves text empty. The
                        ' empty-first-part check below then sends the call to the card fallback.
                        text = FindElementByCss("61", "", 0, 1, 2, "", 0, 0, "and或or", "", "")(True)
                    Catch ex As Exception
                        DebugLog($"[WARN:GetUsername] 61(#userInfo) 取 Text 异常: {ex.Message}")
                    End Try
                    ' The account is the text before the first space, so "abc 退出" gives "abc".
                    ' Split of an empty string yields one empty element, so index 0 exists.
                    firstPart = Split(text, " ")(0)
                    If String.IsNullOrEmpty(firstPart) Then
                        DebugLog($"[WARN:GetUsername] 61(#userInfo) Text 为空或首段空（元素在、内容未填充？原始=[{text}]）——判定为未提取使用帐户")
                        _username = GetUsernameFromCard()
                    Else
                        _username = firstPart
                    End If
                End If
                ' The field is returned as stored, so a later call without an argument detects
                ' again and overwrites it.
                Return _username
            End If
        End Function

        ''' <summary>
        ''' 从卡档案读取企业名称作为使用帐户（仅读取一次）
        ''' </summary>
        Private Function GetUsernameFromCard() As String
            ' The card is read at most once per instance: after the first attempt, successful or
            ' not, the cached value is returned.
            If _cardCompanyDone Then
                Return _cardCompanyName
            Else
                ' Callers receive this placeholder text, and it is cached, when no company name
                ' can be read.
                Dim fallback As String = "未提取使用帐户"
                Try
                    Dim swFunc As New Global.VelreDex.SwFunctionCOM.SwFunctionCOM()
                    Dim info As Object = swFunc.CardGetInfoData()
                    ' A result that is not an array is logged as its string form and ends in the
                    ' fallback.
                    If TypeOf info Is Array Then
                        Dim arr As Array = DirectCast(info, Array)
                        ' Only a two-dimensional array whose first dimension covers row 5 is
                        ' accepted, because the fast path reads cell (5,2).
                        If arr.Rank = 2 AndAlso arr.GetLowerBound(0) <= 5 AndAlso Not (arr.GetUpperBound(0) < 5) Then
                            ' Fast path: cell (5,2) is used as the company name when it is
                            ' non-blank after trimming.
                            Dim company As String = Convert.ToString(arr.GetValue(5, 2)).Trim()
                            If company <> "" Then
                                _cardCompanyName = company
                                DebugLog("[GetUsername] 卡读兜底成功: (5,2)=" & company)
                                _cardCompanyDone = True
                                Return company
                            End If
                            ' Otherwise every row is scanned for the key "企业名称" in column 1, and
                            ' the first non-blank value in column 2 of such a row is used.
                            For r As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                                If Convert.ToString(arr.GetValue(r, 1)).Trim() = "企业名称" Then
                                    company = Convert.ToString(arr.GetValue(r, 2)).Trim()
                                    If company <> "" Then
                                        _cardCompanyName = company
                                        DebugLog("[GetUsername] 卡读兜底成功(键名扫描 r=" & CStr(r) & "): " & company)
                                        _cardCompanyDone = True
                                        Return company
                                    End If
                                End If
                            Next
                            DebugLog("[GetUsername] 卡读兜底: 卡档案数组中企业名称无值（键名扫描落空）")
                        Else
                            DebugLog($"[GetUsername] 卡读兜底: 返回数组形态不符 Rank={arr.Rank} 上界={arr.GetUpperBound(0)}")
                        End If
                    Else
                        DebugLog("[GetUsername] 卡读兜底失败: " & Convert.ToString(info))
                    End If
                Catch ex As Exception
                    DebugLog("[GetUsername] 卡读兜底异常: " & ex.Message)
                End Try
                ' Reached after any failure or exception. Marking the read as done here means a
                ' failed card read is not retried for this instance.
                _cardCompanyName = fallback
                _cardCompanyDone = True
                Return fallback
            End If
        End Function

        ''' <summary>
        ''' 遍历浏览器所有页面，从单一窗口页面读取使用帐户
        ''' </summary>
        Private Function GetUsernameFromAnyPage() As Boolean
            ' Returns True only after storing a name; exceptions outside the per-page read are
            ' logged and reported as False.
            Try
                ' Target.getTargets lists the browser's targets. A missing response, result or
                ' targetInfos ends the search with False.
                Dim response As JObject = SendCommandSync("Target.getTargets", New JObject(), 3000)
                If response Is Nothing Then
                    Return False
                End If
                Dim result As JToken = response("result")
                If result Is Nothing OrElse result("targetInfos") Is Nothing Then
                    Return False
                End If
                ' Targets are tried in the order the browser lists them. Only those of type "page"
                ' with a non-empty URL that IsSingleWindowURL accepts are considered.
                For Each target As JToken In result("targetInfos")
                    If target("type") Is Nothing OrElse Convert.ToString(target("type")) <> "page" Then
                        Continue For
                    End If
                    Dim pageUrl As String = Convert.ToString(target("url"))
                    If String.IsNullOrEmpty(pageUrl) Then
                        Continue For
                    End If
                    If Not IsSingleWindowURL(pageUrl) Then
                        Continue For
                    End If
                    ' Switching attaches to that page so that the element lookup reads it. The
                    ' method does not switch back afterwards, so the current page can change
                    ' whether or not a name is found.
                    If Not SwitchToWindow(pageUrl, 30, 1, True, "", "") Then
                        Continue For
                    End If
                    ' Errors while reading one page are swallowed, so the scan moves on to the
                    ' next candidate.
                    Try
                        ' Same extraction as in GetUsername, taking the text before the first
                        ' space; an empty name moves on to the next page.
                        Dim name As String = Split(FindElementByCss("61", "", 0, 1, 2, "", 0, 0, "and或or", "", "")(True), " ")(0)
                        If Not String.IsNullOrEmpty(name) Then
                            _username = name
                            Return True
                        End If
                    Catch ex As Exception
                    End Try
                Next
                Return False
            Catch ex As Exception
                DebugLog($"[GetUsernameFromAnyPage] {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 序列化表单并解析为对象
        ''' </summary>
        Public Function SerializeFormToObj(Optional ByVal baseSelector As String = "form[id]",
                                           Optional ByVal searchText As String = "",
                                           Optional ByVal fieldList As String = "",
                                           Optional ByVal includeHidden As Boolean = True,
                                           Optional ByVal includeDisabled As Boolean = True,
                                           Optional ByVal No As Integer = 2,
                                           Optional ByVal waitS As Single = 0,
                                           Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "",
                                           Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As Object Implements ICDPWebSocket.SerializeFormToObj
            ' The form is serialized through SerializeForm first, then mJson.ParseJson converts
            ' the text, guided by fieldList and No.
            Dim jsonText As String = SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, waitS, "")
            Return mJson.ParseJson(jsonText, fieldList, No, False, vbTab, vbCrLf, "")
        End Function

        ''' <summary>
        ''' 序列化表单并转为字典
        ''' </summary>
        Public Function SerializeFormToDic(Optional ByVal baseSelector As String = "form[id]",
                                           Optional ByVal searchText As String = "",
                                           Optional ByVal fieldList As String = "",
                                           Optional ByVal includeHidden As Boolean = True,
                                           Optional ByVal includeDisabled As Boolean = True,
                                           Optional ByVal No As Integer = 2,
                                           Optional ByVal waitS As Single = 0,
                                           Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "",
                                           Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As Global.VelreDex.DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.SerializeFormToDic
            Dim jsonText As String = SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, waitS, "")
            ' The serialized JSON text is loaded through mDic.AddJSON, and that call's result is
            ' returned.
            Return mDic.AddJSON(jsonText)
        End Function

        ''' <summary>
        ''' 序列化表单并解析为JSON对象
        ''' </summary>
        Public Function SerializeFormToJsonObject(Optional ByVal baseSelector As String = "form[id]",
                                                  Optional ByVal searchText As String = "",
                                                  Optional ByVal fieldList As String = "",
                                                  Optional ByVal includeHidden As Boolean = True,
                                                  Optional ByVal includeDisabled As Boolean = True,
                                                  Optional ByVal waitS As Single = 0,
                                                  Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "") As Global.VelreDex.JsonCOM.IJsonObject Implements ICDPWebSocket.SerializeFormToJsonObject
            ' Every failure yields a new empty JsonObject instead of an exception.
            Try
                Dim jsonText As String = SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, waitS, baseSelector_当前表单1税费当前表单2)
                ' Blank text or "{}" gives a fresh empty object without parsing. Any other text,
                ' including an error object from the script, goes to mJson.ParseObject.
                If String.IsNullOrWhiteSpace(jsonText) OrElse jsonText = "{}" Then
                    Return New Global.VelreDex.JsonCOM.JsonObject()
                End If
                Return mJson.ParseObject(jsonText)
            Catch ex As Exception
                DebugLog($"SerializeFormToJsonObject 异常: {ex.Message}")
                Return New Global.VelreDex.JsonCOM.JsonObject()
            End Try
        End Function

        ''' <summary>
        ''' Builds the primary jQuery-based script and returns it unexecuted; SerializeForm runs it.
        ''' </summary>
        Private Function BuildFormSerializationScript(selector As String, fieldList As String, includeHidden As Boolean, includeDisabled As Boolean, Optional ByVal includeOptionText As Boolean = False) As String
            ' An empty selector falls back to SW_TRV_FORM_SEL.
            Dim formSel As String = If(String.IsNullOrEmpty(selector), SW_TRV_FORM_SEL, selector)
            ' mJson.PlaceHolderFields turns fieldList into the whitelist array. The script treats
            ' an empty array as no filter.
            Dim fields As String() = mJson.PlaceHolderFields(fieldList, True)
            Dim fieldsJson As String = JsonConvert.SerializeObject(fields)
            ' The flags are lowered so that "True" becomes the JavaScript literal true.
            Dim hiddenFlag As String = includeHidden.ToString().ToLower()
            Dim disabledFlag As String = includeDisabled.ToString().ToLower()
            ' JsonConvert.ToString yields a quoted, escaped JavaScript string literal, so the
            ' selector is embedded without manual escaping.
            Dim selJson As String = JsonConvert.ToString(formSel)
            ' Only the first matching form is read, keying each field by name or else id; hidden
            ' means jQuery :hidden or type hidden. Checkboxes and radios store their checked
            ' Boolean, and other fields store their value or ''. Each element assigns
            ' result[name], so later fields with the same name overwrite earlier ones: in a radio
            ' group "sex" whose first option is checked, the stored value is the last option's
            ' false.
            Dim script As String = $"
                        (function(){{
                            try {{
                                var sel = {selJson};
                                if (typeof $ === 'undefined') return '{{""error"":""jQuery未加载""}}';
            
                                var $forms = $(sel);
                                if ($forms.length === 0) return '{{}}';
            
                                var result = {{}};
                                var arrFld = {fieldsJson};
                                var includeHidden = {hiddenFlag};
                                var includeDisabled = {disabledFlag};
            
                                $forms.first().find('input, select, textarea').each(function(){{
                                    var $f = $(this);
                                    var name = $f.attr('name') || $f.attr('id') || '';
                                    if (!name) return;
                
                                    if (!includeHidden && ($f.is(':hidden') || $f.attr('type') === 'hidden')) return;
                                    if (!includeDisabled && $f.prop('disabled')) return;
                                    if (arrFld.length > 0 && arrFld.indexOf(name) === -1) return;
                
                                    var tagName = $f.prop('tagName').toLowerCase();
                                    var inputType = ($f.attr('type') || '').toLowerCase();
                
                                    if (tagName === 'input' && (inputType === 'checkbox' || inputType === 'radio')) {{
                                        // 【修改】选项框返回布尔值 true/false
                                        result[name] = $f.prop('checked');
                                    }} else if (tagName === 'select') {{
                                        // 下拉框返回value字符串
                                        result[name] = $f.val() || '';
                                    }} else {{
                                        // 普通输入框返回value字符串
                                        result[name] = $f.val() || '';
                                    }}
                                }});
            
                                return JSON.stringify(result);
                            }} catch(e) {{
                                return JSON.stringify({{error: String(e.message)}});
                            }}
                        }})()"
            Return script
        End Function

        ''' <summary>
        ''' Second-chance serializer. It runs its own plain-DOM script and returns the raw result,
        ''' which may be empty.
        ''' </summary>
        Private Function SerializeFormBackup(selector As String, fieldList As String, includeHidden As Boolean, includeDisabled As Boolean) As String
            Dim formSel As String
            If String.IsNullOrEmpty(selector) Then
                formSel = SW_TRV_FORM_SEL
            Else
                formSel = selector
            End If
            Dim selJson As String = JsonConvert.ToString(formSel)
            Dim fieldsJson As String = JsonConvert.SerializeObject(mJson.PlaceHolderFields(fieldList, True))
            Dim hiddenFlag As String = includeHidden.ToString().ToLower()
            Dim disabledFlag As String = includeDisabled.ToString().ToLower()
            Dim script As String
            ' With no stored frame selector the form is searched in the top document. Otherwise it
            ' is searched inside the document of the iframe matched by _currentFrameSelector.
            If String.IsNullOrEmpty(_currentFrameSelector) Then
                ' Plain DOM version: only fields with a name attribute are read, and values are
                ' always strings. A field counts as hidden when its type is hidden or it has no
                ' layout box. Later fields with the same name overwrite earlier ones.
                script = $"
                    (function(){{
                        try {{
                            // 简化版本
                            var form = document.querySelector({selJson});
                            if (!form) return '{{}}';
        
                            var result = {{}};
                            var arrFld = {fieldsJson};
                            var inputs = form.querySelectorAll('input[name], select[name], textarea[name]');
        
                            for (var i = 0; i < inputs.length; i++) {{
                                var input = inputs[i];
                                if (!{hiddenFlag} && (input.type === 'hidden' || !(input.offsetWidth || input.offsetHeight || input.getClientRects().length))) continue;
                                if (!{disabledFlag} && input.disabled) continue;
                                if (arrFld.length > 0 && arrFld.indexOf(input.name) === -1) continue;
                                result[input.name] = input.value || '';
                            }}
        
                            return JSON.stringify(result);
                        }} catch(e) {{
                            return '{{}}';
                        }}
                    }})()"
            Else
                Dim frameJson As String = JsonConvert.ToString(_currentFrameSelector)
                ' Same logic as the top-document script, but it reaches the form through the
                ' iframe's contentWindow. A missing iframe, an inaccessible frame document or any
                ' error returns "{}".
                script = $"
                    (function(){{
                        try {{
                            var iframe = document.querySelector({frameJson});
                            if (!iframe || !iframe.contentWindow) return '{{}}';
        
                            var frame = iframe.contentWindow;
                            var form = frame.document.querySelector({selJson});
                            if (!form) return '{{}}';
        
                            var result = {{}};
                            var arrFld = {fieldsJson};
                            var inputs = form.querySelectorAll('input[name], select[name], textarea[name]');
        
                            for (var i = 0; i < inputs.length; i++) {{
                                var input = inputs[i];
                                if (!{hiddenFlag} && (input.type === 'hidden' || !(input.offsetWidth || input.offsetHeight || input.getClientRects().length))) continue;
                                if (!{disabledFlag} && input.disabled) continue;
                                if (arrFld.length > 0 && arrFld.indexOf(input.name) === -1) continue;
                                result[input.name] = input.value || '';
                            }}
        
                            return JSON.stringify(result);
                        }} catch(e) {{
                            return '{{}}';
                        }}
                    }})()"
            End If
            ' Returns whatever ExecuteScript yields; SerializeForm handles the empty case.
            Return ExecuteScript(script, Nothing, 15000, False)
        End Function

        ''' <summary>
        ''' Maps Nothing, a number or a name to a TableExportMode, and any unrecognised value gives
        ''' Visible. A numeric string is used only when it is a defined member, and names are
        ''' matched case-insensitively, so "DOM" gives AllDom and "data" gives AllData.
        ''' </summary>
        Private Function ParseMode(mode As Object) As TableExportMode
            If mode Is Nothing Then
                Return TableExportMode.Visible
            Else
                Dim modeText As String = mode.ToString()
                Dim modeNumber As Integer
                If Integer.TryParse(modeText, modeNumber) Then
                    If [Enum].IsDefined(GetType(TableExportMode), modeNumber) Then
                        Return CType(modeNumber, TableExportMode)
                    Else
                        Return TableExportMode.Visible
                    End If
                Else
                    Select Case modeText.ToLower()
                        Case "visible", "v"
                            Return TableExportMode.Visible
                        Case "alldom", "dom"
                            Return TableExportMode.AllDom
                        Case "alldata", "data"
                            Return TableExportMode.AllData
                        Case Else
                            Return TableExportMode.Visible
                    End Select
                End If
            End If
        End Function

        ''' <summary>
        ''' 序列化表格（SerializeTable 的简写）
        ''' </summary>
        ''' <param name="mode">0 仅可见 1 DOM内全部 2 数据层全部</param>
        Public Function ST(Optional ByVal baseSelector As String = "table[id][style]",
                            Optional ByVal searchText As String = "",
                            Optional ByVal part As String = "body",
                            Optional ByVal fieldList As String = "",
                            Optional ByVal useDisplayTitle As Boolean = False,
                            Optional ByVal mode As Object = "alldata",
                                     Optional ByVal No2 As Integer = 1,
                                     Optional ByVal waitS As Single = 0,
                                      Optional ByVal baseSelector_当前列表1税费单列表2 As String = "",
                                     Optional ByVal No2_所有行1选中行2 As String = "",           ' "1"=所有行, "2"=选中行
                                     Optional ByVal mode_visible0_alldom1_alldata2 As String = "",
                                     Optional ByVal part_header_body_all As String = "") As String Implements ICDPWebSocket.ST
            ' Forwards to SerializeTable with the main arguments as given and empty strings for
            ' the last four.
            Return SerializeTable(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, No2, waitS, "", "", "", "")
        End Function
#End Region


    End Class

End Namespace
