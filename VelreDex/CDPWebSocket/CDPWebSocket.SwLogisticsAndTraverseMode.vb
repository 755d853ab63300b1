' Back-fills the waybill number, ship name and voyage on the export logistics modification list
' through CDP, either for one business number or for every row of an Excel sheet. Both entry
' points build a field dictionary and query the ticket's list with SwLogisticsGetListJson.
' SwLogisticsCheckComplete then decides whether the ticket is finished or which 0-based row still
' needs filling. SwLogisticsDoModify writes that row, reads it back, submits and gathers the page
' feedback. The single path then polls the list for up to 30 seconds, while the batch path
' re-checks tickets in rounds with at least 7 seconds between submissions of the same ticket and
' writes a status into column G. The same class also maps traverse action names to mode settings,
' wraps two extraction calls, and exposes two independent late-bound progress callbacks.
Option Explicit On
Option Strict On
Imports VelreDex.AutoItX
Imports VelreDex.AutoItX3Lib
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports System
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Linq

Imports WebSocket4Net

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Imports VelreDex.csHelper
Imports VelreDex.JsonCOM
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports VelreDex.EasyOCR

Namespace CDPWebSocket

    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

#Region "field"

#End Region

#Region "SwLogistics - 出口物流信息修改（听风端）"

        ''' <summary>
        ''' 物流补录流程（出口物流信息修改页面）
        '''
        ''' 入口前提：当前页面为出口物流信息修改列表页（#listTable），本函数入口会切到可见的 iframe。
        '''
        ''' 流程（fail-fast）：
        '''   M0 切换 frame，取参 fillDict+jsonCode, rowIndex, testMode
        '''   M1 UpdateTableRow 写入补录列（billNo2/shipId/voyageNo → 物流运单号/船名航次）
        '''   M2 SerializeTable 回读校验（期望字段全部命中）      ←不一致则中止
        '''   M3 FE 定位 #declareHeadBtn 提交按钮 + Click，必要时自动填写卡口令
        '''   M4 等网络空闲 + 取提示层/提示文本作为反馈
        '''   M5 关闭提示层，失败则走 CloseAllLayers 兜底
        '''
        ''' 附：testMode=True 时 M2 回读校验通过后即返回，不提交。
        ''' </summary>
        Private Function SwLogisticsDoModify(
            fillDict As Dictionary(Of String, String),
            jsonCode As String,
            rowIndex As Integer,
            testMode As Boolean,
            password As String,
            ByRef feedback As String) As Boolean

            ' Cleared up front so every early return, including the exception path, hands back an
            ' empty string rather than whatever the caller passed in.
            feedback = ""
            Try
                ' 听风平台页面会自动多次 reload，每次入口都重新切到可见的 iframe。
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                ' rowIndex arrives 0-based from SwLogisticsCheckComplete and is passed to
                ' UpdateTableRow as rowIndex + 1, so data row 0 is written as table row 1.
                SwLogL("M0", "INFO", $"开始补录 行={rowIndex + 1}(1-based) testMode={testMode}")

                ' ===== M1: 写入补录列 =====
                Dim written = UpdateTableRow(fillDict, "#listTable", rowIndex + 1, Nothing, False, Nothing)
                ' A count of zero or less means no row was written, so the flow stops before any
                ' readback or submission.
                SwLogL("M1", If(written > 0, "INFO", "ERR"), $"UpdateTableRow 写入 {written} 行")
                If written <= 0 Then Return False

                ' ===== M2: 回读校验 =====
                Dim readbackJson = SerializeTable("#listTable", "", "body", "billNo2,shipId,voyageNo", False, "alldata", 1, 0.0F, "", "", "", "")
                ' The readback serializes only the billNo2, shipId and voyageNo columns and hands
                ' them, the row index and jsonCode (the values just written) to the matcher; a
                ' mismatch stops here, before anything is submitted.
                If Not SwLogisticsRowValueMatched(readbackJson, rowIndex, jsonCode) Then
                    ' The actual readback is cut to 300 characters plus an ellipsis so that a
                    ' large table does not flood the log.
                    SwLogL("M2", "ERR", $"回读不一致！期望={jsonCode} 实际={If(readbackJson.Length > 300, readbackJson.Substring(0, 300) & "...", readbackJson)}")
                    Return False
                End If
                SwLogL("M2", "INFO", "回读一致，准备提交")

                ' 测试模式在此停下
                If testMode Then
                    ' In test mode the written values stay on the page unsubmitted and True is
                    ' returned, so callers treat a passing readback as success.
                    SwLogL("M3", "INFO", "testMode=True，跳过提交")
                    Return True
                End If

                ' ===== M3: 提交（点击按钮 + 网络空闲）=====
                Dim btn = FE("#declareHeadBtn", "", 0, 1, 2, "", 5.0F, 0, "and或or", "", "")               ' 物流的提交按钮 ID
                ' Without the submit button nothing has been sent yet, so failing here leaves the
                ' written values unsubmitted.
                If btn Is Nothing Then
                    SwLogL("M3", "ERR", "未找到提交按钮 #declareHeadBtn")
                    Return False
                End If

                ' 点击提交按钮；用 WaitForNetworkIdle 等请求返回（25s 超时）
                btn.Click(True)
                SwLogL("M3", "INFO", "已点击 #declareHeadBtn")

                ' 听风平台与统一窗口界面操作一致：点击提交后可能弹出卡口令确认层
                ' 检测到则自动填写口令并确认，再继续等待提示层。
                Try
                    ' The confirmation layer is optional: the password is typed and #loginBtn
                    ' clicked only when #password exists and is displayed. Any exception in this
                    ' block is swallowed, so a missing or changed dialog never aborts a submission
                    ' that has already been clicked.
                    If ElementExists("#password") Then
                        Dim pwd = FE("#password", "", 0, 1, 2, "", 0.0F, 0, "and或or", "", "")
                        If pwd IsNot Nothing AndAlso pwd.IsDisplayed() Then
                            pwd.SendKeys(password, 5, False, True)
                            Dim pbt = FE("#loginBtn", "", 0, 1, 2, "", 0.0F, 0, "and或or", "", "")
                            If pbt IsNot Nothing Then pbt.Click(True)
                            SwLogL("M3", "WARN", "检测到卡口令确认框，已自动填写确认")
                            ' This extra wait lets the request started by the password
                            ' confirmation settle before the general idle wait below.
                            WaitForNetworkIdle(25.0F, 500, 300)
                        End If
                    End If
                Catch
                End Try
                ' A timeout is only logged as a warning; feedback is still read and the method can
                ' still return True, so a slow response does not count as failure here.
                Dim okIdle = WaitForNetworkIdle(25.0F, 500, 300)
                SwLogL("M4", If(okIdle, "INFO", "WARN"), If(okIdle, "提交请求返回(网络空闲)", "网络空闲等待超时25秒(可能仍在处理)"))

                ' ===== M4: 提示层取反馈 =====
                If IsLayerExists(True, -1) Then feedback = GetLayerContent(300, "", -1)
                ' 补充取 #tipsMessagetext 文本（物流提交后的验证提示可能只在此元素内，不在弹窗层中）
                Try
                    ' Second feedback source is the value of #tipsMessagetext; if the lookup or
                    ' GetValue fails, the empty Catch absorbs it and feedback keeps only the layer
                    ' text.
                    Dim tipsEl = FE("#tipsMessagetext", "", 0, 1, 2, "", 0.0F, 0, "and或or", "", "")
                    Dim tipsTxt = tipsEl.GetValue()
                    If tipsTxt IsNot Nothing AndAlso tipsTxt.Trim() <> "" Then
                        ' Joins the layer text and the tips text with " | ", then trims pipes and
                        ' spaces from both ends; for example an empty layer text and "ok" give " |
                        ' ok", which trims to "ok".
                        feedback = (feedback & " | " & tipsTxt.Trim()).Trim(New [Char]() {"|"c, " "c})
                    End If
                Catch
                End Try
                ' These failure keywords only choose the log level here; the method still returns
                ' True and leaves the verdict to the caller, which checks the same words.
                Dim hasError = feedback.IndexOf("失败") >= 0 OrElse feedback.IndexOf("错误") >= 0 OrElse feedback.IndexOf("不存在") >= 0
                SwLogL("M4", If(hasError, "ERR", "INFO"), $"提交反馈=[{If(feedback <> "", feedback, "(页面无提示文本)")}]")

                ' ===== M5: 自动关闭提示层，保证下一票页面状态干净 =====
                If Not CloseLayer("确定", "button", "", -1, False) Then
                    If Not CloseLayer("关闭", "button", "", -1, False) Then
                        CloseAllLayers(False)
                        SwLogL("M5", "WARN", "提示层关闭走了全关兜底")
                    End If
                End If

                ' True means written, verified and submitted, not accepted by the server;
                ' acceptance is judged by the caller from feedback and later list checks.
                Return True
            Catch ex As Exception
                ' Any exception, from frame switching or the table helpers alike, ends as False,
                ' with its message logged against the 1-based row.
                SwLogL("EX", "ERR", $"补录操作异常 row={rowIndex + 1} {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 出口物流信息修改·单票补录（ICDPWebSocket 公开入口）
        ''' </summary>
        ''' <param name="preNo">统一编号/预录入单号（筛选条件，必填）</param>
        ''' <param name="billNo2">物流运单号（补录目的地字段1，来源=收件单号）</param>
        ''' <param name="shipId">船名</param>
        ''' <param name="voyageNo">航次航班号</param>
        ''' <param name="password">确认提交层输入的IC卡口令/密码</param>
        ''' <param name="testMode">测试模式：只写入并回读校验，不点提交按钮、不落库；生产时传 False。</param>
        Public Function swLogisticsSingle(
            preNo As String,
            Optional billNo2 As String = "",
            Optional shipId As String = "",
            Optional voyageNo As String = "",
            Optional password As String = "88888888",
            Optional testMode As Boolean = False) As Boolean Implements ICDPWebSocket.swLogisticsSingle

            ' Starts the logistics log for this preNo before any step writes to it.
            LogisticsLogClear(preNo)       ' 单票：开始物流日志
            Dim result = False
            ' Stays False unless the post-submit polling sees the list complete; in production
            ' mode it alone decides the result.
            Dim submittedAndSolid = False
            Try
                SwLogL("S0", "INFO", $"单票开始 preNo={preNo} billNo2={billNo2} shipId={shipId} voyageNo={voyageNo} testMode={testMode}")

                If preNo = "" Then
                    SwLogL("S0", "ERR", "preNo 为空")
                    Return False
                End If

                ' The connection is checked before any page work, so a dropped CDP link fails fast
                ' instead of erroring inside the helpers.
                If Not IsConnectedTrue("") Then
                    SwLogL("S0", "ERR", "CDP未连接")
                    Return False
                End If
                SwLogL("S0", "INFO", "CDP已连接 url=" & Url())

                ' ===== S1: 构建 fillDict + jsonCode =====
                Dim fillDict As New Dictionary(Of String, String)
                ' Only non-blank parameters are trimmed and added, so a blank parameter leaves
                ' that column out of the values written and out of the readback expectation.
                If billNo2.Trim() <> "" Then fillDict("billNo2") = billNo2.Trim()
                If shipId.Trim() <> "" Then fillDict("shipId") = shipId.Trim()
                If voyageNo.Trim() <> "" Then fillDict("voyageNo") = voyageNo.Trim()
                If fillDict.Count = 0 Then
                    SwLogL("S1", "ERR", "三个补录字段全空")
                    Return False
                End If
                ' jsonCode is the serialized fillDict; with only billNo2 given it is an object
                ' holding that single key, and SwLogisticsDoModify uses it as the expected
                ' readback.
                Dim jsonCode = mJson.SerializeObject(fillDict, False, "")
                SwLogL("S1", "INFO", "补录JSON=" & jsonCode)

                ' ===== S2: 查询单据 =====
                Dim listJson = SwLogisticsGetListJson(preNo)
                ' A null or empty query result fails the ticket; a non-empty string such as an
                ' empty JSON array goes on to the completeness check.
                If String.IsNullOrEmpty(listJson) Then
                    SwLogL("S2", "ERR", "查询无返回")
                    Return False
                End If
                SwLogL("S2", "INFO", "列表=" + If(listJson.Length > 600, listJson.Substring(0, 600) & "...", listJson))

                ' ===== S3: 判断补录完成性 + 定位待补录行 =====
                Dim targetRowIndex As Integer = -1
                ' A True result means nothing is left to fill; otherwise targetRowIndex returns
                ' the 0-based row that needs work, and a value still at -1 means no row could be
                ' chosen.
                If SwLogisticsCheckComplete(listJson, billNo2, shipId, voyageNo, targetRowIndex) Then
                    SwLogL("S3", "INFO", "已全部完成，无需补录")
                    Return True
                End If
                If targetRowIndex < 0 Then
                    SwLogL("S3", "ERR", "列表非空但无法定位待补录行（或解析失败）")
                    Return False
                End If
                SwLogL("S3", "INFO", $"待补录行={targetRowIndex + 1}(1-based)")

                ' ===== S4: 执行补录 =====
                Dim fb As String = ""
                ' A False return covers write failure, readback mismatch, missing button and
                ' exceptions alike; fb receives the page feedback.
                If Not SwLogisticsDoModify(fillDict, jsonCode, targetRowIndex, testMode, password, fb) Then Return False
                If testMode Then
                    SwLogL("S4", "INFO", "testMode=True，未实际提交，流程结束")
                    Return True
                End If
                ' 明确的提交失败（失败/错误/不存在 等关键词）直接视为补录失败
                If fb.IndexOf("失败") >= 0 OrElse fb.IndexOf("错误") >= 0 OrElse fb.IndexOf("不存在") >= 0 Then
                    ' When the page plainly rejected the submission, polling is skipped because
                    ' the list would not become complete.
                    SwLogL("S4", "ERR", "提交被页面明确拒绝，不进入验证轮询")
                    Return False
                End If

                ' ===== S5: 轮询校验补录效果（最多30秒）=====
                Dim pollStart = DateTime.Now
                ' The first check comes 3 seconds after submission, but the 30-second window is
                ' measured from before this sleep, so about 27 seconds remain for polling.
                SleepWithDoEvents(3000)
                Dim pollCount = 0
                ' Each pass re-queries the list and re-runs the completeness check; a pass that
                ' does not see completion sleeps 1 second and retries until 30 seconds have
                ' elapsed.
                While (DateTime.Now - pollStart).TotalSeconds < 30
                    pollCount += 1
                    Dim vListJson = SwLogisticsGetListJson(preNo)
                    Dim vRowIdx As Integer = -1
                    If SwLogisticsCheckComplete(vListJson, billNo2, shipId, voyageNo, vRowIdx) Then
                        submittedAndSolid = True
                        SwLogL("S5", "INFO", $"第{pollCount}次验证通过，耗时{(DateTime.Now - pollStart).TotalSeconds:F1}秒")
                        Exit While
                    End If
                    SwLogL("S5", "WARN", $"第{pollCount}次验证未通过")
                    SleepWithDoEvents(1000)
                End While
                If Not submittedAndSolid Then
                    ' A timeout is only logged; the function then returns False because
                    ' submittedAndSolid stayed False.
                    SwLogL("S5", "ERR", "验证超时30秒，海关端可能未生效")
                End If

                result = submittedAndSolid
                Return result
            Catch ex As Exception
                SwLogL("EX", "ERR", $"单票严重错误 preNo={preNo} {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 出口物流信息修改·批量补录·对app+excel（ICDPWebSocket 公开入口）
        '''
        ''' 数据约定：第一行表头，其余为数据行；数据源需 ≥7 列(A~G)，B~E 为业务编号/收件单号/船名/航次，状态回写 G 列。
        ''' 逐票流程：查询状态 → 完成性判断 → 执行补录 → 下一轮复查；同票两次提交间隔≥7秒。
        ''' </summary>
        ''' <param name="sheetName">数据工作表名，默认「出口物流信息修改」</param>
        ''' <param name="wbPath">数据工作表的工作簿名（精确→Like→包含匹配），默认空=活动工作簿</param>
        ''' <param name="password">确认提交层输入的IC卡口令/密码</param>
        ''' <param name="testMode">测试模式：每票只写入并回读校验，不点提交按钮、不落库。
        '''   不传/False 为生产模式。</param>
        ''' <returns>物流历史日志</returns>
        Public Function swLogisticsBatch(
            Optional sheetName As String = "出口物流信息修改",
            Optional wbPath As String = "",
            Optional password As String = "88888888",
            Optional testMode As Boolean = False) As ListCOM.ListCOM Implements ICDPWebSocket.swLogisticsBatch
            ' The batch starts the log with an empty ticket; each ticket's preNo is later put into
            ' _swLogTicket so that SwLogL tags its lines.
            LogisticsLogClear("")            ' 批量：开始物流日志
            Try
                SwLogL("B0", "INFO", $"批量开始 sheet={sheetName} wb=[{wbPath}] testMode={testMode}")

                ' ===== B1: 读数据源 =====
                Dim helper As New ExcelHelper.ExcelHelper
                ' The workbook search only logs whether wbPath matches an open workbook: first
                ' exact ignoring case, then the VB Like pattern, then a case-insensitive
                ' substring. Any exception is swallowed with wbHit left False, and the range read
                ' below still receives wbPath unchanged.
                If wbPath.Trim() <> "" Then
                    Dim wbHit = False
                    Try
                        Dim wbNames = helper.GetWorkbookNames("excel", "*")
                        If wbNames IsNot Nothing Then
                            For y = 0 To wbNames.Count - 1
                                Dim wbName = If(wbNames(y) Is Nothing, "", wbNames(y).ToString())
                                If wbName = "" Then Continue For
                                If String.Equals(wbName, wbPath, StringComparison.OrdinalIgnoreCase) OrElse wbName Like wbPath OrElse wbName.IndexOf(wbPath, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                    wbHit = True
                                    SwLogL("B0", "INFO", $"工作簿命中: {wbName}")
                                    Exit For
                                End If
                            Next
                        End If
                    Catch
                    End Try
                    If Not wbHit Then SwLogL("B0", "WARN", $"未找到匹配工作簿 wb=[{wbPath}]（精确/Like/包含均未命中），将回退活动工作簿")
                End If
                Dim rngData = helper.RngData(wbPath, sheetName, "", 1, False, "excel", True)
                If rngData.IsEmptyRange() Then
                    SwLogL("B0", "ERR", $"未找到数据（sheet={sheetName}, wb=[{wbPath}]）。" &
                           "请核对工作表名（支持 Like 通配符），或显式传 wbPath 消歧（工作簿名，精确→Like→包含匹配）")
                    Return LogisticsLogHistory
                End If
                ' A non-array value from GetValue2 is treated as no data.
                Dim valDs = rngData.GetValue2(Nothing, False)
                If Not TypeOf valDs Is Array Then
                    SwLogL("B0", "ERR", "工作表无数据")
                    Return LogisticsLogHistory
                End If
                Dim arrDs = DirectCast(valDs, Array)
                ' Bounds are taken from the array instead of assumed, and all later indexing adds
                ' the lower bounds.
                Dim lbDsRow = arrDs.GetLowerBound(0), ubDsRow = arrDs.GetUpperBound(0)
                Dim lbDsCol = arrDs.GetLowerBound(1), ubDsCol = arrDs.GetUpperBound(1)
                Dim nDsRows = ubDsRow - lbDsRow + 1, nDsCols = ubDsCol - lbDsCol + 1
                ' Row 1 is the header, so at least two rows are needed; for example 11 rows give
                ' 10 tickets.
                If nDsRows < 2 Then
                    SwLogL("B0", "ERR", "只有标题行，无数据")
                    Return LogisticsLogHistory
                End If
                ' Columns A to G must all exist, since B to E are read and G receives the status.
                If nDsCols < 7 Then
                    SwLogL("B0", "ERR", $"数据源仅{nDsCols}列，需≥7列(A~G)")
                    Return LogisticsLogHistory
                End If
                SwLogL("B0", "INFO", $"数据源 {nDsRows}行×{nDsCols}列")


                ' ===== B2: 内存数组化（7列 A~G）=====
                Dim dataCnt = nDsRows - 1
                ' 用 Object 数组承载单元格值；取用时统一 ToString
                Dim tickets(dataCnt, 7) As Object


                ' tickets is used from index 1 in both dimensions, so tickets(tk, 2) is column B
                ' of data row tk; the source row lbDsRow + 1 + rr skips the header, and index 0
                ' stays unused.
                For rr = 0 To dataCnt - 1
                    For c = 0 To 6
                        tickets(rr + 1, c + 1) = arrDs.GetValue(lbDsRow + 1 + rr, lbDsCol + c)
                    Next
                Next

                ' ===== B3: 逐票处理 =====
                Dim isDone(dataCnt) As Boolean
                ' A lastStamp of DateTime.MinValue means the ticket was never submitted; isDone
                ' and lastStamp share the 1-based ticket index.
                Dim lastStamp(dataCnt) As DateTime
                Dim maxRows = 0                                 ' 第一轮发现的最大行数
                ' Until round 1 ends the cap is 100 rounds; afterwards it is the largest round-1
                ' row count plus 20, so 5 rows give 25 rounds.
                Dim maxLoopRounds = 100                          ' 初始保底，发现最大行数后重算
                Dim round = 0

                Do
                    round += 1
                    ' allProcessed turns False for any ticket not yet done when visited, so the
                    ' loop only ends after a round in which every ticket was already done at its
                    ' start.
                    Dim allProcessed = True

                    For tk = 1 To dataCnt                                ' tk = 票号
                        If isDone(tk) Then Continue For
                        allProcessed = False

                        ' 从内存取本票数据
                        Dim preNo = If(tickets(tk, 2), "").ToString().Trim()         ' B列 业务编号
                        ' When preNo is blank, _swLogTicket keeps the previous ticket's number, so
                        ' the skip warning below is tagged with the last non-blank ticket.
                        _swLogTicket = If(preNo <> "", preNo, _swLogTicket)      ' 设置流水单号供 SwLogL 使用
                        Dim billNo2 = If(tickets(tk, 3), "").ToString().Trim()       ' C列 收件单号
                        Dim shipId = If(tickets(tk, 4), "").ToString().Trim()        ' D列 船名
                        Dim voyageNo = If(tickets(tk, 5), "").ToString().Trim()      ' E列 航次
                        SwLogL("B1", "INFO", $"R{round} 票{tk} 数据 preNo=[{preNo}] billNo2=[{billNo2}] shipId=[{shipId}] voyageNo=[{voyageNo}]")

                        ' A blank business number is marked done to drop it from later rounds, so
                        ' the write-back shows it as completed.
                        If preNo = "" Then
                            isDone(tk) = True
                            SwLogL("B1", "WARN", $"票{tk} preNo为空，标记跳过")
                            Continue For
                        End If

                        ' 构建补录字段
                        Dim fillDict As New Dictionary(Of String, String)
                        If billNo2 <> "" Then fillDict("billNo2") = billNo2
                        If shipId <> "" Then fillDict("shipId") = shipId
                        If voyageNo <> "" Then fillDict("voyageNo") = voyageNo
                        If fillDict.Count = 0 Then
                            isDone(tk) = True
                            SwLogL("B1", "WARN", $"票{tk} 三个补录字段全空，标记完成")
                            Continue For
                        End If
                        Dim jsonCode = mJson.SerializeObject(fillDict, False, "")


                        ' ===== B2: 节流：距上次提交≥7秒才能继续 =====
                        If lastStamp(tk) <> DateTime.MinValue Then
                            ' A ticket submitted less than 7 seconds ago is skipped without being
                            ' marked; for example a gap of 4.2 seconds defers it to a later round.
                            Dim gap = (DateTime.Now - lastStamp(tk)).TotalSeconds
                            If gap < 7 Then
                                SwLogL("B1", "WARN", $"R{round} 票{tk} 距上次提交{gap:F1}秒(<7)，本轮跳过")
                                Continue For
                            End If
                        End If

                        ' ===== B3: 查询本票单据状态 =====
                        Dim listJson = SwLogisticsGetListJson(preNo)
                        ' An empty query result leaves the ticket pending, so it is retried every
                        ' round until the round cap.
                        If String.IsNullOrEmpty(listJson) Then
                            SwLogL("B1", "WARN", $"R{round} 票{tk} 查询无数据，跳过不标记完成")
                            Continue For
                        End If

                        ' 计算列表行数并记录到第一轮最大行数
                        Dim rowCount As Integer = 0
                        Try
                            ' The row count only feeds logs and the round cap; a response that is
                            ' not a JSON array leaves rowCount at 0, and the ticket still goes to
                            ' the completeness check.
                            rowCount = DirectCast(JArray.Parse(listJson), JContainer).Count
                            ' Only round 1 feeds maxRows, so the cap reflects the list sizes seen
                            ' on the first pass.
                            If round = 1 AndAlso rowCount > maxRows Then maxRows = rowCount
                        Catch
                            ' 解析失败不影响后续判断
                        End Try

                        ' ===== B3.1: 完成性判断 =====
                        Dim targetRowIndex As Integer = -1
                        ' Uses the same contract as in swLogisticsSingle: True marks the ticket
                        ' done; otherwise targetRowIndex names the 0-based row to fill or stays
                        ' -1.
                        If SwLogisticsCheckComplete(listJson, billNo2, shipId, voyageNo, targetRowIndex) Then
                            isDone(tk) = True
                            SwLogL("B1", "INFO", $"R{round} 票{tk} 补录完成(全部{rowCount}行一致)")
                            Continue For
                        End If
                        If targetRowIndex < 0 Then
                            SwLogL("B1", "WARN", $"R{round} 票{tk} 列表{rowCount}行但无法定位待补录行(解析失败?)，跳过")
                            Continue For
                        End If

                        SwLogL("B1", "INFO", $"R{round} 票{tk} 行{targetRowIndex + 1}/{rowCount} 开始补录 提单={billNo2}")


                        ' ===== B4: 执行补录 =====
                        Dim doModifyFb As String = ""
                        ' Each round fills at most one row per ticket, so a list with several
                        ' pending rows needs several rounds at least 7 seconds apart, which is why
                        ' the cap adds 20 to the row count.
                        If SwLogisticsDoModify(fillDict, jsonCode, targetRowIndex, testMode, password, doModifyFb) Then
                            ' Outside testMode, a successful SwLogisticsDoModify only stamps the
                            ' time and never sets isDone. A ticket counts as done only when a later
                            ' round's SwLogisticsCheckComplete passes. In testMode nothing is
                            ' submitted, so a passing readback marks the ticket done.
                            lastStamp(tk) = DateTime.Now
                            If testMode Then isDone(tk) = True

                            ' 明确拒绝的票号不标记完成，下一轮继续尝试
                            If Not testMode AndAlso (doModifyFb.IndexOf("失败") >= 0 OrElse doModifyFb.IndexOf("错误") >= 0 OrElse doModifyFb.IndexOf("不存在") >= 0) Then
                                ' A rejection is only logged; the ticket stays pending and its
                                ' fresh stamp makes the retry wait 7 seconds.
                                SwLogL("B1", "ERR", $"R{round} 票{tk} 提交被页面拒绝: {doModifyFb}")
                            End If
                        Else
                            ' A failed modify sets no stamp, so the ticket can be retried in the
                            ' very next round without the 7-second wait.
                            SwLogL("B1", "ERR", $"R{round} 票{tk} 补录失败(详见上方M步骤日志)")
                        End If
                    Next

                    If allProcessed Then Exit Do

                    ' 第一轮结束：用真实行数重算最大轮次
                    If round = 1 AndAlso maxRows > 0 Then
                        ' maxRows stays 0 when no round-1 query parsed into a non-empty array, and
                        ' then the cap remains 100.
                        maxLoopRounds = maxRows + 20
                        SwLogL("B2", "INFO", $"第一轮完成，最大行数={maxRows}，最大轮数={maxLoopRounds}")
                    End If

                    ' 等到最近一个票距上次提交可补录（≥7秒）再开始下一轮
                    Dim minWait = Double.MaxValue
                    ' Finds the shortest remaining wait among submitted pending tickets; for
                    ' stamps 2 and 5 seconds old the remains are 5 and 2, so the loop sleeps 2
                    ' seconds.
                    For jt = 1 To dataCnt
                        If Not isDone(jt) AndAlso lastStamp(jt) <> DateTime.MinValue Then
                            Dim remain = 7.0 - (DateTime.Now - lastStamp(jt)).TotalSeconds
                            If remain > 0 AndAlso remain < minWait Then minWait = remain
                        End If
                    Next
                    ' With no submitted pending ticket, or all already past 7 seconds, there is no
                    ' sleep and the next round starts at once.
                    If minWait < Double.MaxValue AndAlso minWait > 0 Then
                        SwLogL("B2", "INFO", $"R{round} 等待{minWait:F1}秒后继续")
                        SleepWithDoEvents(CInt(minWait * 1000))
                    End If

                    ' 超过最大轮次强制退出（防死循环兜底）
                    If round >= maxLoopRounds Then
                        ' The cap is checked after the wait, so round maxLoopRounds is the last
                        ' one run; tickets still pending are then written back as unfinished.
                        SwLogL("B2", "ERR", $"达到最大轮次{maxLoopRounds}，强制退出")
                        Exit Do
                    End If
                Loop

                ' ===== B5: 批量回写状态到工作表 =====
                Try
                    ' The whole range is copied into a 0-based array and written back in one call,
                    ' so every column except G, and the header row, keep the values read.
                    Dim out2D(nDsRows - 1, nDsCols - 1) As Object
                    For rr = 0 To nDsRows - 1
                        For c = 0 To nDsCols - 1
                            out2D(rr, c) = arrDs.GetValue(lbDsRow + rr, lbDsCol + c)
                        Next
                    Next
                    ' 回写 G 列（状态，数组索引6）
                    For tk = 1 To dataCnt
                        ' Row tk of out2D matches ticket tk because row 0 is the header; tickets
                        ' skipped for blank data were marked done and show as completed.
                        out2D(tk, 6) = If(isDone(tk), "补录完成", "未完成")
                    Next
                    ' A write-back failure only logs a warning, and the log history is still
                    ' returned.
                    rngData.SetValue2(out2D)
                    SwLogL("B3", "INFO", "状态已回写工作表G列")
                Catch ex As Exception
                    SwLogL("B3", "WARN", $"回写状态失败: {ex.Message}")
                End Try

                Dim doneCnt = 0
                For a1 = 1 To dataCnt
                    If isDone(a1) Then doneCnt += 1
                Next
                SwLogL("B3", "INFO", $"批量补录结束：{doneCnt}/{dataCnt}票完成，共{round}轮")
                ' The batch returns the log history rather than a success flag; each ticket's
                ' outcome is in column G and in the log.
                Return LogisticsLogHistory
            Catch ex As Exception
                SwLogL("EX", "ERR", $"批量严重错误 {ex.Message}")
                Return LogisticsLogHistory
            End Try
        End Function

#End Region

#Region "听风抽取 swExport*（traverse 模式）"

        ''' <summary>
        ''' traverse 模式动作表：按动作名（小写）取模式信息，未知动作返回 Nothing
        ''' </summary>
        Private Shared Function SwModeTable(actionLower As String) As SwModeInfo?
            ' Matching uses the lower-cased action and accepts aliases that map to one canonical
            ' action. Only dec and invt carry a wait selector, click column, fill keys, a sequence
            ' mode and the need for an app, and only invt accumulates a summary.
            Select Case actionLower
                Case "dec", "报关单", "报关"
                    Return New SwModeInfo With {.Action = "dec", .WaitSel = "#cusCiqNo", .ClickCol = "统一编号", .FillKeys = New String() {"header2D", "body2D", "merge2D"}, .NeedsApp = True, .AccumulateSummary = False, .SeqMode = "报关单"}
                Case "invt", "核注清单", "核注", "invtexport", "核注导出", "清单导出"
                    Return New SwModeInfo With {.Action = "invt", .WaitSel = "#invt_head_form", .ClickCol = "seqNo", .FillKeys = New String() {"header2D", "body2D", "merge2D"}, .NeedsApp = True, .AccumulateSummary = True, .SeqMode = "核注清单"}
                Case "list", "列表"
                    Return New SwModeInfo With {.Action = "list", .WaitSel = "", .ClickCol = "", .FillKeys = New String() {}, .NeedsApp = False, .AccumulateSummary = False}
                Case "page", "当前页", "查询页"
                    Return New SwModeInfo With {.Action = "page", .WaitSel = "", .ClickCol = "", .FillKeys = New String() {}, .NeedsApp = False, .AccumulateSummary = False}
                Case Else
                    ' An unknown action yields Nothing, so callers must check HasValue before
                    ' reading the fields.
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' traverse 模式浅封装：委派现有固定页面抽取方法，直接返回其结果。
        ''' 入口前提=目标环境已是目标任务页面（不切frame）；输入=appName（+序列号参数）。
        ''' </summary>
        Private Function SwTraverseExtractDec(appName As String) As DictionaryCOM.DictionaryCOM
            ' Passes 0 and False as fixed extra arguments and returns the dictionary as received.
            Return swExportFixedSingleDeclaration(appName, 0, False)
        End Function

        Private Function SwTraverseExtractInvt(appName As String, ticketSeq As Integer, bodyStartSeq As Integer) As DictionaryCOM.DictionaryCOM
            ' Forwards both sequence numbers unchanged.
            Return swExportSingleInvt(appName, ticketSeq, bodyStartSeq)
        End Function

        ''' <summary>可选：进度回调（IDispatch，调 OnProgress(msg)）</summary>
        Public Property TraverseProgressCallback As Object
            Get
                Return Me._traverseProgressCb
            End Get
            Set(value As Object)
                Me._traverseProgressCb = value
            End Set
        End Property
        ''' <summary>
        ''' Calls OnProgress late-bound through CallByName; a missing callback returns at once, and
        ''' any error from the callback is swallowed so that reporting never interrupts the caller.
        ''' </summary>
        Private Sub SwProgressTick(msg As String)
            Dim cb = Me._traverseProgressCb : If cb Is Nothing Then Return
            Try : CallByName(cb, "OnProgress", CallType.Method, msg) : Catch : End Try
        End Sub

#End Region

#Region "听风下载 swDownloadDecListToExcel"

        ''' <summary>可选：进度回调（IDispatch，调 OnProgress(msg)，独立于遍历回调）</summary>
        Public Property DownloadProgressCallback As Object
            Get
                Return Me._dlProgressCb
            End Get
            Set(value As Object)
                Me._dlProgressCb = value
            End Set
        End Property
        ''' <summary>
        ''' Makes the same late-bound OnProgress call as SwProgressTick but on the download callback
        ''' field, so downloads and traversals can report to different listeners.
        ''' </summary>
        Private Sub SwDownloadTick(msg As String)
            Dim cb = Me._dlProgressCb : If cb Is Nothing Then Return
            Try : CallByName(cb, "OnProgress", CallType.Method, msg) : Catch : End Try
        End Sub

#End Region

    End Class
End Namespace
