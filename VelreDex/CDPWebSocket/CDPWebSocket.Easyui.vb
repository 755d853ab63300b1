' Reads and drives EasyUI datagrids in the attached page by building JavaScript, running it
' through ExecuteScript and parsing the JSON or comma-separated text it returns.
' EasyuiGridExtractJs builds the extraction script. swEasyuiGridData turns its output into field
' lists, row dictionaries and a 1-based 2D array, while swEasyuiGridRows and swEasyuiGridPage
' reuse the same script for rows or paging numbers alone. swEasyuiGridGotoPage and
' swEasyuiGridSetSize send jQuery datagrid commands and, when asked, call swEasyuiGridWaitReady,
' which polls the body table until data rows or a no-records row appear. A second group queries a
' list by preNo inside a frame, serializes #listTable and compares its rows with target values.
' That group writes step logs through SwLogL into the shared _swLogList, _swLogLast and
' _swLogTicket fields, which LogisticsLogClear resets.
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports VelreDex.JsonCOM
Imports VelreDex.CDPWebSocket
Imports System.Threading

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    ' =========================================================================
    '  EasyUI 专用辅助
    '
    '  说明: EasyUI datagrid 的列头和数据体是拆开的两个 <table>,
    '        本文件据此提供独立的 JS 提取器.
    '
    '  默认数据体选择器 div.datagrid-view2 div.datagrid-body > table,
    '  调用方可传入其他选择器覆盖.
    '  列头 EASYUI_HEAD_SEL 按 div.datagrid-view2 div.datagrid-header 找.
    ' =========================================================================

    ''' <summary>把 JObject 的第一层属性展开为 字段名 → 文本 的字典. null 值记为空串.</summary>
    Private Function FlattenJObjectToDict(ByVal jObj As JObject) As Dictionary(Of String, String)
        ' Returns an empty dictionary for a Nothing input; on an exception the entries added so
        ' far are kept and returned after the warning is logged.
        Dim result As New Dictionary(Of String, String)
        Try
            If jObj Is Nothing Then Return result
            ' Only the first level is read: a nested object or array value is stored as its JSON
            ' text from ToString, not expanded into further keys.
            For Each prop As JProperty In jObj.Properties()
                ' A missing value and an explicit JSON null both map to an empty string, so
                ' callers cannot tell them apart.
                If prop.Value IsNot Nothing AndAlso Not (prop.Value.Type = JTokenType.Null) Then
                    result(prop.Name) = prop.Value.ToString()
                Else
                    result(prop.Name) = ""
                End If
            Next
        Catch ex As Exception
            DebugLog(String.Format("[WARN:FlattenJObjectToDict] 异常: {0}", ex.Message))
        End Try
        Return result
    End Function

    ''' <summary>JS 抓取 EasyUI grid 数据 + 分页状态 + 字段图.</summary>
    Private Function EasyuiGridExtractJs(ByVal bodySel As String, ByVal headSel As String) As String
        ' JsonConvert.ToString wraps each selector in quotes and escapes it, so the selector
        ' enters the script as a JavaScript string literal and quotes or backslashes in it cannot
        ' break the generated code; the script returns one JSON string, either {error: ...} when
        ' the body table is missing or something throws, or the object with fields, titles, rows
        ' and paging values.
        Dim bodyJson As String = JsonConvert.ToString(bodySel)
        ' Cell text has whitespace runs collapsed, e.g. 'A\n   B' becomes 'A B'. The pager is
        ' searched inside the body's nearest .datagrid-wrap, falling back to the whole document;
        ' total comes from the pager info text (e.g. '共 125 记录' gives 125), page from the
        ' .pagination-num input, pages from the pager text and size from the selected page-list
        ' option.
        Dim headJson As String = JsonConvert.ToString(headSel)
        ' 数据单元格用 field="x".
        '
        ' 跳过 no-records 行; 其余行只要有带 field 的单元格 (hit>0) 就收录.
        ' title 取自列头中所有 td[field].
        ' 分页控件缺失也不抛错, 退返 total=0, page=1, size=10, pages=1.
        ' fields 按 "首次出现" 顺序生成.
        Return _
            "(function(){" & _
            "try{" & _
            "var body=document.querySelector(" & bodyJson & ");" & _
            "if(!body)return JSON.stringify({error:'body_table_not_found'});" & _
            "var trs=body.querySelectorAll('tbody tr');" & _
            "var rows=[];" & _
            "var fields=[];" & _
            "var seen={};" & _
            "for(var i=0;i<trs.length;i++){" & _
            "  var tr=trs[i];" & _
            "  if(tr.className.indexOf('no-records')>=0)continue;" & _
            "  var tds=tr.querySelectorAll('td');var o={};var hit=0;" & _
            "  for(var j=0;j<tds.length;j++){" & _
            "    var f=tds[j].getAttribute('field');if(!f)continue;" & _
            "    if(!seen[f]){seen[f]=1;fields.push(f);}" & _
            "    o[f]=(tds[j].textContent||'').replace(/\s+/g,' ').trim();" & _
            "    hit++;" & _
            "  }" & _
            "  if(hit>0)rows.push(o);" & _
            "}" & _
            "var titles={};" & _
            "var head=document.querySelector(" & headJson & ");" & _
            "if(head){var htds=head.querySelectorAll('td[field]');  for(var k=0;k<htds.length;k++){titles[htds[k].getAttribute('field')]=(htds[k].textContent||'').trim();}}" & _
            "var total=0,page=1,size=10,pages=1;" & _
            "var pw=body.closest('.datagrid-wrap');var pg=(pw||document).querySelector('.datagrid-pager');" & _
            "if(pg){" & _
            "  var info=pg.querySelector('.pagination-info');" & _
            "  if(info){var tx=info.textContent||'';    var m=tx.match(/共\s*(\d+)\s*记录/)||tx.match(/共\s*(\d+)\s*条/);    if(m)total=parseInt(m[1],10);}" & _
            "  var num=pg.querySelector('.pagination-num');" & _
            "  if(num){var p=parseInt(num.value,10);if(!isNaN(p)&&p>0)page=p;}" & _
            "  var mp=pg.textContent.match(/共\s*(\d+)\s*页/);" & _
            "  if(mp)pages=parseInt(mp[1],10);" & _
            "  var sel=pg.querySelector('.pagination-page-list');" & _
            "  if(sel&&sel.selectedIndex>=0){var sv=parseInt(sel.options[sel.selectedIndex].text,10);if(!isNaN(sv)&&sv>0)size=sv;}" & _
            "}" & _
            "return JSON.stringify({fields:fields,titles:titles,rows:rows,total:total,page:page,size:size,pages:pages,empty:(rows.length===0)});" & _
            "}catch(e){return JSON.stringify({error:e.message});}" & _
            "})()"
    End Function

    ' -------------------------------------------------------------------------
    '  主接口
    '    bodySel     : EasyUI 数据体 CSS 选择器.
    '    headSel     : 列头 CSS 选择器.
    '    fieldList   : 要输出的字段 (字段码或中文列名) 及顺序; 空则按 grid 字段原始顺序全部输出.
    '    useTitleKey : 用中文列名作字典键.
    '
    ' 返回字典:
    '   status   : "ok" 或 "error: xxx"
    '   fields   : 实际输出的字段码数组
    '   titles   : DictionaryCOM, field 码 → 中文列名
    '   rows     : ListCOM, 该页每行一个 DictionaryCOM
    '   rows2d/2d: 下标从 1 开始的二维数组, 第 1 行为列头, 其后为数据行
    '   rowcount/count : 数据行数
    '   total/page/size/pages
    '   empty    : "True"/"False"
    ' -------------------------------------------------------------------------
    Public Function swEasyuiGridData(Optional ByVal bodySel As String = "div.datagrid-view2 div.datagrid-body > table", Optional ByVal headSel As String = EASYUI_HEAD_SEL, Optional ByVal fieldList As String = "", Optional ByVal useTitleKey As Boolean = False) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swEasyuiGridData
        ' @CO:BO ["sw_easyui_api", {"name": "swEasyuiGridData", "label": "获取Grid数据+分页状态+字段图", "arg": [{"name": "bodySel", "label": "Grid数据体选择器", "row": 0, "val": "div.datagrid-view2 div.datagrid-body > table"}, {"name": "headSel", "label": "Grid列头选择器", "type": 0, "multi": 0, "row": 0, "val": "div.datagrid-view2 div.datagrid-header table"}, {"name": "fieldList", "label": "字段列表+输出顺序", "row": 0, "val": ""}, {"name": "useTitleKey", "label": "用中文列名|Page作字典键", "type": 0, "multi": 0, "row": 0, "val": "False"}], "return": 4], @CO:EO
        Dim rtn As New DictionaryCOM.DictionaryCOM
        Try
            ' The script is rebuilt from the two selectors on every call; the whole method sits in
            ' one try block, so a parse failure or a missing key in the reply ends as an 'error:
            ' ...' status from the catch handler.
            Dim raw As String = ExecuteScript(EasyuiGridExtractJs(bodySel, headSel), Nothing, 10000, False)
            If String.IsNullOrEmpty(raw) Then
                rtn.Add("status", "error: 脚本无返回（连接失效或页面已跳转）", False)
                Return rtn
            End If

            ' JObject.Parse throws on a reply that is not a JSON object, which also lands in the
            ' catch handler.
            Dim jObj As JObject = JObject.Parse(raw)
            Dim jErr As JToken = jObj("error")
            ' The script reports its own failures, such as body_table_not_found, under an error
            ' key, and that text is passed through after the 'error: ' prefix.
            If jErr IsNot Nothing Then
                rtn.Add("status", "error: " & jErr.ToString(), False)
                Return rtn
            End If

            ' --- fields: 实际 grid 字段码原始顺序 ---
            Dim rawFields As New List(Of String)
            ' This is the script's first-seen order, which sets the default output order and the
            ' order of the title lookup below.
            Dim jFields = jObj("fields")
            For Each f As JToken In jFields
                rawFields.Add(f.ToString())
            Next

            ' --- titles: field 码 → 中文列名 ---
            Dim titles As New DictionaryCOM.DictionaryCOM
            ' Titles come only from header cells that carry a field attribute; a field with no
            ' such header cell has no entry here.
            Dim jTitles = CType(jObj("titles"), JObject)
            For Each prop As JProperty In jTitles.Properties()
                titles.Set_(prop.Name, If(prop.Value Is Nothing, "", prop.Value.ToString()))
            Next

            ' --- 解析 fieldList: 空则返回全部字段 ---
            Dim placeholdedList As String() = mJson.PlaceHolderFields(fieldList, True)
            Dim wanted As New List(Of String)    ' 实际字段码列表
            If placeholdedList.Length = 0 Then
                ' 空字串: 所有字段 (原始顺序)
                wanted.AddRange(rawFields)
            Else
                ' Each requested name is resolved as a field code, then as a column title, else
                ' kept unchanged, and duplicates after resolution are dropped. Example: fields
                ' [a,b] with titles {a:名称, b:数量} and requested 数量, a, 名称, x give wanted [b, a, x];
                ' x matches no cell, so every row outputs an empty string for it.
                For Each pf As String In placeholdedList
                    Dim actual As String = ""
                    If rawFields.Contains(pf) Then
                        actual = pf          ' 字段码匹配
                    Else
                        ' titles 中找匹配 (中文名转字段码)
                        For Each rf As String In rawFields
                            If titles.ContainsKey(rf) AndAlso titles(rf) = pf Then
                                actual = rf : Exit For
                            End If
                        Next
                        If actual = "" Then actual = pf   ' 不匹配也照用
                    End If
                    If Not wanted.Contains(actual) Then wanted.Add(actual)
                Next
            End If

            Dim jRows = CType(jObj("rows"), JArray)
            ' Counts every row the script returned, that is rows with at least one field cell and
            ' no no-records class, independent of how many fields are wanted.
            Dim RowsRowcount As Integer = jRows.Count
            ' 输出键名: useTitleKey 时用中文列名, 否则用字段码
            Dim GetFieldName As Func(Of String, String) = Function(fieldCode As String) If(useTitleKey AndAlso titles.ContainsKey(fieldCode), CStr(titles(fieldCode)), fieldCode)

            Dim rows As New ListCOM.ListCOM
            For Each jRow As JObject In jRows
                Dim rowDict As New DictionaryCOM.DictionaryCOM
                For Each f As String In wanted
                    Dim j = jRow(f)
                    ' Missing keys and JSON nulls both become empty strings, so each row
                    ' dictionary gets one entry per wanted field.
                    rowDict.Add(GetFieldName(f), If(j Is Nothing OrElse j.Type = JTokenType.Null, "", j.ToString()), False)
                Next
                rows.Add(rowDict)
            Next

            Dim fieldCount As Integer = wanted.Count
            ' Both dimensions start at 1. Example: 3 data rows and 2 wanted fields give bounds (1
            ' To 4, 1 To 2), with the header in row 1 and data in rows 2 to 4.
            Dim arrLotMin As Integer = Math.Max(RowsRowcount, 0) + 1                   ' 列头行 + 数据行
            ' With no wanted fields the array still gets one column, which stays unset because the
            ' header and data loops run zero times.
            Dim arrLotSML As Integer = Math.Max(fieldCount, 1)                          ' 至少 1 列
            Dim rows2d As Array = Array.CreateInstance(GetType(Object), New Integer() {arrLotMin, arrLotSML}, New Integer() {1, 1})

            ' 写列头, 从左到右.
            Dim hFields As Integer = fieldCount
            For hc As Integer = 1 To hFields
                rows2d.SetValue(GetFieldName(wanted(hc - 1)), 1, hc)
            Next

            ' 写数据行
            Dim irRow As Integer = 2
            ' The same JArray is walked again in the same order, so irRow lines up with the row
            ' dictionaries; here only a missing key becomes an empty string, and a present token
            ' is written with ToString.
            For Each jRow As JObject In CType(jObj("rows"), JArray)
                For ic As Integer = 1 To fieldCount
                    Dim cellVal As JToken = jRow(wanted(ic - 1))
                    rows2d.SetValue(If(cellVal Is Nothing, "", cellVal.ToString()), irRow, ic)
                Next
                irRow += 1
            Next

            rtn.Add("status", "ok", False)
            rtn.Add("fields", wanted.ToArray(), False)
            rtn.Add("titles", titles, False)
            rtn.Add("rows", rows, False)

            rtn.Add("rows2d", rows2d, False)
            rtn.Add("2d", rows2d, False)
            rtn.Add("rowcount", RowsRowcount, False)
            rtn.Add("count", RowsRowcount, False)
            ' Each paging value falls back to the script's own defaults (0, 1, 10, 1) when its key
            ' is absent, and CInt converts the JSON number token.
            rtn.Add("total", CInt(If(jObj("total") IsNot Nothing, jObj("total"), CType(0, JToken))), False)
            rtn.Add("page", CInt(If(jObj("page") IsNot Nothing, jObj("page"), CType(1, JToken))), False)
            rtn.Add("size", CInt(If(jObj("size") IsNot Nothing, jObj("size"), CType(10, JToken))), False)
            rtn.Add("pages", CInt(If(jObj("pages") IsNot Nothing, jObj("pages"), CType(1, JToken))), False)
            ' Casting to Boolean? turns an absent empty key into Nothing, which GetValueOrDefault
            ' makes False before it is stored as the text True or False.
            rtn.Add("empty", CType(jObj("empty"), Boolean?).GetValueOrDefault().ToString(), False)
            DebugLog(String.Format("[swEasyuiGridData] rows={0}, fields={1}, total={2}",
                RowsRowcount, wanted.Count, If(jObj("total") IsNot Nothing, jObj("total").ToString(), "?")))
        Catch ex As Exception
            DebugLog(String.Format("[swEasyuiGridData] 异常: {0}", ex.Message))
            ' The inner Try keeps a failure while adding the status entry from escaping, so the
            ' method still returns whatever rtn holds.
            Try : rtn.Add("status", "error: " & ex.Message, False) : Catch : End Try
        End Try
        Return rtn
    End Function

    ' -------------------------------------------------------------------------
    '  便捷接口: 只取行
    ' -------------------------------------------------------------------------
    Public Function swEasyuiGridRows(Optional ByVal bodySel As String = "div.datagrid-view2 div.datagrid-body > table", Optional ByVal fieldList As String = "", Optional ByVal useTitleKey As Boolean = False) As ListCOM.ListCOM Implements ICDPWebSocket.swEasyuiGridRows
        ' @CO:BO ["sw_easyui_api", {"name": "swEasyuiGridRows", "label": "取Grid数据(仅行)", "arg": [{"name": "bodySel", "label": "Grid数据体选择器", "row": 0, "val": "div.datagrid-view2 div.datagrid-body > table"}, {"name": "fieldList", "label": "字段列表+输出顺序", "row": 0, "val": ""}, {"name": "useTitleKey", "label": "用中文列名|Page作字典键", "type": 0, "multi": 0, "row": 0, "val": "False"}], "defret": 4], @CO:EO
        Dim result As DictionaryCOM.DictionaryCOM = swEasyuiGridData(bodySel, EASYUI_HEAD_SEL, fieldList, useTitleKey)
        ' Always uses the default header selector; whether rows is missing, is not a list or the
        ' lookup throws, an empty list comes back, so callers cannot tell an error from an empty
        ' page.
        Try
            Dim l As ListCOM.ListCOM = TryCast(result("rows"), ListCOM.ListCOM)
            Return If(l IsNot Nothing, l, New ListCOM.ListCOM())
        Catch
            Return New ListCOM.ListCOM()
        End Try
    End Function


    '  swEasyuiGridPage: 取分页信息
    '  Return 数组: [0]=total [1]=page [2]=size [3]=pages [4]=0 [5]=rowcount
    Public Function swEasyuiGridPage(Optional ByVal bodySel As String = "div.datagrid-view2 div.datagrid-body > table") As Integer() Implements ICDPWebSocket.swEasyuiGridPage
        ' @CO:BO ["sw_easyui_api", {"name": "swEasyuiGridPage", "label": "取Grid分页信息", "arg": [{"name": "bodySel", "label": "Grid数据体选择器", "row": 0, "val": "div.datagrid-view2 div.datagrid-body > table"}], "return": 6], @CO:EO
        ' 0=total, 1=page, 2=size, 3=pages, 4=0, 5=rowcount
        Dim rtn As Integer() = {0, 1, 10, 1, 0, 0}
        ' Slot 4 is never written and stays 0; slot 5 is the count of extracted data rows, not the
        ' grid's total.
        Try
            ' Runs the full extraction script and reads only its paging values; an empty reply or
            ' an error key returns the defaults untouched.
            Dim raw As String = ExecuteScript(EasyuiGridExtractJs(bodySel, EASYUI_HEAD_SEL), Nothing, 8000, False)
            If String.IsNullOrEmpty(raw) Then Return rtn
            Dim jObj As JObject = JObject.Parse(raw)
            If jObj("error") IsNot Nothing Then Return rtn

            Dim tmp As JToken

            tmp = jObj("total") : If tmp Is Nothing Then tmp = New JValue(0L)
            ' TryParse writes 0 when parsing fails, so the slots that must be positive are clamped
            ' afterwards; total has no clamp and may stay 0.
            Int32.TryParse(tmp.ToString(), rtn(0))

            tmp = jObj("page") : If tmp Is Nothing Then tmp = New JValue(1L)
            Int32.TryParse(tmp.ToString(), rtn(1))
            If rtn(1) < 1 Then rtn(1) = 1

            tmp = jObj("size") : If tmp Is Nothing Then tmp = New JValue(10L)
            Int32.TryParse(tmp.ToString(), rtn(2))
            ' Example: a size that parses as 0 or fails to parse is reset to 10, not to the value
            ' it had before.
            If rtn(2) < 1 Then rtn(2) = 10

            tmp = jObj("pages") : If tmp Is Nothing Then tmp = New JValue(1L)
            Int32.TryParse(tmp.ToString(), rtn(3))
            If rtn(3) < 1 Then rtn(3) = 1

            If jObj("rows") IsNot Nothing Then
                rtn(5) = CType(jObj("rows"), JArray).Count
            End If
        Catch ex As Exception
            DebugLog(String.Format("[swEasyuiGridPage] 异常: {0}", ex.Message))
        End Try
        Return rtn
    End Function

    '  swEasyuiGridWaitReady: 等 grid 加载 + 行数达 minRows 或出现 no-records
    ' 返回 True = ready; False = timeout.
    '
    '  设计要点:
    '    - EasyUI 翻页/setSize/查询 后会重新渲染, 先等 WaitForNetworkIdle 再判断行数.
    '    - 空结果仍要 返真, 由调用侧自行判 rowcount<=0.
    '    - minRows≤0 时, 只要 body 含任何 <tr> 即视为 ready (含空表情况).
    Public Function swEasyuiGridWaitReady(Optional ByVal timeoutSeconds As Single = 15, Optional ByVal minRows As Integer = 0, Optional ByVal bodySel As String = "div.datagrid-view2 div.datagrid-body > table") As Boolean Implements ICDPWebSocket.swEasyuiGridWaitReady
        ' @CO:BO ["sw_easyui_api", {"name": "swEasyuiGridWaitReady", "label": "等Grid数据加载完成", "arg": [{"name": "timeoutSeconds", "label": "timeoutSeconds", "row": 0, "val": "15"}, {"name": "minRows", "label": "minRows", "type": 1, "multi": 0, "row": 0, "val": "0"}, {"name": "bodySel", "label": "Grid数据体选择器", "row": 0, "val": "div.datagrid-view2 div.datagrid-body > table"}], "defret": 3], @CO:EO
        Try
            ' 先等 AJAX 网络稳定
            WaitForNetworkIdle(timeoutSeconds / 2, 400, 150)

            ' The probe returns 'nobody' when the table is missing and 'err' when it throws;
            ' neither contains a comma, so both count as not ready and polling continues.
            Dim bodyJson As String = JsonConvert.ToString(bodySel)
            ' 返回 "rowsCount,hasNorecords"
            ' hasNorecords = no-records 行的个数
            Dim js As String = "(function(){try{var t=document.querySelector(" & bodyJson & ");" & _
                "if(!t)return 'nobody';" & _
                "var trs=t.querySelectorAll('tbody tr');" & _
                "var n=0,none=0;" & _
                "for(var i=0;i<trs.length;i++){" & _
                "  if(trs[i].className.indexOf('no-records')>=0){none++;}else{n++;}" & _
                "}" & _
                "return n+','+none;}catch(e){return 'err';}})()"

            ' The stopwatch starts only after WaitForNetworkIdle returns, so time spent waiting
            ' for the network is not counted against timeoutSeconds.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim timeoutMs As Long = CLng(timeoutSeconds * 1000)
            ' Elapsed time is checked only at the top of each pass, so a slow probe can carry the
            ' wait past timeoutMs; an exception inside the loop ends the wait with False instead
            ' of retrying.
            While sw.ElapsedMilliseconds < timeoutMs
                Dim s As String = ExecuteScript(js, Nothing, 3000, False)
                If Not String.IsNullOrEmpty(s) AndAlso s.Contains(",") Then
                    Dim parts() As String = s.Split(","c)
                    Dim n As Integer = 0, none As Integer = 0
                    Int32.TryParse(parts(0), n)
                    ' Example: the reply '0,1' (only a no-records row) is ready for any minRows;
                    ' '3,0' is ready when minRows is 3 or less, and with minRows 0 any data row
                    ' suffices.
                    Int32.TryParse(parts(1), none)
                    ' With minRows above zero an empty result (a no-records row) also counts as
                    ' ready.
                    If minRows > 0 Then
                        ' 要求最少行数
                        If n >= minRows OrElse none > 0 Then Return True
                    Else
                        ' 放宽条件: 有数据 或 空结果都算就绪 (none>0)
                        If n > 0 OrElse none > 0 Then Return True
                    End If
                End If
                Thread.Sleep(200)
            End While

            DebugLog(String.Format("[swEasyuiGridWaitReady] 超时({0}s) minRows={1}", timeoutSeconds, minRows))
            Return False
        Catch ex As Exception
            DebugLog(String.Format("[swEasyuiGridWaitReady] 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ' ---- 便捷操作接口 -------------------------------------------------------
    ' 注意: wait=False 时只发指令, 不等结果渲染.

    '  swEasyuiGridGotoPage: datagrid.gotoPage / pagination.select.
    Public Function swEasyuiGridGotoPage(ByVal pageNum As Integer, Optional ByVal wait As Boolean = True, Optional ByVal bodySel As String = "div.datagrid-view2 div.datagrid-body > table") As Boolean Implements ICDPWebSocket.swEasyuiGridGotoPage
        ' @CO:BO ["sw_easyui_api", {"name": "swEasyuiGridGotoPage", "label": "EasyUI Grid翻页", "arg": [{"name": "pageNum", "label": "目标页码(从1开始)", "type": 1, "multi": 0, "example": "1", "row": 0, "val": "1"}, {"name": "wait", "label": "翻页后等待数据就绪", "type": 0, "multi": 0, "row": 0, "val": "True"}, {"name": "bodySel", "label": "Grid数据体选择器", "row": 0, "val": "div.datagrid-view2 div.datagrid-body > table"}], "defret": 3], @CO:EO
        Try
            ' Page numbers below 1 are raised to 1 before the clamp to the last page, e.g. 0
            ' becomes 1 and, with 7 pages, 9 becomes 7.
            If pageNum < 1 Then pageNum = 1
            Dim bodyJson As String = JsonConvert.ToString(bodySel)

            ' 先取当前分页状态, 页码超出总页数时钳到最后一页.
            Dim pg() As Integer = swEasyuiGridPage(bodySel)
            If pg(3) >= 1 AndAlso pageNum > pg(3) Then pageNum = pg(3)
            ' Being on the target page already returns True at once without waiting, even when
            ' wait is True.
            If pg(1) = pageNum Then Return True ' 已在目标页

            ' pageNum is an Integer, so it enters the script as plain digits; gotoPage is tried
            ' first and pagination('select') on the pager is the fallback when that call throws.
            ' The script returns '0' when the body, wrap or datagrid table is missing and '-1' on
            ' any other error, including an undefined $.
            Dim js As String = "(function(){try{var t=document.querySelector(" & bodyJson & ");" & _
                "if(!t)return '0';" & _
                "var wrap=t.closest('.datagrid-wrap');if(!wrap)return '0';" & _
                "var dg=wrap.querySelector('table.easyui-datagrid');if(!dg)return '0';" & _
                "var $d=$(dg);var p=parseInt(" & pageNum.ToString() & ",10);" & _
                "try{$d.datagrid('gotoPage',p);}catch(e1){" & _
                "  $d.datagrid('getPager').pagination('select',p);}" & _
                "return '1';}catch(e){return '-1';}})()"

            Dim s As String = ExecuteScript(js, Nothing, SW_NO_RANGE_MAX, False)
            ' Any reply other than '1', including an empty one, counts as failure.
            If s <> "1" Then
                DebugLog(String.Format("[swEasyuiGridGotoPage] 翻页指令未生效 page={0}", pageNum))
                Return False
            End If

            If wait Then
                ' The wait uses a fixed 15-second timeout and minRows 0, so an empty page also
                ' counts as ready.
                Return swEasyuiGridWaitReady(15, 0, bodySel)
            End If
            Return True
        Catch ex As Exception
            DebugLog(String.Format("[swEasyuiGridGotoPage] 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    '  swEasyuiGridSetSize: datagrid.options.pageSize=N + pagination.refresh + reload.
    Public Function swEasyuiGridSetSize(ByVal targetSize As Integer, Optional ByVal wait As Boolean = True, Optional ByVal bodySel As String = "div.datagrid-view2 div.datagrid-body > table") As Boolean Implements ICDPWebSocket.swEasyuiGridSetSize
        ' @CO:BO ["sw_easyui_api", {"name": "swEasyuiGridSetSize", "label": "设Grid每页行数并刷新", "arg": [{"name": "targetSize", "label": "每页行数", "type": 1, "multi": 0, "example": "10,20,30,40,50", "row": 0, "val": "50"}, {"name": "wait", "label": "刷新后等待数据就绪", "type": 0, "multi": 0, "row": 0, "val": "True"}, {"name": "bodySel", "label": "Grid数据体选择器", "row": 0, "val": "div.datagrid-view2 div.datagrid-body > table"}], "defret": 3], @CO:EO
        Try
            ' A size below 1 is rejected without running any script.
            If targetSize < 1 Then Return False
            Dim bodyJson As String = JsonConvert.ToString(bodySel)
            ' pageSize is written into the datagrid options before reload, and the pager is
            ' refreshed with the same size. If the body has no .datagrid-wrap ancestor, closest
            ' returns null, the next call throws and the script returns '-1'. Unlike paging, the
            ' current size is not checked first, so the grid reloads even when the size already
            ' matches.
            Dim js As String = "(function(){try{var t=document.querySelector(" & bodyJson & ");" & _
                "if(!t)return '0';" & _
                "var dg=t.closest('.datagrid-wrap').querySelector('table.easyui-datagrid');" & _
                "if(!dg)return '0';" & _
                "var $d=$(dg);" & _
                "$d.datagrid('options').pageSize=" & targetSize.ToString() & ";" & _
                "$d.datagrid('getPager').pagination('refresh',{pageSize:" & targetSize.ToString() & "});" & _
                "$d.datagrid('reload');" & _
                "return '1';}catch(e){return '-1';}})()"

            Dim s As String = ExecuteScript(js, Nothing, SW_NO_RANGE_MAX, False)
            If s <> "1" Then
                DebugLog(String.Format("[swEasyuiGridSetSize] 设置失败 size={0}", targetSize))
                Return False
            End If

            If wait Then
                Return swEasyuiGridWaitReady(15, 0, bodySel)
            End If
            Return True
        Catch ex As Exception
            DebugLog(String.Format("[swEasyuiGridSetSize] 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ' =========================================================================
    '  物流信息查询 + 步骤日志
    '  日志级别: INFO 正常, WARN 超时/兜底, ERR 异常
    ' =========================================================================

    Public ReadOnly Property LogisticsLog As String
        ' @CO:BO ["JSFUN", {"name": "LogisticsLog", "label": "取物流查询日志(最后一条)", "rarg": [{"name": "", "type": 0, "multi": 0, "row": 0, "val": "DO_RET()[""lastLog""]"}]], @CO:EO
        Get
            ' Holds the last line written by SwLogL, or an empty string after LogisticsLogClear.
            Return _swLogLast
        End Get
    End Property

    Public ReadOnly Property LogisticsLogHistory As ListCOM.ListCOM
        ' @CO:BO ["JSFUN", {"name": "LogisticsLogHistory", "label": "取物流查询日志(列表)", "rarg": [{"name": "", "type": 0, "multi": 0, "row": 0, "val": "DO_RET()[""logList""]"}]], @CO:EO
        Get
            Return _swLogList
        End Get
    End Property

    Public ReadOnly Property LogisticsLogText As String
        ' @CO:BO ["JSFUN", {"name": "LogisticsLogText", "label": "取物流查询日志(全文)", "rarg": [{"name": "", "type": 0, "multi": 0, "row": 0, "val": "DO_RET()[""logText""]"}]], @CO:EO
        Get
            Try
                ' Joins every line with ' || ' in list order; if reading the list throws, only the
                ' last line is returned.
                Dim sb As New StringBuilder()
                For i As Integer = 0 To _swLogList.Count - 1
                    If sb.Length > 0 Then sb.Append(" || ")
                    sb.Append(_swLogList(i).ToString())
                Next
                Return sb.ToString()
            Catch
                Return _swLogLast
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Empties the history and the last line and sets the tag that SwLogL adds to each later line;
    ''' Nothing is stored as an empty string, which leaves the tag out.
    ''' </summary>
    Public Sub LogisticsLogClear(Optional ByVal currentTicket As String = "")
        _swLogList.Clear()
        _swLogLast = ""
        _swLogTicket = If(currentTicket, "")
    End Sub


    Private Sub SwLogL(ByVal step_ As String, ByVal level As String, ByVal msg As String)
        ' Lines look like [hh:mm:ss.fff][Q1][INFO][tag] message, with the tag part omitted when
        ' _swLogTicket is empty; the same text becomes the last line and is added to the history.
        Dim s As String = String.Format("[{0:HH:mm:ss.fff}][{1}][{2}]", DateTime.Now, step_, level) & If(_swLogTicket <> "", String.Format("[{0}]", _swLogTicket), "") & " " & msg
        _swLogLast = s
        _swLogList.Add(s)
    End Sub


    '  SwLogisticsQuery: 输入 preNo + 等待列表加载
    Private Function SwLogisticsQuery(ByVal preNo As String) As Boolean
        Try
            ' Switches into a named iframe whose style is not display: none, so the lookups below
            ' run inside that frame.
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Dim tb As IWebElement = Nothing
            Try
                ' Any exception from FE is swallowed, leaving tb as Nothing for the check below,
                ' which logs ERR and returns False.
                tb = FE("#preNo", "", 0, 1, 2, "", 3, 0, "and或or", "", "")
            Catch
            End Try
            If tb Is Nothing Then
                SwLogL("Q1", "ERR", String.Format("未找到 #preNo 输入框 preNo={0}", preNo))
                Return False
            End If
            Dim curVal As String = tb.GetValue()
            SwLogL("Q1", "INFO", String.Format("输入框现值=[{0}] 目标=[{1}]", curVal, preNo) & If(curVal = preNo, " →相同值，先输0000再重输", " →直接输入"))
            ' When the box already holds preNo, 0000 is typed first so the value changes before
            ' preNo is typed again. A prompt layer is then closed by trying 确定, then 关闭; only when
            ' both fail are all layers closed and a WARN line logged.
            If curVal = preNo Then
                tb.SendKeys("0000", 5, False, True)
                If Not CloseLayer("确定", "button", "", -1, False) Then If Not CloseLayer("关闭", "button", "", -1, False) Then CloseAllLayers(False) : SwLogL("Q1", "WARN", "提示层关闭走了全关兜底")
                SleepWithDoEvents(200)
            End If
            tb.SendKeys(preNo, 5, False, True)
            WaitForNetworkIdle(10, 300, 100)

            ' 列表Wait
            Dim rwait As Boolean = SerializeTableWaitText("#listTable", "", "$[?(@.recordNumber)]", "preNo", "", "*", 10, "")
            ' When the first wait, for a row with recordNumber, fails, a second wait runs with the
            ' preNo column and value; the two timeouts of 10 and 5 match the 15 seconds named in
            ' the log text.
            If Not rwait Then rwait = SerializeTableWaitText("#listTable", "", "$[?(@.arg0=='arg1')]", "preNo", preNo, "*", 5, "")
            SwLogL("Q2", If(rwait, "INFO", "WARN"), If(rwait, "列表加载完成", "列表加载超时/无数据(15秒)"))
            ' Returns only the wait result, so False covers both a timeout and a list with no
            ' matching rows.
            Return rwait
        Catch ex As Exception
            SwLogL("Q2", "ERR", String.Format("查询异常 preNo={0} {1}", preNo, ex.Message))
            Return False
        End Try
    End Function

    '  SwLogisticsGetListJson: 查询 preNo 并序列化 #listTable
    Private Function SwLogisticsGetListJson(ByVal preNo As String) As String
        Try
            ' Returns an empty string when the query fails, when the serializer gives Nothing or
            ' when anything throws, so callers need only check for an empty string.
            If Not SwLogisticsQuery(preNo) Then Return ""
            SleepWithDoEvents(200)
            ' Only recordNumber, billNo2, shipId and voyageNo are requested, the same keys
            ' SwLogisticsCheckComplete reads.
            Dim listJson As String = SerializeTable("#listTable", "", "body", "recordNumber,billNo2,shipId,voyageNo", False, "alldata", 1, 0, "", "", "", "")
            Return If(listJson, "")
        Catch ex As Exception
            SwLogL("Q3", "ERR", String.Format("获取列表异常 preNo={0} {1}", preNo, ex.Message))
            Return ""
        End Try
    End Function

    ' =========================================================================
    '  SwLogisticsCheckComplete: S3 完成判定
    '    所有行的 billNo2 / shipId / voyageNo 与非空的目标值一致 (忽略大小写) 时返回 True;
    '    否则返回 False, pendingRow 为第一个未达标行的下标.
    ' =========================================================================
    Private Function SwLogisticsCheckComplete(ByVal json As String, ByVal billNo2 As String, ByVal shipId As String, ByVal voyageNo As String, ByRef pendingRow As Integer) As Boolean
        pendingRow = -1
        Try
            ' Empty text, '[]' or a zero-length array returns False with pendingRow still -1, so
            ' -1 together with False means no rows rather than a mismatch.
            If String.IsNullOrEmpty(json) OrElse json = "[]" Then Return False
            Dim arr As JArray = JArray.Parse(json)
            If arr.Count = 0 Then Return False
            ' Blank targets are not compared, so with all three blank every row passes; a Nothing
            ' argument makes Trim throw and ends in the catch handler with False.
            Dim bno As String = billNo2.Trim()
            Dim idc As String = shipId.Trim()
            Dim ioc As String = voyageNo.Trim()
            For i As Integer = 0 To arr.Count - 1
                Dim row As JObject = CType(arr(i), JObject)
                ' A missing key is read as an empty string through the JToken fallback.
                Dim rBillNo As String = If(row("billNo2"), CType("", JToken)).ToString().Trim()
                Dim rIdc As String = If(row("shipId"), CType("", JToken)).ToString().Trim()
                Dim rIoc As String = If(row("voyageNo"), CType("", JToken)).ToString().Trim()
                Dim billEq As Boolean = True
                Dim shpEq As Boolean = True
                Dim ioEq As Boolean = True
                If bno <> "" Then billEq = (String.Compare(rBillNo, bno, True) = 0)
                If idc <> "" Then shpEq = (String.Compare(rIdc, idc, True) = 0)
                If ioc <> "" Then ioEq = (String.Compare(rIoc, ioc, True) = 0)
                ' Example: targets AB1, blank, V2 with rows {billNo2: ab1, voyageNo: V2} then
                ' {billNo2: AB1, voyageNo: V3}. Row 0 passes because case is ignored, and row 1
                ' fails on voyageNo, so pendingRow is 1 and the result is False.
                If Not (billEq AndAlso shpEq AndAlso ioEq) Then
                    pendingRow = i
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            SwLogL("S3", "ERR", "完成判定解析异常: " & ex.Message)
            Return False
        End Try
    End Function

    'SwLogisticsRowValueMatched: 行值比对
    Private Function SwLogisticsRowValueMatched(ByVal listJson As String, ByVal rowIndex As Integer, ByVal targetJson As String) As Boolean
        Try
            Dim arr As JArray = JArray.Parse(listJson)
            ' An index outside the parsed list returns False before the target is parsed.
            If rowIndex < 0 OrElse rowIndex >= arr.Count Then Return False
            Dim rowJson As JObject = CType(arr(rowIndex), JObject)

            Dim targetObj As JObject = JObject.Parse(targetJson)
            ' Every target property must equal the row's cell after trimming, ignoring case, so an
            ' empty target object matches any existing row. Unlike the completion check, blank
            ' targets are compared too: a target of '' matches only a blank or missing cell.
            For Each prop As JProperty In targetObj.Properties()
                Dim cell As String = If(rowJson(prop.Name), CType("", JToken)).ToString().Trim()
                Dim tgt As String = If(prop.Value, CType("", JToken)).ToString().Trim()
                If String.Compare(cell, tgt, True) <> 0 Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            SwLogL("M2", "ERR", "回读比对解析异常: " & ex.Message)
            Return False
        End Try
    End Function

End Class
End Namespace
