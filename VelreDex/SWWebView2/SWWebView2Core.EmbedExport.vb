' Pulls one customs declaration out of the page shown in the embedded WebView2 and passes it to a
' CDPWebSocket assembler. The export first waits for the page to be ready, switches into the
' visible named iframe, and reads the unified number. From that number it settles ie. It then
' registers the login user and fetches field-code lists through ApiHelper.GetSwFields. Forms and
' tables are serialized into header and body JSON sections with JsonCOM, and empty table rows are
' stripped. Finally the raw JSON, plus delegates that can read the page again, goes to
' swExportSingleDeclarationFromRaw. The script helpers run code on _core under time limits while
' keeping the UI message loop pumping.
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

Namespace SWWebView2
Partial Public Class SWWebView2Core


#Region "Embed 内嵌导航模式（私有层）"

    ''' <summary>
    ''' Removes blank rows from a serialized table array. Input that is blank, does not start with
    ''' "[", or fails to parse comes back unchanged. Items that are not objects are always kept.
    ''' With key fields, an object is kept only if at least one of those fields is non-blank. For
    ''' example, keys containerNo and containerMdCodeName turn [{"containerNo":"
    ''' "},{"containerNo":"C1"}] into [{"containerNo":"C1"}]. The result is compact JSON.
    ''' </summary>
    Private Function SwEmbedCleanEmptyRecords(tableJson As String, ParamArray keyFields() As String) As String
        If String.IsNullOrWhiteSpace(tableJson) Then Return tableJson
        Dim trimmed = tableJson.Trim()
        If Not trimmed.StartsWith("[") Then Return tableJson
        Try
            Dim arr = JArray.Parse(trimmed)
            Dim cleaned As New JArray()
            For Each item In arr
                Dim obj = TryCast(item, JObject)
                If obj Is Nothing Then
                    cleaned.Add(item)
                    Continue For
                End If
                If keyFields IsNot Nothing AndAlso keyFields.Length > 0 Then
                    Dim hasKey = False
                    For Each k In keyFields
                        ' A missing key gives Nothing here, which is treated as "". Any conversion
                        ' error also leaves the value empty instead of aborting the whole cleanup.
                        Dim v As String = "" : Try : v = If(obj(k) Is Nothing, "", obj(k).ToString()).Trim() : Catch : End Try
                        If v <> "" Then hasKey = True : Exit For
                    Next
                    If Not hasKey Then Continue For
                    cleaned.Add(obj)
                Else
                    ' The flag starts True and stays True only when every property is a string
                    ' that is blank or the placeholder 暂无数据. True therefore means the row is
                    ' dropped. Any non-string property keeps the row, and an object with no
                    ' properties is dropped.
                    Dim hasRealData = True
                    For Each prop In obj.Properties()
                        If prop.Value.Type = JTokenType.String Then
                            Dim sv = prop.Value.ToString().Trim()
                            If sv <> "" AndAlso sv <> "暂无数据" Then hasRealData = False : Exit For
                        Else
                            hasRealData = False : Exit For
                        End If
                    Next
                    If hasRealData Then Continue For
                    cleaned.Add(obj)
                End If
            Next
            ' Output is compact with no indentation, so the cleaned text differs in whitespace
            ' from the original even when no row was removed.
            Return cleaned.ToString(Newtonsoft.Json.Formatting.None)
        Catch
            Return tableJson
        End Try
    End Function

    ''' <summary>
    ''' 读取一个输入框的值：先用 GetValue 读取(并解包JSON字符串)，
    ''' 取不到时回退元素属性读。
    ''' </summary>
    Private Function SwEmbedReadInputVal(sel As String) As String
        ' Any failure, including FE itself throwing, yields "" so callers can store the value
        ' without checks.
        Try
            Dim e = FE(sel, "", 0, 1, 2, "", 0F, 0, "and或or")
            If e Is Nothing Then Return ""
            Dim v As String = ""
            Try : v = e.GetValue() : Catch : End Try
            ' GetValue 未解包的JSON字符串 -> 解码
            If v IsNot Nothing AndAlso v.Length >= 2 AndAlso v.StartsWith("""") AndAlso v.EndsWith("""") Then
                v = v.Substring(1, v.Length - 2).Replace("\""", """")
            End If
            If String.IsNullOrWhiteSpace(v) Then
                ' 回退：元素属性读
                Try : v = Convert.ToString(e(False)) : Catch : End Try
                If v IsNot Nothing AndAlso v.Length >= 2 AndAlso v.StartsWith("""") AndAlso v.EndsWith("""") Then
                    v = v.Substring(1, v.Length - 2).Replace("\""", """")
                End If
            End If
            Return If(v, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a dictionary with cusCiqNo, entryId and status. The status is "ok" or "error: " plus
    ''' the exception message.
    ''' </summary>
    Public Function swEmbedReadEntryNos() As DictionaryCOM.DictionaryCOM
        Dim dic As New DictionaryCOM.DictionaryCOM()
        Try
            ' Waits up to 20 seconds for readiness before reading. If the wait throws, the catch
            ' below turns the throw into an error status.
            SwEmbedReadyGate(20000, "取号") '等待页面就绪后再取号
            ' Targets the first named iframe whose inline style text does not contain "display:
            ' none". The match is a literal substring of the style attribute. If the switch fails,
            ' reading continues in the current context.
            Try : SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])", Nothing) : Catch : End Try
            dic("cusCiqNo") = SwEmbedReadInputVal("#cusCiqNo")
            dic("entryId") = SwEmbedReadInputVal("#entryId")
            dic("status") = "ok"
        Catch ex As Exception
            dic("status") = "error: " & ex.Message
        End Try
        Return dic
    End Function

    ''' <summary>
    ''' Returns the assembler's dictionary on success. Every early exit writes the same message into
    ''' both the "status" and "状态" keys, so callers can check either key.
    ''' </summary>
    Public Function swEmbedExportSingleDeclaration(Optional appName As String = "", Optional ie As Integer = 0) As DictionaryCOM.DictionaryCOM
        Dim result As New DictionaryCOM.DictionaryCOM()
        ' Preset so that a path which never sets status still reports an error.
        result("status") = "error: 未知异常"
        '【计时】纯诊断用（不影响任何逻辑返回值）
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim tGet As Long = 0
        Try
            ' appName is forwarded to both GetSwFields calls and to the assembler, so it is
            ' checked before any page work.
            If String.IsNullOrEmpty(appName) Then
                result("status") = "error: appName 不能为空（GetSwFields 授权链需要）"
                result("状态") = result("status")
                Return result
            End If
            ' Allows up to 90 seconds, longer than the 20 seconds used for number retrieval.
            SwEmbedReadyGate(90000, "提取") '就绪探针：等待页面就绪后再提取
            Try : SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])", Nothing) : Catch : End Try

            Dim cusCiqNo As String = ""
            Try
                ' Same two-step read as SwEmbedReadInputVal, but kept inline so failures stay
                ' inside this block.
                Dim ciqEl = FE("#cusCiqNo", "", 0, 1, 2, "", 0F, 0, "and或or")
                If ciqEl IsNot Nothing Then
                    Try : cusCiqNo = ciqEl.GetValue() : Catch : End Try
                    If cusCiqNo IsNot Nothing AndAlso cusCiqNo.Length >= 2 AndAlso cusCiqNo.StartsWith("""") AndAlso cusCiqNo.EndsWith("""") Then
                        cusCiqNo = cusCiqNo.Substring(1, cusCiqNo.Length - 2).Replace("\""", """")
                    End If
                    If String.IsNullOrWhiteSpace(cusCiqNo) Then
                        Try : cusCiqNo = Convert.ToString(ciqEl(False)) : Catch : End Try
                    End If
                    cusCiqNo = If(cusCiqNo, "").Trim()
                End If
            Catch : End Try
            ' When ie is 0, it is inferred from the number's first letter: "I…" gives 1, "E…"
            ' gives 2, and anything else, including an empty number, gives 1. A caller-supplied
            ' non-zero ie is never overridden.
            If ie = 0 Then
                If Left(cusCiqNo, 1) = "I" Then
                    ie = 1
                ElseIf Left(cusCiqNo, 1) = "E" Then
                    ie = 2
                Else
                    ie = 1
                End If
            End If
            ' Checked after ie inference, so an empty number still ends here with an error instead
            ' of exporting under the default ie.
            If cusCiqNo = "" Then
                result("status") = "error: 未读到统一编号（请确认已在内嵌浏览器中打开报关单详情页面）"
                result("状态") = result("status")
                Return result
            End If
            Log("[内嵌导出·计时] 框架+编号段: " & sw.ElapsedMilliseconds & "ms")

            '【9.】登录帐号注入授权链：读主文档#userInfo 的首段
            '严格限时(SwEmbedExecMainDocTimed 硬上限4s)：最多试3轮，取不到就放弃，不阻塞主流程。
            Dim swUser As String = SwEmbedExtractLoginUser()
            ' The user is registered only when one was found. An empty result leaves the
            ' registration untouched.
            If swUser <> "" Then
                ApiHelper.ApiHelper.SetEmbedSwUser(swUser)
                Log("[内嵌导出] 登录帐号已注入授权链: " & swUser)
            Else
                Log("[内嵌导出][WARN] 未提取到登录帐号（#userInfo 为空，可能未登录），授权按忽略使用帐户处理")
            End If

            '【1.】获取表头字段配置
            Dim client As New ApiHelper.ApiHelper()
            ' Header field codes depend on ie. The body list below always uses the fixed arguments
            ' 1, 1.
            Dim configResult = client.GetSwFields(10, ie, False, appName)
            Dim configList As ListCOM.ListCOM = Nothing
            If configResult IsNot Nothing AndAlso configResult.ContainsKey("fields") Then
                configList = TryCast(configResult("fields"), ListCOM.ListCOM)
            End If
            '【1.1】授权/返回异常时明确报错，不再掉入无意义的后续流程
            If configList Is Nothing OrElse configList.Count = 0 Then
                Dim svCode As String = ""
                Dim svMsg As String = ""
                Try : svCode = CStr(configResult("code")) : Catch : End Try
                Try : svMsg = CStr(configResult("message")) : Catch : End Try
                Dim detail As String = ""
                If svCode <> "" Then detail &= "，code=" & svCode
                If svMsg <> "" Then detail &= "，" & svMsg
                Log("[内嵌导出][WARN] GetSwFields 返回空字段" & detail)
                result("status") = "error: 表头字段定义为空（授权未通过或服务器无响应，appName=" & appName & detail & "）"
                result("状态") = result("status")
                Return result
            End If
            '【拼fieldCodes】表头字段编码，逗号分隔
            Dim sbCodes As New System.Text.StringBuilder()
            ' ListCOM is indexed from 1 here. A list of "a" and "b" gives "a,b".
            For iC As Integer = 1 To configList.Count
                If iC > 1 Then sbCodes.Append(",")
                sbCodes.Append(CStr(configList(iC)))
            Next
            Dim fieldCodes As String = sbCodes.ToString()

            '【1.5】表体字段清单
            Dim configResult1 = client.GetSwFields(1, 1, False, appName)
            Dim fieldList1 As ListCOM.ListCOM = Nothing
            If configResult1 IsNot Nothing AndAlso configResult1.ContainsKey("fields") Then
                fieldList1 = TryCast(configResult1("fields"), ListCOM.ListCOM)
            End If
            Dim fieldCodes1 As String = ""
            ' If the body list is missing or empty, fieldCodes1 stays "" and is passed on to
            ' SerializeTable unchanged.
            If fieldList1 IsNot Nothing AndAlso fieldList1.Count > 0 Then
                Dim sb1 As New System.Text.StringBuilder()
                For iC As Integer = 1 To fieldList1.Count
                    If iC > 1 Then sb1.Append(",")
                    sb1.Append(CStr(fieldList1(iC)))
                Next
                fieldCodes1 = sb1.ToString()
            End If
            Log("[内嵌导出·计时] 帐号+字段链段(授权HTTP): " & sw.ElapsedMilliseconds & "ms")

            '----------- 分节序列化 -----------
            Dim json As New JsonCOM.JsonCOM()

            '【2.】表头
            Dim rawData As String = ""
            ' Starting from "" makes Set_ build a new root. Each later Set_ receives the previous
            ' rawData, so the sections accumulate in order.
            rawData = json.Set_("", ".表头", SerializeForm("form[id]", "", fieldCodes, True, True, 0F, ""), True, True, 0)

            '价格说明、业务事项补进表头
            Try
                ' Each optional section has its own Try, so a missing form or table drops only
                ' that section and the export continues.
                rawData = json.Set_(rawData, ".价格说明", SerializeForm("#promiseItem_form", "", "", True, True, 0F, ""), True, True, 0)
            Catch : End Try
            Try
                rawData = json.Set_(rawData, ".业务事项", SerializeForm("#cusRemark_form", "", "", True, True, 0F, ""), True, True, 0)
            Catch : End Try

            '【2.2】特殊业务：直接读下拉框的值
            Try
                ' If FE returns Nothing, the indexer call throws, and the 特殊业务 section is simply
                ' not written at this step.
                rawData = json.Set_(rawData, ".特殊业务", FE("#specDeclFlagInput", "", 0, 1, 2, "", 0F, 0, "and或or")(False), True, True, 0)
            Catch : End Try

            '【2.3】集装箱表：按箱号/箱型去掉空行
            Try
                ' Container rows survive only when the container number or the container type name
                ' is non-blank.
                rawData = json.Set_(rawData, ".集装箱", SwEmbedCleanEmptyRecords(SerializeTable("#decContainerTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", ""), "containerNo", "containerMdCodeName"), True, True, 0)
            Catch : End Try

            '【2.4】随附单据表
            Try
                ' No key fields are given, so only rows made entirely of blank or placeholder
                ' strings are dropped.
                rawData = json.Set_(rawData, ".随附单据", SwEmbedCleanEmptyRecords(SerializeTable("#decDocTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")), True, True, 0)
            Catch : End Try

            '【2.5】随附单证
            Try
                rawData = json.Set_(rawData, ".随附单证", SwEmbedCleanEmptyRecords(SerializeTable("#decLicenseTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")), True, True, 0)
            Catch : End Try

            '【2.6】检验检疫
            Try
                rawData = json.Set_(rawData, ".检验检疫", SwEmbedCleanEmptyRecords(SerializeTable("#docReqTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")), True, True, 0)
            Catch : End Try

            '【2.7】业务事项/特殊业务/其他包装
            Try
                ' These steps write the 业务事项 and 特殊业务 paths again, after the earlier writes in
                ' 【2.】 and 【2.2】. 特殊业务 now uses the bridge text reader.
                rawData = json.Set_(rawData, ".业务事项", SerializeForm("#cusRemark_form", "", "", True, True, 0F, ""), True, True, 0)
            Catch : End Try
            Try
                rawData = json.Set_(rawData, ".特殊业务", SwEmbedBridgeText("#specDeclFlagInput"), True, True, 0)
            Catch : End Try
            Try
                ' The package table gets the same placeholder-row cleanup as the document tables.
                rawData = json.Set_(rawData, ".其他包装", SwEmbedCleanEmptyRecords(SerializeTable("#decPackageTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")), True, True, 0)
            Catch : End Try

            Log("[内嵌导出·计时] 表头序列化段(表单+四表): " & sw.ElapsedMilliseconds & "ms")
            '【3.】表体
            Dim bodyJson As String = json.Set_("", ".表体", SerializeTable("table[id][style]", "", "body", fieldCodes1, False, "alldata", 1, 0F, "", "", "", ""), True, True, 0)

            '【3.1】税单表(#goodsTable)序列化全列，随后挂合计/明细/税种
            Try
                ' Nothing is added when the tax table serializes to empty. Because .税单 is written
                ' before the summary fields, a missing or mistyped summary key leaves the raw
                ' table in place without totals.
                Dim taxJson As String = SerializeTable("#goodsTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
                If Not String.IsNullOrEmpty(taxJson) Then
                    Dim cdp As New CDPWebSocket.CDPWebSocket()
                    Dim taxSum As DictionaryCOM.DictionaryCOM = cdp.SummarizeTaxDetails(taxJson)
                    bodyJson = json.Set_(bodyJson, ".税单", taxJson, True, True, 0)
                    bodyJson = json.Set_(bodyJson, ".税单合计", CStr(taxSum("合计")), True, True, 0)
                    bodyJson = json.Set_(bodyJson, ".税单明细", DirectCast(taxSum("明细"), ListCOM.ListCOM).ToJson(False), True, True, 0)
                    bodyJson = json.Set_(bodyJson, ".税单税种", DirectCast(taxSum("税种"), DictionaryCOM.DictionaryCOM).ToJson(""), True, True, 0)
                End If
            Catch : End Try
            Log("[内嵌导出·计时] 表体+税单段: " & sw.ElapsedMilliseconds & "ms")

            '【3.5】表头摘录数据
            ' 商品项数=表体数组长度；商品总价=顶部总价input；商品币制=表体0行'币制'值
            Try
                ' The item count is the length of the 表体 array, written into the header as text.
                Dim bodyArr As String = json.Get_(bodyJson, "表体")
                rawData = json.Set_(rawData, ".表头.商品项数", CStr(json.ArrayLength(bodyArr, "", False, "")), True, True, 0)
            Catch : End Try
            Try
                rawData = json.Set_(rawData, ".表头.商品总价", SwEmbedBridgeText("#totalPrice"), True, True, 0)
            Catch : End Try
            Try
                ' The currency comes from the first body row's tradeCurrName. With an empty body,
                ' this lookup gives nothing or throws, and the header field is left unset.
                Dim firstRow As String = json.GetJsonValueString(json.Get_(bodyJson, "表体"), "$[0].tradeCurrName")
                rawData = json.Set_(rawData, ".表头.商品币制", firstRow, True, True, 0)
            Catch : End Try

            '----------- 组装入口结果集(FromRaw)，传入内嵌页面读取委托 -----------
            Dim core As New CDPWebSocket.CDPWebSocket()
            ' These delegates let the assembler read more from the embedded page during assembly,
            ' through the same bridge helpers used above.
            core.EmbedPageText = Function(sel As String) SwEmbedBridgeText(sel)
            core.EmbedPageValue = Function(id As String) SwEmbedBridgeValue(id)
            core.EmbedPageTable = Function(fl As String) SerializeTable("table[id][style]", "", "body", fl, False, "alldata", 1, 0F, "", "", "", "")
            core.EmbedPageCss = Function(sel As String) SwEmbedBridgeCss(sel)
            ' rawData carries the header sections and bodyJson carries the body and tax sections.
            ' ie is the value after inference.
            Dim resultDic As DictionaryCOM.DictionaryCOM = core.swExportSingleDeclarationFromRaw(rawData, bodyJson, cusCiqNo, ie, appName)
            '用完清空委托引用
            core.EmbedPageText = Nothing : core.EmbedPageValue = Nothing : core.EmbedPageTable = Nothing : core.EmbedPageCss = Nothing
            Log("[内嵌导出·计时] FromRaw组装段: " & sw.ElapsedMilliseconds & "ms（总计时结束）")
            Return resultDic
        Catch ex As Exception
            ' Any unexpected exception, including one from the readiness wait, becomes an error
            ' result instead of propagating to the caller.
            result("status") = "error: " & ex.Message
            result("状态") = result("status")
            Return result
        End Try
    End Function

    ''' <summary>提取主文档 #userInfo 文本的首段作为登录帐号，
    ''' 用于注入授权链(SetEmbedSwUser)；提不到返回""。
    ''' </summary>
    Private Function SwEmbedExtractLoginUser() As String
        Try
            ' The script looks for #userInfo in the main document first, then in each iframe.
            ' Iframes that cannot be read throw and are skipped. Whitespace is collapsed, and the
            ' text is returned as a JSON string such as {"userInfo":"u01 Admin"}. A script error
            ' yields "{}".
            Dim js As String = "(function(){try{var t='';var el=document.querySelector('#userInfo');if(!el){var frs=document.querySelectorAll('iframe');for(var i=0;i<frs.length&&!el;i++){try{el=frs[i].contentDocument.querySelector('#userInfo');}catch(e){}}}if(el){t=(el.innerText||el.textContent||'').replace(/\s+/g,' ').trim();}return JSON.stringify({userInfo:t});}catch(e){return '{}';}})()"
            ' 最多试3轮，取不到返回空
            Dim i As Integer = 1
            Do
                ' The timed executor already unwraps the JSON string result, so res here is the
                ' inner object text.
                Dim res As String = SwEmbedExecMainDocTimed(js, 4000) '硬上限4s
                ' An empty or "{}" result counts as a failed attempt. A 300 ms pause follows only
                ' attempts 1 and 2, so the worst case is about 3 × 4 s plus 0.6 s.
                If String.IsNullOrWhiteSpace(res) OrElse res = "{}" Then
                    If i < 3 Then SwEmbedPumpSleep(300)
                Else
                    ' A parse failure jumps to the outer catch and returns "" at once, without the
                    ' remaining attempts.
                    Dim jo As JObject = JObject.Parse(res)
                    Dim ui As String = Convert.ToString(jo("userInfo")).Trim()
                    If ui <> "" Then
                        ' Only the first space-separated token is kept. For example "u01 Admin"
                        ' gives "u01".
                        Dim parts() As String = ui.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        If parts.Length > 0 Then Return parts(0).Trim()
                    End If
                End If
                i += 1
            Loop While i <= 3
            Return ""
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>【主文档限时执行】在主文档执行脚本，超过 timeoutMs 即放弃并返回""；
    ''' 返回值按JSON解码，字符串结果以 __ERR__ 开头时也返回""。
    ''' </summary>
    Private Function SwEmbedExecMainDocTimed(js As String, timeoutMs As Integer) As String
        ' Returns "" on every failure: no _core, start error, timeout, fault, null or undefined
        ' result, an unparsable result, or a string beginning with __ERR__.
        Try
            If _core Is Nothing Then Return ""
            Dim t As System.Threading.Tasks.Task(Of String) = Nothing
            Try
                t = _core.ExecuteScriptAsync(js)
            Catch
                Return ""
            End Try
            If t Is Nothing Then Return ""
            Dim wsw As Stopwatch = Stopwatch.StartNew()
            ' Polls instead of blocking, running Application.DoEvents with a 10 ms sleep. This
            ' keeps the UI thread's message loop running while the script task completes. On
            ' timeout the task is left running and its result is ignored.
            Do While Not t.IsCompleted
                If wsw.ElapsedMilliseconds > timeoutMs Then
                    Log("[主文档限时执行] 超时 " & timeoutMs & "ms（页面忙，本轮放弃）")
                    Return ""
                End If
                Application.DoEvents() : Thread.Sleep(10)
            Loop
            If t.IsFaulted Then Return ""
            Dim rr As String = t.Result
            ' ExecuteScriptAsync returns JSON text. "null" and "undefined" mean the script gave no
            ' value.
            If String.IsNullOrEmpty(rr) OrElse rr = "null" OrElse rr = "undefined" Then Return ""
            Try
                ' String results are decoded, so "\"abc\"" becomes abc. Numbers, objects and other
                ' non-string tokens come back as their JSON text, so 1 becomes "1".
                Dim pv As JToken = JToken.Parse(rr)
                If pv.Type = JTokenType.String Then
                    Dim s As String = pv.Value(Of String)()
                    If s IsNot Nothing AndAlso s.StartsWith("__ERR__") Then Return ""
                    Return s
                Else
                    Return pv.ToString()
                End If
            Catch
                Return ""
            End Try
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>就绪探针：执行最简脚本，在限时内能返回且未出错即视为就绪。</summary>
    Private Function SwEmbedReadyProbe(timeoutMs As Integer) As Boolean
        ' Running the trivial script "1" shows that the WebView can execute and answer.
        ' PumpMsgWait throwing TimeoutException means not ready, and every other failure also
        ' gives False.
        Try
            If _core Is Nothing Then Return False
            Dim t As System.Threading.Tasks.Task(Of String) = Nothing
            Try
                t = _core.ExecuteScriptAsync("1")
            Catch
                Return False
            End Try
            If t Is Nothing Then Return False
            Try
                PumpMsgWait(t, timeoutMs, "就绪探针")
            Catch ex As TimeoutException
                Return False
            End Try
            Return Not t.IsFaulted
        Catch
            Return False
        End Try
    End Function

    ''' <summary>外置就绪探针：返回"1|..."表示就绪，"0|..."表示未就绪；超时返回""。</summary>
    Public Function SwEmbedReadyCheck(Optional timeoutMs As Integer = 2500) As String
        ' Distinguishes three outcomes for callers: "1|reason" means ready, "0|reason" means not
        ' ready, and "" means the wait timed out.
        Try
            If _core Is Nothing Then Return "0|未初始化"
            Dim t As System.Threading.Tasks.Task(Of String) = Nothing
            Try
                t = _core.ExecuteScriptAsync(SwEmbedReadyProbeJs())
            Catch
                Return "0|启动失败"
            End Try
            If t Is Nothing Then Return "0|启动失败"
            Dim res As String
            Try
                PumpMsgWait(t, timeoutMs, "外置就绪探针")
            Catch ex As TimeoutException
                Return ""
            End Try
            If t.IsFaulted Then Return "0|脚本异常"
            ' The raw result is JSON-encoded, so it is unwrapped before being returned. An empty
            ' unwrap is reported as not ready.
            res = SwEmbedUnwrapEval(t.Result)
            If String.IsNullOrEmpty(res) Then Return "0|返回空"
            Return res
        Catch ex As Exception
            Log("[外置就绪探针] 异常: " & ex.Message)
            Return "0|" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reports not ready ("0|…") only when the main document is still loading, when the chosen
    ''' iframe's document is loading, or when a loading overlay is visible with non-zero size. Every
    ''' other case reports ready with a reason, including an unreadable iframe, no table, or a
    ''' script error. The iframe named iframe01 is preferred; otherwise the first iframe with a name
    ''' or id is used. The final reason is the data-row count. For example, three normal rows give
    ''' "1|3", and a single no-records-found row gives "1|0".
    ''' </summary>
    Private Function SwEmbedReadyProbeJs() As String
        Return "(function(){try{if(document.readyState==='loading')return '0|doc-loading';var f=document.querySelector('iframe[name=iframe01]');if(!f){var fs=document.querySelectorAll('iframe');for(var i=0;i<fs.length;i++){if(fs[i].name||fs[i].id){f=fs[i];break;}}}if(!f)return '1|noiframe';var d=null,w=null;try{d=f.contentDocument;w=f.contentWindow;}catch(e){return '1|noaccess';}if(!d||!w)return '1|noaccess';if(d.readyState==='loading')return '0|fdoc-loading';var loads=d.querySelectorAll('.fixed-table-loading,.skeleton,.el-loading-mask,.dataTables_processing');for(var i=0;i<loads.length;i++){var el=loads[i];var st=w.getComputedStyle(el);if(st.display!=='none'&&st.visibility!=='hidden'&&st.opacity!=='0'){var r=el.getBoundingClientRect();if(r.width>0&&r.height>0){return '0|loading-layer';}}}var tb=d.querySelector('.fixed-table-container table tbody, .bootstrap-table table tbody, table tbody');if(!tb)return '1|notable';var rows=tb.querySelectorAll('tr');var data=0,none=0;for(var i=0;i<rows.length;i++){if(rows[i].classList.contains('no-records-found')){none++;}else{data++;}}if(data===0&&none===0){var wrap=null;try{wrap=tb.closest('.bootstrap-table');}catch(e3){}if(wrap){var inf=wrap.querySelector('.pagination-info');if(inf){var it=(inf.textContent||'').replace(/\s+/g,'');if(it===''||it.indexOf('0条')>-1||/0\s*records/i.test(it))return '1|empty';}}return '1|no-rows';}return '1|'+data;}catch(e){return '1|js-err';}})()"
    End Function
#End Region

End Class
End Namespace
