' Rewrites customs-form import JSON for declaring agents on a name list and normalizes header date
' values before they are written to the page. It also offers a diagnostic that tries several ways
' of setting a date control through injected browser scripts. On the header path, the code parses
' the JSON, confirms it is header data, matches agentName, picks an import or export direction and
' overwrites a fixed set of fields. On the body path, it re-reads agentName from the live page
' before rewriting each row. Failures fall back to the unchanged input, or to a log entry with the
' rows left untouched.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports Newtonsoft.Json.Linq
Imports Microsoft.Web.WebView2.WinForms
Imports System.Windows.Forms
Imports WebSocket4Net
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports SuperSocket.ClientEngine
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Management

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ' ==========================================================
    ' 私有方法：申报单位特殊处理——行级判定（2026-05）
    ' 背景：客户指定的特殊申报单位，导入表头/表体时需要差异处理。
    ' 逐行判定：只有带代表字段的行才触发名单判定与特殊赋值；其它行照走。
    ' ==========================================================
    ' 表体行判定：多代表字段计数，避免一个过窄判定摔大批数据
    Private Function SwAgentSpecialIsBodyRow(jrow As JObject) As Boolean
        ' The Try turns any indexer error into a plain False, so this check cannot abort an
        ' import.
        Try
            If jrow Is Nothing Then Return False
            ' Only the presence of a key counts, not its value: a key holding JSON null still
            ' yields a non-Nothing token. For example, a row with only gName and qty1 scores 2 and
            ' passes, while an object carrying only tradeCurr scores 1 and fails.
            Dim p() As String = {"gName", "gModel", "gCode", "unit", "qty1", _
                                 "tradeCurr", "dutyMode", "districtCode", "ciqDestCode", "goodsAttr", _
                                 "gQty", "declTotal"}
            Dim n As Integer = 0
            For Each k As String In p
                If jrow(k) IsNot Nothing Then n += 1
            Next
            ' 至少命中 2 个表体代表字段即判为表体行（过窄/过宽都会摔数据）
            Return n >= 2
        Catch
            Return False
        End Try
    End Function

    ' cusCiqNo 首字符探判 I/E（判不出返回""，调用方默认 I）
    Private Function SwAgentSpecialDetectIE(jobj As JObject) As String
        Try
            ' First choice is the first letter of the trimmed cusCiqNo, compared
            ' case-insensitively, so " e123" yields E. Any other first letter, or a blank value,
            ' falls through to the vote below.
            Dim cc = jobj("cusCiqNo")
            If cc IsNot Nothing Then
                Dim s As String = cc.ToString().Trim()
                If s.Length >= 1 Then
                    Dim c As String = s.Substring(0, 1).ToUpper()
                    If c = "I" Then Return "I"
                    If c = "E" Then Return "E"
                End If
            End If
        Catch
        End Try
        ' cusCiqNo 不可信 → 按方向互斥代表字段（收货/发货方互斥，本身就代表进出口方向）投票
        Try
            ' Each direction gets one vote per key present. For example, consigneeCname plus
            ' rcvgdTradeCode against only consignorCode is 2 to 1, so I. A tie, including zero to
            ' zero, reaches the empty-string return.
            Dim im As Integer = 0, ex As Integer = 0
            Dim impF() As String = {"rcvgdTradeScc", "rcvgdTradeCode", "consigneeCname", "consigneeCode", _
                                    "ciqEntyPortCodeName"}
            Dim expF() As String = {"cnsnTradeScc", "cnsnTradeCode", "consignorCname", "consignorCode", _
                                    "despPortCodeName"}
            For Each k As String In impF
                If jobj(k) IsNot Nothing Then im += 1
            Next
            For Each k As String In expF
                If jobj(k) IsNot Nothing Then ex += 1
            Next
            If im > ex Then Return "I"
            If ex > im Then Return "E"
        Catch
        End Try
        Return "" ' 判不出，交调用方决定
    End Function

    ' ---- 【A】表头：ImportToForm 的 jsonData 扩展 ----
    Private Function SwAgentSpecialProcessHeader(jsonData As String) As String
        Try
            ' An empty or literal "{}" payload passes through untouched, and so does JSON whose
            ' root is not an object, so callers can run every payload through here.
            If String.IsNullOrEmpty(jsonData) OrElse jsonData = "{}" Then Return jsonData
            Dim jobj = TryCast(JToken.Parse(jsonData), JObject)
            If jobj Is Nothing Then Return jsonData
            ' 行级判定：只有表头数据才触发名单+特殊赋值
            If Not SwAgentSpecialIsHeaderData(jobj) Then Return jsonData
            ' 名单命中
            Dim sAN As String = ""
            Try
                ' If this conversion throws, sAN stays empty and only SwAgentSpecialMatch decides
                ' whether processing continues.
                sAN = CType(jobj("agentName"), String)
            Catch
            End Try
            If Not SwAgentSpecialMatch(sAN) Then
                DebugLog("[ImportToForm] 申报单位特殊处理：agentName 不在名单，按正常流程")
                Return jsonData
            End If
            ' I/E 口径：判不出默认 I
            Dim ie As String = SwAgentSpecialDetectIE(jobj)
            ' An undecidable direction is treated as import, which selects the Else branch of the
            ' port assignments below.
            If ie = "" Then
                ie = "I"
                DebugLog("[ImportToForm] 申报单位特殊处理：I/E 判不出，按进口口径")
            End If
            DebugLog("[ImportToForm] 申报单位特殊处理：命中名单（" & sAN.Trim() & "），I/E=" & ie)
            ' 固定值
            jobj("customMasterName") = "洋山特综"
            jobj("customMaster") = "2249"
            jobj("iEPortName") = "洋山特综"
            jobj("iEPort") = "2249"
            ' 清空14个主体/企业字段
            Dim blank() As String = {"rcvgdTradeScc", "cnsnTradeScc", "rcvgdTradeCode", "cnsnTradeCode", _
                                     "consigneeCname", "consignorCname", "consigneeCode", "consignorCode", _
                                     "consignorEname", "consigneeEname", "ownerScc", "ownerCode", _
                                     "ownerName", "ownerCiqCode"}
            ' Assigning an empty string keeps each key in the object and adds it if absent, so the
            ' resulting JSON explicitly carries blanks for all fourteen fields.
            For Each k2 As String In blank
                jobj(k2) = ""
            Next
            ' These transport, supervision, levy, trade-country and destination-port pairs are
            ' overwritten regardless of the imported values or the direction.
            jobj("cusTrafModeName") = "特殊综合保税区"
            jobj("cusTrafMode") = "S"
            jobj("supvModeCddeName") = "一般贸易"
            jobj("supvModeCdde") = "0110"
            jobj("cutModeName") = "一般征税"
            jobj("cutMode") = "101"
            jobj("trafName") = ""
            jobj("cusVoyageNo") = ""
            jobj("cusTradeCountryName") = "中国"
            jobj("cusTradeCountry") = "CHN"
            jobj("distinatePortName") = "中国境内"
            jobj("distinatePort") = "CHN000"
            ' I/E 条件赋值
            If ie = "E" Then
                jobj("despPortCodeName") = "洋山保税港区"
                jobj("despPortCode") = "311003"
            Else
                jobj("ciqEntyPortCodeName") = "洋山保税港区"
                jobj("ciqEntyPortCode") = "311003"
                jobj("despPortCodeName") = "洋山保税港区"
                jobj("despPortCode") = "993111"
            End If
            ' 目的地代码固定值放【B】表体，表头不赋
            jobj("goodsPlace") = "示范物流仓储中心"
            ' noteS is replaced wholesale, so any note text that came with the import is lost.
            jobj("noteS") = "沪洋关保仓字133号，已实施集中检验 关联进境报关单号：集装箱号："
            jobj("appCertName") = "入境货物检验检疫证明（申请出具）"
            jobj("appCertCode") = "21"
            ' 清空字段
            Dim special() As String = {"ciqBillNo", "origBoxFlagName", "origBoxFlag", _
                                       "cusDecStatusName", "cusDecStatus", "cusCiqNo", _
                                       "preEntryId", "entryId", "dDate"}
            ' cusCiqNo is emptied here only after DetectIE has already read it above. Moving this
            ' loop earlier would leave direction detection to the field vote, and that vote would
            ' count blanked keys on both sides, since those keys now exist.
            For Each k As String In special
                jobj(k) = ""
            Next
            ' The rewritten JSON is returned compactly only after every step succeeds; any
            ' exception instead returns the original string.
            Return jobj.ToString(Formatting.None)
        Catch ex As Exception
            DebugLog("[ImportToForm] 申报单位特殊处理异常，按正常流程：" & ex.Message)
            Return jsonData
        End Try
    End Function

    ' ---- 【B】表体：在 ImportToTable 的 JSON 解析完成后扩展，先去详情页二次读 agentName 确认再改 ----
    ' 逐行改写表体行（首个对象行不是表体行则不碰）
    Private Sub SwAgentSpecialProcessBody(root As JToken)
        ' A non-array root is wrapped in a one-element array so both shapes share the loops below.
        ' Rows are edited in place, so the changes land in the caller's token tree and nothing is
        ' returned.
        Try
            Dim arr As IEnumerable(Of JToken)
            If root.Type = JTokenType.Array Then
                arr = DirectCast(root, JArray)
            Else
                arr = New JToken() {root}
            End If
            ' 行级判定：取首个对象行判定是否表体行
            Dim sampleRow As JObject = Nothing
            ' Only the first JObject is tested. If it fails the body-row check, the whole
            ' collection is left alone, even when later rows would pass.
            For Each item In arr
                Dim jrow As JObject = TryCast(item, JObject)
                If jrow IsNot Nothing Then
                    sampleRow = jrow
                    Exit For
                End If
            Next
            If sampleRow Is Nothing OrElse Not SwAgentSpecialIsBodyRow(sampleRow) Then Return
            ' 二次确认：去详情页重读 agentName
            ' 递归爬全部 iframe（含嵌套）搜 #agentName，优先读详情页真值
            Dim scanRead As String = "(function(){try{var startDoc;try{startDoc=window.top.document;}catch(e){startDoc=document;}" & _
                "function scan(root,depth){try{" & _
                "var e=root.querySelector('#agentName');if(e){var v=(e.value!==undefined&&e.value!==null)?e.value:(e.textContent||'');if((''+v).trim())return ''+v;}" & _
                "var fs=root.querySelectorAll('iframe');for(var i=0;i<fs.length;i++){if(depth<3&&fs[i].contentDocument){var r=scan(fs[i].contentDocument,depth+1);if(r)return r;}}" & _
                "}catch(e){}return '';}" & _
                "return (scan(startDoc,0)||'').trim();" & _
                "}catch(e){return '';}})()"
            ' The script starts at window.top and falls back to the current document when top
            ' access throws. It descends nested iframes to depth 3, skipping frames without a
            ' reachable contentDocument, and returns the first non-blank #agentName value or text.
            ' The If below guards against a Nothing result.
            Dim sAN As String = ExecuteScript(scanRead, Nothing, 15000, False)
            sAN = If(sAN, "").Trim()
            ' 详情页读不到则按正常流程，不改表体
            If sAN = "" Then
                DebugLog("[ImportToTable] 申报单位特殊处理：详情页读不到 agentName，按正常流程")
                Return
            End If
            ' Unlike the header path, this decision uses only the value read from the page, never
            ' an agentName carried in the row JSON.
            If Not SwAgentSpecialMatch(sAN) Then
                DebugLog("[ImportToTable] 申报单位特殊处理：agentName 不在名单，按正常流程")
                Return
            End If
            DebugLog("[ImportToTable] 申报单位特殊处理：命中名单（" & sAN & "），逐行改写表体栏目")
            ' Every object row is rewritten, including rows the body-row check would reject; items
            ' that are not objects are skipped.
            For Each item In arr
                Dim jrow As JObject = TryCast(item, JObject)
                If jrow Is Nothing Then Continue For
                ' 目的地：青浦(310118)（顺序：name 先 code 后）
                jrow("districtCodeName") = "青浦"
                jrow("districtCode") = "31209"
                jrow("ciqDestCodeName") = "上海市青浦区"
                jrow("ciqDestCode") = "310118"
                ' 征免/用途/商品属性 三者一起预填
                jrow("dutyModeName") = "照章征税"
                jrow("dutyMode") = "1"
                jrow("purposeName") = "食用"
                jrow("purpose") = "12"
                jrow("goodsAttrName") = "正常"
                jrow("goodsAttr") = "19"
            Next
        Catch ex As Exception
            DebugLog("[ImportToTable] 申报单位特殊处理异常，按正常流程：" & ex.Message)
        End Try
    End Sub

    ' 表头日期字段归一化：写列前调用。
    ' 把形如 "2026-04-30 00:00:00" 的日期值归一成 "20260430"（页面控件实际存储的真值形态）。
    ' 附带产物：_lastImportDateFieldsJson（本次导入的日期字段名单 JSON），供重导时覆盖上一轮导入的旧值。
    Private Function SwNormalizeHeaderDateFields(jsonData As String) As String
        Try
            If String.IsNullOrEmpty(jsonData) OrElse jsonData = "{}" Then Return jsonData
            Dim jobj = TryCast(JToken.Parse(jsonData), JObject)
            If jobj Is Nothing Then Return jsonData
            Dim writtenNames As New List(Of String)
            Dim changed As Boolean = False
            For Each prop As JProperty In jobj.Properties()
                ' Null-valued fields are skipped entirely, so they are neither normalized nor
                ' recorded in writtenNames.
                If prop.Value Is Nothing OrElse prop.Value.Type = JTokenType.Null Then Continue For
                Dim fname As String = prop.Name
                If Not IsDateLikeField(fname) Then Continue For
                ' 命中日期类字段：记录"本次会导入"的名单 + 值归一化
                writtenNames.Add(fname)
                Dim sv As String = Convert.ToString(prop.Value)
                Dim norm As String = sv
                ' Any 8-character numeric string is kept as is, including one with a decimal point
                ' that IsNumeric accepts. Anything else goes through CDate with the current
                ' culture, so text shaped like yyyy-MM-dd HH:mm:ss collapses to yyyyMMdd, and
                ' unparseable text stays unchanged.
                If sv.Length = 8 AndAlso IsNumeric(sv) Then
                    norm = sv
                Else
                    Try
                        norm = CDate(sv).ToString("yyyyMMdd")
                    Catch
                        norm = sv ' 不可解析则原样不动
                    End Try
                End If
                ' A property is replaced only when its text actually changed, so an 8-digit
                ' numeric token keeps its original JSON type.
                If norm <> sv Then
                    prop.Value = CType(norm, JToken)
                    changed = True
                End If
            Next
            ' 附带产物：导入的日期字段名单 JSON
            _lastImportDateFieldsJson = JsonConvert.SerializeObject(writtenNames)
            If changed Then
                DebugLog("[ImportToForm] 日期类字段值已归一化为 8 位（页面控件真值形态）")
            End If
            Return jobj.ToString(Formatting.None)
        Catch ex As Exception
            ' 归一化失败不影响原导入主链
            DebugLog("[ImportToForm] 日期归一化异常，按原数据继续：" & ex.Message)
            Return jsonData
        End Try
    End Function

    ' ⭐ 公开方法：日期控件多策略赋值诊断（依次尝试并回读，返回诊断文本）
    ' A: jQuery val + change
    ' G: 日历面板翻月 + 点日期格
    ' E: 原型层赋 8 位 + 点确认钮
    ' D: 失焦后回读 + 控件 class
    ' 最后附控件完整情报
    Public Function SwSetDateControl(selector As String, value As String) As String Implements ICDPWebSocket.SwSetDateControl
        ' The four strategies run in a fixed order on the same control. Each later strategy acts
        ' on whatever value the earlier ones left, so every read-back shows the cumulative state
        ' rather than the effect of one strategy alone.
        Dim sb As New StringBuilder
        Try
            ' Establishes a connection to the current target when none exists, because every step
            ' below goes through ExecuteScript.
            If Not IsConnected("") Then ConnectCurrent(False)

            ' --- 日期 normalize ---
            Dim norm As String = SwNormalizeDateValue("iEDate", value)
            sb.AppendLine($"[值] 原值={value}  归一={norm}")

            ' JSON-encoding the selector yields a quoted, escaped JavaScript string literal, so
            ' selectors containing quotes embed correctly in the scripts below.
            Dim jSel As String = JsonConvert.ToString(selector)

            ' 读真值（返回控件实际值）
            Dim readVal As String = "(function(){var el=document.querySelector(" & jSel & ");if(!el)return '__NOEL__';" & _
                                    "return el.value!==undefined?el.value:(el.textContent||'');})()"

            ' readFromA holds the read-back for every strategy, not only strategy A, and is
            ' overwritten at each step.
            Dim readFromA As String = ""

            ' 强制隐藏日历面板
            Dim hideLaydate As String = "(function(){var bx=document.getElementById('laydate_box');if(bx)bx.style.display='none';return 'ok';})()"

            ' 查时分秒警告文本（作为面板状态指标）
            Dim laydateTimeErr As String = "(function(){var t=document.getElementById('laydate_time');if(!t)return 0;" & _
                                           "return (t.offsetParent!==null&&t.textContent.indexOf('不符合')>=0)?1:0;})()"

            ' 探测日历面板是否可见
            Dim laydateVisible As String = "(function(){var bx=document.getElementById('laydate_box');" & _
                                           "return bx?(bx.style.display!=='none'?1:0):0;})()"

            ' 去掉只读并聚焦控件
            Dim focusInput As String = "(function(){try{var el=document.querySelector(" & jSel & ");if(!el)return 'NOEL';" & _
                                       "el.removeAttribute('readonly');el.focus();return 'ok';}catch(e){return 'ERR:'+e.message;}})()"

            ' ============================================================
            ' 【策略A】jQuery.val() + trigger('change')
            ' ============================================================
            Dim cmdA As String = "(function(){try{var el=$(" & jSel & ");if(!el.length)return 'NOEL';el.val(" & _
                                 JsonConvert.ToString(norm) & ").trigger('change');return 'ok';}catch(e){return 'ERR:'+e.message;}})()"

            ' The fixed sleeps around each script give page handlers and the calendar panel time
            ' to react before the next read or click.
            Threading.Thread.Sleep(300)
            Dim r1 As String = ExecuteScript(cmdA, Nothing, 15000, False)
            Threading.Thread.Sleep(400)
            readFromA = ExecuteScript(readVal, Nothing, 15000, False)
            sb.AppendLine($"[策略A jQuery.val+change] 执行={r1}  读回={readFromA}")

            ' 隐藏日历面板
            ExecuteScript(hideLaydate, Nothing, 15000, False)
            Threading.Thread.Sleep(200)

            ' ============================================================
            ' 【策略G】日历面板点日期格
            '      1) 聚焦控件弹出面板
            '      2) 读 #laydate_y / #laydate_m 当前显示年月
            '      3) 若不一致则点 #laydate_MM a.laydate_chnext / chprev 导航
            '      4) 点目标日期 td：#laydate_table td[y][m][d]
            ' ============================================================
            ' 按 8 位解析年月日（允许 "20260323" "2026-03-23" 形态）
            Dim ymDigit As String = value
            ' The raw value is used when it is already 8 digits. Otherwise norm with dashes
            ' stripped is used, which passes the next check only if normalization produced a
            ' yyyy-MM-dd or yyyyMMdd form.
            If ymDigit.Length <> 8 OrElse Not IsNumeric(ymDigit) Then
                ymDigit = norm.Replace("-", "")
            End If

            If ymDigit.Length = 8 AndAlso IsNumeric(ymDigit) Then
                Dim yyyy As String = ymDigit.Substring(0, 4)
                Dim mm As String = ymDigit.Substring(4, 2)
                Dim dd As String = ymDigit.Substring(6, 2)
                ' Integer forms drive the month arithmetic, while the zero-padded text in mm and
                ' dd is reused in the cell selector.
                Dim pMon As Integer = CInt(mm)
                Dim pDay As Integer = CInt(dd)

                ' 先隐藏面板，再聚焦控件弹出面板，然后探面板状态
                ExecuteScript(hideLaydate, Nothing, 15000, False)
                Threading.Thread.Sleep(200)
                ExecuteScript(focusInput, Nothing, 15000, False)
                Threading.Thread.Sleep(400)
                Dim o As String = ExecuteScript(laydateVisible, Nothing, 15000, False)

                ' 读当前年月（供诊断 + 判按钮翻几个月）
                Dim readYm As String = "(function(){try{var cy=document.getElementById('laydate_y'),cm=document.getElementById('laydate_m');if(!cy||!cm)return JSON.stringify({y:0,m:0});return JSON.stringify({y:parseInt(cy.value)||0,m:parseInt(cm.value)||0});}catch(e){return JSON.stringify({y:0,m:0});}})()"
                ' If the year or month inputs are missing or unparsable, pyear stays 0, which
                ' later skips both navigation and the cell click.
                Dim pjson As String = ExecuteScript(readYm, Nothing, 15000, False)
                Dim pyear As Integer = 0, pmonth As Integer = 0
                Try
                    If pjson IsNot Nothing AndAlso pjson.StartsWith("{") Then
                        Dim pjo As JObject = JObject.Parse(pjson)
                        pyear = CType(pjo("y"), Integer)
                        pmonth = CType(pjo("m"), Integer)
                    End If
                Catch
                End Try
                sb.AppendLine($"[面板] 可见={o}  当前年月={pyear}-{pmonth.ToString("00")}  目标={yyyy}-{mm}")

                ' 翻月（按目标相对当前月的差量，用 next/prev 按钮）
                If o = "1" AndAlso pyear > 0 Then
                    ' Months are counted as year*12 + month. A target one year and two months
                    ' after the shown month gives 14, meaning fourteen clicks on the next arrow; a
                    ' negative difference clicks the previous arrow instead.
                    Dim ym As Integer = CInt(yyyy) * 12 + pMon - (pyear * 12 + pmonth)
                    If ym <> 0 Then
                        Dim sel As String = If(ym > 0, "#laydate_MM a.laydate_chnext", "#laydate_MM a.laydate_chprev")
                        Dim codeNav As String = "(function(){var a=document.querySelector(" & JsonConvert.ToString(sel) & ");if(!a)return 'NOARROW';a.click();return 'ok';})()"
                        Dim navRes As String = "ok"
                        ' navRes keeps only the last click's result, so a missing arrow shows up
                        ' in the log only if it was missing on the final click.
                        For i As Integer = 1 To Math.Abs(ym)
                            navRes = ExecuteScript(codeNav, Nothing, 15000, False)
                            Threading.Thread.Sleep(150)
                        Next
                        sb.AppendLine($"[月导航] 差={ym} 月  箭头={navRes}")
                    End If

                    ' 点目标日期单元格：td 的选择器是 y/m/d 小写属性
                    Dim codeCell As String = "(function(){try{var td=document.querySelector('#laydate_table td[y=""" & yyyy & """][m=""" & mm & """][d=""" & dd & """]');if(!td)return 'NOCELL';td.click();return 'ok';}catch(e){return 'ERR:'+e.message;}})()"
                    Threading.Thread.Sleep(200)
                    ' The selector compares the y, m and d attributes against the padded text, for
                    ' example m="03", so the target cell must carry attributes in that same form.
                    Dim rC As String = ExecuteScript(codeCell, Nothing, 15000, False)
                    Threading.Thread.Sleep(500)
                    readFromA = ExecuteScript(readVal, Nothing, 15000, False)
                    ' The check reports 1 only when the time element is rendered and its text
                    ' contains the warning phrase; otherwise it reports 0.
                    Dim errC As String = ExecuteScript(laydateTimeErr, Nothing, 15000, False)
                    sb.AppendLine($"[策略G 点日历格 {yyyy}-{mm}-{dd}] 执行={rC}  读回={readFromA}  面板报错={errC}")
                    ExecuteScript(hideLaydate, Nothing, 15000, False)
                    Threading.Thread.Sleep(200)
                End If
            Else
                sb.AppendLine("[策略G] 日期拆解失败（非 8 位/非 yyyy-MM-dd），跳过")
            End If

            ' ============================================================
            ' 【策略E】原型层赋 8 位 + 聚焦 + 点 laydate_ok 确认钮
            ' ============================================================
            ' 赋 8 位（绕框架的 value 拦截）
            Dim cmdD_val As String = "(function(){try{var el=document.querySelector(" & jSel & ");if(!el)return 'NOEL';" & _
                                     "var dsc=Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype,'value');" & _
                                     "dsc.set.call(el," & JsonConvert.ToString(ymDigit) & ");" & _
                                     "el.dispatchEvent(new Event('input',{bubbles:true}));return 'ok';}catch(e){return 'ERR:'+e.message;}})()"
            ' 点 laydate_ok 按钮
            Dim cmdD_ok As String = "(function(){var ok=document.getElementById('laydate_ok');if(!ok)return 'NOOK';ok.click();return 'ok';})()"

            Threading.Thread.Sleep(200)
            ' Writing through the HTMLInputElement prototype setter bypasses any value property
            ' defined on the element itself. The bubbling input event then lets listeners see the
            ' change.
            ExecuteScript(cmdD_val, Nothing, 15000, False)
            Threading.Thread.Sleep(200)
            ExecuteScript(focusInput, Nothing, 15000, False)
            Threading.Thread.Sleep(400)
            ' Refocusing first is meant to reopen the panel so that its confirm button is present
            ' to click.
            Dim okRes As String = ExecuteScript(cmdD_ok, Nothing, 15000, False)
            Threading.Thread.Sleep(500)
            readFromA = ExecuteScript(readVal, Nothing, 15000, False)
            Dim errD As String = ExecuteScript(laydateTimeErr, Nothing, 15000, False)
            sb.AppendLine($"[策略E 赋8位+确认钮] 确认={okRes}  读回={readFromA}  面板报错={errD}")

            ' ============================================================
            ' 【策略D】失焦后回读
            ' ============================================================
            Dim cmdF_blur As String = "(function(){try{var el=document.querySelector(" & jSel & ");if(!el)return 'NOEL';" & _
                                      "el.blur();document.body.focus();return 'ok';}catch(e){return 'ERR:'+e.message;}})()"

            ' 触发失焦
            Threading.Thread.Sleep(200)
            ' Blurring the control and focusing the body lets blur handlers run before the value
            ' is read back.
            ExecuteScript(cmdF_blur, Nothing, 15000, False)
            Threading.Thread.Sleep(400)
            readFromA = ExecuteScript(readVal, Nothing, 15000, False)

            ' 探控件 class
            Dim readClass As String = "(function(){var el=document.querySelector(" & jSel & ");return el?String(el.className||''):'';})()"
            Dim clz As String = ExecuteScript(readClass, Nothing, 15000, False)
            sb.AppendLine($"[策略D 失焦后回读] 读回={readFromA}  class={clz}")
            ' 控件完整属性 + 日期相关隐藏域
            Dim meta As String = "(function(){try{var el=document.querySelector(" & jSel & ");if(!el)return '{}';" & _
                                 "var o={id:el.id,name:el.getAttribute('name'),readonly:el.readOnly,v:el.value};" & _
                                 "var hid=document.querySelectorAll('input[type=hidden]');var hlist='';" & _
                                 "for(var i=0;i<hid.length&&i<8;i++){var n=hid[i].getAttribute('name')||hid[i].id;" & _
                                 "if((n+'').toLowerCase().indexOf('date')>=0||hid[i].value)hlist+=n+'='+String(hid[i].value).slice(0,20)+'|';}" & _
                                 "o.hid=hlist.slice(0,300);return JSON.stringify(o);}catch(e){return '{}ERR:'+e.message;}})()"
            ' Collects id, name, readonly state and value, then scans the first eight hidden
            ' inputs and lists those whose name mentions date or that hold any value. Each listed
            ' value is cut to 20 characters and the whole list to 300.
            Dim mr As String = ExecuteScript(meta, Nothing, 15000, False)
            sb.AppendLine($"[元素情报] {mr}")

            Return sb.ToString()

        Catch ex As Exception
            ' The exception message is appended instead of being rethrown, so callers still
            ' receive the diagnostic lines gathered before the failure.
            sb.AppendLine($"[异常] {ex.Message}")
            Return sb.ToString()
        End Try
    End Function
End Class
End Namespace
