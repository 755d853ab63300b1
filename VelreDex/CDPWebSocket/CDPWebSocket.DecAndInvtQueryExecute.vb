' Two public routines fill the query forms of two pages in a single-window web portal and press
' Query, and a private helper reads one pair of fields back through a script. Both public routines
' follow the same order. They first check the license, then validate and normalise their
' arguments. Next they enter the visible iframe, probe for the page's form, and if it is absent
' they click the menu item and poll for up to 15 seconds. They then clear fields, fill conditions
' while counting how many landed, and click Query. Every outcome, including any exception, comes
' back as a string that starts with "ok:" or "error:".
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms
Imports System.Threading
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports WebSocket4Net
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Data.Common
Imports System.Runtime.Remoting.Messaging
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Timer
Imports System.Collections.Concurrent
Imports System.Management.Instrumentation
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports Newtonsoft.Json.Serialization
Imports System.Math

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    '--------------------------
    ' 单一窗口「报关数据查询」基本/高级查询 —— 把查询条件填进去并点查询
    ' declType    报关单类型（空=不限）
    ' ieFlag      进出口标志（空=不限）
    ' closedFlag  是否结关（空=不限）：是/否
    ' etpsCategory 企业类别（空=不限）
    ' dateStart/dateEnd  查询日期：起止都要给，接受 yyyyMMdd 或 yyyy-MM-dd；终止不早于起始。
    '             日期区间最多六个月（本函数硬限 184 天，超则返回 error）。
    ' keepUnset  =False（默认）空串=显式不限 → 清空界面对应字段；
    '            =True 空串=保留页面当前值不动。
    ' 返回 "ok:..." / "error:..."。
    Public Function swDecQueryExecute(Optional declType As String = "",
                                       Optional ieFlag As String = "",
                                       Optional closedFlag As String = "",
                                       Optional etpsCategory As String = "",
                                       Optional dateStart As String = "",
                                       Optional dateEnd As String = "",
                                       Optional appName As String = "",
                                       Optional keepUnset As Boolean = False) As String Implements ICDPWebSocket.swDecQueryExecute
        ' The outer Try turns any exception into an "error:异常：" string, so callers only ever need
        ' to check the prefix.
        Try
            ' The license check runs before anything else, so a refused call leaves the page
            ' untouched.
            If Not GetSwValidateFast(appName) Then
                Return "error:授权验证未通过（appName=" & appName & "；本功能需授权使用，请联系软件提供方获取授权）"
            End If


            ' In the results, "?" marks a value that could not be recognised and "" means no
            ' restriction. The four checks below return before any page interaction.
            Dim shBillType As String = SwDecQueryNorm("报关单类型", declType)
            Dim shIeFlag As String = SwDecQueryNorm("进出口标志", ieFlag)
            Dim shClosed As String = SwDecQueryNorm("是否结关", closedFlag)
            Dim shEtp As String = SwDecQueryNorm("企业类别", etpsCategory)
            If shBillType = "?" Then Return "error:报关单类型无法识别：" & declType
            If shIeFlag = "?" Then Return "error:进出口标志无法识别：" & ieFlag
            If shClosed = "?" Then Return "error:是否结关无法识别：" & closedFlag
            If shEtp = "?" Then Return "error:企业类别无法识别：" & etpsCategory

            Dim dtS As Date
            Dim dtE As Date
            ' There is no empty-string guard here, unlike the inventory query, so both dates
            ' always go through the parser and must parse.
            If Not SwDecQueryParseDate(dateStart, dtS) Then Return "error:起始日期无法识别：" & dateStart & "（支持 8位数字 或 yyyy-MM-dd）"
            If Not SwDecQueryParseDate(dateEnd, dtE) Then Return "error:终止日期无法识别：" & dateEnd & "（支持 8位数字 或 yyyy-MM-dd）"
            If dtE < dtS Then Return "error:终止日期早于起始日期：" & dateStart & " → " & dateEnd
            '日期区间最多六个月（按 184 天硬限）
            Dim shDays As Integer = CInt((dtE - dtS).TotalDays) + 1
            ' The day count is inclusive, so a same-day range gives 0+1 = 1. A 183-day difference
            ' gives 184 and passes, while 184 gives 185 and is rejected. The same count picks the
            ' tab: a difference of 6 gives 7 days and uses 基本查询, while a difference of 7 gives 8
            ' days and uses 高级查询.
            If shDays > 184 Then Return "error:日期区间 " & shDays & " 天超过高级查询半年上限（184天），请缩小范围"

            '按日期跨度定界面：≤7天→基本查询，>7天→高级查询
            Dim shModule As String = If(shDays > 7, "高级查询", "基本查询")

            '定位到子iframe，找报关数据查询界面的 #cusBasicQuery/#cusAdvancedQuery
            '，已在报关数据查询界面时不再切菜单
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            ' The flag records whether either query form is already present, so the menu is not
            ' clicked again. Exceptions from the probe are swallowed and treated as "not on the
            ' page".
            Dim shPlainQuery As Boolean = False
            Try
                Dim shProbe = FE("#cusBasicQuery,#cusAdvancedQuery", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                If shProbe IsNot Nothing Then shPlainQuery = True
            Catch
            End Try
            If Not shPlainQuery Then
                ' The menu item is clicked only if it was found. The 500 ms pause gives the
                ' navigation time to start before polling.
                Dim shMn = FE("31", "报关数据查询", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                If shMn IsNot Nothing Then shMn.Click(True)
                Thread.Sleep(500)
                ' Each poll re-enters the visible iframe, because the frame may change after the
                ' menu click. Application.DoEvents keeps the message loop running during the
                ' up-to-15-second wait.
                Dim shEndN As DateTime = DateTime.Now.AddSeconds(15)
                While DateTime.Now < shEndN
                    Try
                        SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                        Dim shProbe2 = FE("#cusBasicQuery,#cusAdvancedQuery", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                        If shProbe2 IsNot Nothing Then
                            shPlainQuery = True

                            Exit While
                        End If
                    Catch
                    End Try
                    Thread.Sleep(500)
                    Application.DoEvents()
                End While
                ' If the deadline passes without the form appearing, the routine logs the problem
                ' and stops before filling anything.
                If Not shPlainQuery Then
                    DebugLog("[WARN:swDecQueryExecute] 无法进入报关数据查询页面")
                    Return "error:无法进入报关数据查询页面（请先登录单一窗口并打开报关数据查询）"
                End If
            End If
            ' This switches to the tab chosen from the day count. PubInfo() is added to the error
            ' text for diagnosis.
            If Not swFormUse(shModule, 15.0F, "") Then Return "error:切换" & shModule & "界面失败（" & PubInfo() & "）"
            ' The routine re-enters the frame after the tab switch, since the fields below are
            ' read from the current frame.
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)

            ' Leftover declaration or unified numbers would narrow the query, so both are blanked.
            ' A missing field or an error here is ignored.
            Try
                Dim shC24 = FE("24", "报关单号", 0, 1, 2, "", 0F, 0, "and或or", "", "") : If shC24 IsNot Nothing Then shC24.SetText("", False)
                Dim shC24b = FE("24", "统一编号", 0, 1, 2, "", 0F, 0, "and或or", "", "") : If shC24b IsNot Nothing Then shC24b.SetText("", False)   '报关单号/统一编号——清空
            Catch
            End Try
            ' keepUnset 调用方只传部分参数 → 空="保留当前值"（不清该下拉）
            If shModule = "高级查询" Then
                ' This is the keepUnset rule. With keepUnset=False every dropdown is cleared. With
                ' keepUnset=True and closedFlag="", the current page value is kept. The
                ' closed-status control is named 报关状态 on the advanced tab and 是否结关 on the basic
                ' tab.
                If Not keepUnset OrElse shClosed <> "" Then swFormClear("报关状态", "")
            Else
                If Not keepUnset OrElse shClosed <> "" Then swFormClear("是否结关", "")
            End If
            If Not keepUnset OrElse shBillType <> "" Then swFormClear("报关单类型", "")
            If Not keepUnset OrElse shIeFlag <> "" Then swFormClear("进出口标志", "")
            If Not keepUnset OrElse shEtp <> "" Then swFormClear("企业类别", "")
            ' Both date fields are always cleared, because both are always refilled below.
            Call swFormClear("最近操作时间", "")
            Call swFormClear("最近操作时间至", "")

            ' The total counts conditions attempted and the OK count counts those confirmed. The
            ' skip text collects the names of the ones that failed.
            Dim shCondSummary As String = ""
            Dim shCondOK As Integer = 0   '界面条件落地数
            Dim shCondTotal As Integer = 0   '界面条件总数
            Dim shCondSkip As String = ""
            ' This uses the same gate as the clearing step. With keepUnset=False, an empty
            ' normalised value is still passed to the field.
            If Not keepUnset OrElse shBillType <> "" Then
                Dim ok1 As Boolean = swFormField("报关单类型", shBillType, False, "")
                shCondTotal += 1 : If ok1 Then shCondOK += 1 Else shCondSkip &= "报关单类型 "
            End If
            If Not keepUnset OrElse shIeFlag <> "" Then
                Dim ok2 As Boolean = swFormField("进出口标志", shIeFlag, False, "")
                shCondTotal += 1 : If ok2 Then shCondOK += 1 Else shCondSkip &= "进出口标志 "
            End If
            If Not keepUnset OrElse shEtp <> "" Then
                Dim ok5 As Boolean = swFormField("企业类别", shEtp, False, "")
                shCondTotal += 1 : If ok5 Then shCondOK += 1 Else shCondSkip &= "企业类别 "
            End If
            '"是否结关"须按模块取真实控件名：高级查询控件=报关状态，基本查询=是否结关
            If shModule = "高级查询" Then
                '高级查询模块：仅"是"时填报关状态=结关，其余不填
                If shClosed = "是" Then
                    ' On the advanced tab only "是" fills anything (报关状态=结关). "否" and "" fill
                    ' nothing but still add 1 to both counters, so for example closedFlag="否"
                    ' gives total+1 and ok+1 with no filter.
                    Dim ok3 As Boolean = swFormField("报关状态", "结关", False, "")
                    shCondTotal += 1 : If ok3 Then shCondOK += 1 Else shCondSkip &= "报关状态 "
                Else
                    shCondTotal += 1 : shCondOK += 1 '不填，不计入未满足
                End If
            Else
                ' On the basic tab a non-empty value is written directly. An empty one is counted
                ' as satisfied without touching the field.
                If shClosed <> "" Then
                    Dim ok3 As Boolean = swFormField("是否结关", shClosed, False, "")
                    shCondTotal += 1 : If ok3 Then shCondOK += 1 Else shCondSkip &= "是否结关 "
                Else
                    shCondTotal += 1 : shCondOK += 1 '保留：不填，不计入未满足
                End If
            End If
            ' Dates are written as yyyy-MM-dd and counted as two conditions. If either write
            ' fails, neither is added to the OK count, so a good start with a failed end leaves ok
            ' unchanged, adds 2 to the total and adds a single "日期" entry.
            Dim shDtSDone As Boolean = swFormField("最近操作时间", dtS.ToString("yyyy-MM-dd"), False, "")
            Dim shDtEDone As Boolean = swFormField("最近操作时间至", dtE.ToString("yyyy-MM-dd"), False, "")
            shCondTotal += 2  '起止两项
            If shDtSDone AndAlso shDtEDone Then shCondOK += 2 Else shCondSkip &= "日期 "


            ' 条件落地统计摘要
            shCondSummary = $"条件={shCondOK}/{shCondTotal}"
            ' Unconfirmed conditions only produce a warning. The query still runs, and the summary
            ' shows the shortfall, for example 条件=5/6.
            If shCondOK < shCondTotal Then
                DebugLog($"[WARN:swDecQueryExecute] 部分条件未确认：{shCondSkip}（{PubInfo()}）")
            End If

            '触发查询
            If Not swFormQuery("查询", True, SW_TRV_TABLE_SEL, SW_TRV_CONT_SEL) Then Return "error:点击查询失败或列表未就绪（" & PubInfo() & "）"
            ' The success text has the form
            ' "ok:界面=<tab>|条件=<ok>/<total>|区间=<start>-<end>(<days>天)|已点击查询".
            Return "ok:界面=" & shModule & "|" & shCondSummary & "|" &
               "区间=" & dtS.ToString("yyyyMMdd") & "-" & dtE.ToString("yyyyMMdd") & "(" & shDays & "天)|" & "已点击查询"

        Catch ex As Exception
            ' The exception is logged here and returned as text rather than rethrown.
            DebugLog($"[swDecQueryExecute] 异常: {ex.Message}")
            Return "error:异常：" & ex.Message
        End Try
    End Function


    '----------------------进入核注清单查询界面——————————

    ' 单一窗口「保税核注清单查询」—— 把查询条件填进去并点查询
    ' dataStatus  数据状态（默认 全部）
    ' tradeCode  企业海关编码（空=沿用页面现值；页面也空则自动取预设首项）
    ' ieMark     进出口标志（空=不限）：I-进口/E-出口（接受 进口/出口 等口语归一化）
    ' bondInvtNo 保税核注清单编号（空=不限）
    ' seqNo      统一编号（空=不限）
    ' dateStart/dateEnd  起止日期（空=不填）：须成对给出，终止不早于起始
    ' dateMode   1=录入日期(inputDate)/2=申报日期(dclDate，默认)；其他值按2处理
    ' entType    企业类型（空=不限）：A经营单位/B加工单位/C申报单位/D录入单位
    ' 返回 "ok:..." / "error:..."。
    Public Function swInvtQueryExecute(Optional dataStatus As String = "全部",
                                      Optional tradeCode As String = "",
                                      Optional ieMark As String = "I-进口",
                                      Optional bondInvtNo As String = "",
                                      Optional seqNo As String = "",
                                      Optional dateStart As String = "",
                                      Optional dateEnd As String = "",
                                      Optional entType As String = "",
                                      Optional dateMode As Integer = 2,
                                      Optional appName As String = "") As String Implements ICDPWebSocket.swInvtQueryExecute
        ' The same contract applies as in the declaration query: any exception becomes an "error:"
        ' string.
        Try
            If Not GetSwValidateFast(appName) Then
                Return "error:授权验证未通过（appName=" & appName & "；本功能需授权使用，请联系软件提供方获取授权）"
            End If
            '数据状态归一化（状态名/状态码）
            Dim shStName As String = ""
            Dim shStCode As String = ""
            ' An unrecognised status produces no error. When the routine reports no status, the
            ' status field is simply not filled.
            Dim shHasStatus As Boolean = SwInvtQueryStatusNorm(dataStatus, shStCode, shStName)
            '进出口标志归一化+校验
            Dim shIeFlag As String = SwDecQueryNorm("进出口标志", ieMark)
            ' The default "I-进口" and any spoken form go through the same normaliser as the
            ' declaration query. The later code expects either 进口/出口 or I/E.
            If shIeFlag = "?" Then Return "error:进出口标志无法识别：" & ieMark
            '企业类型归一化+校验（空=不限）
            Dim shEtpTypeName As String = ""
            Dim shEtpTypeCode As String = ""
            ' A blank entType means no filter. Only a non-blank value that fails to normalise is
            ' rejected.
            Dim shHasEtpType As Boolean = SwInvtQueryEntTypeNorm(entType, shEtpTypeCode, shEtpTypeName)
            If entType.Trim <> "" AndAlso Not shHasEtpType _
       Then Return "error:查询企业类型无法识别：" & entType & "（支持 A经营单位 B加工单位 C申报单位 D录入单位）"

            '日期“起”“止”：空=不填；均有时 起<=止 校验
            Dim shDtS As Date = Nothing
            ' A Date set to Nothing equals DateTime.MinValue, so "<> Nothing" below means "a date
            ' was given and parsed". Parsing is skipped for blank input.
            Dim shDtE As Date = Nothing
            If dateStart.Trim <> "" AndAlso Not SwDecQueryParseDate(dateStart, shDtS) Then
                Return "error:起始日期无法识别：" & dateStart & "（支持 8位数字 或 yyyy-MM-dd）"
            End If
            If dateEnd.Trim <> "" AndAlso Not SwDecQueryParseDate(dateEnd, shDtE) Then
                Return "error:终止日期无法识别：" & dateEnd & "（支持 8位数字 或 yyyy-MM-dd）"
            End If
            ' The order is checked only when both dates exist. The next check compares the two
            ' Booleans with <>, so exactly one date given is an error, while none or both pass.
            If shDtS <> Nothing AndAlso shDtE <> Nothing AndAlso shDtE < shDtS _
       Then Return "error:终止日期早于起始日期：" & dateStart & " → " & dateEnd
            '成对校验：起止必须同在（只给一个 → 报错）
            If (shDtS <> Nothing) <> (shDtE <> Nothing) _
       Then Return "error:查询区间只给了起止之一（起=" & dateStart & " 止=" & dateEnd & "）——起始与终止日期必须成对填写"

            '日期组选择：主组=dateMode选中的那组；对面组填日期时清空
            If dateMode <> 1 AndAlso dateMode <> 2 Then dateMode = 2   '非法值回退 申报日期
            ' dateMode=1 makes the input-date group the primary one and the declaration-date group
            ' the opposite one. Any other value becomes 2, so for example dateMode=5 fills
            ' dclDateStart/dclDateEnd and clears the inputDate pair.
            Dim shKpStart As String = If(dateMode = 1, "inputDateStart", "dclDateStart")
            Dim shKpEnd As String = If(dateMode = 1, "inputDateEnd", "dclDateEnd")
            Dim shLxStart As String = If(dateMode = 1, "dclDateStart", "inputDateStart")  '对面组
            Dim shLxEnd As String = If(dateMode = 1, "dclDateEnd", "inputDateEnd")          '对面组

            '定位到子iframe，找核注清单查询界面的 #queryForm，已在核注清单查询界面时不再切菜单
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            ' This probe uses #queryForm and plays the same role as the declaration query's probe,
            ' including swallowing errors.
            Dim shOnPg As Boolean = False
            Try
                If FE("#queryForm", "", 0, 1, 2, "", 0F, 0, "and或or", "", "") IsNot Nothing Then shOnPg = True
            Catch
            End Try
            If Not shOnPg Then
                ' This is the same menu-click and 15-second polling fallback as the declaration
                ' query, targeting the 保税核注清单查询 menu entry.
                Dim shMn = FE("31", "保税核注清单查询", 0, 1, 2, "", 0F, 0, "and或or", "", "") : If shMn IsNot Nothing Then shMn.Click(True)
                Thread.Sleep(500)
                Dim shEndI As DateTime = DateTime.Now.AddSeconds(15)
                While DateTime.Now < shEndI
                    Try
                        SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                        If FE("#queryForm", "", 0, 1, 2, "", 0F, 0, "and或or", "", "") IsNot Nothing Then
                            shOnPg = True
                            Exit While
                        End If
                    Catch
                    End Try
                    Thread.Sleep(500) : Application.DoEvents()
                End While
                If Not shOnPg Then
                    DebugLog("[WARN:swInvtQueryExecute] 无法进入保税核注清单查询页面")
                    Return "error:无法进入保税核注清单查询页面（请先登录单一窗口并打开核注清单查询）"
                End If
            End If
            ' The routine re-enters the frame before the fields below are touched.
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)

            '先清空清单编号与统一编号
            Try : swFormClear("bondInvtNo", "") : Catch : End Try
            ' Like the line above, each clear has its own Try, so a failure on one number field
            ' does not stop the other.
            Try : swFormClear("seqNo", "") : Catch : End Try

            ' The counters and skip list work as in the declaration query, but here they are
            ' appended to the summary.
            Dim shCondOK As Integer = 0
            Dim shCondTotal As Integer = 0
            Dim shSkip As String = ""

            ' When a status is given, the status code, not its name, is written to the statusName
            ' field.
            If shHasStatus Then   '数据状态
                Dim shlbOK As Boolean = swFormField("statusName", shStCode, False, "")
                shCondTotal += 1 : If shlbOK Then shCondOK += 1 Else shSkip &= "数据状态 "
            End If

            '企业海关编码须在日期控件交互之前补足
            Dim shTcPre As String = ""   '自动补足的预设编码
            ' The trade code goes into both the display box and the hidden box. A Nothing result
            ' makes the chained SetText throw, and the Catch counts the code as a failed
            ' condition.
            If tradeCode.Trim <> "" Then  '按参数填写编码
                Dim shTcOK As Boolean = True
                Try
                    FE("#selTradeCode", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(tradeCode.Trim, False)
                    FE("#tradeCode", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(tradeCode.Trim, False)
                Catch ex As Exception
                    shTcOK = False
                    DebugLog($"[swInvtQueryExecute] 编码赋值异常: {ex.Message}")
                End Try
                shCondTotal += 1 : If shTcOK Then shCondOK += 1 Else shSkip &= "企业海关编码 "
            Else  '参数留空：沿用页面现值，页面也空则取预设首项
                ' The helper returns "display|hidden", or "|" on failure. Index 0 therefore always
                ' exists after the Split.
                Dim shTcPreRd As String = SwInvtQueryReadTradeCodeBoxes()
                Dim shTcPreSplit As String() = shTcPreRd.Split("|"c)
                DebugLog($"[swInvtQueryExecute] 编码参数留空，页面现值: 显示={shTcPreSplit(0)} hidden={If(shTcPreSplit.Length > 1, shTcPreSplit(1), "")}")
                ' Only the display value decides whether auto-fill is needed. The hidden value is
                ' only logged.
                If shTcPreSplit(0).Trim = "" Then           '显示框也空 → 参数空且页面也空，取第一个。
                    Dim shTcFirst As String = SwInvtQueryPickFirstTradeCode()
                    If shTcFirst.Trim <> "" Then
                        Dim shPreOK As Boolean = True
                        Try
                            FE("#selTradeCode", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(shTcFirst.Trim, False)
                        Catch ex As Exception
                            shPreOK = False
                            DebugLog($"[swInvtQueryExecute] 编码补足赋值异常: {ex.Message}")
                        End Try
                        ' The hidden box is written only after the display write succeeded. A
                        ' failure on the hidden write is ignored.
                        If shPreOK Then
                            Try
                                FE("#tradeCode", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(shTcFirst.Trim, False)   '隐藏码=预设码
                            Catch
                            End Try
                        End If
                        '回读真码
                        Dim shPreRd As String = SwInvtQueryReadTradeCodeBoxes()
                        ' The page is read back to confirm that the display box really holds text.
                        ' If it does not, the routine aborts rather than querying without a code.
                        ' A non-empty read-back counts as one satisfied condition.
                        Dim shPreSp As String() = shPreRd.Split("|"c)
                        Dim shPreTxt As String = shPreSp(0).Trim
                        Dim shPreHd As String = If(shPreSp.Length > 1, shPreSp(1).Trim, "")
                        If shPreOK AndAlso shPreTxt <> "" Then
                            shCondTotal += 1 : shCondOK += 1
                            shTcPre = shTcFirst.Trim
                            DebugLog($"[swInvtQueryExecute] 编码已自动补足（预设首项）: {shTcPre}（显示={shPreTxt} hidden={shPreHd}）")
                        Else
                            Return "error:企业海关编码为空：参数未填且页面控件为空，预设值" & shTcFirst.Trim & "补足未生效，已中断查询（请在参数框填写企业海关编码，或打开核注清单查询页手工选择后重试）"
                        End If
                    Else
                        ' If no preset code could be picked, the query is aborted instead of being
                        ' run with an empty code.
                        Return "error:企业海关编码为空：参数未填且页面控件为空，自动取页面预设值未成功，已中断查询（请在参数框填写企业海关编码，或打开核注清单查询页手工选择后重试）"
                    End If
                End If
            End If

            If shIeFlag <> "" Then  '进出口标志：显示框 #impExpMarkCdName 填 进口/出口，hidden #impExpMarkCd 填 I/E
                Dim shIeCode As String = If(shIeFlag = "进口", "I", If(shIeFlag = "出口", "E", shIeFlag))
                If shIeCode <> "I" AndAlso shIeCode <> "E" Then Return "error:进出口标志无法识别：" & ieMark
                Dim shIeOK As Boolean = True
                Dim shIeErr As String = ""
                Try
                    FE("#impExpMarkCdName", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(If(shIeCode = "I", "进口", "出口"), False)
                    FE("#impExpMarkCd", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(shIeCode, False)
                Catch ex As Exception
                    shIeOK = False
                    shIeErr = "(异常:" & ex.Message & ")"
                    DebugLog($"[swInvtQueryExecute] 进出口赋值异常: {ex.Message}")
                End Try
                ' The read-back only feeds the log and does not change the counters. If(x, "?")
                ' shows "?" for a Nothing value.
                Dim shIeRd As String = ""
                Try
                    shIeRd = If(swFormValue("impExpMarkCdName", ""), "?") & "/" & If(swFormValue("impExpMarkCd", ""), "?")
                Catch
                    shIeRd = "回读异常"
                End Try
                DebugLog($"[swInvtQueryExecute] 进出口赋值后回读: 显示框/hidden={shIeRd}")
                ' On failure the exception text goes into the skip list as well as the condition
                ' name.
                shCondTotal += 1 : If shIeOK Then shCondOK += 1 Else shSkip = shSkip & "进出口" & shIeErr & " "
            End If

            ' A trimmed non-blank number is filled. A blank one stays cleared from the earlier
            ' step.
            If bondInvtNo.Trim <> "" Then  '保税核注清单编号
                Dim shBiOK As Boolean = swFormField("bondInvtNo", bondInvtNo.Trim, False, "")
                shCondTotal += 1 : If shBiOK Then shCondOK += 1 Else shSkip &= "清单编号 "
            End If
            ' The unified number is handled the same way as the inventory number above.
            If seqNo.Trim <> "" Then  '统一编号
                Dim shSqOK As Boolean = swFormField("seqNo", seqNo.Trim, False, "")
                shCondTotal += 1 : If shSqOK Then shCondOK += 1 Else shSkip &= "统一编号 "
            End If

            ' The primary group takes 8-digit yyyyMMdd, unlike the yyyy-MM-dd used by the
            ' declaration query. The opposite group's start is cleared straight after, and errors
            ' from that clear are ignored.
            If shDtS <> Nothing Then  '起始日期
                Dim shSdOK As Boolean = True
                Try
                    FE("#" & shKpStart, "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(shDtS.ToString("yyyyMMdd"), False)  '主组，8位日期格式yyyyMMdd
                Catch
                    shSdOK = False
                End Try
                Try : swFormClear(shLxStart, "") : Catch : End Try

                shCondTotal += 1 : If shSdOK Then shCondOK += 1 Else shSkip &= "起始日期 "
            End If
            ' The end date mirrors the start date: it is written to the primary end field, and the
            ' opposite end field is cleared.
            If shDtE <> Nothing Then  '终止日期
                Dim shEdOK As Boolean = True
                Try
                    FE("#" & shKpEnd, "", 0, 1, 2, "", 0F, 0, "and或or", "", "").SetText(shDtE.ToString("yyyyMMdd"), False)
                Catch
                    shEdOK = False
                End Try
                Try : swFormClear(shLxEnd, "") : Catch : End Try
                shCondTotal += 1 : If shEdOK Then shCondOK += 1 Else shSkip &= "终止日期 "
            End If


            '企业类型
            If shHasEtpType Then
                ' The entity-type code (A to D) is written into qryEntTypeName.
                Dim shETOK As Boolean = swFormField("qryEntTypeName", shEtpTypeCode, False, "")
                shCondTotal += 1 : If shETOK Then shCondOK += 1 Else shSkip &= "企业类型 "
            End If

            ' The summary lists missing conditions, for example "条件=4/5 缺:企业类型".
            Dim shCondSummary As String = $"条件={shCondOK}/{shCondTotal}" & If(shSkip <> "", " 缺:" & shSkip.Trim, "")
            If shCondOK < shCondTotal Then DebugLog($"[WARN:swInvtQueryExecute] 部分条件未确认：{shSkip}（{PubInfo()}）")

            '回读两组日期的页面值
            Dim shUsedStart As String = ""   '主组实际所用起
            Dim shUsedEnd As String = ""   '主组实际所用止
            Dim shLxStartVal As String = ""   '对面组的值
            Dim shLxEndVal As String = ""
            ' All four date fields are read back, and a failed read leaves "". These values, not
            ' the counters, decide whether Query is pressed.
            Try : shUsedStart = If(swFormValue(shKpStart, ""), "") : Catch : End Try
            Try : shUsedEnd = If(swFormValue(shKpEnd, ""), "") : Catch : End Try
            Try : shLxStartVal = If(swFormValue(shLxStart, ""), "") : Catch : End Try
            Try : shLxEndVal = If(swFormValue(shLxEnd, ""), "") : Catch : End Try

            '点击查询之前：主组起止须完整，对面组须为空
            Dim shPrimFull As Boolean = (shUsedStart.Trim <> "" AndAlso shUsedEnd.Trim <> "")
            Dim shOtherAny As Boolean = (shLxStartVal.Trim <> "" OrElse shLxEndVal.Trim <> "")
            ' Query runs only if the primary pair is complete and the opposite pair is empty. When
            ' the caller gives no dates, this passes only if the page already holds a full primary
            ' pair and an empty opposite pair.
            If Not shPrimFull OrElse shOtherAny Then
                Return "error:日期组校验未通过，未执行查询（主组=" & shUsedStart & "~" & shUsedEnd & "；对面组=" & shLxStartVal & "~" & shLxEndVal & "）——录入/申报日期必须恰有一组完整起止"
            End If

            '触发查询
            If Not swFormQuery("查询", True, SW_TRV_TABLE_SEL, SW_TRV_CONT_SEL) Then Return "error:点击查询失败或列表未就绪（" & PubInfo() & "）"
            '日期组(录入/申报) & 所用日期区间（未给="未填"）
            Dim shFillTag As String = If(dateMode = 1, "录入", "申报")
            ' A date the caller did not supply is shown as "未填" in the returned range.
            Dim shRangeTag As String = If(shDtS = Nothing, "未填", shDtS.ToString("yyyyMMdd")) & "-" & If(shDtE = Nothing, "未填", shDtE.ToString("yyyyMMdd"))
            ' The "编码=" part appears only when the trade code was auto-filled from the first
            ' preset.
            Return "ok:日期组=" & shFillTag & "|" & shCondSummary &
          "|区间=" & shRangeTag &
          If(shTcPre <> "", "|编码=自动取预设" & shTcPre, "") &
          "|已点击查询"
        Catch ex As Exception
            DebugLog($"[swInvtQueryExecute] 异常: {ex.Message}")
            Return "error:异常：" & ex.Message
        End Try
    End Function

    ' 读取核注清单查询页的企业海关编码显示值+hidden码
    ' 返回 显示值 & "|" & hidden码（#selTradeCode 之value / #tradeCode 之value）；任何捕获失败返回 "|"
    Private Function SwInvtQueryReadTradeCodeBoxes() As String
        Try
            ' The script joins the display value and the hidden value with character code 31,
            ' which keeps it apart from the "|" used in the returned string. If #selTradeCode is
            ' absent or the script throws, it returns '', which gives "|" after the steps below.
            Dim shTcRaw As String = ExecuteScript("(function(){try{var d=document.querySelector('#selTradeCode'),h=document.querySelector('#tradeCode');if(!d)return '';return (d.value||'')+String.fromCharCode(31)+(h&&h.value?h.value:'');}catch(e){return '';}})()", Nothing, 3000, False)
            ' A Nothing result is treated as an empty string, so the Split below always has an
            ' element at index 0.
            If shTcRaw Is Nothing Then shTcRaw = ""
            Dim shTcSp As String() = shTcRaw.Split(ChrW(31))
            Dim shTcTxt As String = shTcSp(0).Trim
            Dim shTcHdn As String = If(shTcSp.Length > 1, shTcSp(1).Trim, "")
            Return shTcTxt & "|" & shTcHdn
        Catch ex As Exception
            ' An exception is logged and returned as "|", the same shape callers get for empty
            ' boxes.
            DebugLog($"[SwInvtQueryReadTradeCodeBoxes] 异常: {ex.Message}")
            Return "|"
        End Try
    End Function

    '---------------END保税核注清单查询———————

End Class
End Namespace
