' Deletes rows from, edits cells in and reads field keys from an HTML table in the connected page,
' and also supplies the serialization and string-escaping helpers those routines rely on. Each
' table routine builds a self-contained JavaScript function in VB, with caller values embedded as
' single-quoted literals through EscapeJsString. It runs that script through ExecuteScript with a
' 15-second timeout and parses the returned string back into a VB value. The page scripts first
' try a jQuery Bootstrap Table instance, working on its data array, and otherwise edit the raw
' tbody rows. The one piece of shared state is a Shared key cache, which GetXiangHuiKeys fills on
' its first successful probe and reuses for every instance afterwards.
Imports System.Runtime.InteropServices
Imports System.Text
Imports SuperSocket.ClientEngine
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Management
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.ComponentModel
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Runtime.CompilerServices

Imports VelreDex.Config
Imports VelreDex.DOM
Imports VelreDex.ElementMaps
Imports VelreDex.SourceGenerator
Imports VelreDex.JsonCOM


Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' 从表格删除行
    ''' </summary>
    ''' <param name="tableSelector">表格选择器，默认为 "table[id][style]"</param>
    ''' <param name="startIndex">起始索引（1-based序号）：正数=第N行，负数=倒数第N行（如-1=最后一行），0无效</param>
    ''' <param name="endIndex">结束索引（1-based序号，-999999=删除单行）：-1=表尾，-2=倒数第二行之前，正数=第N行之前，负数=倒数第N行之前</param>
    ''' <returns>实际删除的行数</returns>
    ''' <remarks>
    ''' 1. startIndex 0-based → 1-based，与函数语义一致（序号从1开始）
    ''' 2. 负endIdx等→末尾与正数匹配修复（-1/0=末尾，其余负数=totalRows+n）
    ''' </remarks>
    Function DeleteTableRow(Optional tableSelector As String = "table[id][style]",
                           Optional startIndex As Integer = 1,
                           Optional endIndex As Integer = -999999) As Integer Implements ICDPWebSocket.DeleteTableRow
        ' Any exception, including a failed reconnect or a script timeout, drops to the Catch
        ' below and returns 0, so callers get a count and never an exception.
        Try
            ' The connection is checked and restored before the script is built, because
            ' ExecuteScript needs a live session.
            If Not IsConnected("") Then ConnectCurrent(False)

            ' si and ei go into the script unchanged, and all index arithmetic happens in
            ' JavaScript, where the real row count is known.
            Dim si As Integer = startIndex
            Dim ei As Integer = endIndex
            ' The sentinel -999999 means "delete one row". It becomes the JS flag noEnd, and the
            ' end value itself is then ignored.
            Dim singleRow As Boolean = (endIndex = -999999)
            ' This is used only for the log line, so the sentinel is not printed as a raw number.
            Dim endIdxStr As String = If(singleRow, "单行", ei.ToString())
            DebugLog($"[DeleteTableRow] 开始删除，起始索引={si}, 结束索引={endIdxStr}, 目标={tableSelector}")

            ' Example with 5 rows: startIndex=2 and endIndex=4 become 0-based 1 and 3, and splice
            ' or deleteRow removes rows 2 and 3, because the end is exclusive. startIndex=-1 alone
            ' gives 5-1=4 and an end of 5, so it removes the last row. endIndex=-2 gives an end of
            ' 3. An end of -1 or 0 runs to the table end. startIndex 0 is not shifted, so it
            ' addresses the first row just as 1 does. An empty selector falls back through three
            ' common table selectors. After any deletion, renumberRows rewrites a recognised
            ' sequence column as 1..n.
            Dim script As String = $"(function(){{
                            try {{
                                var selector = '{EscapeJsString(tableSelector)}';
                                var startIdx = {si};  // 1-based 输入，下面统一转 0-based
                                var endIdx = {ei};
                                var noEnd = {If(singleRow, "true", "false")};

                                // 1-based → 0-based 转换（正数 -1，负数保持原值走后续负数处理分支）
                                if (startIdx > 0) startIdx = startIdx - 1;
                                if (!noEnd && endIdx > 0) endIdx = endIdx - 1;

                                // 【查找表格】
                                var $table;
                                if (selector) {{
                                    $table = $(selector).first();
                                }} else {{
                                    $table = $('table[data-toggle=""table""]').first();
                                    if (!$table.length) $table = $('.bootstrap-table table').first();
                                    if (!$table.length) $table = $('table.table').first();
                                }}

                                if (!$table.length) {{
                                    console.error('[DeleteTableRow] 未找到表格: ' + selector);
                                    return 0;
                                }}

                                // 检测是否为 Bootstrap Table
                                var isBsTable = false;
                                try {{
                                    isBsTable = !!$table.data('bootstrap.table');
                                }} catch(e) {{}}

                                var deletedCount = 0;

                                // 序号列重置函数（删除后调用，按行号 1,2,3... 重排）
                                var SEQ_FIELDS = ['序号','gNo','itemNo','sortNo','sortId','rowNumber','rowNum'];
                                var SEQ_TITLES = ['序号','项号','#'];
                                function renumberRows($tbl) {{
                                    try {{
                                        var isBs = false;
                                        try {{ isBs = !!($tbl.data('bootstrap.table') || $tbl.bootstrapTable); }} catch(e) {{}}
                                        if (isBs) {{
                                            var cols = [];
                                            try {{ cols = $tbl.bootstrapTable('getOptions').columns[0] || []; }} catch(e) {{}}
                                            var seqField = null;
                                            for (var i = 0; i < cols.length; i++) {{
                                                var f = cols[i].field || '';
                                                var t = (cols[i].title || '').trim();
                                                if (SEQ_FIELDS.indexOf(f) >= 0 || SEQ_TITLES.indexOf(t) >= 0) {{
                                                    seqField = f; break;
                                                }}
                                            }}
                                            if (!seqField) return;
                                            var allRows = $tbl.bootstrapTable('getData') || [];
                                            var changed = false;
                                            for (var i = 0; i < allRows.length; i++) {{
                                                var newVal = String(i + 1);
                                                if (String(allRows[i][seqField] || '') !== newVal) {{
                                                    allRows[i][seqField] = newVal;
                                                    changed = true;
                                                }}
                                            }}
                                            if (changed) {{
                                                $tbl.bootstrapTable('load', allRows);
                                                try {{ $tbl.bootstrapTable('resetView'); }} catch(e) {{}}
                                            }}
                                        }} else {{
                                            var ths = $tbl[0].querySelectorAll('thead tr:first-child th, thead tr:first-child td');
                                            var seqIdx = -1;
                                            for (var i = 0; i < ths.length; i++) {{
                                                var f = ths[i].getAttribute('data-field') || '';
                                                var t = (ths[i].textContent || '').trim();
                                                if (SEQ_FIELDS.indexOf(f) >= 0 || SEQ_TITLES.indexOf(t) >= 0) {{
                                                    seqIdx = i; break;
                                                }}
                                            }}
                                            if (seqIdx < 0) return;
                                            var tb = $tbl[0].querySelector('tbody');
                                            if (!tb) return;
                                            for (var i = 0; i < tb.rows.length; i++) {{
                                                var cell = tb.rows[i].cells[seqIdx];
                                                if (cell) cell.textContent = String(i + 1);
                                            }}
                                        }}
                                    }} catch(e) {{
                                        console.warn('[renumberRows] 重置序号失败:', e);
                                    }}
                                }}

                                if (isBsTable) {{
                                    // ===== Bootstrap Table 模式（修复版） =====
                                    var bsTable = $table.data('bootstrap.table');
                                    if (!bsTable && !$table.bootstrapTable) {{
                                        console.error('[DeleteTableRow] 表格未初始化Bootstrap Table');
                                        return 0;
                                    }}

                                    // 【关键修复1】通过 getData 获取真实数据数组，而非估算 totalRows
                                    var allData = [];
                                    try {{
                                        allData = $table.bootstrapTable('getData') || [];
                                    }} catch(e) {{
                                        console.error('[DeleteTableRow] getData 失败:', e);
                                        return 0;
                                    }}
                                    var totalRows = allData.length;
                                    if (totalRows === 0) return 0;

                                    // 【负数索引转换】与 ArrayCOM.Slice 语义一致
                                    if (startIdx < 0) startIdx = totalRows + startIdx;
                                    if (startIdx < 0) startIdx = 0;
                                    if (startIdx >= totalRows) return 0;

                                    // 处理 endIdx
                                    if (noEnd) {{
                                        endIdx = startIdx + 1;
                                    }} else {{
                                        if (endIdx <= 0) {{
                                            if (endIdx === -1 || endIdx === 0) {{
                                                endIdx = totalRows;  // -1 或 0 = 删到末尾（包含最后一行）
                                            }} else {{
                                                endIdx = totalRows + endIdx;
                                            }}
                                        }}
                                        if (endIdx > totalRows) endIdx = totalRows;
                                        if (endIdx <= startIdx) return 0;
                                    }}

                                    // 【关键修复2】JS 数组层面删除，再 load 回写，彻底绕过 $index 匹配失效问题
                                    var delCount = endIdx - startIdx;
                                    var removed = allData.splice(startIdx, delCount);
                                    if (removed.length > 0) {{
                                        $table.bootstrapTable('load', allData);
                                        deletedCount = removed.length;
                                    }}
                                    try {{ $table.bootstrapTable('refresh'); }} catch(e) {{}}

                                }} else {{
                                    // ===== 原生 Table 模式（不变） =====
                                    var table = $table[0];
                                    var tbody = table.querySelector('tbody');
                                    if (!tbody) {{
                                        console.error('[DeleteTableRow] 表格无tbody');
                                        return 0;
                                    }}

                                    var totalRows = tbody.rows.length;
                                    if (totalRows === 0) return 0;

                                    // 负数索引转换
                                    if (startIdx < 0) startIdx = totalRows + startIdx;
                                    if (startIdx < 0) startIdx = 0;
                                    if (startIdx >= totalRows) return 0;

                                    // 处理 endIdx
                                    if (noEnd) {{
                                        endIdx = startIdx + 1;
                                    }} else {{
                                        if (endIdx <= 0) {{
                                            if (endIdx === -1 || endIdx === 0) {{
                                                endIdx = totalRows;  // -1 或 0 = 删到末尾（包含最后一行）
                                            }} else {{
                                                endIdx = totalRows + endIdx;
                                            }}
                                        }}
                                        if (endIdx > totalRows) endIdx = totalRows;
                                        if (endIdx <= startIdx) return 0;
                                    }}

                                    // 从后往前删，避免索引漂移
                                    for (var i = endIdx - 1; i >= startIdx; i--) {{
                                        tbody.deleteRow(i);
                                        deletedCount++;
                                    }}
                                }}

                                // 删除成功后重置序号列
                                if (deletedCount > 0) renumberRows($table);

                                return deletedCount;

                            }} catch(e) {{
                                console.error('[DeleteTableRow] 错误:', e);
                                return 0;
                            }}
                        }})()"

            Dim ret As String
            ' When a frame selector is set, the script is passed through
            ' BuildScriptWithFrameContext before it runs; otherwise it runs as built.
            If Not String.IsNullOrEmpty(_currentFrameSelector) Then
                ret = ExecuteScript(BuildScriptWithFrameContext(script, False), Nothing, 15000, False)
            Else
                ret = ExecuteScript(script, Nothing, 15000, False)
            End If

            ' TryParse leaves result at 0 when the return is empty or not numeric, so a script
            ' error, a missing table and zero deletions all report 0.
            Dim result As Integer = 0
            Integer.TryParse(ret, result)

            DebugLog($"[DeleteTableRow] 完成，删除行数: {result}")
            Return result

        Catch ex As Exception
            DebugLog($"[DeleteTableRow] 异常: {ex.Message}")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 删除期间享惠字段键序（页面顺序，1-based）。
    ''' 从页面第一行 preDecCiqXiangHui 对象动态提取，新增/删除/改名字段对象自动跟随页面变化，无需改代码。
    ''' 探测失败时回退到 XIANGHUI_FIELDS_LEGACY。
    ''' </summary>
    Private Shared ReadOnly XIANGHUI_FIELDS_LEGACY() As String

    ''' <summary>
    ''' 享惠字段键缓存：首次命中后缓存（页面结构运行期不变），避免每次导入都探测。
    ''' </summary>
    Private Shared _xiangHuiKeysCache() As String

    ''' <summary>
    ''' 获取享惠字段键序（页面顺序）。页面探测优先，失败回退 XIANGHUI_FIELDS_LEGACY。
    ''' </summary>
    Private Function GetXiangHuiKeys() As String()
        ' The cache is Shared, so the first successful probe serves every instance from then on,
        ' and the page is not probed again.
        If _xiangHuiKeysCache IsNot Nothing AndAlso _xiangHuiKeysCache.Length > 0 Then Return _xiangHuiKeysCache

        Try
            ' Reads the Bootstrap Table data of the first table[id][style] and returns the key
            ' order of the first row whose preDecCiqXiangHui is an object. It returns an empty
            ' string when there is no such row or on any page error.
            Dim script As String = "(function(){try{var rows=$('table[id][style]').first().bootstrapTable('getData')||[];for(var i=0;i<rows.length;i++){var x=rows[i].preDecCiqXiangHui;if(x&&typeof x==='object'){return JSON.stringify(Object.keys(x));}}return '';}catch(e){return '';}})()"
            ' This probe does not use the frame-context wrapping, so it runs against whatever
            ' context ExecuteScript targets by default.
            Dim ret As String = ExecuteScript(script, Nothing, 15000, False)
            If Not String.IsNullOrEmpty(ret) Then
                ' The key array keeps the page's own property order, for example ["a","b"] when
                ' the object is {a:..,b:..}.
                Dim keys() As String = JsonConvert.DeserializeObject(Of String())(ret)
                If keys IsNot Nothing AndAlso keys.Length > 0 Then
                    ' Only a non-empty result is cached, so a failed probe is tried again on the
                    ' next call.
                    _xiangHuiKeysCache = keys
                    DebugLog("[ImportToTable] 享惠字段键序(页面探测): " & String.Join(",", keys))
                    Return keys
                End If
            End If
        Catch
        End Try

        ' Falls back to the fixed legacy list when the probe yields nothing or throws, and returns
        ' Nothing only when that list is empty as well.
        If XIANGHUI_FIELDS_LEGACY.Length > 0 Then Return XIANGHUI_FIELDS_LEGACY
        Return Nothing
    End Function

    ''' <summary>
    ''' 直接在浏览器中更新表格数据，不经过全量读取-修改-回写流程
    ''' 返回只包含修改后行的数组，使用 ArraySelect 筛选后修改，然后在浏览器中更新对应行
    ''' </summary>
    Private Function UpdateToTableDirect(paths As String, values As Object, tableSelector As String,
                                          forceString As Boolean, modifyMode As Integer,
                                          filterField As String, filterMode As Integer, filterValue As String,
                                          firstOnly As Boolean) As JsonArray
        ' Nothing and an empty JsonArray mean different things here. Nothing is returned for paths
        ' this routine does not handle and on exceptions, while an empty array means the table was
        ' processed but no row matched.
        Try
            If Not IsConnected("") Then ConnectCurrent(False)

            ' Paths may be separated by |, comma or semicolon, and empty pieces are dropped, so
            ' "A,,B" yields A and B.
            Dim pathArr() As String = paths.Split(New Char() {"|"c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            ' With no usable path there is nothing to write, so the page is not touched.
            If pathArr.Length = 0 Then Return New JsonArray()

            ' 如果路径要求深层子属性访问，则不适用直接更新
            For Each p As String In pathArr
                Dim trimmed As String = p.Trim()
                ' Only flat field names are supported, because the page script indexes row[field]
                ' directly. A name such as "a.b" or "x[0]" makes the method return Nothing.
                If trimmed.Contains(".") OrElse trimmed.Contains("[") Then
                    DebugLog($"[UpdateToTableDirect] 路径 '{trimmed}' 含复杂语法，需全量模式")
                    Return Nothing
                End If
            Next

            ' 值数组化
            Dim valueList As New List(Of String)
            ' A string value is turned into a list in one of three ways: as a JSON array when it
            ' is bracketed, by splitting on the same separators as the paths, or as a single
            ' value.
            If TypeOf values Is String Then
                Dim valStr As String = CStr(values)
                ' A bracketed string is read as a JSON array, with each element stringified and
                ' null becoming "".
                If valStr.StartsWith("[") AndAlso valStr.EndsWith("]") Then
                    Try
                        Dim arr As Object() = JsonConvert.DeserializeObject(Of Object())(valStr)
                        For Each item In arr
                            valueList.Add(If(item?.ToString(), ""))
                        Next
                    Catch
                        ' If a bracketed string fails to parse as JSON, the whole text becomes one
                        ' value.
                        valueList.Add(valStr)
                    End Try
                Else
                    ' This split allows a plain list of values, so "1|2" gives ["1","2"].
                    Dim parts As String() = valStr.Split(New Char() {"|"c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    ' A string without separators stays whole, and its original untrimmed text is
                    ' kept.
                    If parts.Length > 1 Then
                        valueList.AddRange(parts.Select(Function(x) x.Trim()))
                    Else
                        valueList.Add(valStr)
                    End If
                End If
            ElseIf TypeOf values Is Array Then
                ' Array elements are stringified one by one, and Nothing elements become "".
                Dim arr As Array = CType(values, Array)
                For i As Integer = 0 To arr.Length - 1
                    valueList.Add(If(arr.GetValue(i)?.ToString(), ""))
                Next
            Else
                ' Any other object, including Nothing, becomes a single string, with Nothing
                ' giving "".
                valueList.Add(If(values?.ToString(), ""))
            End If

            ' A single value is applied to every path.
            Dim singleVal As Boolean = (valueList.Count = 1)
            Dim fieldValues As New Dictionary(Of String, String)()
            ' Values pair with paths by position, and a path without a matching value gets the
            ' first value. Example: paths "A|B|C" with values "1|2" give A=1, B=2, C=1. A repeated
            ' path keeps its last value, so "A|A" with "1|2" gives A=2.
            For fi As Integer = 0 To pathArr.Length - 1
                Dim fName As String = pathArr(fi).Trim()
                Dim newVal As String = If(singleVal, valueList(0),
                                         If(fi < valueList.Count, valueList(fi), valueList(0)))
                fieldValues(fName) = newVal
            Next

            ' 序列化更新映射和新值
            Dim updatesJson As String = JsonConvert.SerializeObject(fieldValues)

            ' 构建浏览器端脚本：在表格中查找匹配行并逐字段修改
            Dim script As String = $"(function(){{
                        try {{
                            var selector = '{EscapeJsString(tableSelector)}';
                            var $table;
                            if (selector) {{
                                $table = $(selector).first();
                            }} else {{
                                $table = $('table[data-toggle=""table""]').first();
                                if (!$table.length) $table = $('.bootstrap-table table').first();
                                if (!$table.length) $table = $('table.table').first();
                            }}
                            if (!$table.length) return '[]';

                            var updates = JSON.parse('{EscapeJsString(updatesJson)}');
                            var filterField = '{EscapeJsString(filterField)}';
                            var filterMode = {filterMode};
                            var filterValue = '{EscapeJsString(filterValue)}';
                            var firstOnly = {firstOnly.ToString().ToLower()};
                            var modifyMode = {modifyMode};
                            var forceString = {forceString.ToString().ToLower()};

                            // VB Like 模式转 JS 正则
                            function likeToRegex(p) {{
                                var r = '^';
                                for (var i = 0; i < p.length; i++) {{
                                    var c = p[i];
                                    if (c === '*') r += '.*';
                                    else if (c === '?') r += '.';
                                    else if (c === '#') r += '\\d';
                                    else if ('\\^$.|()[]{{}}+'.indexOf(c) >= 0) r += '\\' + c;
                                    else r += c;
                                }}
                                return r + '$';
                            }}

                            var isBsTable = false;
                            try {{ isBsTable = !!$table.data('bootstrap.table'); }} catch(e) {{}}

                            if (isBsTable) {{
                                // ===== Bootstrap Table 模式 =====
                                var allData = $table.bootstrapTable('getData');
                                var modified = [];

                                for (var i = 0; i < allData.length; i++) {{
                                    var row = allData[i];

                                    // 筛选判断
                                    var isMatch = true;
                                    if (filterField) {{
                                        var fv = row[filterField];
                                        var hasValue = (fv !== undefined && fv !== null && fv !== '');
                                        isMatch = false;
                                        switch (filterMode) {{
                                            case 0: isMatch = !hasValue; break;
                                            case 1: isMatch = hasValue; break;
                                            case 2:
                                                if (hasValue) {{
                                                    try {{ isMatch = new RegExp(likeToRegex(filterValue)).test(String(fv)); }} catch(e2) {{}}
                                                }}
                                                break;
                                            case 3: isMatch = hasValue && String(fv) === filterValue; break;
                                            case 4: isMatch = !hasValue || String(fv) !== filterValue; break;
                                            case 5: isMatch = hasValue && String(fv).indexOf(filterValue) >= 0; break;
                                        }}
                                    }}
                                    if (!isMatch) continue;

                                    // 计算新值并逐字段 updateCell
                                    var modRow = {{}};
                                    for (var k in row) {{ if (row.hasOwnProperty(k)) modRow[k] = row[k]; }}

                                    for (var field in updates) {{
                                        if (!updates.hasOwnProperty(field)) continue;
                                        var newVal = updates[field];
                                        var oldVal = row[field];

                                        // modifyMode: 0=覆盖, 1=拼接在前, 2=拼接在后, 3=递增
                                        if (modifyMode === 1 && oldVal !== undefined && oldVal !== null) {{
                                            newVal = String(newVal) + String(oldVal);
                                        }} else if (modifyMode === 2 && oldVal !== undefined && oldVal !== null) {{
                                            newVal = String(oldVal) + String(newVal);
                                        }} else if (modifyMode === 3) {{
                                            var oldNum = parseFloat(oldVal);
                                            var newNum = parseFloat(newVal);
                                            if (!isNaN(oldNum) && !isNaN(newNum)) {{
                                                newVal = oldNum + newNum;
                                            }} else {{
                                                newVal = String(oldVal || '') + String(newVal);
                                            }}
                                        }}
                                        if (forceString) newVal = String(newVal);

                                        $table.bootstrapTable('updateCell', {{
                                            index: i,
                                            field: field,
                                            value: newVal,
                                            reinit: false
                                        }});
                                        modRow[field] = newVal;
                                    }}

                                    modified.push(modRow);
                                    if (firstOnly) break;
                                }}
                                return JSON.stringify(modified);

                            }} else {{
                                // ===== 原生 Table 模式 =====
                                var table = $table[0];
                                var tbody = table.querySelector('tbody');
                                if (!tbody) return '[]';

                                // 字段名→列索引映射
                                var fieldMap = {{}};
                                var ths = table.querySelectorAll('thead tr:first-child th, thead tr:first-child td');
                                for (var ti = 0; ti < ths.length; ti++) {{
                                    var df = ths[ti].getAttribute('data-field');
                                    if (df) fieldMap[df] = ti;
                                    var title = (ths[ti].textContent || '').trim();
                                    if (title) fieldMap[title] = ti;
                                }}

                                var filterColIdx = -1;
                                if (filterField) {{
                                    filterColIdx = fieldMap[filterField];
                                    if (filterColIdx === undefined) filterColIdx = -1;
                                }}

                                var modified2 = [];

                                for (var ri = 0; ri < tbody.rows.length; ri++) {{
                                    var tr = tbody.rows[ri];
                                    var cells = tr.cells;

                                    var isMatch2 = true;
                                    if (filterField && filterColIdx >= 0 && filterColIdx < cells.length) {{
                                        var cv = (cells[filterColIdx].textContent || '').trim();
                                        var hasV = cv !== '';
                                        isMatch2 = false;
                                        switch (filterMode) {{
                                            case 0: isMatch2 = !hasV; break;
                                            case 1: isMatch2 = hasV; break;
                                            case 2:
                                                if (hasV) {{
                                                    try {{ isMatch2 = new RegExp(likeToRegex(filterValue)).test(cv); }} catch(e3) {{}}
                                                }}
                                                break;
                                            case 3: isMatch2 = hasV && cv === filterValue; break;
                                            case 4: isMatch2 = !hasV || cv !== filterValue; break;
                                            case 5: isMatch2 = hasV && cv.indexOf(filterValue) >= 0; break;
                                        }}
                                    }}
                                    if (!isMatch2) continue;

                                    var modRow2 = {{}};
                                    for (var ci = 0; ci < cells.length; ci++) {{
                                        modRow2['col_' + ci] = (cells[ci].textContent || '').trim();
                                    }}

                                    for (var uf in updates) {{
                                        if (!updates.hasOwnProperty(uf)) continue;
                                        var uIdx = fieldMap[uf];
                                        if (uIdx === undefined || uIdx >= cells.length) continue;

                                        var oldText = (cells[uIdx].textContent || '').trim();
                                        var nv = updates[uf];

                                        if (modifyMode === 1) nv = String(nv) + oldText;
                                        else if (modifyMode === 2) nv = oldText + String(nv);
                                        else if (modifyMode === 3) {{
                                            var on = parseFloat(oldText), nn = parseFloat(nv);
                                            if (!isNaN(on) && !isNaN(nn)) nv = on + nn;
                                            else nv = oldText + String(nv);
                                        }}
                                        if (forceString) nv = String(nv);
                                        cells[uIdx].textContent = nv;
                                        modRow2[uf] = nv;
                                    }}

                                    modified2.push(modRow2);
                                    if (firstOnly) break;
                                }}
                                return JSON.stringify(modified2);
                            }}
                        }} catch(e) {{
                            return '[]';
                        }}
                    }})()"

            ' The script filters rows by filterField using filterMode: 0 empty, 1 non-empty, 2
            ' VB-style Like with * any, ? one char and # digit, 3 equal, 4 not equal or empty, 5
            ' contains. Each matching row's fields are changed by modifyMode: 0 overwrite, 1
            ' prepend, 2 append, 3 numeric add (old 5 plus new 2 gives 7, otherwise concatenate).
            ' Bootstrap tables update each cell with updateCell and reinit false. Plain tables map
            ' header data-field or header text to a column index and return rows keyed col_N plus
            ' the updated fields. firstOnly stops after the first match.
            Dim ret As String = ExecuteScript(script, Nothing, 15000, False)
            ' An empty return and "[]" both become a new empty array, without calling the JSON
            ' parser.
            If String.IsNullOrEmpty(ret) OrElse ret = "[]" Then
                Return New JsonArray()
            End If
            ' The JSON text is parsed with the root path "$", so the result is the whole array of
            ' modified rows.
            Return Me.mJson.GetJsonArray(ret, "$")
        Catch ex As Exception
            DebugLog($"[UpdateToTableDirect] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ArraySerializeForVBA 为 VBA 序列化数组数据
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Private Function SerializeVBAData(ByVal data As Object) As String
        ' Nothing serializes as an empty object, not as null.
        If data Is Nothing Then
            Return "{}"
        End If

        If TypeOf data Is String Then
            ' Text is trimmed before the bracket check, so surrounding whitespace does not stop
            ' JSON from being recognised.
            Dim dataStr As String = CStr(data).Trim()
            ' 检查是否是有效的 JSON
            If (dataStr.StartsWith("{") AndAlso dataStr.EndsWith("}")) OrElse
           (dataStr.StartsWith("[") AndAlso dataStr.EndsWith("]")) Then
                ' Text already bracketed as an object or array is passed through without being
                ' parsed.
                Return dataStr
            Else
                ' Other text is wrapped in double quotes as it stands, so abc becomes "abc" and
                ' inner characters are not escaped.
                Return $"""{dataStr}"""
            End If
        End If

        ' 使用 JsonCOM 序列化
        Try
            ' Non-string data goes through JsonCOM without indentation, and the empty third
            ' argument is passed as is.
            Return mJson.SerializeObject(data, False, "")
        Catch ex As Exception
            DebugLog($"[SerializeVBAData] 序列化失败: {ex.Message}")
            ' Serialization failures are logged and fall back to an empty object, so callers
            ' always receive some JSON text.
            Return "{}"
        End Try
    End Function

    ''' <summary>
    ''' 序列化表格数据（智能处理各种输入类型）
    ''' </summary>
    ''' <param name="data">要序列化的数据</param>
    ''' <returns>JSON字符串</returns>
    Private Function SerializeTableData(ByVal data As Object) As String
        ' Nothing becomes an empty array, so table loaders always receive an array.
        If data Is Nothing Then Return "[]"

        ' 情况1：如果已经是字符串，检查是否是JSON数组
        If TypeOf data Is String Then
            Dim dataStr As String = CStr(data).Trim()
            ' Only the outer brackets are checked, so any bracketed text is trusted as an array
            ' without being parsed.
            If dataStr.StartsWith("[") AndAlso dataStr.EndsWith("]") Then
                Return dataStr  ' 已经是JSON数组，直接返回
            Else
                ' 字符串但不是JSON数组，当作单个元素处理
                Return $"[{dataStr}]"
            End If
        End If

        ' 情况2：如果是Collection（VBA传来的Collection）
        If TypeOf data Is Microsoft.VisualBasic.Collection Then
            ' A VBA Collection is turned into a list of dictionaries, so that each item serializes
            ' as one row object.
            Dim list As New List(Of Dictionary(Of String, Object))
            Dim col As Microsoft.VisualBasic.Collection = CType(data, Microsoft.VisualBasic.Collection)

            ' Items keep their Collection order, which becomes the row order.
            For Each item In col
                ' Dictionary items pass through as rows, and any other item is wrapped as
                ' {"value": item}. A Collection holding 5 and "x" therefore gives
                ' [{"value":5},{"value":"x"}].
                If TypeOf item Is Dictionary(Of String, Object) Then
                    list.Add(CType(item, Dictionary(Of String, Object)))
                Else
                    ' 不是字典，包装成字典
                    list.Add(New Dictionary(Of String, Object) From {{"value", item}})
                End If
            Next

            ' The list is serialized without indentation, the same way as the other branches.
            Return mJson.SerializeObject(list, False, "")
        End If

        ' 情况3：其他类型（数组、List、单个Dictionary等），尝试序列化
        Try
            ' Arrays, lists and single dictionaries are handed to JsonCOM directly, so a single
            ' dictionary serializes as an object and is not wrapped in an array.
            Return mJson.SerializeObject(data, False, "")
        Catch ex As Exception
            DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
            ' On failure this returns an empty array, which keeps the output shape consistent with
            ' the Nothing case.
            Return "[]"
        End Try
    End Function

    ''' <summary>
    ''' 转义JavaScript字符串
    ''' </summary>
    ''' <param name="str">要转义的字符串</param>
    ''' <returns>转义后的字符串</returns>
    Private Function EscapeJsString(ByVal str As String) As String
        ' Null or empty input gives "", which the page scripts treat as "no selector" or "no
        ' filter".
        If String.IsNullOrEmpty(str) Then Return ""
        ' Backslashes are doubled first, so the backslashes added for quotes and line breaks are
        ' not doubled again. The output is meant for single-quoted JS literals, and double quotes
        ' pass through unchanged.
        Return str.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function
    ''' <summary>
    ''' 创建结果Dictionary（因为不能返回匿名类型到VBA）
    ''' </summary>
    Private Function CreateResultDict(ByVal total As Integer, ByVal success As Integer,
                                      ByVal details As List(Of String)) As Dictionary(Of String, Object)
        ' A plain Dictionary is built, so COM and VBA callers can read the counts by key.
        Dim result As New Dictionary(Of String, Object)
        result.Add("Total", total)
        result.Add("Success", success)
        ' Failed is derived from the totals rather than counted, so total 10 with success 7 gives
        ' 3.
        result.Add("Failed", total - success)
        result.Add("Details", details)
        Return result
    End Function
    ''' <summary>
    ''' 统一的JS字符串转义函数 - 避免重复代码
    ''' </summary>
    Private Function EscapeJs(input As String) As String
        ' Null or empty input gives an empty string.
        If String.IsNullOrEmpty(input) Then Return ""
        ' Unlike EscapeJsString, this removes line breaks instead of escaping them. CrLf is
        ' replaced before a lone Lf, and a lone Cr is left as it is.
        Return input.Replace("\", "\\") _
                    .Replace("'", "\'") _
                    .Replace(vbCrLf, "") _
                    .Replace(vbLf, "")
    End Function

    ''' <summary>
    ''' Splits a field list on pipe, ASCII comma or semicolon, and full-width comma or semicolon,
    ''' then drops blank entries and trims the rest, so "a, b；c||" gives {"a","b","c"}. Before the
    ''' split, each pair of single quotes becomes a pair of double quotes. Null or empty input gives
    ''' an empty array.
    ''' </summary>
    Private Function GetFields(fieldList As String) As String()
        If String.IsNullOrEmpty(fieldList) Then Return New String() {}

        ' 处理可能的转义字符
        fieldList = fieldList.Replace("''", """""") ' 处理已经转义的单引号

        ' 支持多种分隔符
        Dim fields() As String = System.Text.RegularExpressions.Regex.Split(fieldList, "[|,;，；]")

        ' 清理每个字段
        Return fields.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Select(Function(s) s.Trim()).ToArray()
    End Function

End Class

End Namespace
