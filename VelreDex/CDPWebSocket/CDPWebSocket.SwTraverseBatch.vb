' Runs a batch export over a browser query page. For each ticket it fills the query form, runs the
' query, and then either captures the result list (list/page) or opens a detail view and extracts
' one record (dec/invt). swTraverseBatch keeps all batch state in locals and calls the class's
' helpers in a fixed order per ticket: return to the list, apply an optional condition set, fill
' the form, query, extract, then optionally write a JSON file, fill Excel and add to the summary
' totals. Tickets that fail in round one are replayed once in round two. The returned dictionary
' merges counts, per-ticket results and the fill/JSON outcomes.
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Drawing.Imaging
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Windows.Forms

Imports MySql.Data.MySqlClient
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Runtime.InteropServices.ComTypes

Imports System.Text.Encoding
Imports System.Management


Namespace CDPWebSocket

Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

#Region "碎网-表单遍历批量提取"



    ''' <summary>
    ''' 批量遍历：逐票填写查询条件并查询，按 detailAction（list/page/dec/invt）提取列表或详情；
    ''' 可选按条件组逐组尝试、实时填入 Excel、每票导出 JSON；一轮失败的票进入二轮重导。
    ''' </summary>
    ''' <returns>汇总结果：状态、成功/失败计数与清单、每票结果、合计值等。</returns>
    Public Function swTraverseBatch( _
    Optional ByVal queryDataList As Object = Nothing, _
    Optional ByVal detailAction As String = "list", _
    Optional ByVal appName As String = "", _
    Optional ByVal clickCol As Object = Nothing, _
    Optional ByVal waitSel As String = Nothing, _
    Optional ByVal detailWaitSeconds As Integer = 40, Optional ByVal cleanupEveryN As Integer = 3, _
    Optional ByVal intervalMs As Integer = 0, Optional ByVal healthCheckEveryN As Integer = 10, _
    Optional ByVal condSets As Object = Nothing, _
    Optional ByVal fillSheet As String = "", _
    Optional ByVal autoSaveEveryN As Integer = 0, _
    Optional ByVal jsonDir As String = "") As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swTraverseBatch
        ' returnData is the only output. ticketResults gets one dictionary per ticket per round it
        ' ran in, so a ticket replayed in round two appears twice. round2List keeps the original
        ' query dictionaries of round-one failures so they can be replayed unchanged.
        Dim returnData As New DictionaryCOM.DictionaryCOM
        Dim ticketResults As New ListCOM.ListCOM()
        Dim listResults As New ListCOM.ListCOM()
        Dim listAllJsonList As New ListCOM.ListCOM()
        Dim failList As New ListCOM.ListCOM()
        Dim round1FailList As New ListCOM.ListCOM()
        Dim round2List As New List(Of Dictionary(Of String, String))
        Try
            ' COM callers pass System.Reflection.Missing for omitted optional arguments, so these
            ' are turned into Nothing before the Nothing checks further down.
            If TypeOf queryDataList Is System.Reflection.Missing Then queryDataList = Nothing
            If TypeOf condSets Is System.Reflection.Missing Then condSets = Nothing
            If TypeOf clickCol Is System.Reflection.Missing Then clickCol = Nothing
            ' Without a connection the batch returns at once, before any page is touched.
            If IsConnectedTrue("") = False Then
                returnData.Add("status", "error: 未连接", False)
                Return returnData
            End If
            ' Trimming and lower-casing lets " DEC " select the same mode as "dec"; a Nothing
            ' action becomes the empty string instead of throwing.
            Dim normalizedAction As String = If(detailAction, "").Trim().ToLower()
            Dim infoNullable As SwModeInfo? = SwModeTable(normalizedAction)
            If infoNullable Is Nothing Then
                DebugLog($"[swTraverseBatch] 未知detailAction: {detailAction}（可用: list/page/dec/invt…）")
                returnData.Add("status", "error: 未知detailAction: " & detailAction, False)
                Return returnData
            End If
            Dim info As SwModeInfo = infoNullable.Value
            ' Only modes flagged NeedsApp check the license; a failed check returns before any
            ' page action.
            If info.NeedsApp Then
                If Not mApi.CheckLicenseFast(appName, 0, 0, False, True) Then
                    returnData.Add("status", "error:授权验证未通过（appName=" & appName & "，整批已终止，未操作页面；本功能需授权使用，请联系软件提供方获取授权）", False)
                    Return returnData
                End If
            End If
            ' Caller arguments override the mode defaults only when they are not Nothing, so an
            ' empty waitSel still replaces the default selector.
            Dim effWaitSel As String = info.WaitSel
            If waitSel IsNot Nothing Then effWaitSel = waitSel
            Dim effClickCol As Object = info.ClickCol
            If clickCol IsNot Nothing Then effClickCol = clickCol
            Dim pageHasClick As Boolean = (info.ClickCol <> "")
            Dim queryDataItems As List(Of Dictionary(Of String, String)) = SwTraverseNormalizeQueryData(queryDataList)
            Dim noListUsed As Boolean = False
            ' The same input is also parsed as a simple number list for the mode; that result
            ' replaces the normalized items only when the parser sets noListUsed and yields at
            ' least one item.
            Dim noListItems As List(Of Dictionary(Of String, String)) = SwTraverseParseNoList(queryDataList, info.Action, noListUsed)
            If noListUsed AndAlso noListItems.Count > 0 Then
                queryDataItems = noListItems
                DebugLog($"[swTraverseBatch] 简化编号模式命中：共{noListItems.Count}票，首票 {SwTraverseItemKey(noListItems(0), 1)}")
            End If
            ' lastCondSet remembers the condition set last written into the form, across tickets,
            ' so the next fill can clear it first.
            Dim condSetList As List(Of Dictionary(Of String, String)) = SwCondSetsNormalize(condSets)
            Dim lastCondSet As Dictionary(Of String, String) = Nothing
            ' An empty input still runs one ticket with an empty query, so the query runs with
            ' whatever the form and condition sets hold.
            If queryDataItems.Count = 0 Then queryDataItems.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
            Dim total As Integer = queryDataItems.Count
            ' invt and dec first check whether the visible iframe already shows the expected query
            ' page and only go through the sidebar entry when it does not. Any exception from the
            ' frame probe counts as not ready.
            If info.Action = "invt" Then
                Dim invtPageReady As Boolean = False
                Try
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    invtPageReady = FE("#queryForm,#queryTable,#btn-invt-view", "", 0, 1, 2, "", 0.0F, 0, "and或or", "", "") IsNot Nothing
                Catch
                End Try
                If Not invtPageReady Then
                    If Not swSidebarTabClick("保税核注清单查询", 1, True, 15.0F, "") Then
                        DebugLog("[swTraverseBatch] 无法进入保税核注清单查询页面")
                        returnData.Add("status", "error: 无法进入保税核注清单查询页面", False)
                        Return returnData
                    End If
                End If
            End If
            If info.Action = "dec" Then
                Dim decPageReady As Boolean = False
                Try
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    decPageReady = FE("#cusBasicQuery,#cusAdvancedQuery", "", 0, 1, 2, "", 0.0F, 0, "and或or", "", "") IsNot Nothing
                Catch
                End Try
                If Not decPageReady Then
                    If Not swSidebarTabClick("报关数据查询", 1, True, 15.0F, "") Then
                        DebugLog("[swTraverseBatch] 无法进入报关数据查询页面")
                        returnData.Add("status", "error: 无法进入报关数据查询页面", False)
                        Return returnData
                    End If
                End If
                ' A failed switch to the basic query form is only logged; the batch continues.
                If Not swFormUse("基本查询", 15.0F, "") Then DebugLog("[swTraverseBatch] 切换基本查询未确认（每票由进详情路径自行兜底）")
            End If
            Dim doFill As Boolean = False
            Dim fillBatch As Boolean = False
            Dim fillBatchSize As Integer = 0
            ' These are the default fill targets. SwTraverseParseFillSheet may replace them and
            ' sets doFill, fillBatch and fillBatchSize through its ByRef parameters.
            Dim fillSheets As String() = {"表头数据!a@down+1", "表体数据!a@down+1", "合并导出数据!a@down+1"}
            Dim fillNote As String = SwTraverseParseFillSheet(fillSheet, doFill, fillBatch, fillSheets, fillBatchSize)
            ' A mode without FillKeys has nothing to write as a table, so filling is turned off
            ' and the note explains why in the result.
            If doFill AndAlso info.FillKeys.Length = 0 Then
                doFill = False : fillBatch = False
                fillNote = "detailAction=" & detailAction & " 模式无二维填表数据，fillSheet 未生效"
                DebugLog("[swTraverseBatch] " & fillNote)
            End If
            Dim fillWrittenCount As Integer = 0
            Dim unsavedCount As Integer = 0
            Dim fillFailList As New ListCOM.ListCOM()
            Dim batchFillDecs As New List(Of DictionaryCOM.DictionaryCOM)
            Dim batchFillKeys As New List(Of String)
            Dim ticketMap As New Dictionary(Of String, DictionaryCOM.DictionaryCOM)
            Dim jsonSavedCount As Integer = 0
            Dim jsonFailList As New List(Of String)
            Dim excelHelperId As ExcelHelper.ExcelHelper = Nothing
            ' The ExcelHelper exists only when filling. The receiving workbook is prepared up
            ' front only when the targets are still exactly the three defaults; failures here are
            ' logged and left to the fill step.
            If doFill Then
                excelHelperId = New ExcelHelper.ExcelHelper()
                Dim fillSheetsPreMatched As Boolean = (fillSheets.Length = 3 AndAlso fillSheets(0) = "表头数据!a@down+1" AndAlso fillSheets(1) = "表体数据!a@down+1" AndAlso fillSheets(2) = "合并导出数据!a@down+1")
                If fillSheetsPreMatched Then
                    Try
                        Dim preWb = excelHelperId.EnsureDeclarationWorkbook("excel", If(info.Action = "invt", "核注清单", "报关单"), False)
                        DebugLog("[swTraverseBatch] 前置保簿: " & If(preWb IsNot Nothing, "接收工作簿已就绪", "未找到（填表时报错兜底）"))
                    Catch ex As Exception
                        DebugLog("[swTraverseBatch] 前置保簿异常(继续): " & ex.Message)
                    End Try
                End If
            End If
            ' The current top-bar tab label is read only for modes whose default has a click
            ' column, and is passed to every return-to-list call.
            Dim listTabLabel As String = ""
            If pageHasClick Then
                Try
                    Dim curTab = swTopbarTabCurrent(0, "")
                    If curTab IsNot Nothing Then listTabLabel = System.Convert.ToString(curTab)
                Catch
                End Try
            End If
            ' Pacing applies only from 5 tickets up. Example: total 4 gives 0 ms; total 5 with
            ' intervalMs 0 gives 2000 ms; total 6 gives 7000 ms; any positive intervalMs wins once
            ' total is at least 5.
            Dim effIntervalMs As Integer = 0
            If total >= 5 Then
                effIntervalMs = If(intervalMs > 0, intervalMs, If(total > 5, 7000, 2000))
            End If
            ' The menu name in the banner is captured once, before the loop, and passed to each
            ' health check as the page it should still be on.
            Dim hcExpectedMenu As String = ""
            If healthCheckEveryN > 0 Then
                Try
                    Dim hcEntry As DictionaryCOM.DictionaryCOM = TryCast(swBannerInfo(0, ""), DictionaryCOM.DictionaryCOM)
                    If hcEntry IsNot Nothing Then hcExpectedMenu = System.Convert.ToString(hcEntry("menuName"))
                Catch
                End Try
            End If
            Dim success As Integer = 0
            Dim failCount As Integer = 0
            Dim round2Count As Integer = 0
            Dim round1Success As Integer = 0
            Dim round2Success As Integer = 0
            Dim written As New List(Of String)()
            Dim stoppedReason As String = ""
            ' _swr1Done keeps counting through round two, so sequence numbers, health-check and
            ' cleanup cadence continue rather than restart.
            Dim _swr1List As List(Of Dictionary(Of String, String)) = queryDataItems
            Dim _swr1Total As Integer = total
            Dim _swr1Done As Integer = 0
            Dim _swt As New Stopwatch()
            ' Totals and the sequence counters change only after successful extractions in modes
            ' with AccumulateSummary; nextSeq_sw starts at 1 and is reported as the next total
            ' sequence number.
            Dim totalQty_sw As Double = 0
            Dim totalWeight_sw As Double = 0
            Dim totalAmount_sw As Double = 0
            Dim nextSeq_sw As Integer = 1
            Dim accumSeq_sw As Integer = 0
            ' Round one walks the input list; round two walks round2List and runs only if
            ' something failed in round one and no stop reason was set.
            For _swr As Integer = 1 To 2
                If stoppedReason <> "" Then Exit For
                Dim _swList As List(Of Dictionary(Of String, String)) = _swr1List
                Dim _swTotal As Integer = _swr1Total
                ' Example: 10 tickets with 3 round-one failures give round-two labels "[R2 11/13]"
                ' through "[R2 13/13]", since the total becomes 10 + 3 and the counter continues
                ' at 11.
                If _swr = 2 Then
                    If round2List.Count = 0 Then Exit For
                    _swList = round2List
                    round2Count = round2List.Count
                    _swTotal = _swr1Total + round2Count
                    DebugLog($"[swTraverseBatch] 进入二轮重导，共 {round2Count} 条")
                End If
                For _swIdx As Integer = 0 To _swList.Count - 1
                    If stoppedReason <> "" Then Exit For
                    _swr1Done += 1
                    _swt.Reset() : _swt.Start()
                    Dim queryData As Dictionary(Of String, String) = _swList(_swIdx)
                    Dim sw_ikey As String = SwTraverseItemKey(queryData, _swr1Done)
                    ' _pubInfo carries the round, position and key of the current ticket, and
                    ' later also the condition set being tried.
                    _pubInfo = "[R" & _swr & " " & _swr1Done & "/" & _swTotal & "] " & sw_ikey
                    Dim ticketResult As New DictionaryCOM.DictionaryCOM()
                    Dim itemErr As String = ""
                    Try
                        ' The health check runs on every Nth ticket counted over both rounds, e.g.
                        ' N=10 checks tickets 10 and 20. If it does not recover, the ticket counts
                        ' as failed, stoppedReason is set and Exit For leaves the ticket loop;
                        ' round two is then skipped, even for a ticket just queued in round2List.
                        If healthCheckEveryN > 0 AndAlso _swr1Done Mod healthCheckEveryN = 0 Then
                            Try
                                If Not EnsurePageHealth("1", False, hcExpectedMenu, True, 1, "88888888", False) Then
                                    stoppedReason = "unhealthy:" & PubInfo()
                                    failCount += 1
                                    If _swr = 1 Then
                                        round1FailList.Add(sw_ikey) : round2List.Add(queryData)
                                    Else
                                        failList.Add(sw_ikey)
                                    End If
                                    DebugLog("[swTraverseBatch] 健康检查未恢复，停止遍历: " & stoppedReason)
                                    Exit For
                                End If
                            Catch _hce As Exception
                                DebugLog("[swTraverseBatch] 健康检查异常(继续本条): " & _hce.Message)
                            End Try
                        End If
                        ' The first ticket of round one starts from the page as found; every later
                        ' ticket, and every ticket in round two, first returns to the query list.
                        If _swr1Done > 1 OrElse _swr = 2 Then SwTraverseBackToQueryList(listTabLabel)
                        ' With no condition sets the inner loop still runs once without touching
                        ' condition fields. With sets, each set is tried in order until one
                        ' attempt ends with no error.
                        Dim sets_sw1 As Integer = Math.Max(1, condSetList.Count)
                        Dim curOk As Boolean = False
                        Dim curListJson As String = ""
                        Dim curAllJson As String = ""
                        Dim curDec As DictionaryCOM.DictionaryCOM = Nothing
                        Dim sw_prevEntered As Boolean = False
                        For _ci As Integer = 0 To sets_sw1 - 1
                            If curOk Then Exit For
                            itemErr = ""
                            ' A retry with the next condition set returns to the list only when
                            ' the previous attempt actually opened a detail view.
                            If _ci > 0 AndAlso sw_prevEntered Then SwTraverseBackToQueryList(listTabLabel) : sw_prevEntered = False
                            If condSetList.Count > 0 Then
                                Dim cs2 As Dictionary(Of String, String) = condSetList(_ci)
                                ' The previous set's fields are cleared before the new set is
                                ' filled, so conditions from an earlier attempt or ticket do not
                                ' add up. A set that is only partly confirmed is logged and still
                                ' queried.
                                If lastCondSet IsNot Nothing Then SwCondSetClear(lastCondSet)
                                If cs2 IsNot Nothing AndAlso cs2.Count > 0 Then If Not SwCondSetFill(cs2) Then DebugLog($"[swTraverseBatch] R{_swr} 第{_swr1Done}条 条件组{_ci + 1}部分字段未确认")
                                lastCondSet = cs2
                                If _ci > 0 Then _pubInfo = "[R" & _swr & " " & _swr1Done & "/" & _swTotal & "] " & sw_ikey & " 条件组" & (_ci + 1) & "/" & sets_sw1
                            End If
                            ' A failure in form filling or in the query sets itemErr, which skips
                            ' extraction and moves on to the next condition set.
                            If Not SwTraverseFillForm(queryData) Then itemErr = "表单填充未完全成功"
                            If itemErr = "" Then
                                If Not swFormQuery("查询", True, SW_TRV_TABLE_SEL, SW_TRV_CONT_SEL) Then itemErr = "查询失败或列表未就绪"
                            End If
                            If itemErr = "" Then
                                Select Case info.Action
                                    Case "list", "page"
                                        If info.Action = "page" Then
                                            ' page mode serializes only the table currently shown;
                                            ' list mode walks every page through
                                            ' SubPageIterateAllPages.
                                            curListJson = SerializeTable(SW_TRV_TABLE_SEL, "", "body", "", False, "alldata", 1, 0.0F, "", "", "", "")
                                        Else
                                            Dim ljson As Object = SubPageIterateAllPages(1, 1.0F, 100, SW_TRV_CONT_SEL, SW_TRV_TABLE_SEL, "", True, "")
                                            If ljson IsNot Nothing Then
                                                curAllJson = System.Convert.ToString(ljson)
                                                ' An empty list ("", "[]" or "{}") counts as an
                                                ' error only when there are at least two condition
                                                ' sets, so the next set gets a try. With zero or one
                                                ' set an empty list is a success.
                                                If condSetList.Count > 1 Then
                                                    If curAllJson = "" OrElse curAllJson = "[]" OrElse curAllJson = "{}" Then
                                                        itemErr = "列表为空(该组条件未命中)"
                                                    End If
                                                End If
                                            Else
                                                itemErr = "分页遍历提取失败"
                                            End If
                                        End If
                                    Case "dec", "invt"
                                        ' Before opening a detail view, the first result row is
                                        ' compared with the ticket's own number. dec checks 统一编号
                                        ' and then 报关单号; invt checks 预录入统一编号 and then 清单编号; the
                                        ' first non-empty value is used.
                                        Dim sw_firstRowCheckVal As String = ""
                                        Dim sw_firstRowCheckCol As String = ""
                                        If info.Action = "dec" Then
                                            If queryData.TryGetValue("统一编号", sw_firstRowCheckVal) AndAlso sw_firstRowCheckVal <> "" Then
                                                sw_firstRowCheckCol = "统一编号"
                                            ElseIf queryData.TryGetValue("报关单号", sw_firstRowCheckVal) AndAlso sw_firstRowCheckVal <> "" Then
                                                sw_firstRowCheckCol = "报关单号"
                                            End If
                                        Else
                                            If queryData.TryGetValue("预录入统一编号", sw_firstRowCheckVal) AndAlso sw_firstRowCheckVal <> "" Then
                                                sw_firstRowCheckCol = "预录入统一编号"
                                            ElseIf queryData.TryGetValue("清单编号", sw_firstRowCheckVal) AndAlso sw_firstRowCheckVal <> "" Then
                                                sw_firstRowCheckCol = "清单编号"
                                            End If
                                        End If
                                        If sw_firstRowCheckVal <> "" Then
                                            Dim sw_firstCellText As String = ""
                                            ' If the column cannot be found the check is waived.
                                            ' If reading throws, the cell text is set to the
                                            ' expected value so the check passes. If QueryTable
                                            ' returns Nothing the text stays empty and the ticket
                                            ' is blocked.
                                            Dim sw_rowCheckReady As Boolean = True
                                            Try
                                                Dim sw_rowCheckT As ITableQuery = QueryTable(SW_TRV_TABLE_SEL, SW_TRV_CONT_SEL)
                                                If sw_rowCheckT IsNot Nothing Then
                                                    Dim sw_firstCellEl As IWebElement = sw_rowCheckT.GetCell(1, sw_firstRowCheckCol, False)
                                                    If sw_firstCellEl IsNot Nothing Then
                                                        sw_firstCellText = sw_rowCheckT.GetCellText(1, sw_firstRowCheckCol, False).Trim()
                                                    Else
                                                        sw_rowCheckReady = False
                                                        DebugLog($"[swTraverseBatch] 首行校验列[{sw_firstRowCheckCol}]未定位到（表头命名可能不同，放行不校验）")
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                DebugLog($"[swTraverseBatch] 首行编号校验读取异常（放行保持原行为）: {ex.Message}")
                                                sw_firstCellText = sw_firstRowCheckVal
                                            End Try
                                            ' The match is loose in both directions: for the query
                                            ' value "123", the cell "X123" passes because it
                                            ' contains it, and "12" passes because the query
                                            ' contains it. An empty cell or unrelated text blocks
                                            ' the detail step, so stale results are not exported
                                            ' again.
                                            If sw_rowCheckReady AndAlso (sw_firstCellText = "" OrElse (Not sw_firstCellText.Contains(sw_firstRowCheckVal) AndAlso Not sw_firstRowCheckVal.Contains(sw_firstCellText))) Then
                                                itemErr = "列表首行[" & If(sw_firstCellText = "", "空", sw_firstCellText) & "]与本票[" & sw_firstRowCheckVal & "]不匹配（查询未生效或旧结果残留，跳过进详情防重复导出）"
                                                DebugLog($"[swTraverseBatch] R{_swr} 第{_swr1Done}条 {sw_ikey} {itemErr}")
                                                SwDiagLog("[进详情]", "校验拦截: " & sw_ikey & " → " & itemErr)
                                            End If
                                        End If
                                        ' The detail wait is at least 15 seconds, so a
                                        ' detailWaitSeconds of 10 becomes 15. sw_prevEntered tells
                                        ' the next condition set and the cleanup step that the
                                        ' page has left the list.
                                        If itemErr = "" AndAlso SwTraverseEnterDetailByMode(SW_TRV_TABLE_SEL, SW_TRV_CONT_SEL, effClickCol, effWaitSel, Math.Max(15, detailWaitSeconds), info.Action) Then
                                            sw_prevEntered = True
                                            If info.Action = "dec" Then
                                                curDec = SwTraverseExtractDec(appName)
                                            Else
                                                ' invt extraction gets the next ticket ordinal
                                                ' (accumSeq_sw + 1) and the next item sequence
                                                ' (nextSeq_sw), so numbering carries on from earlier
                                                ' successful tickets.
                                                curDec = SwTraverseExtractInvt(appName, accumSeq_sw + 1, nextSeq_sw)
                                            End If
                                            Dim sw_dst As String = System.Convert.ToString(curDec("status"))
                                            If Not sw_dst.StartsWith("ok") Then itemErr = "提取失败: " & sw_dst
                                            ' A status containing the consignee note key ends the
                                            ' whole batch at once. The return holds only the
                                            ' status, success and fail counts and failList;
                                            ' buffered batch fills, totals and per-ticket results
                                            ' are not written or returned.
                                            If sw_dst.Contains(SW_CONSIGNEE_NOTE_KEY) Then
                                                failCount += 1
                                                failList.Add(sw_ikey)
                                                DebugLog($"[swTraverseBatch] 限收发货人验证熔断整批终止: {sw_dst}")
                                                returnData.Add("status", sw_dst, False)
                                                returnData.Add("successCount", success, False)
                                                returnData.Add("failCount", failCount, False)
                                                returnData.Add("failList", failList, False)
                                                Return returnData
                                            End If
                                        Else
                                            If itemErr = "" Then itemErr = "进入详情失败(两次)"
                                        End If
                                    Case Else
                                        itemErr = "模式[" & info.Action & "]提取分支未实现"
                                End Select
                            End If
                            If itemErr = "" Then curOk = True
                        Next
                        ' List JSON is recorded only for a successful attempt, whereas a detail
                        ' result is attached even when its status was not ok, for diagnosis.
                        If curOk Then
                            If curAllJson <> "" Then ticketResult.Add("listAllJson", curAllJson, False) : listAllJsonList.Add(curAllJson)
                            If curListJson <> "" Then ticketResult.Add("listJson", curListJson, False) : listResults.Add(curListJson)
                        End If
                        If curDec IsNot Nothing Then ticketResult.Add("detailResult", curDec, False)
                        ' JSON files are written only for successful tickets that produced a
                        ' detail result, so list and page modes never write any. Each failure is
                        ' listed as "key → error".
                        If jsonDir.Trim() <> "" Then
                            If curOk AndAlso curDec IsNot Nothing Then
                                Dim swJsonErr As String = SwWriteDecJsonFile(jsonDir.Trim(), sw_ikey, curDec)
                                ticketResult.Add("jsonStatus", If(swJsonErr = "", "ok", "error: " & swJsonErr), False)
                                If swJsonErr = "" Then jsonSavedCount += 1 Else jsonFailList.Add(sw_ikey & " → " & swJsonErr) : DebugLog($"[swTraverseBatch] JSON 落盘失败: {sw_ikey} {swJsonErr}")
                            End If
                        End If
                        If doFill Then
                            If curOk AndAlso curDec IsNot Nothing Then
                                ' In batch mode the extracted records are buffered. When
                                ' fillBatchSize is positive, the buffer is written and saved every
                                ' time it reaches that size; with size 0 everything waits for the
                                ' final flush after both rounds.
                                If fillBatch Then
                                    SwDiagLog("[填表]", "入列缓冲: " & sw_ikey & " (累计" & (batchFillDecs.Count + 1).ToString() & " 票)")
                                    batchFillDecs.Add(curDec)
                                    batchFillKeys.Add(sw_ikey)
                                    If fillBatchSize > 0 AndAlso batchFillDecs.Count >= fillBatchSize Then
                                        Dim batchErrB As String
                                        Try
                                            Dim preWb2 = excelHelperId.EnsureDeclarationWorkbook("excel", If(info.Action = "invt", "核注清单", "报关单"), False)
                                            If preWb2 IsNot Nothing Then DebugLog("[swTraverseBatch] 定票存档前保簿: 接收工作簿已就绪")
                                        Catch
                                        End Try
                                        batchErrB = SwFillSheetBatchGeneric(excelHelperId, batchFillDecs, info.FillKeys, fillSheets, info.SeqMode, info.Action)
                                        If batchErrB = "" Then
                                            fillWrittenCount += batchFillDecs.Count
                                            written.AddRange(batchFillKeys)
                                            SwDiagLog("[填表]", "定票存档: " & batchFillDecs.Count.ToString() & "票已写入（累计" & fillWrittenCount.ToString() & "票）")
                                            Try
                                                If SwFillAutoSaveWorkbook(excelHelperId, fillSheets) Then
                                                    DebugLog($"[swTraverseBatch] 定票存档已保存落盘: {batchFillDecs.Count}票")
                                                Else
                                                    DebugLog($"[swTraverseBatch] WARN: 定票存档保存失败，{batchFillDecs.Count}票未落盘（文件被占用？）")
                                                End If
                                            Catch
                                            End Try
                                        Else
                                            fillFailList.Add("定票存档(" & batchFillDecs.Count.ToString() & "票) → " & batchErrB)
                                            DebugLog($"[swTraverseBatch] 定票存档失败: {batchErrB}")
                                            SwDiagLog("[填表]", "失败: 定票存档(" & batchFillDecs.Count.ToString() & "票) → " & batchErrB)
                                            ' The current ticket is not yet in ticketMap (it is
                                            ' added further down), so it is stored now so that the
                                            ' fill error below can also be attached to it. Only
                                            ' results without a fillStatus are marked.
                                            Try : ticketMap(sw_ikey) = ticketResult : Catch : End Try
                                            For Each kk As String In batchFillKeys
                                                Dim dd As DictionaryCOM.DictionaryCOM = Nothing
                                                If ticketMap.TryGetValue(kk, dd) AndAlso dd IsNot Nothing AndAlso Not dd.Exists("fillStatus") Then
                                                    dd.Add("fillStatus", "error: " & batchErrB, False)
                                                End If
                                            Next
                                        End If
                                        ' The buffer is emptied whether the write succeeded or
                                        ' failed, so failed records are not retried in a later
                                        ' write.
                                        batchFillDecs.Clear() : batchFillKeys.Clear()
                                    End If
                                Else
                                    ' In per-ticket mode each record is written at once and its
                                    ' outcome is stored as fillStatus on that ticket.
                                    SwDiagLog("[填表]", "开始: " & sw_ikey & " (组件=" & If(excelHelperId IsNot Nothing, "就绪", "空") & ")")
                                    Dim fillErr As String = SwTraverseFillSheetGeneric(excelHelperId, curDec, info.FillKeys, fillSheets, info.SeqMode, info.Action)
                                    ticketResult.Add("fillStatus", If(fillErr = "", "ok", "error: " & fillErr), False)
                                    If fillErr = "" Then
                                        fillWrittenCount += 1
                                        written.Add(sw_ikey)
                                        ' unsavedCount counts written but unsaved tickets.
                                        ' Example: autoSaveEveryN 5 saves after the 5th write; if
                                        ' that save fails the count keeps rising and the save is
                                        ' tried again after each following write until one works.
                                        If autoSaveEveryN > 0 Then
                                            unsavedCount += 1
                                            If unsavedCount >= autoSaveEveryN Then
                                                If SwFillAutoSaveWorkbook(excelHelperId, fillSheets) Then
                                                    DebugLog($"[swTraverseBatch] 自动保存（每{autoSaveEveryN}票，累计{fillWrittenCount}票）")
                                                    unsavedCount = 0
                                                Else
                                                    DebugLog($"[swTraverseBatch] WARN: 自动保存失败，{unsavedCount}票未落盘（文件被占用？），下轮重试")
                                                End If
                                            End If
                                        End If
                                    Else
                                        fillFailList.Add(sw_ikey & " → " & fillErr)
                                        DebugLog($"[swTraverseBatch] 填表失败: {sw_ikey} {fillErr}")
                                        SwDiagLog("[填表]", "失败: " & sw_ikey & " → " & fillErr)
                                    End If
                                End If
                            End If
                        End If
                        ' Totals are summed from the record's summary; each field is converted
                        ' separately, so a missing or non-numeric field only skips that field.
                        If curOk AndAlso curDec IsNot Nothing AndAlso System.Convert.ToString(curDec("status")).StartsWith("ok") AndAlso info.AccumulateSummary Then
                            Dim oSm_sw As DictionaryCOM.DictionaryCOM = Nothing
                            Try
                                oSm_sw = CType(curDec("summary"), DictionaryCOM.DictionaryCOM)
                            Catch
                            End Try
                            If oSm_sw IsNot Nothing Then
                                Try : totalQty_sw += CDbl(oSm_sw("总数量")) : Catch : End Try
                                Try : totalWeight_sw += CDbl(oSm_sw("总重量")) : Catch : End Try
                                Try : totalAmount_sw += CDbl(oSm_sw("总金额")) : Catch : End Try
                            End If
                            ' The item count moves nextSeq_sw forward and is never below 1, and it
                            ' stays 1 when the summary is missing or unreadable. Example: 3 items
                            ' move nextSeq_sw from 1 to 4 and accumSeq_sw from 0 to 1.
                            Dim nGds As Integer = 1
                            Try : nGds = Math.Max(CInt(oSm_sw("商品项数")), 1) : Catch : End Try
                            nextSeq_sw += nGds : accumSeq_sw += 1
                        End If
                        ' On every cleanupEveryN-th ticket (over both rounds) the page returns to
                        ' the list if a detail view was opened, and top-bar tabs are closed
                        ' further down after the result is recorded.
                        Dim doCleanup As Boolean = (cleanupEveryN > 0 AndAlso _swr1Done Mod cleanupEveryN = 0)
                        If sw_prevEntered AndAlso doCleanup Then SwTraverseBackToQueryList(listTabLabel)
                        ticketResult.Add("seq", _swr1Done, False) : ticketResult.Add("key", sw_ikey, False)
                        ' Without filling, every successful ticket counts as written; with
                        ' filling, only tickets whose Excel write succeeded are added to written.
                        If itemErr = "" Then
                            success += 1
                            If _swr = 1 Then round1Success += 1 Else round2Success += 1
                            If Not doFill Then written.Add(sw_ikey)
                            ticketResult.Add("status", "ok", False)
                            SwProgressTick("批量导出进行中：已提取 " & success.ToString() & "/" & total.ToString() & " 票（最新完成 " & sw_ikey & "）")
                        Else
                            ' A round-one failure is queued for replay with its original query.
                            ' Only round-two failures go into failList, while round1FailList keeps
                            ' every round-one failure.
                            failCount += 1
                            If _swr = 1 Then
                                round1FailList.Add(sw_ikey)
                                round2List.Add(queryData)
                            Else
                                failList.Add(sw_ikey)
                            End If
                            ticketResult.Add("status", "error: " & itemErr, False)
                            SwProgressTick("批量导出进行中：已提取 " & success.ToString() & "/" & total.ToString() & " 票，失败 " & failCount.ToString() & " 票（最新失败 " & sw_ikey & "）")
                        End If
                        ' ticketMap keeps the latest result per key, so a replayed or duplicate
                        ' key points to its newest result when fill errors are attached.
                        ticketResults.Add(ticketResult) : Try : ticketMap(sw_ikey) = ticketResult : Catch : End Try
                        If doCleanup Then
                            Try : swTopbarTabClose(Nothing, "其他", True, "") : Catch : End Try
                        End If
                    Catch ex As Exception
                        failCount += 1
                        If _swr = 1 Then
                            round1FailList.Add(sw_ikey) : round2List.Add(queryData)
                        Else
                            failList.Add(sw_ikey)
                        End If
                        ticketResult.Add("seq", _swr1Done, False) : ticketResult.Add("key", sw_ikey, False)
                        ticketResult.Add("status", "error: " & ex.Message, False)
                        ticketResults.Add(ticketResult) : Try : ticketMap(sw_ikey) = ticketResult : Catch : End Try
                        DebugLog($"[swTraverseBatch] R{_swr} 第{_swr1Done}条异常: {ex.Message}")
                        SwProgressTick("批量导出进行中：已提取 " & success.ToString() & "/" & total.ToString() & " 票，失败 " & failCount.ToString() & " 票（最新失败 " & sw_ikey & "）")
                    End Try
                    _swt.Stop()
                    ' No pause follows the last ticket of a round, except at the end of round one
                    ' when a second round will follow.
                    Dim _swrIsLast = (_swIdx = _swList.Count - 1)
                    If _swrIsLast AndAlso _swr = 1 AndAlso round2List.Count > 0 Then _swrIsLast = False
                    If Not _swrIsLast Then
                        ' The pause is the interval minus the time the ticket already took.
                        ' Example: 7000 ms with a ticket of 4500 ms sleeps 2500 ms; a ticket
                        ' slower than the interval gets no pause.
                        Dim _swSleep As Long = effIntervalMs - _swt.ElapsedMilliseconds
                        If _swSleep > 0 Then SleepWithDoEvents(CInt(_swSleep))
                    End If
                Next
            Next
            ' Only per-ticket mode increments unsavedCount, so this final save covers the rest
            ' that no autosave has saved yet.
            If doFill AndAlso autoSaveEveryN > 0 AndAlso unsavedCount > 0 Then
                If SwFillAutoSaveWorkbook(excelHelperId, fillSheets) Then
                    DebugLog($"[swTraverseBatch] 收尾保存：余数{unsavedCount}票已落盘")
                    unsavedCount = 0
                Else
                    DebugLog($"[swTraverseBatch] WARN: 收尾保存失败，{unsavedCount}票未落盘（文件被占用？）")
                End If
            End If
            ' The count of tickets written but not yet saved is reported whether or not filling
            ' was on.
            returnData.Add("未保存票数", unsavedCount, False)
            If doFill Then
                ' The final flush writes whatever is still buffered in batch mode: all records
                ' when fillBatchSize is 0, or the rest below the batch size otherwise.
                If fillBatch AndAlso batchFillDecs.Count > 0 Then
                    SwDiagLog("[填表]", "批量合并填表开始: " & (batchFillDecs.Count).ToString() & " 票")
                    Dim batchErr As String
                    Dim preWb As Object = Nothing
                    Try
                        preWb = excelHelperId.EnsureDeclarationWorkbook("excel", If(info.Action = "invt", "核注清单", "报关单"), False)
                        If preWb IsNot Nothing Then DebugLog("[swTraverseBatch] 批量填表前保簿: 接收工作簿已就绪")
                    Catch
                    End Try
                    batchErr = SwFillSheetBatchGeneric(excelHelperId, batchFillDecs, info.FillKeys, fillSheets, info.SeqMode, info.Action)
                    If batchErr = "" Then
                        fillWrittenCount += batchFillDecs.Count
                        written.AddRange(batchFillKeys)
                        SwDiagLog("[填表]", "批量合并填表成功: " & (batchFillDecs.Count).ToString() & " 票")
                        Try
                            If SwFillAutoSaveWorkbook(excelHelperId, fillSheets) Then
                                DebugLog($"[swTraverseBatch] 批量填表后保存: {batchFillDecs.Count}票已落盘")
                            Else
                                DebugLog($"[swTraverseBatch] WARN: 批量填表后保存失败，{batchFillDecs.Count}票未落盘（文件被占用？）")
                            End If
                        Catch
                        End Try
                    Else
                        fillFailList.Add("批量填表" & (batchFillDecs.Count).ToString() & "票 → " & batchErr)
                        DebugLog($"[swTraverseBatch] 批量填表失败: {batchErr}")
                        SwDiagLog("[填表]", "失败: 批量合并 → " & batchErr)
                        For Each kk As String In batchFillKeys
                            Dim dd As DictionaryCOM.DictionaryCOM = Nothing
                            If ticketMap.TryGetValue(kk, dd) AndAlso dd IsNot Nothing AndAlso Not dd.Exists("fillStatus") Then
                                dd.Add("fillStatus", "error: " & batchErr, False)
                            End If
                        Next
                    End If
                End If
            End If
            ' The status is checked in order: any stop reason wins, then no failures at all gives
            ' ok, then at least one success gives partial, and otherwise error.
            Dim overallStatus As String
            If stoppedReason <> "" Then
                overallStatus = "stopped"
            ElseIf failCount = 0 Then
                overallStatus = "ok"
            ElseIf success > 0 Then
                overallStatus = "partial"
            Else
                overallStatus = "error"
            End If
            returnData.Add("status", overallStatus, False)
            returnData.Add("totalCount", total, False)
            returnData.Add("round1Count", round1Success, False)
            returnData.Add("round2Count", round2Success, False)
            returnData.Add("successCount", success, False)
            returnData.Add("failCount", failCount, False)
            returnData.Add("failList", failList, False)
            returnData.Add("round1FailList", round1FailList, False)
            ' 成功编号 joins the written keys with commas in the order they were written.
            returnData.Add("成功编号", String.Join(",", written.ToArray()), False)
            returnData.Add("ticketResults", ticketResults, False)
            returnData.Add("详情", ticketResults, False)
            returnData.Add("listResults", listResults, False)
            returnData.Add("listAllJsonList", listAllJsonList, False)
            ' totalCount, the progress messages and useLongInterval all use the round-one ticket
            ' count, not the round-two total.
            returnData.Add("useLongInterval", total > 5, False)
            returnData.Add("intervalMs", effIntervalMs, False)
            returnData.Add("stoppedReason", stoppedReason, False)
            returnData.Add("条件组数", condSetList.Count, False)
            returnData.Add("fillSheet", If(fillSheet, "").Trim(), False)
            If fillSheet <> "" OrElse fillNote <> "" Then
                returnData.Add("fillNote", fillNote, False)
            End If
            If doFill Then
                returnData.Add("fillWrittenCount", fillWrittenCount, False)
                returnData.Add("fillFailList", fillFailList, False)
            End If
            If jsonDir.Trim() <> "" Then
                returnData.Add("jsonDir", jsonDir.Trim(), False)
                returnData.Add("jsonWritten", jsonSavedCount, False)
                Dim swJsonFailList As New ListCOM.ListCOM()
                For Each swjf As String In jsonFailList
                    swJsonFailList.AddString(swjf, ",", True, True, False)
                Next
                returnData.Add("jsonFailList", swJsonFailList, False)
            End If
            ' Totals and the next sequence number are returned only for modes that accumulate a
            ' summary; quantity and weight are rounded to 3 decimals and amount to 2.
            If info.AccumulateSummary Then
                returnData.Add("合计数量", Math.Round(totalQty_sw, 3), False)
                returnData.Add("合计重量", Math.Round(totalWeight_sw, 3), False)
                returnData.Add("合计金额", Math.Round(totalAmount_sw, 2), False)
                returnData.Add("下一总序号", nextSeq_sw, False)
            End If
            Return returnData
        Catch ex As Exception
            DebugLog($"[ERROR:swTraverseBatch] 整体异常: {ex.Message}")
            returnData.Add("status", "error: " & ex.Message, False)
            Return returnData
        End Try
    End Function

#End Region


End Class

End Namespace
