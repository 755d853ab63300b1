' Downloads, exports and logic-checks customs declarations for the page shown in the embedded
' form, and fills sheets from cache. Each routine calls BusinessRunner, then reads the returned
' dictionary or array by key or index. Each read has its own empty Try/Catch, so a missing key
' leaves a blank or zero default. Results are reported through Log, SetBizStatus and a single
' reused popup form, with UI work passed through RunOnUi. The logic check replaces the shared
' _outRows list, rebuilds the lvBizOut columns and sets _outBizType so later output handling knows
' what the rows hold.
Imports VelreDex
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Management

Partial Public Class FormMain
    Inherits Form

    ' 内嵌窗体按钮回调：下载报关单（读取当前详情页的统一编号/海关编号，按参数框"下载报关单"的保存目录和水印PDF下载）
    Private Sub EmbedDownloadDocFromButton()
        ' Every UI update in this method goes through RunOnUi, including the failure popups and
        ' the outer catch.
        RunOnUi(Sub() SetBizStatus("正在读取当前详情页编号并下载报关单PDF…", False))
        Log("[业务] 内嵌窗体按钮：下载报关单（当前页面单据下载）", True)
        BusinessRunner.SwLog("[内嵌下载钮] 步骤1：读取当前详情页编号开始（轻量取号：只读两字段不跑授权链）")
        Try
            ' The number reader returns a dictionary keyed status, cusCiqNo and entryId; each key
            ' is read in its own Try so a missing one leaves an empty string.
            Dim nos = BusinessRunner.SwEmbedReadDecNos()
            Dim status As String = ""
            Try
                status = CStr(nos("status")).Trim()
            Catch
            End Try
            BusinessRunner.SwLog("[内嵌下载钮] 步骤2：取号返回 status=" & status)
            ' Only a status starting with "ok" goes on; an empty status shows the popup with "无返回"
            ' instead of the status text.
            If nos Is Nothing OrElse Not status.StartsWith("ok") Then
                Dim failMsg As String = "下载报关单失败：" & If(status <> "", status, "无返回") & "（当前页面可能不是报关单详情页面）"
                RunOnUi(Sub()
                            ShowLogicCheckPopup(failMsg, "下载报关单结果")
                            SetBizStatus("下载报关单失败（详见弹窗）", True)
                        End Sub)
                Return
            End If
            Dim uniNo As String = ""
            Try
                uniNo = CStr(nos("cusCiqNo")).Trim()
            Catch
            End Try
            Dim entryId As String = ""
            Try
                entryId = CStr(nos("entryId")).Trim()
            Catch
            End Try
            ' Double quotes are removed, so a value read as "I123" with quotes becomes I123.
            uniNo = uniNo.Replace("""", "").Trim()
            entryId = entryId.Replace("""", "").Trim()
            BusinessRunner.SwLog("[内嵌下载钮] 步骤3：统一编号=" & uniNo & " 海关编号=" & If(entryId = "", "（页面未填——按统一编号命名）", entryId))
            ' The download always uses the unified number, but the file is named by the customs
            ' number when one exists; e.g. uniNo=I1, entryId=5300 downloads I1 and saves as 5300.
            Dim downloadNo As String = uniNo
            Dim fileName As String = If(entryId <> "", entryId, uniNo)
            ' Only the unified number is required; a customs number alone does not allow a
            ' download.
            If downloadNo = "" Then
                RunOnUi(Sub()
                            ShowLogicCheckPopup("下载报关单失败：当前详情页未读到统一编号/海关编号", "下载报关单结果")
                            SetBizStatus("下载报关单失败（详见弹窗）", True)
                        End Sub)
                Return
            End If
            Dim saveDir As String = ""
            Dim watermark As String = ""
            Try
                ' The parameter text is split into lines after turning CRLF and CR into LF. A line
                ' beginning 保存目录 or 保存路径 sets the folder, and a later line overrides an earlier
                ' one. Any error leaves both values empty, which the log reports as default or not
                ' set.
                Dim param As String = NormalizeBizParamArchive("下载报关单", ConfigStore.GetString("参数框", "下载报关单", ""))
                If param <> "" Then
                    For Each line In param.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
                        Dim t = line.Trim()
                        If t.StartsWith("保存目录", StringComparison.OrdinalIgnoreCase) OrElse t.StartsWith("保存路径", StringComparison.OrdinalIgnoreCase) Then
                            ' Both titles are stripped in turn so either prefix works; only the
                            ' folder value goes through BizCleanCycleTail.
                            saveDir = BizCleanCycleTail(StripParamTitle(StripParamTitle(t, "保存目录"), "保存路径"))
                        ElseIf t.StartsWith("水印PDF", StringComparison.OrdinalIgnoreCase) Then
                            watermark = StripParamTitle(t, "水印PDF").Trim()
                        End If
                    Next
                End If
            Catch
            End Try
            BusinessRunner.SwLog("[内嵌下载钮] 步骤4：开始下载 编号=" & downloadNo & "（统一编号） 命名=" & If(entryId <> "", entryId & "（海关编号）", uniNo & "（统一编号）") & " 目录=" & If(saveDir <> "", saveDir, "默认") & " 水印=" & If(watermark <> "", watermark, "（参数未设）"))
            Dim result As VelreDex.DictionaryCOM.DictionaryCOM = Nothing
            Try
                ' The status callback calls SetBizStatus directly. A download exception is logged
                ' with its stack and rethrown to the outer catch, which shows the popup.
                result = BusinessRunner.SwDownloadDecDocs(downloadNo, "", True, fileName, watermark, Sub(st) SetBizStatus(st, False), saveDir)
            Catch dex As Exception
                BusinessRunner.SwLog("[内嵌下载钮] 下载桥异常堆栈：" & dex.ToString())
                Throw
            End Try
            BusinessRunner.SwLog("[内嵌下载钮] 步骤5：下载桥已返回")
            Dim summary As String = ""
            Try
                summary = CStr(result("汇总")).Trim()
            Catch
            End Try
            Dim dirText As String = ""
            Try
                dirText = CStr(result("目录")).Trim()
            Catch
            End Try
            Dim errText As String = ""
            Try
                errText = CStr(result("错误")).Trim()
            Catch
            End Try
            Dim okCount As Integer = 0
            Dim failCount As Integer = 0
            Dim breakCount As Integer = 0
            Try
                ' A count that is missing or not numeric stays 0.
                Integer.TryParse(CStr(result("成功")).Trim(), okCount)
            Catch
            End Try
            Try
                Integer.TryParse(CStr(result("失败")).Trim(), failCount)
            Catch
            End Try
            Try
                Integer.TryParse(CStr(result("中断")).Trim(), breakCount)
            Catch
            End Try
            ' Success needs no failures, no interruptions and at least one download: 1/0/0
            ' succeeds, 1/1/0 and 0/0/0 fail.
            Dim success As Boolean = failCount + breakCount = 0 AndAlso okCount >= 1
            Dim resultMsg As String = If(summary <> "", summary, "无汇总返回")
            ' 失败原因：取"数据"键第2行第4列（二维数组、交错数组或带 ToArray1D 的对象）
            Dim reason As String = ""
            Try
                Dim data As Object = result("数据")
                ' Indices are offset from GetLowerBound, so a 1-based COM array reads positions
                ' (2,4) and a 0-based one reads (1,3).
                If TypeOf data Is Array AndAlso DirectCast(data, Array).Rank = 2 Then
                    Dim grid = DirectCast(data, Array)
                    Dim row As Integer = grid.GetLowerBound(0) + 1
                    reason = CStr(If(grid.GetValue(row, grid.GetLowerBound(1) + 3), "")).Trim()
                ElseIf TypeOf data Is Array Then
                    Dim rowsArr = DirectCast(data, Array)
                    If Not rowsArr.Length < 2 Then
                        Dim rowArr = TryCast(rowsArr.GetValue(rowsArr.GetLowerBound(0) + 1), Array)
                        If rowArr IsNot Nothing Then reason = CStr(If(rowArr.GetValue(rowArr.GetLowerBound(0) + 3), "")).Trim()
                    End If
                Else
                    Try
                        ' A late-bound call on an unknown object; any failure is swallowed and the
                        ' reason stays empty.
                        Dim flat As Object = data.ToArray1D()
                        If flat IsNot Nothing AndAlso flat.Length >= 2 Then
                            Dim rowArr = TryCast(flat(1), Array)
                            If rowArr IsNot Nothing Then reason = CStr(If(rowArr.GetValue(rowArr.GetLowerBound(0) + 3), "")).Trim()
                        End If
                    Catch
                    End Try
                End If
                ' When no reason is found, the runtime type of the data is logged so the unhandled
                ' shape can be seen.
                If reason = "" Then BusinessRunner.SwLog("[内嵌下载钮] 原因提取空：数据键形态=" & If(data Is Nothing, "Nothing", data.GetType().Name))
            Catch
            End Try
            ' Error text and reason are added only on failure; the folder is always added when
            ' present; e.g. "汇总；错误；失败原因：X；目录：D".
            If errText <> "" AndAlso Not success Then resultMsg = resultMsg & "；" & errText
            If reason <> "" AndAlso Not success Then resultMsg = resultMsg & "；失败原因：" & reason
            If dirText <> "" Then resultMsg = resultMsg & "；目录：" & dirText
            ' This note on failure applies only when a unified number was read but no customs
            ' number.
            If Not success AndAlso entryId = "" AndAlso uniNo <> "" Then resultMsg = resultMsg & "——该单据无海关编号（暂存/未申报状态在单一窗口侧没有可下载的单据文件）"
            BusinessRunner.SwLog("[内嵌下载钮] 步骤6：结果 成功=" & CStr(okCount) & " 失败=" & CStr(failCount) & " 中断=" & CStr(breakCount) & " 原因=" & reason & " 汇总=" & summary)
            RunOnUi(Sub()
                        ShowLogicCheckPopup(resultMsg, "下载报关单结果")
                        SetBizStatus(resultMsg, Not success)
                    End Sub)
        Catch ex As Exception
            BusinessRunner.SwLog("[内嵌下载钮] 异常堆栈：" & ex.ToString())
            RunOnUi(Sub()
                        ' GetInner supplies the message shown, not the outer exception's.
                        ShowLogicCheckPopup("下载报关单失败：" & BusinessRunner.GetInner(ex).Message, "下载报关单结果")
                        SetBizStatus("下载报关单失败（详见弹窗）", True)
                    End Sub)
        End Try
    End Sub

    ' 缓存填表：按 bizKind（invt=核注清单，其余=报关单）从缓存填表，成功后取消勾选已填的编号
    Private Sub BizFillFromCache(bizKind As String)
        ' Any bizKind other than "invt" is treated as a declaration.
        Dim bizLabel As String = If(bizKind = "invt", "核注清单", "报关单")
        Dim msg As String = ""
        Dim outIdList As String = ""
        ' The returned count picks the branch: above 0 is success, 0 means nothing to fill with
        ' msg as reason, below 0 is failure and the cache stays. msg and outIdList are read back
        ' after the call.
        Dim filledCount As Integer = BusinessRunner.FillCacheFill(bizKind, msg, outIdList)
        If filledCount > 0 Then
            If outIdList <> "" Then
                Try
                    ' The filled numbers are deselected in the output list so they are not picked
                    ' again.
                    OutDeselectByNos(outIdList)
                Catch
                    ' 取消勾选失败不影响已完成的填表
                End Try
            End If
            Dim okMsg As String = "缓存填表完成：" & bizLabel & " " & filledCount.ToString() & " 票已写入三表（缓存已清；不自动保存，请核对后自行保存工作簿）"
            Log("[业务] " & okMsg, True)
            SetBizStatus(okMsg, False)
        ElseIf filledCount = 0 Then
            Log("[业务] 缓存填表：" & msg, True)
            SetBizStatus("缓存填表：" & msg, True)
        Else
            Log("[业务] 缓存填表失败：" & msg & "（缓存保留，可修正后重试）", True)
            SetBizStatus("缓存填表失败：" & msg & "（缓存保留，可修正后重试）", True)
        End If
    End Sub

    ' 内嵌窗体按钮回调：导出报关单（当前详情页导出存档，不保存工作簿）
    Private Sub EmbedExportDecFromButton()
        Log("[业务] 内嵌窗体按钮：导出报关单（当前页面导出存档，不保存工作簿）", True)
        RunOnUi(Sub()

                    SetBizStatus("正在导出当前详情页数据并存档（不保存工作簿）…", False)
                    ' The whole export runs inside RunOnUi, so it runs on the UI thread and blocks
                    ' it until done.
                    ReportCurrentDecResult(BusinessRunner.SwExportCurrentDecToSheet(True))
                    Log("[业务] 内嵌窗体按钮导出完成", True)
                End Sub)
    End Sub

    ' 结果弹窗：复用同一个窗体，内容放在只读多行文本框里
    Private Sub ShowLogicCheckPopup(body As String, Optional title As String = "报关单逻辑检查结果")
        Try
            ' The form is built once and rebuilt only after it is closed and disposed; the TextBox
            ' is its only control, which the Controls(0) cast depends on.
            If _logicResultForm Is Nothing OrElse _logicResultForm.IsDisposed Then
                _logicResultForm = New Form() With {.Text = title, .Width = 780, .Height = 560, .StartPosition = FormStartPosition.CenterScreen, .TopMost = False, .MinimizeBox = True, .MaximizeBox = True}
                Dim txt As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .WordWrap = True, .Dock = DockStyle.Fill, .Font = New Font("微软雅黑", 10.0F), .BackColor = Color.White}
                _logicResultForm.Controls.Add(txt)
            End If
            _logicResultForm.Text = title
            ' All line endings become LF and then CRLF, since a multiline WinForms TextBox breaks
            ' lines only on CRLF.
            Dim shown As String = body.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
            Dim box As TextBox = CType(_logicResultForm.Controls(0), TextBox)
            box.Text = shown
            box.SelectionStart = 0
            box.SelectionLength = 0
            box.ScrollToCaret()
            ' TopMost is set and then cleared to bring the popup to the front without keeping it
            ' above other windows.
            _logicResultForm.TopMost = True
            _logicResultForm.Show()
            _logicResultForm.Activate()
            _logicResultForm.TopMost = False
        Catch ex As Exception
            Log("[业务] 逻辑检查弹窗异常：" & BusinessRunner.GetInner(ex).Message, True)
        End Try
    End Sub

    ' 报关单逻辑检查（编号取功能参数，未填或无效则检查当前详情页；内嵌调用时在后台线程执行）
    Private Sub Biz_DecLogicCheck(Optional useEmbed As Boolean = False)
        ' In embed mode the method stops when BizEmbedGate returns False.
        If useEmbed AndAlso Not BizEmbedGate() Then Return
        Dim decNo As String = ""
        Try
            ' 编号清单 is tried first, then 裸值; an error leaves decNo empty, which means the current
            ' detail page is checked.
            Dim params = BizParamDict(Nothing)
            decNo = BizParamGet(params, "编号清单", "")
            If decNo = "" Then decNo = BizParamGet(params, "裸值", "")
        Catch : End Try
        ' An invalid number is reported and then cleared, so the check falls back to the current
        ' page.
        If decNo <> "" AndAlso Not LooksLikeDecNo(decNo) Then
            Dim note As String = "功能参数不是有效编号（统一编号 = I或E开头共18位，报关单号 = 18位数字），已按当前详情页逻辑检查：" & decNo
            BizOut(note)
            Log("[业务] " & note, True)
            decNo = ""
        End If
        SetBizStatus(If(decNo = "", "正在校验当前详情页…", "正在进入 [" & decNo & "] 详情页校验…"), False)
        If useEmbed Then
            RunEmbedBackground(Sub()
                                   ' The check runs on a background thread and the result is
                                   ' filled in on the UI thread.
                                   Dim lgBg = BusinessRunner.SwLogicCheckDeclaration(decNo, useEmbed)
                                   RunOnUi(Sub() LogicCheckResultFill(lgBg, decNo))
                               End Sub)
        Else
            Dim lg = BusinessRunner.SwLogicCheckDeclaration(decNo, False)
            LogicCheckResultFill(lg, decNo)
        End If
    End Sub

    Private Sub LogicCheckResultFill(lg As Object, no As String)
        ' Nothing means the detail page could not be opened; no output rows are changed.
        If lg Is Nothing Then
            Dim lmsg = "进入报关单详情页失败（" & no & "，请确认编号正确且已在查询页面）"
            Log("[业务] " & lmsg, True)
            SetBizStatus("逻辑检查失败：" & lmsg, True)
            Return
        End If
        Dim brief As String = ""
        Try
            ' Element 7 holds the summary and element 3 the logic result; an index that fails
            ' leaves that text empty.
            brief = CStr(lg(7))
        Catch : End Try
        Dim logic As String = ""
        Try
            logic = CStr(lg(3))
        Catch : End Try
        ' 校验失败：不填表，只写日志和状态栏
        If brief.StartsWith("* 逻辑校验取数失败") OrElse (brief = "" AndAlso logic = "") Then
            Dim lmsg = If(brief = "", "逻辑校验无返回", brief)
            Log("[业务] " & lmsg, True)
            SetBizStatus("逻辑检查失败：" & lmsg, True)
            Return
        End If
        ' 从摘要标题行取统一编号和海关编号
        Dim uni As String = ""
        Dim cusNo As String = ""
        Try
            ' The lazy group stops at " / 海关编号："; e.g. "* 统一编号：I123 / 海关编号：5300" gives uni=I123
            ' and cusNo=5300, and an empty customs number gives "".
            Dim m = System.Text.RegularExpressions.Regex.Match(brief, "\* 统一编号：(.+?) / 海关编号：([^\r\n]*)")
            If m.Success Then
                uni = m.Groups(1).Value.Trim()
                cusNo = m.Groups(2).Value.Trim()
            End If
        Catch : End Try
        ' The logic text is preferred; the summary is used only when the logic text is empty.
        Dim filled As String = If(logic <> "", logic, brief)
        If filled = "" Then filled = "逻辑校验无返回"
        ' 逻辑校验结果去掉首行标题（"* 统一编号：xxx / 海关编号：xxx"），编号已单独成行
        If filled.StartsWith("* 统一编号：") Then
            Dim lp = filled.IndexOf(ControlChars.Lf)
            ' If the title has no line break after it, the title line stays.
            If lp >= 0 Then filled = filled.Substring(lp + 1)
        End If
        ' 数据输出区只有一列"逻辑校验结果"：首行=统一编号 海关编号，其后每个非空结果行一行
        Dim cols As String() = {"逻辑校验结果"}
        Dim rows As New List(Of String())
        If uni <> "" OrElse cusNo <> "" Then rows.Add({uni & " " & cusNo})
        For Each ln In filled.Split(ControlChars.Lf)
            Dim t = ln.Trim()
            If t <> "" Then rows.Add({t})
        Next
        ' The shared rows are replaced before the columns are set, so the list shows only this
        ' result.
        _outRows.Clear()
        _outRows.AddRange(rows)
        OutSetColumns(cols, Nothing)
        ' 列宽按最长一行自动拉宽（最小300，最大900）
        Dim logW As Integer = 300
        Try
            Using lg2 As Graphics = lvBizOut.CreateGraphics()
                For Each cell In rows
                    If cell IsNot Nothing AndAlso cell.Length > 0 AndAlso cell(0) <> "" Then
                        ' The width is the measured text plus 28 pixels; e.g. text measuring 412.4
                        ' gives 412+28=440.
                        Dim lw = CInt(lg2.MeasureString(cell(0), lvBizOut.Font).Width) + 28
                        If lw > logW Then logW = lw
                    End If
                Next
            End Using
        Catch : End Try
        ' The cap applies after measuring; if measuring throws, the width stays 300.
        If logW > 900 Then logW = 900
        lvBizOut.Columns(0).Width = logW
        OutSyncCount(True)
        ' This tag tells later output handling that the rows are logic-check lines.
        _outBizType = "逻辑检查"
        Log("[业务] 报关单逻辑检查完成：" & filled.Replace(vbLf, " / "), True)
        SetBizStatus("逻辑检查完成（结果已填入数据输出区）", False)
    End Sub

End Class
