Option Explicit On
Imports VelreDex.JsonCOM ' 添加引用以使用 JsonCOM 类
Imports Newtonsoft.Json ' 添加 Newtonsoft.Json 引用
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic
Imports WebSocket4Net ' 添加 WebSocket4Net 引用
Imports System.Net.Http
Imports System.Management
Imports System.Text.Encoding
Imports VelreDex.CDPWebSocket.FieldMapping

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ' 当前操作的iframe选择器（用于在导入导出方法中指定iframe）


    ''' <summary>
    ''' 导入二维数组数据到表格（直接递增表格行）
    ''' </summary>
    ''' <param name="data">二维数组数据</param>
    ''' <param name="tableSelector">表格选择器，默认为"table[id][style]:eq(0)"</param>
    ''' <param name="section">数据区域类型</param>
    ''' <param name="titles">标题数组(一维)</param>
    ''' <param name="keyMapping">键名映射</param>
    ''' <param name="isImport">是否为导入(TRUE)或导出(FALSE)</param>
    ''' <param name="extend">是否扩展字段</param>
    ''' <param name="append">追加数据</param>
    ''' <param name="insertIndex">插入行索引(支持正数(INSERTROW)和负数(插入在末行上方))</param>
    ''' <returns>操作成功的行数</returns>
    Public Function ImportToTable2DArray(ByVal data As Object,
                            Optional ByVal tableSelector As String = "table[id][style]:eq(0)",
                            Optional ByVal section As FieldMapping.DataSection = FieldMapping.DataSection.All,
                            Optional ByVal titles As Object = Nothing,
                            Optional ByVal keyMapping As Object = Nothing,
                            Optional ByVal isImport As Boolean = True,
                            Optional ByVal extend As Boolean = True,
                            Optional ByVal append As Boolean = True,
                            Optional ByVal insertIndex As Object = Nothing) As Integer Implements ICDPWebSocket.ImportToTable2DArray
        ' The input can be any form that mArr.Convert2DToJson accepts, and this wrapper does no
        ' shape checking of its own. ImportToTable always gets Nothing as its fourth argument and
        ' False as its last one here, so callers of this method cannot set those two.
        Try
            '----------------【如果参数以数字开头，则加上格式】----------------
            If IsNumeric(tableSelector) Then
                ' A bare number picks a table by zero-based :eq position. For example, "1" becomes
                ' table[id][style]:eq(1), the second table carrying both id and style attributes.
                tableSelector = $"table[id][style]:eq({tableSelector})"
            End If

            ' section, titles, keyMapping, isImport and extend are all applied while building this
            ' JSON, so ImportToTable receives finished rows.
            Dim valueJson As String = mArr.Convert2DToJson(data, section, titles, keyMapping, isImport, extend)
            ' The row count comes from ImportToTable, and append and insertIndex pass straight
            ' through.
            Return ImportToTable(valueJson, tableSelector, append, Nothing, insertIndex, False)

        Catch ex As Exception
            ' Only the exception message reaches the log, not the stack, so the entry shows what
            ' failed but not which of the two calls raised it.
            DebugLog($"[ImportToTable2DArray] 异常: {ex.Message}")
            ' Any exception, including a failed conversion, returns 0, the same as importing
            ' nothing.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 更新表格内容（智能判断模式）
    ''' 
    ''' 行为：
    ''' 1. 自动检测数据类型，判断是更新还是新增
    ''' 2. 优先使用JSON路径更新现有元素值
    ''' 3. 如果找不到对应元素，则创建新元素（新增模式）
    ''' 
    ''' 支持特性：
    ''' - 多路径支持（数组或管道分隔字符串）
    ''' - 路径存在性标记：_路径[a][b]存在=True/False
    ''' - 过滤器更新：filters参数支持多条件过滤表格行
    ''' 
    ''' JSON路径支持：
    ''' - 字段路径：field 或 data.field
    ''' - 数组索引：items[0].name 或 [0].id 或 array[2]
    ''' - 负数索引：array[-1] 最后一个元素
    ''' - 切片：array[0:3]
    ''' - 通配符：array[*].field
    ''' - 过滤：array[?field>10] 或 array[?name=='value']
    ''' </summary>
    ''' <param name="jsonPaths">JSON路径(单路径字符串或路径数组或管道分隔字符串)</param>
    ''' <param name="values">要更新的值(支持JSON字符串或VBA任意类型)</param>
    ''' <param name="tableSelector">表格选择器（默认"table[id][style]:eq(0)"）</param>
    ''' <param name="createIfMissing">找不到元素时是否创建(默认True)</param>
    ''' <param name="forceString">类型不匹配时是否强制转换为字符串(默认True)</param>
    ''' <param name="modifyMode">修改模式(0=todata,1=tohtml,2=repevar)</param>
    ''' <param name="filterField">过滤器字段名(可选)</param>
    ''' <param name="filterMode">过滤器匹配模式(参考convFilterfieldMode，默认1=、包括)</param>
    ''' <param name="filterValue">过滤器匹配值(可选)</param>
    ''' <param name="firstOnly">过滤器首个匹配(默认True)</param>
    ''' <param name="directUpdate">是否使用低级别DOM操作直接更新(默认True，参考ImportToTable的方式直接递增)</param>
    ''' <returns>成功更新的 JsonArray 对象</returns>
    Public Function UpdateToTable(ByVal jsonPaths As String,
                                   ByVal values As Object,
                                   Optional ByVal tableSelector As String = "table[id][style]:eq(0)",
                                   Optional ByVal createIfMissing As Boolean = True,
                                   Optional ByVal forceString As Boolean = True,
                                   Optional ByVal modifyMode As Integer = 0,
                                   Optional ByVal filterField As String = "",
                                   Optional ByVal filterMode As Integer = 1,
                                   Optional ByVal filterValue As String = "",
                                   Optional ByVal firstOnly As Boolean = True,
                                   Optional ByVal directUpdate As Boolean = True) As JsonCOM.JsonArray Implements ICDPWebSocket.UpdateToTable
        ' There are two paths: a direct DOM update first, then a full reread and re-import only
        ' when the direct path returns Nothing.
        Try
            ' 参数验证
            If String.IsNullOrWhiteSpace(jsonPaths) Then
                ' Blank paths are rejected before the selector is normalized or any script runs,
                ' so the page is neither read nor written for such a call.
                DebugLog("[UpdateToTable] 路径为空，跳过")
                ' This early exit and the one below return an empty array rather than Nothing.
                Return New JsonArray()
            End If

            ' Only a missing reference stops here. An empty string, a zero or an empty array is
            ' still a value and continues to the update steps below.
            If values Is Nothing Then
                DebugLog("[UpdateToTable] 值为 Nothing，跳过")
                Return New JsonArray()
            End If

            '------------【如果参数以数字开头，则加上格式】------------
            If IsNumeric(tableSelector) Then
                ' This is normalized before the branch, so both the direct update and the scroll
                ' scripts of the full mode receive the expanded selector text.
                tableSelector = $"table[id][style]:eq({tableSelector})"
            End If

            ' ===== directUpdate 分支：直接 DOM 更新（推荐方式） =====
            If directUpdate Then
                ' Nothing from UpdateToTableDirect is the signal to fall back to the full mode.
                ' Any other result, including an empty array, is returned as is.
                Dim directResult As JsonArray = UpdateToTableDirect(
                    jsonPaths, values, tableSelector, forceString,
                    modifyMode, filterField, filterMode, filterValue, firstOnly)
                ' createIfMissing is not passed to the direct path. It affects only the full mode
                ' below, where SetValuesByPaths receives it.
                If directResult IsNot Nothing Then
                    Return directResult
                End If
                ' Falling through applies the same paths and values again, this time to a fresh
                ' serialization of the whole table.
                DebugLog("[UpdateToTable] directUpdate 降级为全量模式")
            End If

            ' ===== 全量更新模式（兼容旧行为） =====

            ' 1. 保存滚动位置
            Dim scrollPosToRestore As String = "0"
            ' Reading the scroll position is best effort. A failure here is logged, and the update
            ' continues with position 0.
            Try
                ' The restore script must check the same containers in the same order: the
                ' Bootstrap Table scroll body, then a .table-responsive wrapper, then the window.
                ' Otherwise the position is read from one element and written to another. A
                ' missing table reads as 0.
                Dim getScrollScript As String = $"(function(){{
                                var e=document.querySelector('{EscapeJsString(tableSelector)}');
                                if(!e) return 0;
                                var c=e.closest('.fixed-table-body');
                                if(c) return c.scrollTop;
                                c=e.closest('.table-responsive');
                                if(c) return c.scrollTop;
                                return window.scrollY||0;
                            }})()"
                ' This text is pasted verbatim into the restore script as the value of t, so it
                ' has to stay a numeric literal. The "0" default keeps that true when reading
                ' fails.
                scrollPosToRestore = ExecuteScript(getScrollScript, Nothing, 15000, False)
            Catch ex As Exception
                DebugLog($"[UpdateToTable] 保存滚动位置失败（可忽略）: {ex.Message}")
                ' Setting the text again keeps t in the restore script a valid number, which
                ' scrolls the container back to the top.
                scrollPosToRestore = "0"
            End Try

            ' 2. 序列化原表格数据到JsonArray
            Dim originalJson As String = SerializeTable(tableSelector, "", "body", "", False, "alldata", 1, 0, "", "", "", "")
            ' The table is read from the page on every call rather than kept from an earlier call,
            ' so the edit starts from what is currently shown. The path "$" takes the root of that
            ' JSON as the array to edit.
            Dim jArr As JsonArray = mJson.GetJsonArray(originalJson, "$")
            ' This changes only the in-memory copy; the page is untouched until the import below.
            jArr.SetValuesByPaths(jsonPaths, values, createIfMissing, forceString, modifyMode, filterField, filterMode, filterValue, firstOnly)

            ' 3. 转换为JSON字符串并导入到表格
            Dim modifiedJson As String = jArr.ToJsonString(False)
            ' An empty serialization skips the import so the table is not rewritten with nothing.
            If modifiedJson <> "" Then
                ' append is passed as False here, the opposite of ImportToTable2DArray's default,
                ' and insertIndex is Nothing. The row count that ImportToTable returns is not
                ' used, because this method returns the edited array instead.
                ImportToTable(modifiedJson, tableSelector, False, Nothing, Nothing, False)
            End If

            ' 4. 恢复滚动位置
            Try
                ' The element is looked up again rather than carried over from the reading script,
                ' because the two scripts run as separate evaluations with nothing shared between
                ' them. For example, a saved 240 becomes t=240 and sets scrollTop of the first
                ' matching container to 240.
                Dim restoreScrollScript As String = $"(function(){{
                                var t={scrollPosToRestore};
                                var e=document.querySelector('{EscapeJsString(tableSelector)}');
                                if(!e) return;
                                var c=e.closest('.fixed-table-body');
                                if(c){{ c.scrollTop=t; return; }}
                                c=e.closest('.table-responsive');
                                if(c){{ c.scrollTop=t; return; }}
                                window.scrollTo(0,t);
                            }})()"
                ' This runs only after ImportToTable has returned, so it acts on the page as the
                ' import left it.
                ExecuteScript(restoreScrollScript, Nothing, 15000, False)
            Catch ex As Exception
                ' A failed restore only loses the user's scroll place. The edited array is still
                ' returned below.
                DebugLog($"[UpdateToTable] 恢复滚动位置失败（可忽略）: {ex.Message}")
            End Try

            ' Returns the edited whole-table array even when the import was skipped or the scroll
            ' restore failed.
            Return jArr

        Catch ex As Exception
            ' Reading, editing and importing share this catch, so the edited array is discarded
            ' whenever any of them throws, and the caller gets an empty array instead.
            DebugLog($"[UpdateToTable] 异常: {ex.Message}")
            ' Any failure also ends as an empty array, so an empty result does not tell a skipped
            ' call from an error.
            Return New JsonArray()
        End Try
    End Function


    ''' <summary>
    ''' 更新表格行数据
    ''' </summary>
    ''' <param name="data">行数据：JSON字符串、ListCOM、数组、Dictionary、ShipRow等任意VBA类型</param>
    ''' <param name="tableSelector">表格选择器，默认"table[id][style]:eq(0)"，参考ImportToTable设计</param>
    ''' <param name="startIndex">起始行索引（1-based，第一个数据行=1；超出表格行数的部分被跳过）</param>
    ''' <param name="keyMapping">字段映射（VBA类型：Dictionary 或 Collection，key=源字段名, value=目标字段名）</param>
    ''' <param name="applyToAll">广播模式：True=用data第一行填充表格所有行；False=每行用data对应行</param>
    ''' <param name="rowIndices">行号列表（优先级高于startIndex/applyToAll）：
    ''' 支持格式：
    '''   数字（正数=1-based正序，负数=-1从末尾算起）
    '''   列表/数组（每个元素为数字或逗号范围）
    '''   范围字符串："1,3,5:7"（1,3为单行，5:7范围正序，5:1范围逆序）
    '''   关键字：current/当前/当前项/选中（当前选中行），last/最后/尾项（末行）
    ''' 范围方向自动判断：起始 &lt;= 结束 为正序，起始 > 结束 为逆序（支持 2026:2000 或 2000:2026）
    ''' </param>
    ''' <returns>受影响的行数</returns>
    Public Function UpdateTableRow(ByVal data As Object,
                                    Optional ByVal tableSelector As String = "table[id][style]:eq(0)",
                                    Optional ByVal startIndex As Integer = 1,
                                    Optional ByVal keyMapping As Object = Nothing,
                                    Optional ByVal applyToAll As Boolean = False,
                                    Optional ByVal rowIndices As Object = Nothing) As Integer Implements ICDPWebSocket.UpdateTableRow
        ' The page does all row targeting and writing. This side only converts the arguments into
        ' script text and reads back the count.
        Try
            ' Connects to the current target only when no session is open.
            If Not IsConnected("") Then
                ' The outcome of ConnectCurrent is not checked here. The method goes on to build
                ' and run the script either way.
                ConnectCurrent(False)
            End If

            '------------【如果参数以数字开头，则加上格式】------------
            If IsNumeric(tableSelector) Then
                ' This is done before serialization, so the debug log and the script both carry
                ' the expanded selector.
                tableSelector = $"table[id][style]:eq({tableSelector})"
            End If

            ' 1. 序列化输入数据到 _lastJson
            Dim dataJson As String = mJson.SerializeObject(data, False, "")
            ' This is set before the empty check, so an "" or "[]" input is recorded too.
            _lastJson = dataJson

            ' An empty list returns 0 before any script runs, so the page is never touched.
            If String.IsNullOrEmpty(dataJson) OrElse dataJson = "[]" Then
                ' An empty object serialized as "{}" is not caught by this check. The page wraps
                ' it into a one-row list with no fields, and in plain-table mode with headers that
                ' blanks every cell of the target row.
                DebugLog("[UpdateTableRow] 数据为空")
                Return 0
            End If

            ' 2. 序列化 keyMapping（VBA 类型 → JSON）
            Dim keyMapJson As String = "null"
            ' Without keyMapping the literal "null" reaches the script, which then skips renaming.
            If keyMapping IsNot Nothing Then
                ' SerializeVBAData turns keyMapping into the JSON that the page reads as mapping.
                ' A row key is renamed only when its mapping entry is truthy in JavaScript, so an
                ' entry mapped to "", 0 or null keeps the original key. For example, mapping name
                ' to title turns {name:"A", id:1} into {title:"A", id:1}.
                keyMapJson = SerializeVBAData(keyMapping)
            End If

            ' 3. Base64 编码（避免转义问题）
            Dim dataJsonB64 As String = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(dataJson))
            ' Base64 of the UTF-8 bytes leaves only letters, digits, +, / and = inside the JS
            ' literals, so quotes, backslashes or line breaks in the data cannot end them. The
            ' page reverses this with atob, escape and decodeURIComponent. A character such as 中
            ' is three UTF-8 bytes, atob gives three Latin-1 characters, escape turns them into
            ' three %XX groups, and decodeURIComponent joins them back into one character.
            Dim mappingB64 As String = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(keyMapJson))

            ' 4. 解析 rowIndices → 逗号分隔的索引字符串
            ' 支持格式："1,3,5:7"（1,3为单行列号，5:7为范围，5:1为逆序）
            Dim rowIndicesStr As String = ""
            ' Whatever form rowIndices takes, it is reduced to one comma-separated text. The page
            ' parses that text against the current row count, and it overrides startIndex and
            ' applyToAll when it yields rows. With 10 rows, "-1" targets 0-based row 9, "2:4"
            ' targets 1, 2, 3 and "4:2" targets 3, 2, 1. Full-width commas and colons are accepted
            ' as well, and pieces that fall outside the table are dropped one by one.
            If rowIndices IsNot Nothing Then
                ' Keywords arrive only as text, so this branch is the one that carries them. In
                ' the page, "current" is the first body row with a selection class such as
                ' selected or active. Failing that, it is the first Bootstrap Table selection,
                ' then the first row with a checked checkbox or radio, then one whose data-checked
                ' or data-selected is "true". If any keyword appears but no piece yields a row,
                ' the script returns 0 without writing.
                If TypeOf rowIndices Is String Then
                    ' The page also trims each piece after splitting, so "1, 3" works the same as
                    ' "1,3".
                    rowIndicesStr = CType(rowIndices, String).Trim()
                ElseIf TypeOf rowIndices Is Integer OrElse TypeOf rowIndices Is Long OrElse TypeOf rowIndices Is Short Then
                    ' Long and Short are narrowed to Integer. A Long outside the Integer range
                    ' throws, and the method then returns 0.
                    rowIndicesStr = CType(rowIndices, Integer).ToString()
                ElseIf TypeOf rowIndices Is Array Then
                    ' VBA Dim arr(1 To 3) As Integer 返回 1-based 数组
                    Dim arr As Array = CType(rowIndices, Array)
                    Dim parts As New List(Of String)
                    ' Walking the array's own bounds handles both 0-based .NET and 1-based VBA
                    ' arrays. Nothing elements are dropped, and each element may itself be a
                    ' number or a range such as "5:7".
                    For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                        ' A two-dimensional array fails at GetValue with a single index, and that
                        ' ends in the catch with a result of 0.
                        If arr.GetValue(i) IsNot Nothing Then parts.Add(arr.GetValue(i).ToString())
                    Next
                    ' For example, an array holding 1, "5:7" and -1 becomes "1,5:7,-1", which the
                    ' page parses exactly like the same text passed directly.
                    rowIndicesStr = String.Join(",", parts)
                ElseIf TypeOf rowIndices Is VelreDex.ListCOM.ListCOM Then
                    ' ListCOM 用索引器（1-based）访问
                    Dim lst As VelreDex.ListCOM.ListCOM = CType(rowIndices, VelreDex.ListCOM.ListCOM)
                    Dim parts As New List(Of String)
                    ' The count is read once before the loop, and items are read through the
                    ' 1-based indexer from 1 up to that count.
                    Dim cnt As Integer = lst.Count
                    For li As Integer = 1 To cnt
                        ' Nothing items are skipped here in the same way as in the array branch.
                        If lst(li) IsNot Nothing Then parts.Add(lst(li).ToString())
                    Next
                    ' In list mode the page writes a single data row to every listed row and
                    ' reuses several rows in turn, so three targets with two data rows get data 0,
                    ' 1, then 0 again. A single listed row paired with several data rows instead
                    ' expands to consecutive rows, so "3" with two data rows writes 0-based rows 2
                    ' and 3.
                    rowIndicesStr = String.Join(",", parts)
                Else
                    ' Any other type goes through ToString, so a Double 3 arrives as "3". The page
                    ' reads each piece with parseInt, so "3.5" acts as 3.
                    rowIndicesStr = rowIndices.ToString().Trim()
                End If
            End If

            ' 5. JS 执行
            Dim currentIndex As Integer = startIndex
            ' Inside the script startIndex becomes 0-based. In Bootstrap Table mode out-of-range
            ' targets are skipped one by one. Plain tables stop at the first target below zero or
            ' past the last row, so startIndex 0 writes nothing there.
            Dim applyToAllJs As String = If(applyToAll, "true", "false")
            ' The log shows startIndex even when rowIndices is given and takes precedence in the
            ' page, and it leaves out rowIndicesStr itself.
            DebugLog($"[UpdateTableRow] 开始更新，起始索引={currentIndex}, applyToAll={applyToAll}, 目标={tableSelector}")

            ' The script returns the updated row count, or 0 on any page-side error. A lone object
            ' is wrapped as a one-row list, and broadcast mode keeps only the first row. Keys are
            ' renamed through mapping, then reordered so column fields come first while unknown
            ' fields are kept. Bootstrap Table mode, detected by the plugin's jQuery data, writes
            ' through updateRow with replace true and calls resetView when no url option is set.
            ' An empty selector falls back to the first data-toggle table, .bootstrap-table table
            ' or table.table.
            Dim script As String = $"(function(){{
                    try {{
                        var data = JSON.parse(decodeURIComponent(escape(atob('{dataJsonB64}'))));
                        if (!Array.isArray(data)) data = [data];

                        var mapping = JSON.parse(decodeURIComponent(escape(atob('{mappingB64}'))));
                        var selector = '{EscapeJsString(tableSelector)}';
                        var startIdx = {currentIndex} - 1;  // 1-based → 0-based
                        var applyToAll = {applyToAllJs};
                        var rowIndicesStr = '{EscapeJsString(rowIndicesStr)}';

                        // 行号列表解析函数（rowIndices 非空时使用）
                        // 返回数组 [indicesOrNull, hadKeyword]：indicesOrNull=null 表示无匹配行；hadKeyword=true 表示遇到关键字但可能未匹配
                        function parseRowIndices(spec, totalRows, currentRow) {{
                            if (!spec || typeof spec !== 'string' || spec.trim() === '') return null;
                            var result = [];
                            var hadKeyword = false;
                            var segs = spec.split(/[,，]/);
                            for (var i = 0; i < segs.length; i++) {{
                                var seg = segs[i].trim();
                                if (!seg) continue;
                                var low = seg.toLowerCase();
                                if (low === 'current' || seg === '当前' || seg === '当前项' || seg === '选中') {{
                                    hadKeyword = true;
                                    if (currentRow >= 0 && currentRow < totalRows) result.push(currentRow);
                                    else console.warn('[parseRowIndices] 当前项关键字未匹配选中行');
                                }} else if (low === 'last' || seg === '最后' || seg === '尾项') {{
                                    hadKeyword = true;
                                    if (totalRows > 0) result.push(totalRows - 1);
                                }} else if (seg.indexOf(':') >= 0 || seg.indexOf('：') >= 0) {{
                                    var parts = seg.split(/[:：]/);
                                    var s = parseInt(parts[0]);
                                    var e = parseInt(parts[1]);
                                    if (!isNaN(s) && !isNaN(e)) {{
                                        if (s < 0) s = totalRows + s; else s = s - 1;
                                        if (e < 0) e = totalRows + e; else e = e - 1;
                                        var step = s <= e ? 1 : -1;
                                        for (var k = s; step > 0 ? k <= e : k >= e; k += step) {{
                                            if (k >= 0 && k < totalRows) result.push(k);
                                        }}
                                    }}
                                }} else {{
                                    var n = parseInt(seg);
                                    if (!isNaN(n)) {{
                                        if (n < 0) n = totalRows + n;
                                        else n = n - 1;
                                        if (n >= 0 && n < totalRows) result.push(n);
                                    }}
                                }}
                            }}
                            return [result.length > 0 ? result : null, hadKeyword];
                        }}

                        // 查当前选中行（0-based，-1=未找到）
                        function findCurrentRow($tbl) {{
                            var cr = -1;
                            // 策略1：常见 CSS 选中类
                            $tbl.find('tbody tr').each(function(idx) {{
                                if (cr < 0) {{
                                    if ($(this).is('.selected,.active,.success,.warning,.info,.table-active,.bg-primary,.bg-info')) cr = idx;
                                }}
                            }});
                            if (cr >= 0) return cr;
                            // 策略2：Bootstrap Table 内部选中状态
                            try {{
                                var selRows = $tbl.bootstrapTable('getSelections');
                                if (selRows && selRows.length > 0) {{
                                    var allData = $tbl.bootstrapTable('getData') || [];
                                    for (var i = 0; i < allData.length; i++) {{
                                        if (allData[i] === selRows[0]) {{ cr = i; break; }}
                                    }}
                                }}
                            }} catch(e) {{}}
                            if (cr >= 0) return cr;
                            // 策略3：checkbox/radio 选中
                            $tbl.find('tbody tr').each(function(idx) {{
                                if (cr < 0) {{
                                    var $chk = $(this).find('input[type=checkbox]:checked, input[type=radio]:checked');
                                    if ($chk.length > 0) cr = idx;
                                }}
                            }});
                            if (cr >= 0) return cr;
                            // 策略4：data-checked 属性（用 attr 判断，不用 CSS 属性选择器）
                            $tbl.find('tbody tr').each(function(idx) {{
                                if (cr < 0) {{
                                    if ($(this).attr('data-checked') === 'true' || $(this).attr('data-selected') === 'true') cr = idx;
                                }}
                            }});
                            return cr;
                        }}

                        // 广播模式：取 data 第一行，后面循环会按表格总行数展开
                        if (applyToAll && data.length > 0) {{
                            data = [data[0]];
                        }}

                        // 字段映射转换
                        if (mapping && mapping !== null) {{
                            data = data.map(function(row) {{
                                var newRow = {{}};
                                for (var key in row) {{
                                    var newKey = mapping[key] || key;
                                    newRow[newKey] = row[key];
                                }}
                                return newRow;
                            }});
                        }}

                        // 查找表格
                        var $table;
                        if (selector) {{
                            $table = $(selector).first();
                        }} else {{
                            $table = $('table[data-toggle=""table""]').first();
                            if (!$table.length) $table = $('.bootstrap-table table').first();
                            if (!$table.length) $table = $('table.table').first();
                        }}

                        if (!$table.length) {{
                            console.error('[UpdateTableRow] 未找到表格: ' + selector);
                            return 0;
                        }}

                        // 检测是否为 Bootstrap Table
                        var isBsTable = false;
                        try {{
                            isBsTable = !!$table.data('bootstrap.table');
                        }} catch(e) {{}}

                        var updatedCount = 0;

                        if (isBsTable) {{
                            // ===== Bootstrap Table 模式 =====
                            var bsTable = $table.data('bootstrap.table');
                            if (!bsTable && !$table.bootstrapTable) {{
                                console.error('[UpdateTableRow] 表格未初始化Bootstrap Table');
                                return 0;
                            }}

                            // 获取有效字段白名单
                            var validFields = [];
                            try {{
                                var opts = $table.bootstrapTable('getOptions');
                                if (opts && opts.columns && opts.columns[0]) {{
                                    opts.columns[0].forEach(function(c){{
                                        if (c.field && c.field !== 'bs-checkbox' && c.field !== '0') validFields.push(c.field);
                                    }});
                                }}
                            }} catch(e) {{}}
                            if (validFields.length === 0) {{
                                $table[0].querySelectorAll('thead th[data-field]').forEach(function(th){{
                                    var f = th.getAttribute('data-field');
                                    if (f && f !== 'bs-checkbox' && f !== '0') validFields.push(f);
                                }});
                            }}

                            // 过滤数据字段：白名单字段保序在前 + 非白名单字段补回（防丢 shipId 等纯数据字段）
                            if (validFields.length > 0) {{
                                data = data.map(function(row){{
                                    var clean = {{}};
                                    // 白名单字段优先（保序）
                                    validFields.forEach(function(f){{
                                        if (row.hasOwnProperty(f)) clean[f] = row[f];
                                    }});
                                    // 补回非白名单字段（如 shipId 等未注册为列但存在于数据的字段）
                                    for (var k in row) {{
                                        if (row.hasOwnProperty(k) && validFields.indexOf(k) === -1) {{
                                            clean[k] = row[k];
                                        }}
                                    }}
                                    return clean;
                                }});
                            }}

                            // 获取当前数据行数，校验索引越界
                            var allData = [];
                            try {{ allData = $table.bootstrapTable('getData'); }} catch(e) {{}}

                            // 解析行号列表（rowIndices 非空时覆盖 startIndex/applyToAll）
                            var rowSpec = parseRowIndices(rowIndicesStr, allData.length, findCurrentRow($table));
                            var idxList = rowSpec ? rowSpec[0] : null;
                            var hasKeyword = rowSpec ? rowSpec[1] : false;
                            // 关键字存在但未匹配行时直接返回 0
                            if (hasKeyword && !idxList) return 0;
                            // 单值+多行data：从该位置开始连续修改 data.length 行（与 ImportToTable insertIndex 单值语义一致）
                            if (idxList && idxList.length === 1 && data.length > 1) {{
                                var startPos = idxList[0];
                                idxList = [];
                                for (var r = 0; r < data.length; r++) idxList.push(startPos + r);
                            }}

                            // 逐行更新
                            if (idxList) {{
                                // 行号列表模式：data 单行广播，多行按列表逐行对应（不足循环取）
                                for (var r = 0; r < idxList.length; r++) {{
                                    var targetIdx = idxList[r];
                                    var rowData = data.length === 1 ? data[0] : data[r % data.length];
                                    if (targetIdx < 0 || (allData.length > 0 && targetIdx >= allData.length)) {{
                                        console.warn('[UpdateTableRow] 行号列表索引越界: ' + targetIdx + ', 总行数: ' + allData.length);
                                        continue;
                                    }}
                                    try {{
                                        $table.bootstrapTable('updateRow', {{
                                            index: targetIdx,
                                            row: rowData,
                                            replace: true
                                        }});
                                        updatedCount++;
                                    }} catch(e) {{
                                        console.warn('[UpdateTableRow] 更新行 ' + targetIdx + ' 失败:', e);
                                    }}
                                }}
                            }} else {{
                                // 原逻辑：startIndex + applyToAll
                                var loopCount = applyToAll ? allData.length : data.length;
                                for (var r = 0; r < loopCount; r++) {{
                                    var targetIdx = applyToAll ? r : (startIdx + r);
                                    var rowData = applyToAll ? data[0] : data[r];
                                    if (targetIdx < 0 || (allData.length > 0 && targetIdx >= allData.length)) {{
                                        console.warn('[UpdateTableRow] BS模式索引越界: ' + targetIdx + ', 总行数: ' + allData.length);
                                        continue;
                                    }}
                                    try {{
                                        $table.bootstrapTable('updateRow', {{
                                            index: targetIdx,
                                            row: rowData,
                                            replace: true
                                        }});
                                        updatedCount++;
                                    }} catch(e) {{
                                        console.warn('[UpdateTableRow] 更新行 ' + targetIdx + ' 失败:', e);
                                    }}
                                }}
                            }}

                            // 仅在无服务端URL时重绘布局（不重新请求数据）
                            try {{
                                var rOpts = $table.bootstrapTable('getOptions');
                                if (!rOpts || !rOpts.url) {{
                                    $table.bootstrapTable('resetView');
                                }}
                            }} catch(e) {{}}

                        }} else {{
                            // ===== 原生 Table 模式 =====
                            var table = $table[0];
                            var tbody = table.querySelector('tbody');
                            if (!tbody) {{
                                console.error('[UpdateTableRow] 表格无tbody');
                                return 0;
                            }}

                            // 读取表头结构
                            var headers = [];
                            var thead = table.querySelector('thead');
                            if (thead) {{
                                var ths = thead.querySelectorAll('tr:first-child th, tr:first-child td');
                                for (var i = 0; i < ths.length; i++) {{
                                    headers.push({{
                                        idx: i,
                                        field: ths[i].getAttribute('data-field') || ('col_' + i),
                                        title: (ths[i].textContent || '').trim()
                                    }});
                                }}
                            }}

                            // 字段过滤：白名单保序 + 非白名单补回（与 BS 模式一致，防丢纯数据字段）
                            if (headers.length > 0) {{
                                var nativeValidFields = headers.map(function(h){{ return h.field; }});
                                data = data.map(function(row){{
                                    var clean = {{}};
                                    nativeValidFields.forEach(function(f){{
                                        if (row.hasOwnProperty(f)) clean[f] = row[f];
                                    }});
                                    for (var k in row) {{
                                        if (row.hasOwnProperty(k) && nativeValidFields.indexOf(k) === -1) {{
                                            clean[k] = row[k];
                                        }}
                                    }}
                                    return clean;
                                }});
                            }}

                            // 预构建表头小写映射（一次构建，每行复用，避免O(fields²)重复匹配）
                            var headerLower = [];
                            for (var c = 0; c < headers.length; c++) {{
                                headerLower.push({{
                                    field: headers[c].field,
                                    title: headers[c].title,
                                    fieldLower: headers[c].field.toLowerCase(),
                                    titleLower: headers[c].title.toLowerCase()
                                }});
                            }}

                            // 解析行号列表（rowIndices 非空时覆盖 startIndex/applyToAll）
                            var nativeRowSpec = parseRowIndices(rowIndicesStr, tbody.rows.length, findCurrentRow($table));
                            var nativeIdxList = nativeRowSpec ? nativeRowSpec[0] : null;
                            var nativeHasKeyword = nativeRowSpec ? nativeRowSpec[1] : false;
                            // 关键字存在但未匹配行时直接返回 0
                            if (nativeHasKeyword && !nativeIdxList) return 0;
                            // 单值+多行data：从该位置开始连续修改 data.length 行
                            if (nativeIdxList && nativeIdxList.length === 1 && data.length > 1) {{
                                var nativeStartPos = nativeIdxList[0];
                                nativeIdxList = [];
                                for (var r = 0; r < data.length; r++) nativeIdxList.push(nativeStartPos + r);
                            }}

                            // 逐行更新
                            if (nativeIdxList) {{
                                // 行号列表模式
                                for (var r = 0; r < nativeIdxList.length; r++) {{
                                    var rowIdx = nativeIdxList[r];
                                    var rowData = data.length === 1 ? data[0] : data[r % data.length];
                                    if (rowIdx >= tbody.rows.length || rowIdx < 0) continue;

                                    var tr = tbody.rows[rowIdx];

                                    if (headers.length > 0) {{
                                        var lowerData = {{}};
                                        for (var k in rowData) {{
                                            if (rowData.hasOwnProperty(k)) {{
                                                lowerData[k.toLowerCase()] = rowData[k];
                                            }}
                                        }}
                                        for (var c = 0; c < headerLower.length; c++) {{
                                            var h = headerLower[c];
                                            var val = rowData[h.field];
                                            if (val === undefined) val = rowData[h.title];
                                            if (val === undefined) val = lowerData[h.fieldLower];
                                            if (val === undefined) val = lowerData[h.titleLower];
                                            if (c < tr.cells.length) {{
                                                tr.cells[c].textContent = (val === null || val === undefined) ? '' : String(val);
                                            }}
                                        }}
                                    }} else {{
                                        var keys = Object.keys(rowData);
                                        for (var c = 0; c < keys.length && c < tr.cells.length; c++) {{
                                            tr.cells[c].textContent = (rowData[keys[c]] === null || rowData[keys[c]] === undefined) ? '' : String(rowData[keys[c]]);
                                        }}
                                    }}
                                    updatedCount++;
                                }}
                            }} else {{
                                // 原逻辑：startIndex + applyToAll
                                var nativeLoopCount = applyToAll ? tbody.rows.length : data.length;
                                for (var r = 0; r < nativeLoopCount; r++) {{
                                    var rowIdx = applyToAll ? r : (startIdx + r);
                                    var rowData = applyToAll ? data[0] : data[r];
                                    if (rowIdx >= tbody.rows.length || rowIdx < 0) break;

                                    var tr = tbody.rows[rowIdx];

                                    if (headers.length > 0) {{
                                        // 构建当前行数据的小写映射（O(fields)，替代内层循环的O(fields²)大小写匹配）
                                        var lowerData = {{}};
                                        for (var k in rowData) {{
                                            if (rowData.hasOwnProperty(k)) {{
                                                lowerData[k.toLowerCase()] = rowData[k];
                                            }}
                                        }}
                                        for (var c = 0; c < headerLower.length; c++) {{
                                            var h = headerLower[c];
                                            var val = rowData[h.field];
                                            if (val === undefined) val = rowData[h.title];
                                            if (val === undefined) val = lowerData[h.fieldLower];
                                            if (val === undefined) val = lowerData[h.titleLower];
                                            if (c < tr.cells.length) {{
                                                tr.cells[c].textContent = (val === null || val === undefined) ? '' : String(val);
                                            }}
                                        }}
                                    }} else {{
                                        var keys = Object.keys(rowData);
                                        for (var c = 0; c < keys.length && c < tr.cells.length; c++) {{
                                            tr.cells[c].textContent = (rowData[keys[c]] === null || rowData[keys[c]] === undefined) ? '' : String(rowData[keys[c]]);
                                        }}
                                    }}
                                    updatedCount++;
                                }}
                            }}
                        }}

                        return updatedCount;

                    }} catch(e) {{
                        console.error('[UpdateTableRow] 错误:', e);
                        return 0;
                    }}
                }})()"

            ' 6. iframe 用 BuildScriptWithFrameContext 包装（不 Base64 编码）
            Dim result As String
            ' Only a non-empty _currentFrameSelector routes the script through
            ' BuildScriptWithFrameContext. Both branches use the same timeout value.
            If Not String.IsNullOrEmpty(_currentFrameSelector) Then
                ' BuildScriptWithFrameContext receives the finished script text, in which the data
                ' and the mapping are already ASCII Base64 literals.
                Dim wrapped As String = BuildScriptWithFrameContext(script, False)
                result = ExecuteScript(wrapped, Nothing, 15000, False)
            Else
                ' In plain-table mode the page matches each header cell by data-field, or col_N
                ' when that is absent, then by header text, then by either one case-insensitively,
                ' so key "Name" fills a column titled "name". A column with no matching key is set
                ' to empty text, so a partial row clears the other cells. Without header cells,
                ' values go into cells in the row object's key order. Values are written as
                ' textContent, so markup shows as plain text.
                result = ExecuteScript(script, Nothing, 15000, False)
            End If
            ' The page returns 0 early when the table, its tbody or its Bootstrap Table setup is
            ' missing, or when a keyword matched no row, so 0 alone does not show which case
            ' happened.
            Dim count As Integer = 0
            ' A reply that is not an integer, such as an empty one, leaves count at 0 instead of
            ' throwing.
            Integer.TryParse(result, count)
            ' With startIndex 9 and three data rows on a ten-row plain table, the targets are
            ' 0-based rows 8, 9 and 10. Rows 8 and 9 are written, the loop stops at 10, and 2 is
            ' logged.
            DebugLog($"[UpdateTableRow] 完成，更新行数: {count}")
            ' Bootstrap Table mode counts only the updateRow calls that did not throw, while plain
            ' mode counts every row it reached, even one where no cell changed.
            Return count

        Catch ex As Exception
            ' Only the message is logged here. Errors the script writes to the page console are
            ' not brought back into this log.
            DebugLog($"[UpdateTableRow] 异常: {ex.Message}")
            ' Connection, serialization and script failures all return 0, which looks the same as
            ' zero rows updated.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 更新表格行数据（支持二维数组/Range/Worksheet等COM数据类型）
    ''' </summary>
    Public Function UpdateTableRow2DArray(ByVal data As Object,
                                    Optional ByVal tableSelector As String = "table[id][style]:eq(0)",
                                    Optional ByVal section As FieldMapping.DataSection = FieldMapping.DataSection.All,
                                    Optional ByVal titles As Object = Nothing,
                                    Optional ByVal keyMapping As Object = Nothing,
                                    Optional ByVal isImport As Boolean = True,
                                    Optional ByVal extend As Boolean = True,
                                    Optional ByVal startIndex As Integer = 1,
                                    Optional ByVal applyToAll As Boolean = False,
                                    Optional ByVal rowIndices As Object = Nothing) As Integer Implements ICDPWebSocket.UpdateTableRow2DArray
        ' startIndex, applyToAll and rowIndices are handed on unchanged. Only the data goes
        ' through conversion first.
        Try
            ' Same numeric shorthand as ImportToTable2DArray.
            If IsNumeric(tableSelector) Then
                ' After this step the selector is no longer numeric, so the same check inside
                ' UpdateTableRow changes nothing.
                tableSelector = $"table[id][style]:eq({tableSelector})"
            End If

            ' section, titles, isImport and extend shape the rows during conversion. The resulting
            ' JSON text then becomes the data argument of UpdateTableRow and goes through its
            ' serialization and empty check.
            Dim rowJson As String = mArr.Convert2DToJson(data, section, titles, keyMapping, isImport, extend)
            ' keyMapping was already applied by Convert2DToJson, so Nothing is passed here to
            ' avoid renaming keys a second time.
            Return UpdateTableRow(rowJson, tableSelector, startIndex, Nothing, applyToAll, rowIndices)

        Catch ex As Exception
            ' UpdateTableRow catches its own exceptions and returns 0, so what reaches this catch
            ' comes from the selector check or from Convert2DToJson.
            DebugLog($"[ImportToTable2DArray] 异常: {ex.Message}")
            ' A conversion failure is therefore reported as 0 rows, which cannot be told apart
            ' from a valid but empty update.
            Return 0
        End Try
    End Function

End Class
End Namespace
