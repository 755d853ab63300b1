' Runs navigation, element checks and table export against the hosted WebView2 through injected
' JavaScript, and polls in a loop until a condition holds. Waiting methods check every 200 ms
' until a Stopwatch passes the timeout, and they turn any exception into a logged False.
' SerializeTableAsync builds a script in a StringBuilder and runs it in the frame context. The
' script reads rows from in-memory bootstrap-table data when it can, and otherwise from the
' table's DOM. The JSON text the script returns is then unwrapped once.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Namespace SWWebView2
Partial Public Class SWWebView2Core

    ''' <summary>
    ''' 执行JS，返回布尔值
    ''' </summary>
    ''' <param name="script"></param>
    ''' <returns></returns>
    <ComVisible(False)>
    Public Async Function ExecuteJSBoolAsync(script As String) As Task(Of Boolean)
        ' Only the text "true" (in any case) or "1" counts as true, so any other result, including
        ' an object or an empty string, gives False.
        Dim result = Await ExecuteJSAsync(script)
        Return result.ToLower() = "true" OrElse result = "1"
    End Function

    ''' <summary>
    ''' Returns True as soon as the control's Source matches the URL, without waiting for the
    ''' document to load. The default 30 seconds allows about 150 checks at 200 ms each.
    ''' </summary>
    Public Async Function NavigateAsync(url As String, Optional timeoutSeconds As Single = 30, Optional No As Integer = 1, Optional No仅完整网址_当前页面1新开页面2 As String = "") As Task(Of Boolean)
        Try
            ' With no WebView2 core there is nothing to navigate, so the call fails at once
            ' instead of throwing.
            If _core Is Nothing Then Return False

            ' WebView2 导航
            _core.Navigate(url)

            ' 只等 Source 就结束（不碰 DOM）
            Dim sw = Stopwatch.StartNew()
            While (sw.ElapsedMilliseconds < timeoutSeconds * 1000)
                Dim currentUrl = _core.Source.TrimEnd("/"c).ToLower()
                Dim targetUrl = url.TrimEnd("/"c).ToLower()

                If currentUrl = targetUrl OrElse currentUrl.Contains(targetUrl) Then
                    Return True
                End If

                Await Task.Delay(200)
            End While

            ' A timeout gives False, with no separate signal that tells it apart from a caught
            ' exception.
            Return False

        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides existence with one script evaluation, choosing jQuery or querySelector by the
    ''' selector's syntax.
    ''' </summary>
    Public Async Function ElementExistsAsync(selector As String) As Task(Of Boolean)
        Dim js As String
        If IsJQuerySelector(selector) Then
            ' JsonConvert.ToString escapes the selector into a quoted JS string literal, so quotes
            ' in it cannot break the script. Without a page-level $, the element is reported
            ' missing.
            js = $"(function(){{ if(typeof $!=='undefined'){{ return $({JsonConvert.ToString(selector)}).length > 0; }} return false; }})()"
        Else
            js = $"(function(){{ return document.querySelector({JsonConvert.ToString(selector)}) !== null; }})()"
        End If
        Return Await ExecuteJSBoolAsync(js)
    End Function

    ''' <summary>
    ''' Builds the full selector from the base selector, text and mode, then polls
    ''' ElementExistsAsync every 200 ms until the element appears or the timeout runs out.
    ''' </summary>
    Public Async Function WaitForElementAsync(baseSelector As String,
   Optional timeoutSeconds As Single = 10.0F,
   Optional searchText As String = "",
   Optional preSleepMs As Integer = 100,
   Optional mode As Integer = 0,
   Optional multi As String = "and或or") As Task(Of Boolean)
        Try
            ' 0. 开始前睡眠指定毫秒事件 默认100毫秒,当元素为select时,需要给足够的时间让下拉框加载完成,否则获取不到下拉框的option值 
            Await Task.Delay(preSleepMs)

            ' 1. 拼接选择子，失败则返回False
            Dim fullSelector As String = GetDefaultSelector(baseSelector, searchText, -1, 1, 2, "", mode, multi)
            ' An empty string from GetDefaultSelector means no selector could be built, so there
            ' is nothing to wait for.
            If fullSelector = "" Then Return False

            ' 2. 轮询等待元素出现
            Dim sw = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                If Await ElementExistsAsync(fullSelector) Then
                    Return True
                End If
                Await Task.Delay(200)
            End While

            Return False
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 将符合条件的表格序列化成指定格式的JSON文本
    ''' </summary>
    ''' <param name="baseSelector">表格选择子，默认为 "table[id][style]"</param>
    ''' <param name="searchText">用于定位表格的p、span节点文本，可空</param>
    ''' <param name="part">序列化成当前输出格式包含表头/表体/全部，可选 "header"/"body"/"all"，默认为 "body"</param>
    ''' <param name="fieldList">直接指定listbox多选文字</param>
    ''' <param name="useDisplayTitle">为1输出td，为0输出标题</param>
    ''' <param name="mode">"alldata" 全部的内存数据（数组），"objects" 在当前html显示的表格转成对象数据键值匹配的数组, "childs" 在当前html隐藏的内存中的数据转成json数组</param>
    ''' <returns>JSON 数组或错误信息</returns>
    ''' 调用示例：var r=await dlnwebview2.SerializeTableAsync("table[data-edit='sbxxEditTable']", "启动")
    Public Async Function SerializeTableAsync(
    Optional ByVal baseSelector As String = "table[id][style]",
    Optional ByVal searchText As String = "",
    Optional ByVal part As String = "body",
    Optional ByVal fieldList As String = "",
    Optional ByVal useDisplayTitle As Boolean = False,
    Optional ByVal mode As Object = "alldata",
    Optional No2 As Integer = 1,
    Optional waitS As Single = 0,
     Optional baseSelector_当前列表1税费单列表2 As String = "",
     Optional No2_所有行1选中行2 As String = "",
     Optional mode_visible0_alldom1_alldata2 As String = "",
     Optional part_header_body_all As String = ""
) As Task(Of String)

        ' ===== 0. 如果 waitS > 0，先等待元素出现 =====
        If waitS > 0 Then
            ' The wait result is ignored, so serialization goes ahead even when the table never
            ' appeared, and the script then reports table_not_found.
            Await WaitForElementAsync(baseSelector, waitS)
        End If

        Dim selector As String = baseSelector
        If Not String.IsNullOrEmpty(searchText) Then
            ' A non-empty searchText replaces the base selector with one found through matching
            ' text. An empty result from that lookup ends in the selector_empty error below.
            selector = FindSelectorBaseByText(baseSelector, searchText, False, "")
        End If

        If String.IsNullOrEmpty(selector) Then
            Return "{""error"":""selector_empty""}"
        End If

        Dim selectorEnc = JsonConvert.ToString(selector)

        ' listbox已选择多个字段，使用逗号分隔的字符串
        ' 注意，生成的HTML表格Th要包含相应的data-field属性
        Dim fields As String() = {}
        If Not String.IsNullOrEmpty(fieldList) Then
            ' Splits on ASCII and full-width commas and semicolons as well as "|". For example,
            ' "name， age|id" gives ["name","age","id"].
            fields = fieldList.Split({","c, "，"c, "|"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()).ToArray()
        End If
        Dim fieldsJson As String = JsonConvert.SerializeObject(fields)

        ' mode 处理
        Dim modeStr As String = If(mode IsNot Nothing, mode.ToString().ToLower(), "alldata")
        ' Any value other than 1 reads only the checked rows.
        Dim getDataType As String = If(No2 = 1, "getData", "getSelections") ' 1=所有行 2=选中行

        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("(function() {")
        sb.AppendLine("try {")
        sb.AppendLine(" var doc = window.document;")
        sb.AppendLine(" var tbl = doc.querySelector(" & selectorEnc & ");")
        ' Single quotes are escaped because the selector is placed inside a single-quoted JS
        ' string in the error message.
        sb.AppendLine(" if (!tbl) return JSON.stringify({error: 'table_not_found: " & selector.Replace("'", "\'") & "'});")
        sb.AppendLine(" var fields = " & fieldsJson & ";")
        sb.AppendLine(" var mode = '" & modeStr & "';")
        sb.AppendLine(" var useTitle = " & useDisplayTitle.ToString().ToLower() & ";")
        sb.AppendLine(" var part = '" & part.ToLower() & "';")
        sb.AppendLine(" var getDataType = '" & getDataType & "';")
        sb.AppendLine(" var result = {headers: [], data: [], total: 0};")
        sb.AppendLine("")
        sb.AppendLine(" // ========= Bootstrap-Table 内存数据 ==========")
        ' The in-memory path runs only for alldata or objects with jQuery present. With no rows,
        ' the code falls through to DOM parsing, except that an empty selection returns no rows.
        sb.AppendLine(" if ((mode === 'alldata' || mode === 'objects') && typeof jQuery !== 'undefined') {")
        sb.AppendLine(" var $tbl = jQuery(tbl);")
        sb.AppendLine(" var bt = $tbl.data('bootstrap.table');")
        sb.AppendLine(" var data = null;")
        sb.AppendLine(" if (bt && typeof $tbl.bootstrapTable === 'function') {")
        sb.AppendLine(" data = $tbl.bootstrapTable(getDataType);")
        sb.AppendLine(" }")
        ' An empty selection gives no rows. Otherwise, when the table API returns nothing, this
        ' falls back to the rows held in options.data.
        sb.AppendLine(" if (getDataType === 'getSelections' && bt && data && data.length === 0 && part !== 'header') return JSON.stringify(part === 'body' ? result.data : result);")
        sb.AppendLine(" if ((!data || data.length === 0) && bt && bt.options && bt.options.data) {")
        sb.AppendLine(" data = bt.options.data;")
        sb.AppendLine(" }")
        sb.AppendLine(" if (data && data.length > 0) {")
        ' Column keys come from the first row only, so keys that appear only in later rows are
        ' left out.
        sb.AppendLine(" var allKeys = Object.keys(data[0]);")
        sb.AppendLine(" var keys = (fields.length > 0) ? allKeys.filter(function(k) {")
        sb.AppendLine(" return fields.indexOf(k) !== -1;")
        sb.AppendLine(" }) : allKeys;")
        sb.AppendLine(" result.headers = keys;")
        sb.AppendLine(" for (var i = 0; i < data.length; i++) {")
        sb.AppendLine(" var obj = {};")
        sb.AppendLine(" for (var k = 0; k < keys.length; k++) {")
        sb.AppendLine(" var val = data[i][keys[k]];")
        ' Every value is converted to a string, and null or undefined becomes an empty string, so
        ' the output has the same keys in every row.
        sb.AppendLine(" obj[keys[k]] = val !== undefined && val !== null ? String(val) : '';")
        sb.AppendLine(" }")
        sb.AppendLine(" result.data.push(obj);")
        sb.AppendLine(" }")
        sb.AppendLine(" result.total = data.length;")
        ' A part of "header" returns only the key list, and "body" returns only the row array. Any
        ' other value returns the whole {headers, data, total} object.
        sb.AppendLine(" if (part === 'header') return JSON.stringify(result.headers);")
        sb.AppendLine(" if (part === 'body') return JSON.stringify(result.data);")
        sb.AppendLine(" return JSON.stringify(result);")
        sb.AppendLine(" }")
        sb.AppendLine(" }")
        sb.AppendLine("")
        sb.AppendLine(" // ========= DOM 解析（普通表格）=========")
        ' Only "alldom" keeps hidden columns. Every other mode, including ones that fell through
        ' from the in-memory path, keeps only visible header cells.
        sb.AppendLine(" var isAllDom = (mode === 'alldom');")
        sb.AppendLine(" var theadRow = tbl.querySelector('thead tr');")
        sb.AppendLine(" if (!theadRow) return JSON.stringify({error: 'no thead found'});")
        sb.AppendLine(" var ths = Array.from(theadRow.querySelectorAll('th, td'));")
        sb.AppendLine(" var headers = [];")
        sb.AppendLine(" for (var i = 0; i < ths.length; i++) {")
        sb.AppendLine(" var th = ths[i];")
        ' offsetParent is null when the cell or one of its ancestors is hidden. The computed
        ' display is also checked for the cell itself.
        sb.AppendLine(" var isVisible = (th.offsetParent !== null && doc.defaultView.getComputedStyle(th).display !== 'none');")
        sb.AppendLine(" if (isAllDom || isVisible) {")
        ' Columns without data-field are named by their position. For example, the fourth header
        ' cell becomes "col_3", which is the name a fieldList has to use to select it.
        sb.AppendLine(" var field = th.getAttribute('data-field') || 'col_' + i;")
        sb.AppendLine(" if (fields.length === 0 || fields.indexOf(field) !== -1) {")
        sb.AppendLine(" var title = useTitle ? th.innerText.trim() : field;")
        sb.AppendLine(" headers.push({field: field, title: title, idx: i});")
        sb.AppendLine(" }")
        sb.AppendLine(" }")
        sb.AppendLine(" }")
        ' A header row with no matching columns returns an error object, not an empty array.
        sb.AppendLine(" if (headers.length === 0) return JSON.stringify({error: 'no visible column matched'});")
        sb.AppendLine(" result.headers = headers.map(function(h) { return h.field; });")
        sb.AppendLine(" if (part === 'header') return JSON.stringify(result.headers);")
        sb.AppendLine("")
        sb.AppendLine(" var rowsData = [];")
        sb.AppendLine(" var trs = Array.from(tbl.querySelectorAll('tbody tr'));")
        sb.AppendLine(" for (var r = 0; r < trs.length; r++) {")
        sb.AppendLine(" var tr = trs[r];")
        ' The table's "no records" row (tr.no-records-found) is no data row, as the library's other table readers count it.
        sb.AppendLine(" if (tr.classList.contains('no-records-found')) continue;")
        sb.AppendLine(" var tds = Array.from(tr.querySelectorAll('td'));")
        sb.AppendLine(" var row = {};")
        sb.AppendLine(" for (var h = 0; h < headers.length; h++) {")
        ' Body cells are matched to header cells by position, so the stored index of the header
        ' cell picks the td. Rows with fewer cells give empty strings.
        sb.AppendLine(" var idx = headers[h].idx;")
        sb.AppendLine(" var td = tds[idx];")
        sb.AppendLine(" row[headers[h].field] = td ? td.innerText.trim() : '';")
        sb.AppendLine(" }")
        sb.AppendLine(" rowsData.push(row);")
        sb.AppendLine(" }")
        sb.AppendLine(" result.data = rowsData;")
        sb.AppendLine(" result.total = rowsData.length;")
        ' The DOM path returns the same shapes as the in-memory path, but its headers list field
        ' names, never display titles.
        sb.AppendLine(" if (part === 'body') return JSON.stringify(result.data);")
        sb.AppendLine(" return JSON.stringify(result);")
        sb.AppendLine("} catch (e) {")
        sb.AppendLine(" return JSON.stringify({error: e.message, stack: e.stack});")
        sb.AppendLine("}")
        sb.AppendLine("})();")

        Dim script = sb.ToString()

        ' A string returned by the script arrives JSON-encoded a second time, so a caller would
        ' otherwise see an escaped, quoted string.
        Dim result$ = Await ExecuteScriptInFrameContextAsync(script) ' 注意：这里使用的是ExecuteScriptInFrameContextAsync，确保在正确的frame上下文中执行，因为表格可能位于iframe中
        If Not String.IsNullOrEmpty(result) Then
            Dim trimmed = result.Trim()
            ' Only results wrapped in quotes are decoded. For example,
            ' "\"[{\\\"a\\\":\\\"1\\\"}]\"" becomes [{"a":"1"}].
            If trimmed.StartsWith("""") AndAlso trimmed.EndsWith("""") AndAlso trimmed.Length >= 2 Then
                Try
                    Dim unwrapped = JsonConvert.DeserializeObject(Of String)(trimmed)
                    If unwrapped IsNot Nothing Then
                        Return unwrapped
                    End If
                Catch ex As Exception
                    ' If decoding fails, the error is logged and the raw result is returned
                    ' unchanged.
                    Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                End Try
            End If
        End If
        ' Results that are empty, unquoted or cannot be decoded are passed through as they are.
        Return result
    End Function

End Class

End Namespace
