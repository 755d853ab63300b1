' Drives the customs declaration web page to open declaration detail views, either one at a time
' or as a batch. The single method first reaches the query form. It then opens the detail by
' clicking a result link after a query, or by running a page script with an encrypted string.
' Last, it checks that the opened page shows the expected number. The batch method calls it for
' each number, passes each opened page to swExportFixedSingleDeclaration for extraction, goes back
' to the list and stretches each ticket to a minimum duration. First-round failures are retried
' once, rows can be pushed to a caller callback in batches, and everything is summarised in a
' DictionaryCOM.
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json.Linq
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports Newtonsoft.Json
Imports System.Management
Imports System.Runtime.InteropServices.ComTypes
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports System.Net.Http
Imports itextsharp.text
Imports itextsharp.text.pdf

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

        ''' <summary>
        ''' 导出业务-进入报关单详情页
        ''' 编号类型由首字符判断：I/E 视为统一编号，其他按报关单号查询
        ''' 入参：
        '''   cusCiqNo        ：报关单号/统一编号（首字符标识类型）
        '''   encryptString   ：详情加密串；""=走"基本查询→填单号→查询→点链接"路径，非空=用加密串执行页面详情函数打开
        '''   declarationType ：默认0
        '''   waitSeconds     ：进入详情后等待网络空闲的秒数
        ''' 返回：True 进入报关单详情页成功
        ''' </summary>
        Public Function swExportEnterDetail(cusCiqNo As String, Optional encryptString As String = "", Optional declarationType As Integer = 0, Optional waitSeconds As Integer = 40) As Boolean _
            Implements ICDPWebSocket.swExportEnterDetail
            ' Every exception in the method ends in the outer Catch, which logs it and returns
            ' False, so callers only ever see a Boolean.
            Try
                ' Null, empty and whitespace-only input returns False before any page action.
                If String.IsNullOrWhiteSpace(cusCiqNo) Then Return False

                ' number starts as the input but can later be replaced by the unified number read
                ' from the result table, while cusCiqNo keeps the original input for the final
                ' check.
                Dim number = cusCiqNo
                ' The test is case-sensitive and looks only at the first character, so "E123"
                ' counts as a unified number but "e123" goes down the declaration-number path.
                Dim isUnifiedNo As Boolean = (Left(cusCiqNo, 1) = "I" Or Left(cusCiqNo, 1) = "E")

                ' ===== 第1步：进入报关数据查询表单 =====
                ' 先检测查询表单是否已可见，否则点"报关数据查询"项。
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                ' Starts as False, so a probe that throws is handled the same as a form that was
                ' not found.
                Dim queryFormVisible As Boolean = False
                Try
                    ' Either of the two query-form selectors is enough to count the form as
                    ' visible, so the tab click below is skipped.
                    Dim checkQry = FE("#cusBasicQuery,#cusAdvancedQuery", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If checkQry IsNot Nothing Then queryFormVisible = True
                Catch
                End Try
                ' When the form is missing, the code clicks the query tab once and then polls for
                ' the form for up to 15 seconds instead of checking only once.
                If Not queryFormVisible Then
                    ' 点 报关数据查询（code=31）
                    Dim qryTab = FE("31", "报关数据查询", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If qryTab IsNot Nothing Then
                        qryTab.Click(True)
                    End If
                    ' 等查询表单出现
                    Thread.Sleep(500)
                    ' The deadline is wall-clock time, so the loop runs roughly 30 times at 500 ms
                    ' each, plus the time the probes themselves take.
                    Dim dlQ As DateTime = DateTime.Now.AddSeconds(15)
                    While DateTime.Now < dlQ
                        Try
                            ' Each pass selects again the first named iframe that is not hidden,
                            ' so a frame that only appears after the tab click is still checked.
                            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                            Dim qMark = FE("#cusBasicQuery,#cusAdvancedQuery", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                            If qMark IsNot Nothing Then queryFormVisible = True : Exit While
                        Catch : End Try
                        Thread.Sleep(500)
                        ' Pumps the Windows message queue so the hosting UI keeps responding while
                        ' this thread sleeps in the poll.
                        Application.DoEvents()
                    End While
                    ' After 15 seconds without either form marker the method gives up, and none of
                    ' the query or script paths below are tried.
                    If Not queryFormVisible Then
                        DebugLog("[WARN:swExportEnterDetail] 无法进入查询页面: " & number)
                        Return False
                    End If
                End If

                ' Records whether some path has triggered navigation to a detail page. It does not
                ' mean the detail is confirmed; that is only checked after the wait near the end.
                Dim enterOk As Boolean = False

                ' ===== 第2/3步：判断编号类型，查询+点链接 =====
                If isUnifiedNo Then
                    ' ---- 统一编号：直接找该编号的链接点击 ----
                    Dim numLink = FE("12", number, 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If numLink IsNot Nothing Then
                        numLink.Click(True)
                        enterOk = True
                    End If
                End If

                ' ---- 未直接进入且无加密串：基本查询 → 填单号 → 查询 → 点链接 ----
                If Not enterOk AndAlso String.IsNullOrEmpty(encryptString) Then
                    ' Runs only when the direct click did not happen and there is no encrypted
                    ' string. With an encrypted string, a non-I/E number skips the query entirely
                    ' and goes to the script path.
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)

                    ' 第2步A: 点"基本查询"，切换到基本查询面板
                    Dim basicBtn = FindTextForButton("基本查询", "body button", -1, "and或or")
                    ' A missing basic-query button is not an error, and the code goes on with
                    ' whatever panel is already shown.
                    If basicBtn IsNot Nothing Then
                        basicBtn.Click(True)
                        Thread.Sleep(200)
                    End If

                    ' The frame is selected again after the panel switch, so the field lookups
                    ' below search the frame that is currently visible.
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    ' 第2步B: 先清空"报关单号"和"统一编号"两个字段
                    Dim decNoField = FE("24", "报关单号", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    ' Both number fields are cleared before one is filled, so a value left from an
                    ' earlier ticket in the other field cannot narrow this query.
                    If decNoField IsNot Nothing Then
                        decNoField.SetText("", False)
                    End If
                    Dim unifiedNoField = FE("24", "统一编号", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If unifiedNoField IsNot Nothing Then
                        unifiedNoField.SetText("", False)
                    End If

                    ' 第2步C: 填入单号/编号（I/E字头填到统一编号，其他填到报关单号）
                    If isUnifiedNo Then
                        ' If the matching field was not found, nothing is filled and the query
                        ' runs with both fields empty. The first-row check below is what guards
                        ' against opening the wrong ticket in that case.
                        If unifiedNoField IsNot Nothing Then unifiedNoField.SetText(number, False)
                    Else
                        If decNoField IsNot Nothing Then decNoField.SetText(number, False)
                    End If

                    Thread.Sleep(100)

                    ' 第2步D: 点查询
                    Dim queryBtn = FindTextForButton("查询", "body button", -1, "and或or")
                    ' A missing query button is skipped silently, and the later link lookup and
                    ' row check see whatever results are already on screen.
                    If queryBtn IsNot Nothing Then queryBtn.Click(True)

                    Thread.Sleep(500)
                    ' Waits up to 10 seconds for network quiet so the result table reflects this
                    ' query before its first row is read.
                    WaitForNetworkIdle(10, 300, 100)

                    ' 第3步: 点结果链接（code=12）
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    ' An empty match text is passed here, so the lookup is not tied to this
                    ' ticket's number. That is why the first-row comparison follows before the
                    ' click.
                    Dim linkAfterQuery = FE("12", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If linkAfterQuery IsNot Nothing Then
                        ' 首行校验：查询后首行编号（按编号类型取列："统一编号" / "海关编号"）
                        '   应与本票 number 匹配，否则说明查询未生效/还是旧结果
                        '   不匹配时严禁点击详情链接，否则会误开到上一票详情页造成串号
                        Try
                            ' Unified numbers are compared with the unified-number column, and
                            ' declaration numbers with the customs-number column.
                            Dim headerName As String = If(isUnifiedNo, "统一编号", "海关编号")
                            Dim numFirst = FE("110", headerName, 0, 1, 2, "", 0F, 0, "and或or", "", "")
                            If numFirst IsNot Nothing Then
                                Dim firstVal As String = Convert.ToString(numFirst(False)).Trim
                                If Not String.IsNullOrEmpty(firstVal) _
                                   AndAlso Not (firstVal.Contains(number) OrElse number.Contains(firstVal)) Then
                                    DebugLog("[WARN:swExportEnterDetail] 首行[" & firstVal & "]与本票[" & number & "]不匹配（查询未生效或旧结果残留）→ 不点击防误入他票详情")
                                    ' Sets _pubInfo so the caller can read why this ticket was
                                    ' rejected as well as seeing the False return.
                                    _pubInfo = "查询结果首行[" & firstVal & "]与本票编号[" & number & "]不匹配"
                                    Return False
                                End If
                            End If
                        Catch ex As Exception
                            DebugLog("[swExportEnterDetail] 首行校验读取异常（放行继续点击）: " & ex.Message)
                        End Try
                        ' This point is reached when the first row matched, was empty, or could
                        ' not be read.
                        linkAfterQuery.Click(True)
                        enterOk = True

                        ' 报关单号查询后，从结果表格读取实际的统一编号（供后续验证使用）
                        If Not isUnifiedNo Then
                            ' For a declaration-number query, number takes the unified-number cell
                            ' from the results when it is non-empty. This changes the E-prefix
                            ' layer check below but not the final confirmation, which compares
                            ' against cusCiqNo.
                            Try
                                Dim resultUnified = FE("110", "统一编号", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                                If resultUnified IsNot Nothing Then
                                    Dim ucNum As String = Convert.ToString(resultUnified(False))
                                    If Not String.IsNullOrEmpty(ucNum) Then
                                        number = ucNum
                                    End If
                                End If
                            Catch
                            End Try
                        End If
                    Else
                        DebugLog("[WARN:swExportEnterDetail] 查询后未找到链接: " & number)
                    End If
                End If

                ' ===== 第4步：encryptString 非空 → 用加密串执行详情函数打开 =====
                If Not enterOk AndAlso Not String.IsNullOrEmpty(encryptString) Then
                    ' Reached only when nothing was clicked and an encrypted string was supplied.
                    ' That covers non-I/E numbers with a string, and I/E numbers whose direct link
                    ' was not found.
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)

                    ' 第4步A: 从表格的详情链接上提取 handler 函数名
                    Dim handlerName As String = ""
                    ' The handler name is taken from an existing detail link on the page instead
                    ' of being hard-coded, using only links whose onclick contains queryDecCus.
                    Dim linkForHandler = FE("a[onclick*='queryDecCus']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If linkForHandler IsNot Nothing Then
                        Dim onclickAttr As String = ""
                        Try
                            onclickAttr = Convert.ToString(linkForHandler.GetAttribute("onclick"))
                        Catch : End Try
                        If Not String.IsNullOrEmpty(onclickAttr) Then
                            ' Everything before the first "(" becomes the handler name. For
                            ' example, "queryDecCus('x')" gives "queryDecCus". An attribute that
                            ' starts with "(" or has no "(" leaves the name empty and sends the
                            ' code to the fallback.
                            Dim parenIdx As Integer = onclickAttr.IndexOf("("c)
                            If parenIdx > 0 Then
                                handlerName = onclickAttr.Substring(0, parenIdx)
                            End If
                        End If
                    End If

                    If Not String.IsNullOrEmpty(handlerName) Then
                        ' 第4步B: 执行 handler，末参传加密串
                        Dim handlerCode As String = handlerName & "('" & number & "','9','','" _
                            & declarationType.ToString() & "','" & Left(number, 1) _
                            & "','00010','','0001101','','','" & encryptString & "');"
                        ' The script result is ignored and enterOk is set True anyway. Whether the
                        ' detail really opened is decided only by the field check after the wait.
                        ExecuteScript(handlerCode, Nothing, 15000, False)
                        enterOk = True
                    Else
                        ' 第4步C: openNewDetailTab 兜底
                        Dim fallbackCode As String = "openNewDetailTab('" & number & "','1','0','" _
                            & declarationType.ToString() & "','" & encryptString & "','P');"
                        ' When no handler name could be read, openNewDetailTab is called with six
                        ' arguments, with the encrypted string fifth.
                        ExecuteScript(fallbackCode, Nothing, 15000, False)
                        enterOk = True
                    End If
                End If

                ' Only the case where no path fired is logged here. A path that fired but opened
                ' the wrong page is caught by the confirmation below.
                If Not enterOk Then
                    DebugLog("[WARN:swExportEnterDetail] 未能进入详情页: " & number)
                    Return False
                End If

                ' ===== 第5/6步：切iframe等加载，验证 =====
                Thread.Sleep(300)
                ' The short sleep gives the navigation time to start before the visible frame is
                ' chosen and the network-idle wait begins.
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                ' waitSeconds sets how long to wait for network quiet on the detail page; the
                ' default is 40.
                WaitForNetworkIdle(waitSeconds, 300, 100)
                Dim hasEnter As Boolean = False
                Try
                    ' Unified numbers are checked against the #cusCiqNo field and declaration
                    ' numbers against #entryId.
                    Dim confirmElement = If(isUnifiedNo, FE("#cusCiqNo", "", 0, 1, 2, "", 0F, 0, "and或or", "", ""), FE("#entryId", "", 0, 1, 2, "", 0F, 0, "and或or", "", ""))
                    If confirmElement IsNot Nothing Then
                        Dim confirmVal As String = Convert.ToString(confirmElement(False))
                        ' The comparison is exact and does not trim. For an I/E input it compares
                        ' with number, which was never replaced on that path. Otherwise it
                        ' compares with the original cusCiqNo, so the unified number read from the
                        ' table is not used here.
                        If confirmVal = If(isUnifiedNo, number, cusCiqNo) Then hasEnter = True
                    End If
                Catch
                End Try
                ' E字头：关闭所有弹层
                If Left(number, 1) = "E" Then
                    ' Layers are closed only when number starts with E. After a declaration-number
                    ' query this can be the unified number read from the table, not the input. A
                    ' failure to close is ignored and does not change the result.
                    Try
                        CloseAllLayers(False)
                    Catch
                    End Try
                End If

                ' The result depends only on the field check, so a detail that opened but shows a
                ' different or empty number returns False.
                Return hasEnter
            Catch ex As Exception
                DebugLog("[WARN:swExportEnterDetail] 异常: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 批量导出业务-逐个进入报关单详情并提取表头表体数据
        ''' 每个编号：进入详情 → swExportFixedSingleDeclaration提取 → 累积到批次数组 → 后退到查询列表
        '''
        ''' 进入详情方式：
        '''   encryptStringList 中有对应加密串时用加密串直开；
        '''   无加密串的走单号查询点链接（有条件组时逐组填条件后进入）
        ''' 固定间隔（每票最小耗时）：
        '''   票数&lt;5→0秒  票数=5→2秒  票数&gt;5→7秒
        ''' 开启重导时，一轮失败的编号在二轮再导一次
        ''' 设置 batchSize 和 batchCallback 时分批推送回调
        ''' </summary>
        Public Function swExportBatchDeclarations(cusCiqNoList As Object, Optional encryptStringList As Object = Nothing, Optional appName As String = "", Optional waitSeconds As Integer = 40, Optional batchSize As Integer = 0, Optional batchCallback As Object = Nothing, Optional checkTabStop As Boolean = False, Optional retryFailed As Boolean = True, Optional retryFailed_失败单号二轮重导开关 As String = "", Optional healthCheckEveryN As Integer = 10, Optional accumulate As Boolean = True, Optional condSets As Object = Nothing, Optional condSets_多组查询条件逐组回退 As String = "") As DictionaryCOM.DictionaryCOM _
            Implements ICDPWebSocket.swExportBatchDeclarations

            ' Collects every summary key returned to the caller. The empty-list early return fills
            ' only a subset of these keys.
            Dim result As New DictionaryCOM.DictionaryCOM
            Dim detailList As New ListCOM.ListCOM
            Dim headerBatch As New ListCOM.ListCOM
            Dim bodyBatch As New ListCOM.ListCOM
            Dim mergeBatch As New ListCOM.ListCOM
            ' failList holds second-round failures, empty entries and the ticket pending when a
            ' stop happened. round1FailList holds first-round entry or extraction failures and
            ' also serves as the second-round work list.
            Dim failList As New ListCOM.ListCOM
            Dim round1FailList As New ListCOM.ListCOM
            ' The three buffers hold rows not yet pushed to batchCallback, alongside the full
            ' headerBatch, bodyBatch and mergeBatch lists that go into the result.
            Dim batchHeaderBuffer As New ListCOM.ListCOM
            Dim batchBodyBuffer As New ListCOM.ListCOM
            Dim batchMergeBuffer As New ListCOM.ListCOM
            Dim allDetailList As New ListCOM.ListCOM
            ' Running state kept across tickets and passed into SwExportPushBatch.
            ' pushedBatchCount changing is the only signal the loop uses to tell that a push
            ' succeeded.
            Dim totalBatchIndex As Integer = 0
            Dim pushedBatchCount As Integer = 0
            Dim pushedDetailCount As Integer = 0
            ' The inputs can be ListCOM objects or comma-separated strings. TryCast returns
            ' Nothing for a string, which sends it to the split branches below.
            Dim cusList As ListCOM.ListCOM = TryCast(cusCiqNoList, ListCOM.ListCOM)
            Dim encList As ListCOM.ListCOM = TryCast(encryptStringList, ListCOM.ListCOM)

            ' 若传入的是逗号分隔字符串（不是ListCOM），则转换为ListCOM
            If cusList Is Nothing Then
                Dim cusCiqNoString = Convert.ToString(cusCiqNoList)
                If Not String.IsNullOrWhiteSpace(cusCiqNoString) Then
                    cusList = New ListCOM.ListCOM
                    ' Items are trimmed and blanks are dropped, so "A, ,B" becomes two numbers and
                    ' a string input never produces the empty entries handled later in the loop.
                    Dim cnlItems = cusCiqNoString.Split(","c)
                    For Each cnlItem In cnlItems
                        Dim trimmed = cnlItem.Trim
                        If Not String.IsNullOrEmpty(trimmed) Then
                            cusList.Add(trimmed)
                        End If
                    Next
                End If
            End If
            ' Encrypted strings are split the same way, and blank items are dropped. A placeholder
            ' such as "x,,y" therefore loses a slot, and the count check below can then discard
            ' the whole list.
            If encList Is Nothing AndAlso encryptStringList IsNot Nothing Then
                Dim encString = Convert.ToString(encryptStringList)
                If Not String.IsNullOrWhiteSpace(encString) Then
                    encList = New ListCOM.ListCOM
                    Dim encItems = encString.Split(","c)
                    For Each encItem In encItems
                        Dim trimmed = encItem.Trim
                        If Not String.IsNullOrEmpty(trimmed) Then
                            encList.Add(trimmed)
                        End If
                    Next
                End If
            End If

            ' 若传入加密串，则编号和加密串数量必须一致，不一致则忽略加密串
            If Not encList Is Nothing AndAlso Not cusList Is Nothing AndAlso encList.Count <> cusList.Count Then
                DebugLog(String.Format("[WARN:swExportBatchDeclarations] encryptStringList({0})与cusCiqNoList({1})数量不一致，忽略验证串", encList.Count, cusList.Count))
                encList = Nothing
            End If

            ' ===== 阶段1：解析条件组 =====
            ' 说明：有条件组时每个编号逐组填条件查询，进入成功即止；0组时直接进入。
            Dim condSetDicList = SwCondSetsNormalize(condSets)
            ' Holds the set last filled on the page. It lives across tickets, so the next ticket's
            ' first set clears what the previous ticket left behind.
            Dim curCondSet As Dictionary(Of String, String) = Nothing

            ' 有条件组时先进入基本查询面板，供逐组填条件使用；0组不进入
            If condSetDicList.Count > 0 Then
                Try
                    ' Errors are swallowed, so a failed panel switch does not stop the batch;
                    ' later entry failures will show the problem instead.
                    swFormUse("基本查询", 15, "")
                Catch
                End Try
            End If

            ' ===== 参数 =====
            Dim total As Integer = If(cusList IsNot Nothing, cusList.Count, 0)
            ' An empty or all-blank input returns "error: empty list" with zero counts. There is
            ' no detailList or 2D key and no interval information in this case.
            If total = 0 Then
                result.Add("status", "error: empty list", False)
                result.Add("totalCount", 0, False)
                result.Add("round1Count", 0, False)
                result.Add("round2Count", 0, False)
                result.Add("successCount", 0, False)
                result.Add("failCount", 0, False)
                result.Add("retryEnabled", retryFailed, False)
                result.Add("retryAttemptCount", 0, False)
                result.Add("failList", failList, False)
                result.Add("round1FailList", round1FailList, False)
                result.Add("stoppedReason", "", False)
                result.Add("pushedBatchCount", 0, False)
                result.Add("条件组数", 0, False)
                Return result
            End If

            ' Example: 3 numbers give 0 ms, 5 give 2000 ms and 8 give 7000 ms. The interval is
            ' fixed from the first-round count and stays the same in the second round.
            Dim useLongInterval As Boolean = (total > 5)
            ' 固定间隔：票数<5→0, 票数=5→2秒, 票数>5→7秒
            Dim intervalMs As Integer = If(total < 5, 0, If(useLongInterval, 7000, 2000))
            ' 二轮重导开关关闭，则只导一轮
            Dim maxRounds As Integer = If(retryFailed, 2, 1)
            Dim successCount As Integer = 0
            Dim round1Count As Integer = 0
            Dim round2Count As Integer = 0
            Dim failCount As Integer = 0
            Dim retryAttemptCount As Integer = 0
            Dim stoppedReasonBatch As String = ""
            Dim successNums As New List(Of String)

            ' 记录初始标签数（用于检测用户停止）
            Dim initialTabCount As Integer = 0
            ' A tab count of zero or less at the start turns tab-change stopping off for the whole
            ' call, so a failed read cannot look like a user stop later.
            If checkTabStop Then
                initialTabCount = GetBrowserTabCount()
                If initialTabCount <= 0 Then
                    DebugLog("[WARN:swExportBatchDeclarations] 初始标签数获取失败，本轮禁用标签检测停止")
                    checkTabStop = False
                End If
            End If

            ' 初始化计时器
            Dim roundSW As New Stopwatch()
            ' Counts tickets across both rounds. It drives the progress text, the health-check
            ' cadence and the empty-entry labels.
            Dim localIdx As Integer = 0

            ' ===== 一、二轮调度模型 =====
            Dim currentList As ListCOM.ListCOM = cusList
            Dim currentEncList As ListCOM.ListCOM = encList
            Dim shouldStop As Boolean = False
            ' Grows in round two to show the retries in the progress text. With 10 numbers and 3
            ' first-round failures, the retries show as R2 11/13 through R2 13/13.
            Dim effectiveTotal As Integer = total

            Try
                For round As Integer = 1 To maxRounds
                    If stoppedReasonBatch <> "" Then Exit For
                    ' currentList is always non-null here, because an empty input already returned
                    ' above.
                    Dim listCount As Integer = currentList.Count

                    ' retryAttemptCount records how many numbers the second round replays.
                    If round = 2 Then
                        retryAttemptCount = listCount
                        effectiveTotal = total + listCount
                        DebugLog(String.Format("[INFO:swExportBatchDeclarations] 进入二轮重导，共 {0} 票", listCount))
                    End If

                    For idx As Integer = 0 To listCount - 1
                        If stoppedReasonBatch <> "" Then Exit For

                        ' Incremented before any skip or stop, so empty and stopped tickets also
                        ' take an index and move the health-check cadence forward.
                        localIdx += 1
                        roundSW.Reset()
                        roundSW.Start()

                        Dim curNum As String = Convert.ToString(currentList(idx))
                        _pubInfo = String.Format("[R{0} {1}/{2}] {3}", round, localIdx, effectiveTotal, curNum)

                        Try
                            ' ---- 1. 跳过空值（计入失败） ----
                            If String.IsNullOrWhiteSpace(curNum) Then
                                failCount += 1
                                failList.Add("[empty " & localIdx.ToString() & "]")
                                ' Continue For still runs the Finally block, so an empty entry
                                ' waits out almost the whole interval.
                                Continue For
                            End If

                            ' ---- 2. 进入详情前：标签数变化检测（视为用户停止） ----
                            '       本票记入failList，直接跳出循环
                            If checkTabStop Then
                                Dim currentTabCount As Integer = GetBrowserTabCount()
                                ' A count of zero or less from the current read is ignored. Only a
                                ' readable count that differs from the starting count stops the
                                ' batch.
                                If currentTabCount > 0 AndAlso currentTabCount <> initialTabCount Then
                                    stoppedReasonBatch = "tabChange"
                                    failList.Add(curNum)  ' stop票归入失败票，用户可重新导入
                                    DebugLog(String.Format("[INFO:swExportBatchDeclarations] 标签数变化({0}→{1})，用户停止", initialTabCount, currentTabCount))
                                    Exit For
                                End If
                            End If

                            ' ---- 2.5 定期健康检查（每处理N票一次） ----
                            '      不合格且恢复不了就停止，让用户排查。
                            If healthCheckEveryN > 0 AndAlso localIdx Mod healthCheckEveryN = 0 Then
                                Try
                                    ' A False result stops the batch. An exception from the check
                                    ' is only logged, and the current ticket is still processed.
                                    If Not EnsurePageHealth("1", False, "报关数据查询", True, 1, "88888888", False) Then
                                        stoppedReasonBatch = "unhealthy:" & PubInfo()
                                        failList.Add(curNum)  ' 待处理票归入失败票，用户需排查
                                        DebugLog(String.Format("[INFO:swExportBatchDeclarations] 健康检查未恢复，停止批量: {0}", stoppedReasonBatch))
                                        Exit For
                                    End If
                                Catch ex As Exception
                                    DebugLog(String.Format("[WARN:swExportBatchDeclarations] 健康检查异常(继续本票): {0}", ex.Message))
                                End Try
                            End If

                            ' ---- 3. 进入详情页 ----
                            '   有条件组时先清空上一组的条件值，再填入本组条件 + 查询
                            Dim encryptString As String = ""
                            ' Encrypted strings line up with numbers by index. In round two
                            ' currentEncList is Nothing, so retries always go through the query
                            ' path.
                            If currentEncList IsNot Nothing AndAlso idx < currentEncList.Count Then
                                encryptString = Convert.ToString(currentEncList(idx))
                            End If
                            Dim entered As Boolean = False
                            Try
                                ' An encrypted string takes priority over condition sets, and a
                                ' number with one bypasses them.
                                If condSetDicList.Count = 0 OrElse Not String.IsNullOrEmpty(encryptString) Then
                                    ' 0组 或 带加密串 → 直接进入
                                    entered = swExportEnterDetail(curNum, encryptString, 0, waitSeconds)
                                Else
                                    ' 有条件组+不带加密串 → 逐组填条件后进入，进入成功即止
                                    Dim setDic As Dictionary(Of String, String)
                                    ' Each set is cleared and then filled in turn until one leads
                                    ' to a confirmed detail page. If every set fails, the last set
                                    ' is left on the page for the next ticket to clear.
                                    For Each setDic In condSetDicList
                                        ' 清空上一组条件值
                                        If curCondSet IsNot Nothing Then SwCondSetClear(curCondSet)
                                        ' 填入本组条件
                                        If setDic IsNot Nothing AndAlso setDic.Count > 0 Then
                                            ' A fill that is only partly confirmed is logged but
                                            ' still queried, so entry is still tried with whatever
                                            ' fields were set.
                                            If Not SwCondSetFill(setDic) Then
                                                DebugLog(String.Format("[swExportBatchDeclarations] R{0} 条件组部分字段未确认: {1}", round, curNum))
                                            End If
                                        End If
                                        ' Stored even when the set is Nothing or empty, and in
                                        ' that case the next iteration skips clearing.
                                        curCondSet = setDic
                                        entered = swExportEnterDetail(curNum, "", 0, waitSeconds)
                                        If entered Then Exit For
                                    Next
                                End If
                            Catch ex As Exception
                                DebugLog(String.Format("[WARN:swExportBatchDeclarations] R{0} 进入详情异常: {1}, {2}", round, curNum, ex.Message))
                            End Try

                            ' Back navigation is skipped only for the very last ticket of the
                            ' final round. The last ticket of round one still goes back to the
                            ' list even if no second round follows.
                            Dim isLastInRound As Boolean = (round = maxRounds AndAlso idx = listCount - 1)

                            If Not entered Then
                                failCount += 1
                                ' failCount increases in both rounds, so a number that fails twice
                                ' counts twice and successCount plus failCount can exceed
                                ' totalCount.
                                If round = 1 Then round1FailList.Add(curNum) Else failList.Add(curNum)
                                DebugLog(String.Format("[WARN:swExportBatchDeclarations] R{0} 进入失败: {1}", round, curNum))
                            Else
                                ' ---- 4. 复用单票导出逻辑提取 ----
                                Dim singleResult As DictionaryCOM.DictionaryCOM = Nothing
                                Try
                                    ' Extraction runs on whichever detail page is open at this
                                    ' point, which is why entry has to be confirmed first.
                                    singleResult = swExportFixedSingleDeclaration(appName, 0, False)
                                Catch ex As Exception
                                    DebugLog(String.Format("[WARN:swExportBatchDeclarations] R{0} 提取异常: {1}, {2}", round, curNum, ex.Message))
                                End Try
                                Dim singleStatus As String = If(singleResult IsNot Nothing, Convert.ToString(singleResult("status")), "")

                                ' Any status starting with "ok" counts as success. A missing
                                ' result or an extraction exception gives an empty status, which
                                ' counts as failure.
                                If Not singleStatus.StartsWith("ok") Then
                                    failCount += 1
                                    If round = 1 Then round1FailList.Add(curNum) Else failList.Add(curNum)
                                    DebugLog(String.Format("[WARN:swExportBatchDeclarations] R{0} 提取失败: {1}, {2}", round, curNum, singleStatus))
                                Else
                                    successCount += 1
                                    successNums.Add(curNum)
                                    If round = 1 Then round1Count += 1 Else round2Count += 1

                                    ' ---- 5. 累积到批次数组 ----
                                    If accumulate Then
                                        detailList.Add(singleResult)
                                        allDetailList.Add(singleResult)
                                        SwExportBatchAddToList(headerBatch, batchHeaderBuffer, singleResult, "header")
                                        SwExportBatchAddToList(bodyBatch, batchBodyBuffer, singleResult, "body")
                                        SwExportBatchAddToList(mergeBatch, batchMergeBuffer, singleResult, "merge")
                                    End If
                                End If
                            End If

                            ' ---- 6. 非最后一票：后退到查询列表 ----
                            If Not isLastInRound Then
                                ' Runs after failures too, so the next ticket starts from the
                                ' query list whether this one succeeded or not.
                                SwExportBackToQueryList(localIdx, effectiveTotal)
                            End If

                            ' ---- 7. 分批推送回调 ----
                            If batchSize > 0 AndAlso Not batchCallback Is Nothing Then
                                ' Runs after every ticket. After a failed push, pushedDetailCount
                                ' holds the buffer size, so the next attempt waits until the
                                ' buffer grows. For example, with batchSize 5, a failed push at 5
                                ' is retried together with the sixth success.
                                If accumulate AndAlso batchHeaderBuffer.Count >= batchSize AndAlso batchHeaderBuffer.Count > pushedDetailCount Then
                                    Dim prevPushed As Integer = pushedBatchCount
                                    shouldStop = SwExportPushBatch(batchHeaderBuffer, batchBodyBuffer, batchMergeBuffer, allDetailList, totalBatchIndex, batchCallback, pushedBatchCount)
                                    ' 推送失败时保留数据待合并重推
                                    If pushedBatchCount = prevPushed Then
                                        pushedDetailCount = batchHeaderBuffer.Count
                                        DebugLog(String.Format("[WARN:swExportBatchDeclarations] 回调失败，{0}票数据保留待合并重推", batchHeaderBuffer.Count))
                                    Else
                                        pushedDetailCount = 0
                                    End If
                                    If shouldStop AndAlso stoppedReasonBatch = "" Then
                                        stoppedReasonBatch = "callback"
                                        DebugLog("[INFO:swExportBatchDeclarations] 回调返回True，用户停止")
                                        ' This exits the ticket loop. The round loop then sees the
                                        ' stop reason and ends without a second round.
                                        Exit For
                                    End If
                                End If
                            End If

                        Finally
                            ' 每票固定最小间隔 intervalMs（从开始处理到后退完成计时），不足则等待补足
                            ' 本轮列表最后一票不等；一轮有失败票要进二轮时，一轮最后一票仍等
                            roundSW.Stop()
                            ' Measured from the start of the ticket, so entry, extraction, back
                            ' navigation and any push all count toward the interval. For example,
                            ' with 7000 ms and 4500 ms elapsed, the code waits another 2500 ms.
                            Dim isLastInRound As Boolean = (idx = listCount - 1)
                            ' The last ticket of round one still waits when a second round will
                            ' follow, so that ticket and the first retry are also spaced apart.
                            If isLastInRound AndAlso round = 1 AndAlso maxRounds = 2 AndAlso round1FailList.Count > 0 Then
                                isLastInRound = False
                            End If
                            ' This also runs on Exit For, so a stop caused by a tab change, health
                            ' check or callback still waits out the rest of the interval.
                            If Not isLastInRound Then
                                Dim elapsed As Long = roundSW.ElapsedMilliseconds
                                Dim remaining As Long = intervalMs - elapsed
                                If remaining > 0 Then
                                    Dim sleepTarget As DateTime = DateTime.Now.AddMilliseconds(remaining)
                                    ' Waits in 100 ms steps while pumping messages, instead of one
                                    ' long sleep.
                                    While DateTime.Now < sleepTarget
                                        Thread.Sleep(100)
                                        Application.DoEvents()
                                    End While
                                End If
                            End If
                            System.Windows.Forms.Application.DoEvents()
                        End Try
                    Next  ' idx

                    ' 一轮结束：有失败票且开启重导则进入二轮
                    If round = 1 AndAlso maxRounds = 2 Then
                        ' A stop during round one prevents the retry round even when failures
                        ' exist.
                        If stoppedReasonBatch <> "" Then Exit For
                        If round1FailList.Count > 0 Then
                            currentList = round1FailList
                            ' Retries never reuse encrypted strings, because round1FailList
                            ' positions no longer match the original list.
                            currentEncList = Nothing
                            DebugLog(String.Format("[INFO:swExportBatchDeclarations] 一轮结束：成功{0}，失败{1}，开始二轮重导", round1Count, round1FailList.Count))
                        Else
                            DebugLog("[INFO:swExportBatchDeclarations] 一轮全部成功，无需二轮")
                            Exit For
                        End If
                    End If

                Next  ' round

            Catch ex As Exception
                ' The per-ticket Try has only a Finally block, so an exception from back
                ' navigation or a push leaves both loops, lands here and ends the batch as
                ' stopped.
                DebugLog(String.Format("[ERROR:swExportBatchDeclarations] 整体异常: {0}", ex.Message))
                If stoppedReasonBatch = "" Then stoppedReasonBatch = "exception:" & ex.Message
            End Try

            ' ===== 残余批次推送（回调模式） =====
            If batchSize > 0 AndAlso Not batchCallback Is Nothing Then
                ' Rows left below batchSize, or held after a failed push, get one final push
                ' attempt. A callback that asks to stop at this point still marks the result as
                ' stopped.
                If accumulate AndAlso batchHeaderBuffer.Count > 0 Then
                    Try
                        Dim stoppedFromPush As Boolean = SwExportPushBatch(batchHeaderBuffer, batchBodyBuffer, batchMergeBuffer, allDetailList, totalBatchIndex, batchCallback, pushedBatchCount)
                        If stoppedFromPush AndAlso stoppedReasonBatch = "" Then
                            stoppedReasonBatch = "callback"
                        End If
                    Catch ex As Exception
                        DebugLog(String.Format("[WARN:swExportBatchDeclarations] 残余批次回调异常: {0}", ex.Message))
                    End Try
                End If
            End If

            ' ===== 返回结果 =====
            Dim finalStatus As String
            ' A stop wins over every count. Otherwise "ok" needs zero failures, including empty
            ' entries and second-round counts. "partial" means at least one success, and "error"
            ' means none.
            If stoppedReasonBatch <> "" Then
                finalStatus = "stopped"
            ElseIf failCount = 0 Then
                finalStatus = "ok"
            ElseIf successCount > 0 Then
                finalStatus = "partial"
            Else
                finalStatus = "error"
            End If
            result.Add("status", finalStatus, False)
            result.Add("totalCount", total, False)
            result.Add("round1Count", round1Count, False)
            result.Add("round2Count", round2Count, False)
            result.Add("successCount", successCount, False)
            result.Add("failCount", failCount, False)
            result.Add("retryEnabled", retryFailed, False)
            result.Add("retryAttemptCount", retryAttemptCount, False)
            result.Add("failList", failList, False)
            result.Add("round1FailList", round1FailList, False)
            ' Successful numbers are joined with commas in processing order, and second-round
            ' successes come after first-round ones.
            result.Add("成功编号", String.Join(",", successNums.ToArray()), False)
            result.Add("useLongInterval", useLongInterval, False)
            result.Add("intervalMs", intervalMs, False)
            result.Add("stoppedReason", stoppedReasonBatch, False)
            result.Add("pushedBatchCount", pushedBatchCount, False)
            result.Add("条件组数", condSetDicList.Count, False)

            If accumulate Then
                result.Add("detailList", detailList, False)
                result.Add("headerBatch", headerBatch, False)
                result.Add("bodyBatch", bodyBatch, False)
                result.Add("mergeBatch", mergeBatch, False)
                ' Body and merge lists are flattened before conversion. If a conversion throws, an
                ' empty ListCOM is stored under that key.
                Try : result.Add("header2D", headerBatch.To2DArray(1, True), False) : Catch : result.Add("header2D", New ListCOM.ListCOM, False) : End Try
                Try : result.Add("body2D", bodyBatch.Flatten(False).To2DArray(1, True), False) : Catch : result.Add("body2D", New ListCOM.ListCOM, False) : End Try
                Try : result.Add("merge2D", mergeBatch.Flatten(False).To2DArray(1, True), False) : Catch : result.Add("merge2D", New ListCOM.ListCOM, False) : End Try
            Else
                ' With accumulate off, the same data keys are still returned as empty lists, so
                ' callers can read them without checking first.
                result.Add("detailList", New ListCOM.ListCOM, False)
                result.Add("headerBatch", New ListCOM.ListCOM, False)
                result.Add("bodyBatch", New ListCOM.ListCOM, False)
                result.Add("mergeBatch", New ListCOM.ListCOM, False)
                result.Add("header2D", New ListCOM.ListCOM, False)
                result.Add("body2D", New ListCOM.ListCOM, False)
                result.Add("merge2D", New ListCOM.ListCOM, False)
            End If

            Return result

        End Function

    End Class
End Namespace
