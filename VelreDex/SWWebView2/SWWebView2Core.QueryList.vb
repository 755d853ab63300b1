' Reads customs declaration list rows in two ways. QueryDecListByXHR pages through a JSON query
' endpoint with XHR requests. swGetQueryList waits for the embedded query page to become ready,
' optionally checks a license, and serializes the rendered list table; when every page is wanted
' it hands off to CoreSwQueryListFullExtract, which first calls CoreSwSetPageSizeMax to reduce the
' page count and then walks the pages. Both public methods turn rows into a 1-based
' two-dimensional array plus a JSON array keyed by a field list. They return these in a
' DictionaryCOM under English and Chinese keys, with a status starting "ok" or "error:".
Option Strict Off
Option Explicit On
Namespace SWWebView2
Partial Public Class SWWebView2Core
    ' 报关单查询页默认字段表（按页面表顺序；"''"=序号占位，不参与匹配）。
    Private Const SW_QUERY_LIST_FIELDLIST As String = "''|cusCiqNo|entryId|consigneeCname|rcvgdTradeScc|billNo|iEDate|supvModeCddeName|contrNo|goodsNum|trafName|cusDecStatusName|agentName|cusIEFlagName|customMasterName|ciqEntyPortCodeName|cusTradeNationCode|contaCount|encryptString|dclTrnRelFlag|''|chktstFlagName|noteS"
    ''' <summary>
    ''' Column keys for QueryDecListByXHR: its length sets the array width, and an empty first key
    ''' makes column 1 a row number.
    ''' </summary>
    Private Shared ReadOnly QUERY_LIST_FIELDS As String()

    ''' <summary>拆分字段表（| , ; ， ； 分隔），空项、'' 与 "" 替换为 __placeholder_序号。</summary>
    Private Shared Function SwPlaceHolderFields(ByVal fieldList As String) As String()
        ' Null, empty or whitespace input gives an empty array, which swGetQueryList reports as a
        ' field-list parse error.
        If String.IsNullOrWhiteSpace(fieldList) Then
            Return New String() {}
        Else
            Dim seps As Char() = New Char() {"|"c, ","c, ";"c, "，"c, "；"c}
            ' StringSplitOptions.None keeps empty entries so column positions still line up with
            ' the page table; "a||b" yields three parts.
            Dim parts As String() = fieldList.Split(seps, StringSplitOptions.None)
            For idx As Integer = 0 To parts.Length - 1
                Dim f As String = parts(idx)
                ' The placeholder uses the 1-based position. In the default list the leading "''"
                ' becomes __placeholder_1 and the 21st entry "''" becomes __placeholder_21, so
                ' keys stay unique and callers can spot them by prefix.
                If String.IsNullOrWhiteSpace(f) OrElse f = "''" OrElse f = """""" Then parts(idx) = String.Format("__placeholder_{0}", idx + 1)
            Next
            Return parts
        End If
    End Function

    ''' <summary>单一窗口报关单查询·列表（XHR 取数）：接口 cusQueryNew，查询参数 JSON 经 3 次 URL 编码；
    ''' offset 逐页累加至 total，最多 500 页。
    ''' 回写 rows 数组 + json 文本 + 状态（ok / error:原因）。</summary>
    ''' <param name="ie">进出口标志 I 或 E，其他值不限。</param>
    ''' <param name="dateStart">日期起，默认今日，yyyy-MM-dd。</param>
    ''' <param name="dateEnd">日期止，默认 dateStart 当日。</param>
    Public Function QueryDecListByXHR(Optional ByVal ie As String = "", Optional ByVal dateStart As String = "", Optional ByVal dateEnd As String = "") As VelreDex.DictionaryCOM.DictionaryCOM
        Dim Dic As New VelreDex.DictionaryCOM.DictionaryCOM
        ' Starts as "ok"; error branches overwrite it, and that error later wins over the
        ' ok-with-note status while collected rows are still returned.
        Dic("status") = "ok"
        Try
            Dim ieStr As String = If(ie, "").Trim().ToUpper()
            If ieStr <> "I" AndAlso ieStr <> "E" Then ieStr = ""
            Dim ds As String = If(dateStart, "").Trim()
            Dim de As String = If(dateEnd, "").Trim()
            '日期参数统一归一为 yyyy-MM-dd（无法识别则返回错误）
            Try
                ' CDate parses with the current culture; if the end date fails after the start
                ' succeeded, the error message shows the start already reformatted.
                If ds <> "" Then ds = CDate(ds).ToString("yyyy-MM-dd")
                If de <> "" Then de = CDate(de).ToString("yyyy-MM-dd")
            Catch ex As Exception
                Dic("status") = "error:日期参数无法识别（dateStart=" & ds & " dateEnd=" & de & "，应为 yyyy-MM-dd）"
                Dic("状态") = Dic("status")
                Return Dic
            End Try
            If ds = "" Then ds = Date.Today.ToString("yyyy-MM-dd")   '起止缺省为今日
            ' A missing end date equals the start date, so the default query covers today only.
            If de = "" Then de = ds
            ' Only cusIEFlag, updateTime and updateTimeEnd vary; they need no JSON escaping
            ' because ieStr is I, E or empty and both dates are normalised to digits and hyphens.
            Dim paramJson As String = "{""cusCiqNoHidden"":"""", ""dclTrnRelFlagHidden"":"""", ""transPreNoHidden"":"""", ""cusIEFlagHidden"":"""", ""cusOrgCode"":"""", ""dclTrnRelFlag"":""0"", ""cusDecStatus"":"""", ""etpsCategory"":""A"", ""cusIEFlag"":""" & ieStr & """, ""entryId"":"""", ""cusCiqNo"":"""", ""cnsnTradeCode"":"""", ""billNo"":"""", ""customMaster"":"""", ""tableFlag"":""0"", ""updateTime"":""" & ds & """, ""updateTimeEnd"":""" & de & """, ""operateDate"":""1"", ""verifyCode"":"""", ""queryPage"":""cusBasicQuery"", ""operType"":""0""}"
            ' Three nested escapes: "{" becomes %7B, then %257B, then %25257B.
            Dim enc As String = System.Uri.EscapeDataString(System.Uri.EscapeDataString(System.Uri.EscapeDataString(paramJson)))   '页面 URL-3 次编码
            ' limit=10 rows per request, sorted by updateTime descending; offset and a timestamp
            ' are appended per request.
            Dim baseUrl As String = "https://swapp.singlewindow.cn/decserver/sw/dec/merge/cusQueryNew?limit=10&stName=updateTime&stOrder=desc&decStatusInfo=" & enc
            Dim rowsList As New System.Collections.Generic.List(Of Newtonsoft.Json.Linq.JObject)
            ' total = -1 means not yet read; offset advances by rows received; pg counts only
            ' pages that returned rows.
            Dim total As Integer = -1, offset As Integer = 0, pg As Integer = 0
            Dim stopNote As String = ""
            ' The page cap is 500, so at most 500 requests are
            ' made.
            While pg < 500
                ' The millisecond "_" value makes each request URL distinct.
                Dim url As String = baseUrl & "&offset=" & offset.ToString() & "&_=" & System.DateTimeOffset.Now.ToUnixTimeMilliseconds()
                Dim resp As String = FetchByXHR(url, "GET", "", Nothing, "application/json;charset=UTF-8", 15000)
                ' An empty response ends paging but keeps status ok, adding a note that names the
                ' page number.
                If String.IsNullOrEmpty(resp) Then
                    stopNote = "（第" & (pg + 1).ToString() & "页空响应止）" : Exit While   '空响应即停
                End If
                ' "__ERROR__" is 9 characters, so Substring(9) keeps only the reason text.
                If resp.StartsWith("__ERROR__") Then Dic("status") = "error:" & resp.Substring(9) : stopNote = "（XHR 失败止）" : Exit While
                Dim jo As Newtonsoft.Json.Linq.JObject = Nothing
                Try
                    jo = Newtonsoft.Json.Linq.JObject.Parse(resp)
                Catch ex As Exception
                    Dic("status") = "error:响应解析失败 " & ex.Message : stopNote = "（解析失败止）" : Exit While
                End Try
                ' total is read once, from the first page; a missing, null or non-numeric value
                ' becomes 0, which disables the total-based stop so paging runs until empty rows
                ' or the page cap.
                If total < 0 Then
                    Dim tok = jo("total")
                    If tok IsNot Nothing AndAlso tok.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then Integer.TryParse(tok.ToString(), total)
                    If total < 0 Then total = 0
                End If
                Dim rowsArr As Newtonsoft.Json.Linq.JArray = TryCast(jo("rows"), Newtonsoft.Json.Linq.JArray)
                ' A missing or empty rows array ends the loop without an error.
                If rowsArr Is Nothing OrElse rowsArr.Count = 0 Then Exit While
                For Each item In rowsArr
                    Dim rObj As Newtonsoft.Json.Linq.JObject = TryCast(item, Newtonsoft.Json.Linq.JObject)
                    ' Non-object entries are dropped, yet offset still advances by the full
                    ' rowsArr.Count.
                    If rObj IsNot Nothing Then rowsList.Add(rObj)
                Next
                offset += rowsArr.Count : pg += 1
                ' Example: total 23 with limit 10 gives pages of 10, 10 and 3 at offsets 0, 10,
                ' 20; after the third page 23 >= 23 stops with pg = 3.
                If total > 0 AndAlso rowsList.Count >= total Then Exit While
                ' 200 ms pause between requests, skipped once the cap is reached.
                If pg < 500 Then System.Threading.Thread.Sleep(200)
            End While
            ' The cap note is added only when the 500th page ended without reaching a known total.
            If pg >= 500 AndAlso (total <= 0 OrElse rowsList.Count < total) Then stopNote = "（达 500 页上限止）"
            Dim rowsN As Integer = rowsList.Count
            ' At least one row is allocated, so an empty result still yields a 1×N array of empty
            ' strings while count reports 0.
            Dim nA As Integer = If(rowsN > 0, rowsN, 1)
            ' Lower bounds {1,1} make both dimensions 1-based.
            Dim rowsArr0 As Array = Array.CreateInstance(GetType(Object), New Integer() {nA, QUERY_LIST_FIELDS.Length}, New Integer() {1, 1})
            Dim rowsJ As New Newtonsoft.Json.Linq.JArray
            ' Pre-filling with "" leaves no cell as Nothing, including the padding row.
            For i = 1 To nA : For j0 = 1 To QUERY_LIST_FIELDS.Length : rowsArr0.SetValue("", i, j0) : Next : Next
            For i = 1 To rowsN
                Dim ro = rowsList.Item(i - 1), rj As New Newtonsoft.Json.Linq.JObject
                For j = 1 To QUERY_LIST_FIELDS.Length
                    Dim key As String = QUERY_LIST_FIELDS(j - 1)
                    ' Column 1 with an empty key receives the 1-based row number instead of a
                    ' field value.
                    If j = 1 AndAlso key = "" Then
                        rowsArr0.SetValue(i.ToString(), i, j)
                    ElseIf key <> "" Then
                        Dim tk As String = "" : Dim rtok As Newtonsoft.Json.Linq.JToken = Nothing
                        ' Missing keys and JSON nulls become ""; other tokens go through
                        ' JToken.ToString, so nested objects come out as JSON text.
                        If ro.TryGetValue(key, rtok) AndAlso rtok IsNot Nothing AndAlso rtok.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then tk = rtok.ToString()
                        tk = If(tk, "").Trim()
                        ' The JSON row receives only named keys, never the row-number column.
                        rowsArr0.SetValue(tk, i, j) : rj(key) = tk
                    End If
                Next
                rowsJ.Add(rj)
            Next
            Dim jsonStr As String = rowsJ.ToString()
            Dim statStr As String = "ok"
            If stopNote <> "" Then statStr = "ok" & stopNote
            ' An error recorded during paging replaces the ok status, even though rows gathered
            ' before it are still returned.
            If Dic("status").ToString() <> "ok" Then statStr = Dic("status").ToString() '已设的 error 回灌状态
            ' Clamping keeps the -1 sentinel from leaking when no page was parsed.
            Dic("json") = jsonStr : Dic("rows") = rowsArr0 : Dic("total") = Math.Max(total, 0) : Dic("count") = rowsN
            ' The same values are mirrored under "Json" and Chinese keys for callers that read
            ' those names.
            Dic("Json") = jsonStr : Dic("数据") = rowsArr0 : Dic("总数") = Math.Max(total, 0) : Dic("行数") = rowsN
            Dic("status") = statStr : Dic("状态") = statStr
            Return Dic
        Catch ex As Exception
            Dic("status") = "error:" & ex.Message
            Dic("状态") = Dic("status")
            Return Dic
        End Try
    End Function
    ''' <summary>单一窗口-报关单查询页面：等待页面就绪后序列化列表表格（full=True 时逐页抽取整表），
    ''' 按字段表 fieldList（"|"分隔，缺省为查询页默认字段表）拆分各列。</summary>
    ''' <param name="No2_所有行1选中行2">1=所有行，2=选中行。</param>
    ''' <returns>"rows": 数组（1-based，字段表首列为占位时填行号 1..N）,
    ''' "json": "列表文本JSON串",
    ''' "count": 行数,
    ''' "status": "ok" / "error:原因"（另附中文键）
    ''' </returns>
    Public Function swGetQueryList(Optional ByVal appName As String = "", Optional ByVal fieldList As String = "", Optional ByVal No2_所有行1选中行2 As Integer = 1, Optional ByVal full As Boolean = False) As VelreDex.DictionaryCOM.DictionaryCOM
        Dim Dic As New VelreDex.DictionaryCOM.DictionaryCOM
        Try
            Dim swCtInner As Stopwatch = Stopwatch.StartNew() '单次总计时
            '【就绪门】等待页面就绪，上限 90s
            Dim swReadyTw As Stopwatch = Stopwatch.StartNew()
            ' Starting at -5000 makes the first progress message due right after the first wait.
            Dim lastReadyLogMs As Long = -5000
            Dim swReady As Boolean = False
            ' The probe argument doubles 600 → 1200 → 2400 → 4800, then stays at 4800.
            Dim pollMs As Integer = 600
            While Not swReady
                swReady = SwEmbedReadyProbe(pollMs)
                If swReady Then Exit While
                ' After 90 s the method proceeds anyway, relying on the serialization retries
                ' further down.
                If swReadyTw.ElapsedMilliseconds > 90000 Then Exit While   '上限 90s，超时放行
                SwEmbedPumpSleep(1500)
                If pollMs < 4800 Then pollMs *= 2
                ' Progress is logged at most once every 5 s.
                If swReadyTw.ElapsedMilliseconds - lastReadyLogMs >= 5000 Then
                    Log("[就绪门] 等待页面就绪… " & (swReadyTw.ElapsedMilliseconds \ 1000).ToString() & "s（在途网络请求 " & GetNetInflightCount().ToString() & " 个——0=后台加载完成；上限90s）")
                    lastReadyLogMs = swReadyTw.ElapsedMilliseconds
                End If
            End While
            If swReady Then
                Log("[就绪门] 页面就绪，耗时 " & (swReadyTw.ElapsedMilliseconds \ 1000).ToString() & "s——随后的取数全部秒级")
            Else
                Log("[就绪门][WARN] 90s 未就绪，放行（序列化段还有 120s 自动重试兜底）")
            End If
            '提取单一窗口登录帐号并注入授权链
            Dim swAcct As String = SwEmbedExtractLoginUser()
            If swAcct <> "" Then
                global.VelreDex.ApiHelper.ApiHelper.SetEmbedSwUser(swAcct)
                Log("[内嵌查询] 登录帐号已注入授权链: " & swAcct)
            Else
                Log("[内嵌查询][WARN] 未提取到登录帐号（#userInfo 为空，可能未登录）")
            End If
            ' The license is checked only when appName is given; failure returns an error before
            ' any table is read.
            If appName <> "" Then '轻校验授权
                Dim chk As New global.VelreDex.ApiHelper.ApiHelper
                If chk.CheckLicenseFast(appName, 0, 0, False, True) = False Then
                    Log("[内嵌查询] 授权验证未通过（含服务器 30s 超时可能），appName=" & appName & "，耗时" & swCtInner.ElapsedMilliseconds & "ms")
                    Dic("status") = "error:授权验证未通过"
                    Dic("状态") = Dic("status")
                    Return Dic
                End If
            End If
            Log("[内嵌查询·计时] 帐号提取+授权段: " & swCtInner.ElapsedMilliseconds & "ms")
            Dim fl As String = If(fieldList, "").Trim()
            ' An empty or whitespace fieldList falls back to the default field table.
            If fl = "" Then fl = SW_QUERY_LIST_FIELDLIST
            Dim flArr() As String = SwPlaceHolderFields(fl)
            If flArr Is Nothing OrElse flArr.Length = 0 Then
                Dic("status") = "error:字段表解析为空"
                Dic("状态") = Dic("status")
                Return Dic
            End If
            '切换框架（失败仅记日志）
            Try
                ' Targets named iframes whose style lacks "display: none"; a failure is only
                ' logged, so the probe below still runs.
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])", Nothing)
            Catch ex As Exception
                Log("[swGetQueryList] SwitchToFrame 失败: " & ex.Message)
            End Try
            '目标文档恒设为 document
            Try
                SwitchToDocument()
            Catch
            End Try
            '在顶层文档+可见子 iframe 中探测列表是否已加载（table[id][style]），最多 3 次。
            Dim probeAttempt As Integer = 1
            Dim listState As String
            Do
                ' Looks in the top document and in each visible iframe's contentDocument, skipping
                ' frames that throw on access. Returns "1" when any of them has a table with both
                ' id and style attributes.
                listState = ExecuteJS("(function(){ try{ var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } for(var d=0;d<docs.length;d++){ if(docs[d].querySelector('table[id][style]')) return '1'; } return '0'; }catch(e){ return '0'; } })()")
                ' The probe only shortens the wait: after three tries with 1 s gaps the code
                ' continues either way.
                If listState = "1" Then Exit Do
                If probeAttempt < 3 Then SwEmbedPumpSleep(1000) '预检间隔 1s
                probeAttempt = probeAttempt + 1 '最多 3 次
            Loop While probeAttempt <= 3
            Try
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])", Nothing)
            Catch
            End Try
            Log("[内嵌查询·计时] 预检段(3×1s): " & swCtInner.ElapsedMilliseconds & "ms")
            '全量模式：逐页抽取整表（上限 100 页）
            Dim flatD As String = ""
            ' In full mode flatD receives a JSON array (up to 100 pages, 1 s per page), and the
            ' serialization loop below is skipped.
            If full Then flatD = CoreSwQueryListFullExtract(fl, 100, 1.0F) '上限 100 页
            '全量模式已拼接 JSON，跳过下方序列化取数.
            '选定页模式：序列化当前列表，页面忙时重试
            Dim serializeRetries As Integer = 0
            Dim stSer As Stopwatch = Stopwatch.StartNew()
            Dim serErr As String
            Dim jDoc As Newtonsoft.Json.Linq.JObject
            Dim errTok As Newtonsoft.Json.Linq.JToken
            While Not full
                ' The row-mode argument selects all rows (1) or selected rows (2) of the current
                ' table.
                flatD = SerializeTable("table[id][style]", "", "body", fl, False, "alldata", No2_所有行1选中行2, 0.0F, "", "", "", "")
                serErr = ""
                Try
                    ' An object result with a non-empty "error" means the page is busy; an array
                    ' result, or an empty error value, leaves serErr empty and ends the loop.
                    If Not String.IsNullOrEmpty(flatD) AndAlso flatD.TrimStart().StartsWith("{") Then
                        jDoc = Newtonsoft.Json.Linq.JObject.Parse(flatD)
                        errTok = jDoc("error")
                        If errTok IsNot Nothing Then serErr = Convert.ToString(errTok)
                    End If
                Catch
                End Try
                If String.IsNullOrEmpty(flatD) Then serErr = "返回空"
                If serErr = "" Then Exit While
                serializeRetries += 1
                ' Retries every 5 s until 120 s have passed; the last failing result still goes on
                ' to parsing below.
                If stSer.ElapsedMilliseconds > 120000 Then Exit While '120s 内自动重试
                Log("[内嵌查询] 序列化" & serErr & "（页面忙——大结果表渲染期脚本排队），5s 后自动重试 #" & serializeRetries.ToString())
                SwEmbedPumpSleep(5000)
            End While
            If serializeRetries > 0 Then Log("[内嵌查询] 序列化重试 " & serializeRetries.ToString() & " 次，总耗时 " & stSer.ElapsedMilliseconds & "ms")
            Log("[内嵌查询·计时] 序列化段: " & swCtInner.ElapsedMilliseconds & "ms（含 jQuery 加载超时路径）")
            If String.IsNullOrEmpty(flatD) Then
                Dic("status") = "error:列表序列化返回空（请确认已在报关数据查询页面且列表已加载）"
                Dic("状态") = Dic("status")
                Return Dic
            End If
            '解析：数组形态=行数组；对象形态={rows:[...],error:""}（error 非空时返回错误）
            Dim rowsArr As Newtonsoft.Json.Linq.JArray = Nothing
            Dim rowsErr As String = ""
            Try
                ' Array text is taken as the rows. Object text supplies both error and rows. Any
                ' other shape leaves rowsArr Nothing and is reported further down.
                If flatD.TrimStart().StartsWith("[") Then
                    rowsArr = Newtonsoft.Json.Linq.JArray.Parse(flatD)
                ElseIf flatD.TrimStart().StartsWith("{") Then
                    Dim rowsDoc As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(flatD)
                    Dim errTok1 As Newtonsoft.Json.Linq.JToken = rowsDoc("error")
                    If errTok1 IsNot Nothing AndAlso errTok1.ToString() <> "" Then rowsErr = errTok1.ToString()
                    rowsArr = TryCast(rowsDoc("rows"), Newtonsoft.Json.Linq.JArray)
                End If
            Catch ex As Exception
                rowsErr = "响应解析失败 " & ex.Message
            End Try
            If rowsErr <> "" Then
                ' Messages containing "超时" get a hint appended that the page is still loading.
                If rowsErr.Contains("超时") Then rowsErr &= "（页面仍在加载——登录后首次约 1-2 分钟就绪，请稍候重点一次即可）"
                Dic("status") = "error:" & rowsErr
                Dic("状态") = Dic("status")
                Return Dic
            End If
            If rowsArr Is Nothing Then
                Dic("status") = "error:未取得列表行（请确认已在报关数据查询页面且已完成查询）"
                Dic("状态") = Dic("status")
                Return Dic
            End If
            Dim rowsArr2N As Integer = rowsArr.Count
            Dim rowsArr2nA As Integer = If(rowsArr2N > 0, rowsArr2N, 1)
            Dim rowsArr2 As Array = Array.CreateInstance(GetType(Object), New Integer() {rowsArr2nA, flArr.Length}, New Integer() {1, 1})
            Dim rowsArr2R As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray
            ' Only column 1 becomes a row number. Later placeholder columns are looked up by their
            ' placeholder name like other keys and are left out of the JSON.
            Dim firstColIsRowNo As Boolean = (flArr(0).StartsWith("__placeholder_")) '字段表首列为占位：填行号，不读源 JSON
            For i = 1 To rowsArr2nA
                For j8 = 1 To flArr.Length
                    rowsArr2.SetValue("", i, j8)
                Next
            Next
            For i = 1 To rowsArr2N
                Dim rowObj As Newtonsoft.Json.Linq.JObject = TryCast(rowsArr(i - 1), Newtonsoft.Json.Linq.JObject)
                ' A non-object row leaves its array row blank and adds nothing to the JSON, so
                ' json can hold fewer entries than count.
                If rowObj Is Nothing Then Continue For
                Dim rIdx As New Newtonsoft.Json.Linq.JObject
                For jj = 1 To flArr.Length
                    Dim sCell As String = flArr(jj - 1)
                    If (jj = 1 AndAlso firstColIsRowNo) Then
                        rowsArr2.SetValue(i.ToString(), i, jj)
                    Else
                        Dim sName As String = ""
                        Dim tkName As Newtonsoft.Json.Linq.JToken = Nothing
                        If rowObj.TryGetValue(sCell, tkName) AndAlso tkName IsNot Nothing AndAlso tkName.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                            sName = tkName.ToString()
                        End If
                        sName = If(sName, "").Trim()
                        rowsArr2.SetValue(sName, i, jj)
                        If Not sCell.StartsWith("__placeholder_") Then rIdx(sCell) = sName
                    End If
                Next
                rowsArr2R.Add(rIdx)
            Next
            Dim rowsJson As String = rowsArr2R.ToString()
            Dic("json") = rowsJson
            Dic("rows") = rowsArr2
            ' count is the number of source rows, including any skipped non-object rows.
            Dic("count") = rowsArr2N
            '添加中文键方便理解.
            Dic("Json") = rowsJson
            Dic("数据") = rowsArr2
            Dic("行数") = rowsArr2N
            Dic("status") = "ok"
            Dic("状态") = "ok"
            Return Dic
        Catch ex As Exception
            Dic("status") = "error:" & ex.Message
            Dic("状态") = Dic("status")
            Return Dic
        End Try
    End Function

    ''' <summary>【仅内部调用】单一窗口-设每页最大条数，返回生效的条数（否则 0）。</summary>
    Private Function CoreSwSetPageSizeMax() As Integer
        Try
            ' Collects the positive integers found in the page-size dropdown items after stripping
            ' non-digits, joined by commas, e.g. "10,50,100".
            Dim lbs As String = ExecuteJS("(function(){try{var c=document.querySelector('.fixed-table-pagination');if(!c)return '';var items=c.querySelectorAll('.dropdown-menu li a,.dropdown-menu li span');var v=[];for(var i=0;i<items.length;i++){var n=parseInt((items[i].textContent||'').replace(/\D/g,''),10);if(!isNaN(n)&&n>0)v.push(n);}return v.join(',');}catch(e){return '';}})()")
            If String.IsNullOrEmpty(lbs) Then Return 0
            Dim largestSize As Integer = 0
            For Each sm In lbs.Split(","c)
                Dim nm As Integer
                ' The largest value wins; for "10,50,100" that is 100.
                If Integer.TryParse(sm.Trim(), nm) AndAlso nm > largestSize Then largestSize = nm
            Next
            If largestSize <= 0 Then Return 0
            Dim pageInfo() As Integer = SubPageInfo(".fixed-table-pagination", "")
            ' No click is needed when the pagination info's index 2 already equals the largest
            ' size.
            If pageInfo IsNot Nothing AndAlso pageInfo.Length > 2 AndAlso pageInfo(2) = largestSize Then Return largestSize
            ' Clicks the item whose digits equal the chosen size, first opening the dropdown when
            ' its menu is hidden (offsetParent null). Returns "1" on click, "0" when not found and
            ' "-1" on error.
            Dim jv As String = "(function(){try{var c=document.querySelector('.fixed-table-pagination');if(!c)return '0';var items=c.querySelectorAll('.dropdown-menu li a,.dropdown-menu li span');var found=null;for(var i=0;i<items.length;i++){var n=parseInt((items[i].textContent||'').replace(/\D/g,''),10);if(n===" & largestSize.ToString() & "){found=items[i];break;}}if(!found)return '0';var menu=found.closest('.dropdown-menu');if(menu&&menu.offsetParent===null){var tg=c.querySelector('.btn-group .dropdown-toggle,.dropdown-toggle');if(tg)tg.click();}found.click();return '1';}catch(e){return '-1';}})()"
            If ExecuteJS(jv) <> "1" Then Return 0
            ' Polls every 400 ms for up to 8 s until index 2 reports the new size; 0 if it is
            ' never confirmed.
            Dim dl As DateTime = DateTime.Now.AddSeconds(8)
            While DateTime.Now < dl
                Dim nc() As Integer = SubPageInfo(".fixed-table-pagination", "")
                If nc IsNot Nothing AndAlso nc.Length > 2 AndAlso nc(2) = largestSize Then Return largestSize
                SwEmbedPumpSleep(400)
            End While
            Return 0
        Catch ex As Exception
            Log("[内嵌查询·全量] 设每页条数异常：" & ex.Message)
            ' Any exception yields 0, which the caller only logs before continuing.
            Return 0
        End Try
    End Function
    ''' <summary>【仅内部调用】单一窗口-逐页抽取整份报关列表成 JSON 数组。</summary>
    ''' <param name="fl">字段表（与 swGetQueryList 的 fieldList 同格式）。</param>
    ''' <param name="maxPages">页数上限（防失控，默认 100）。</param>
    ''' <param name="staySeconds">每页停留秒数。</param>
    ''' <returns>整表行的 JSON 文本（数组），每页由列表表格序列化而来。</returns>
    Private Function CoreSwQueryListFullExtract(ByVal fl As String, Optional ByVal maxPages As Integer = 100, Optional ByVal staySeconds As Single = 1) As String
        ' Accumulates rows from every page. It is returned even after an exception, so the result
        ' is always a JSON array and "[]" when nothing was read.
        Dim allArr As New Newtonsoft.Json.Linq.JArray '拼接器
        Try
            WaitListReady(0, ".fixed-table-pagination", "table[id][style]", 20, "") '统一等待 20s
            Try
                Dim setCount As Integer = CoreSwSetPageSizeMax()
                If setCount > 0 Then
                    ' Waits again because changing the page size reloads the table.
                    WaitListReady(0, ".fixed-table-pagination", "table[id][style]", 20, "") '统一等待 20s
                    Log("[内嵌查询·全量] 每页条数已设最大档：" & setCount.ToString())
                Else
                    Log("[内嵌查询·全量][WARN] 未设置每页条数（无分页下拉=单页直取，或点击未生效）")
                End If
            Catch ex As Exception
                Log("[内嵌查询·全量][WARN] 设每页条数异常：" & ex.Message & "（继续按当前行数遍历）")
            End Try
            ' Jumps to page 1 in case the list is showing a later page.
            SubPageGoTo(1, ".fixed-table-pagination", True) '从第一页开始
            WaitListReady(1, ".fixed-table-pagination", "table[id][style]", 20, "")
            Dim maxP As Integer = 1 '总页数
            Try
                Dim pg() As Integer = SubPageInfo(".fixed-table-pagination", "")
                ' Index 3 supplies the total page count when positive; otherwise a single page is
                ' read.
                If pg IsNot Nothing AndAlso pg.Length > 3 AndAlso pg(3) > 0 Then maxP = pg(3) 'index3=总页数
            Catch
            End Try
            ' With 250 pages and maxPages 100, only pages 1–100 are read.
            If maxP > maxPages Then maxP = maxPages
            Log("[内嵌查询·全量] 共 " & maxP.ToString() & " 页（上限 " & maxPages.ToString() & "）")
            For pgI As Integer = 1 To maxP '首页已显示，逐页：跳页 → 等就绪 → 序列化
                If pgI > 1 Then
                    ' One retry after 800 ms; a second failure stops the walk but keeps rows
                    ' already collected.
                    If Not SubPageGoTo(pgI, ".fixed-table-pagination", True) Then
                        SwEmbedPumpSleep(800) '跳页失败则再跳一次
                        If Not SubPageGoTo(pgI, ".fixed-table-pagination", True) Then Log("[内嵌查询·全量] 第" & pgI.ToString() & "页跳转两次失败，终止遍历") : Exit For
                    End If
                    WaitListReady(pgI, ".fixed-table-pagination", "table[id][style]", 20, "")
                End If
                Dim jsonD As String = ""
                Dim jj As Integer = 1
                Do
                    ' Always serializes all rows of the current page, whatever row mode
                    ' swGetQueryList was given.
                    jsonD = SerializeTable("table[id][style]", "", "body", fl, False, "alldata", 1, 0.0F, "", "", "", "")
                    ' Any non-empty text not starting with "{" is accepted; object text signals an
                    ' error, retried up to three times with 5 s gaps.
                    If Not String.IsNullOrEmpty(jsonD) AndAlso Not jsonD.TrimStart().StartsWith("{") Then Exit Do
                    If jj < 3 Then SwEmbedPumpSleep(5000) '失败则 5s 后重试
                    jj += 1
                Loop While jj <= 3 '最多 3 次
                Try
                    ' Only array-shaped output is appended; other shapes are logged and the page
                    ' is skipped.
                    If Not String.IsNullOrEmpty(jsonD) AndAlso jsonD.TrimStart().StartsWith("[") Then
                        Dim pageRows As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(jsonD)
                        For Each tkP In pageRows
                            allArr.Add(tkP)
                        Next
                    Else
                        Log("[内嵌查询·全量] 第" & pgI.ToString() & "页提取异常形态，跳过（长度=" & (jsonD & "").Length.ToString() & "）")
                    End If
                Catch ex As Exception
                    Log("[内嵌查询·全量] 第" & pgI.ToString() & "页 JSON 解析失败：" & ex.Message)
                End Try
                ' Pauses between pages but not after the last; staySeconds 1.0 gives 1000 ms.
                If pgI < maxP AndAlso staySeconds > 0 Then SwEmbedPumpSleep(CInt(staySeconds * 1000)) '停留让页面就绪
            Next
            Log("[内嵌查询·全量] 完成，共拼接 " & allArr.Count.ToString() & " 行")
        Catch ex As Exception
            Log("[内嵌查询·全量] 异常：" & ex.Message)
        End Try
        Return allArr.ToString(Newtonsoft.Json.Formatting.None)
    End Function

End Class
End Namespace
