' Turns rows of the data output grid into input for two backend jobs, inventory-note import and
' declaration document download. Biz_InvtImport reads key/value lines from txtBizIn and copies the
' selected rows (all rows if none are selected) into a string table whose row 0 is the header. It
' hands that table to BusinessRunner synchronously. Biz_DownloadDecDocs collects numbers, sets
' _dlBusy, disables btnBizRun and runs the download on a worker task. RunOnUi then passes the
' result to BizReportDownloadResult, which clears the flag, logs totals and failures, and
' deselects finished rows so a rerun covers only failures.
Option Strict Off
Imports VelreDex.WebView2COM
Imports VelreDex.DictionaryCOM
Imports VelreDex
Imports System.IO
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices

Partial Public Class FormMain
    Inherits Form

    ' ════════════════════════════════════════════════════
    '  业务通道（核注清单导入 + 单据下载）
    ' ════════════════════════════════════════════════════

#Region "【业务通道】核注清单一体化 + 单据下载"

    ''' <summary>核注清单导入：按参数行解析导入模式/表体模式/料号前段/料号起始值/商品序号/危化品/进出口，取数据输出区所选行（无选中则全部）组成二维表交后台写入</summary>
    Private Sub Biz_InvtImport()
        ' Defaults apply when a key is absent: declaration merge, mode False (passed as Not mode,
        ' so append), start value "001", sequence numbering off, and empty hazard and direction.
        Dim job As String = "报关单合并", mode As Boolean = False, pref As String = "", start = "001", sku = False, haz As String = "", dir As String = ""
        ' CRLF and lone CR are both turned into LF, so each parameter line is split correctly
        ' whatever line endings the text box holds.
        For Each ln In txtBizIn.Text.Replace(vbCrLf, vbLf).Replace(ChrW(13), vbLf).Split(vbLf)
            Dim s = ln.Trim()
            If s = "" Then Continue For
            Dim k = s, v = ""
            ' The full-width colon is tried first, then the ASCII one; a line with neither keeps
            ' the whole text as key and an empty value.
            Dim p = s.IndexOf("："c) : If p < 0 Then p = s.IndexOf(":"c)
            If p >= 0 Then k = s.Substring(0, p).Trim() : v = BizCleanCycleTail(s.Substring(p + 1)).Trim()
            If k.Contains("导入模式") Then
                job = If(v.Contains("核注清单"), "核注清单合并", "报关单合并")
            ElseIf k.Contains("表体模式") Then
                ' Mode can only be switched on: any value containing 重 selects reload, and nothing
                ' switches it back off.
                If v.Contains("重") Then mode = True
            ElseIf k.Contains("料号前段") Then
                pref = v
            ElseIf k.Contains("料号起始值") Then
                If v <> "" Then start = v
            ElseIf k.Contains("商品序号") Then
                ' Matching is by substring, so a value such as "10" also turns numbering on
                ' because it contains "1".
                sku = v.Contains("是") OrElse v.Contains("1") OrElse v.Contains("开") OrElse v.Contains("True")
            ElseIf k.Contains("危化品") Then
                haz = v
            ElseIf k.Contains("进出口") Then
                ' Values containing E or 出 give "E", any other non-empty value gives "I", and an
                ' empty value leaves dir unchanged; for example "进口" gives "I".
                If v.Contains("E") OrElse v.Contains("出") Then dir = "E" Else If v <> "" Then dir = "I"
            End If
        Next
        ' Stops before any backend call when the output grid holds no rows.
        If _outRows.Count = 0 Then SetBizStatus("数据输出区为空：核注表体入口请先获取报关单表体/合并数据；核注转导入口请先执行批量导出核注清单（输出区表体/合并档）", True) : Exit Sub
        ' Selected indices come back in ascending order; with no selection every row index from 0
        ' to Count-1 is used instead.
        Dim sel As List(Of Integer) = OutSelectedRowsAsc()
        If sel.Count = 0 Then
            sel = New List(Of Integer)
            For i = 0 To _outRows.Count - 1 : sel.Add(i) : Next
        End If
        ' c1 is the first 商品编号 column and c2 the first 优惠贸易协定享惠 column; c2 may end up left of c1,
        ' which the check below rejects.
        Dim c1 = -1, c2 = -1 ' 导出列定位：「商品编号…优惠贸易协定享惠」连续区段
        For c = 0 To lvBizOut.Columns.Count - 1
            Dim ct = lvBizOut.Columns(c).Text
            If c1 < 0 AndAlso ct = "商品编号" Then c1 = c : Continue For
            If c2 < 0 AndAlso ct = "优惠贸易协定享惠" Then c2 = c
        Next
        Dim data As Object = Nothing
        If job = "报关单合并" Then
            ' Declaration merge needs both columns found, with c2 not left of c1; otherwise the
            ' user is told to switch the import mode.
            If c1 < 0 OrElse c2 < c1 Then SetBizStatus("输出区列结构与报关单合并导出数据不符（未定位到 商品编号~优惠贸易协定享惠 列）——核注清单导出数据请双击 导入模式 切到 核注清单合并", True) : Exit Sub
            ' The copied segment starts at 备案序号 instead of c1, but only when that column sits left
            ' of c1.
            Dim s1 = c1
            For cc = 0 To lvBizOut.Columns.Count - 1
                If lvBizOut.Columns(cc).Text = "备案序号" AndAlso cc < c1 Then s1 = cc : Exit For
            Next
            Dim io = -1
            For cc = 0 To lvBizOut.Columns.Count - 1
                If lvBizOut.Columns(cc).Text = "进出口标识" Then io = cc : Exit For
            Next
            ' segN is an index span, so the segment has segN+1 columns. For example, s1=3, c2=10
            ' and io=1 give segN=7, extra=1 and table columns 0 to 8. The direction column is
            ' prepended only when it lies left of the segment, because otherwise it is already
            ' copied.
            Dim segN = c2 - s1, hasIo = (io >= 0 AndAlso io < s1) : Dim extra = If(hasIo, 1, 0)
            ' VB upper bounds are inclusive: rows run from 0 (header) to sel.Count, and columns
            ' from 0 to segN+extra.
            Dim m(sel.Count, segN + extra) As String
            For c = 0 To segN : m(0, c + extra) = lvBizOut.Columns(s1 + c).Text : Next
            If extra = 1 Then m(0, 0) = "进出口标识"
            For i = 0 To sel.Count - 1
                Dim k = sel(i), src = _outRows(k)
                If extra = 1 Then m(i + 1, 0) = OutColAt(src, io)
                For c = 0 To segN : m(i + 1, c + extra) = OutColAt(src, s1 + c) : Next
            Next
            data = m
            ' 所选行进出口方向不一致时由用户确认是否继续
            If io >= 0 AndAlso sel.Count > 1 Then
                Dim dirSet As New HashSet(Of String)
                For Each k In sel
                    Dim dv = OutColAt(_outRows(k), io).Trim() : If dv <> "" Then dirSet.Add(dv)
                Next
                If dirSet.Count > 1 Then
                    ' Any answer other than Yes cancels the import with a status message.
                    If MessageBox.Show("所选数据包含进出口方向不同的 " & dirSet.Count & " 种标识（" & String.Join("、", dirSet.ToArray) & "）。" & vbCrLf & "核注表体的征免方式将全部按第一条数据的进出口方向设置。" & vbCrLf & vbCrLf & "是 = 继续导入    否 = 退出，重新选择行", "【导入核注清单数据】", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then SetBizStatus("已取消导入——请重新选择进出口方向一致的行", False) : Exit Sub
                End If
            End If
        Else
            ' 核注清单合并：整表所有列原样导入
            Dim nc = lvBizOut.Columns.Count
            ' Note-merge mode copies every grid column unchanged under the same header row.
            Dim m(sel.Count, nc - 1) As String
            For c = 0 To nc - 1 : m(0, c) = lvBizOut.Columns(c).Text : Next
            For i = 0 To sel.Count - 1
                Dim k = sel(i), src = _outRows(k)
                For c = 0 To nc - 1 : m(i + 1, c) = OutColAt(src, c) : Next
            Next
            data = m
            ' 未指定进出口时，按输出区所选首行的进出口列自动判定
            If dir = "" Then
                For c = 0 To lvBizOut.Columns.Count - 1
                    Dim cn = lvBizOut.Columns(c).Text
                    If cn = "进出口标志" OrElse cn = "进出口标识" Then
                        Dim v = OutColAt(_outRows(sel(0)), c).Trim()
                        If v.Contains("E") OrElse v.Contains("出") Then dir = "E" Else If v <> "" Then dir = "I"
                        If dir <> "" Then Log("[业务] 核注清单合并入口：进出口按输出区首行自动判=" & If(dir = "E", "出口", "进口"), True)
                        Exit For
                    End If
                Next
            End If
        End If
        SetBizStatus("正在导入核注清单数据（" & job & "）…", False)
        Log("[业务] 导入核注清单数据：" & job & "，" & sel.Count.ToString & " 行（表体模式=" & If(mode, "重载", "追加") & "）", True)
        ' The last argument is fixed at False. Any result starting with "ok", in any letter case,
        ' counts as success; otherwise the whole string is shown as the error.
        Dim rst = BusinessRunner.SwInvtImportFromOut(data, Not mode, pref, start, sku, haz, dir, False)
        If rst.StartsWith("ok", StringComparison.OrdinalIgnoreCase) Then
            Log("[业务] 导入完成：" & rst, True) : SetBizStatus("导入完成（" & job & "）：" & rst, False)
        Else
            Log("[业务] 导入失败：" & rst, True) : SetBizStatus(rst, True)
        End If
    End Sub

    ''' <summary>单据下载：编号直接取「数据输出区」，按参数（保存目录/水印PDF/单据类型/裸值）在后台下载，结果回主线程落表</summary>
    Private Sub Biz_DownloadDecDocs(Optional useEmbed As Boolean = False)

        ' The embedded-browser path aborts here when BizEmbedGate returns False.
        If useEmbed AndAlso Not BizEmbedGate() Then Exit Sub

        ' _dlBusy blocks overlapping runs; only BizReportDownloadResult clears it.
        If _dlBusy Then SetBizStatus("下载进行中，请等本轮完成后再执行其他功能（结果将显示在状态栏）", True) : Exit Sub

        Dim barNo = "", saveDir = ""
        Dim dlType As String = ""
        Dim p As Dictionary(Of String, String) = Nothing
        ' When the parameter text is another function's leftover template, parsing is skipped: no
        ' directory, no watermark and the default type.
        If IsOtherBizParamResidue(If(txtBizIn.Text, "")) Then
            Log("[业务] 下载报关单：功能参数为其他功能模板残留，已按默认类型（报关单）执行", True) : SetBizStatus("功能参数为其他功能残留，已按默认类型（报关单）下载；如需指定类型请清空参数后填写", False)
        Else
            ' Any exception while parsing is swallowed, and values read before it are kept.
            Try
                p = BizParamDict()
                ' 保存目录 takes precedence, with 保存路径 as the fallback key.
                saveDir = BizParamGet(p, "保存目录", BizParamGet(p, "保存路径", "")) : barNo = BizParamGet(p, "水印PDF")
                dlType = BizParamGet(p, "单据类型")
                Dim raw = BizParamGet(p, "裸值")
                ' A bare value ending in .pdf (any letter case) becomes the watermark if none is
                ' set; otherwise it becomes the document type if none is set.
                If raw <> "" Then
                    If raw.ToLower().EndsWith(".pdf") Then
                        If barNo = "" Then barNo = raw
                    ElseIf dlType = "" Then
                        dlType = raw
                    End If
                End If
            Catch : End Try
        End If
        If dlType = "" Then dlType = "报关单" ' 默认单据类型=报关单
        ' A missing watermark file downgrades the run to no watermark instead of aborting it.
        If barNo <> "" AndAlso Not IO.File.Exists(barNo) Then Log("[业务] 水印文件不存在，已忽略水印：" & barNo, True) : SetBizStatus("水印文件不存在（" & barNo & "），本次按无水印下载", True) : barNo = ""
        saveDir = saveDir.Trim()
        ' Element 0 of each pair is the number to download, and element 1 is the declaration
        ' number passed for naming.
        Dim pairs = CollectDecNoPairs()
        Dim nos As New List(Of String)
        For Each e In pairs : nos.Add(e(0)) : Next

        If nos.Count = 0 Then
            Log("[业务] 数据输出区没有可下载的编号（先执行【获取报关查询列表】或经右键菜单导入数据）", True) : SetBizStatus("无编号可下载：请先获取报关查询列表或检查编号列", True) : Exit Sub
        End If
        Dim decNos As New List(Of String)
        For Each e In pairs : decNos.Add(e(1)) : Next
        Dim decNosS = String.Join(",", decNos.ToArray)
        ' When every declaration number is blank, an empty string is passed, and the log line
        ' below then omits naming by declaration number.
        If Not decNos.Exists(Function(x) x <> "") Then decNosS = ""
        ' With nothing selected, all rows are selected first, so the deselection after the run
        ' leaves exactly the failed rows selected.
        If LvmGetSelectedCount() = 0 Then OutSelectAllFast()
        Dim nosStr = String.Join(",", nos.ToArray)
        Dim dlBackground = If(useEmbed, "内嵌浏览器", "Chrome")
        Log("[业务] 下载单据 " & nos.Count & " 票（" & dlBackground & " 通道，类型：" & dlType & If(decNosS <> "", "，按报关单号命名", "") & If(barNo <> "", "，加水印", "") & If(saveDir <> "", "，目录：" & saveDir, "") & "）：" & nosStr, True)
        SetBizStatus("下载单据 " & nos.Count & " 票进行中（" & dlBackground & " 通道，类型：" & dlType & "；反爬节奏约3.5秒/件，进度实时更新）…", False)

        ' Set on the UI thread before the task starts; BizReportDownloadResult undoes both.
        _dlBusy = True : btnBizRun.Enabled = False
        ' Copies into locals that the worker lambda captures.
        Dim use_embed As Boolean = useEmbed
        Dim dec_nos = decNosS
        Dim bar_no = barNo
        Dim save_dir = saveDir
        Dim pLog = "[下载链] " & dlBackground & " "
        Task.Run(Sub()
                     Dim dic As VelreDex.DictionaryCOM.DictionaryCOM = Nothing
                     Try
                         ' 进度（反爬节奏约3.5秒/件）实时写状态栏
                         dic = BusinessRunner.SwDownloadDecDocs(nosStr, dlType, use_embed, dec_nos, bar_no, Sub(m As String) SetBizStatus(m, False), save_dir)
                     Catch ex As Exception
                         ' When the call throws, dic is still Nothing, so SafeDicSum reports a
                         ' read error in place of totals.
                         BusinessRunner.SwLog(pLog & "异常：" & BusinessRunner.GetInner(ex).Message & "｜" & SafeDicSum(dic))
                     End Try
                     ' Runs whether or not the call threw, so the result handler always clears the
                     ' busy state.
                     RunOnUi(Sub() BizReportDownloadResult(dic, use_embed))
                 End Sub)

    End Sub

    ''' <summary>汇总键读取（成功/失败/跳过/中断）；读取异常时返回异常信息</summary>
    Private Function SafeDicSum(dic As VelreDex.DictionaryCOM.DictionaryCOM) As String
        ' Reading from a Nothing dictionary or a missing key raises an exception, which becomes
        ' the returned text instead of propagating.
        Dim sum As String
        Try
            sum = "成功=" & CStr(dic("成功")) & " 失败=" & CStr(dic("失败")) & " 跳过=" & CStr(dic("跳过")) & " 中断=" & CStr(dic("中断"))
        Catch ex As Exception
            sum = "汇总键读取异常：" & ex.Message
        End Try
        Return sum
    End Function

    ''' <summary>下载结果落表：汇总写日志/状态栏，失败行逐条记日志，完成票（成功+跳过）取消选中</summary>
    Private Sub BizReportDownloadResult(dic As VelreDex.DictionaryCOM.DictionaryCOM, useEmbed As Boolean)
        ' Cleared first, so every early exit below still re-enables the run button.
        _dlBusy = False : btnBizRun.Enabled = True
        If dic Is Nothing Then SetBizStatus("下载失败：无返回（详见日志）", True) : Exit Sub
        ' Each key is read in its own Try; a missing key or a failed cast leaves the default, and
        ' Nothing is normalised to "".
        Dim st = "" : Try : st = CType(dic("status"), String) : Catch : End Try : If st Is Nothing Then st = ""
        Dim err = "" : Try : err = CType(dic("错误"), String) : Catch : End Try : If err Is Nothing Then err = ""
        ' A status of "error:" plus a reason logs the text after the six-character prefix.
        If st.StartsWith("error:") Then Log("[业务] 下载失败：" & st.Substring(6).Trim(), True) : SetBizStatus("下载失败（详因见日志）", True) : Exit Sub
        If err <> "" Then Log("[业务] 下载失败：" & err, True) : SetBizStatus("下载失败（详因见日志）", True) : Exit Sub
        Dim ok = "0", fail = "0", skip = "0", intr = "0", podDir As String = "", summary As String = ""
        Try : ok = CType(dic("成功"), String) : Catch : End Try
        Try : fail = CType(dic("失败"), String) : Catch : End Try
        Try : skip = CType(dic("跳过"), String) : Catch : End Try
        Try : intr = CType(dic("中断"), String) : Catch : End Try
        Try : podDir = CType(dic("目录"), String) : Catch : End Try
        Try : summary = CType(dic("汇总"), String) : Catch : End Try
        If ok Is Nothing Then ok = "0"
        If fail Is Nothing Then fail = "0"
        If skip Is Nothing Then skip = "0"
        If intr Is Nothing Then intr = "0"
        If podDir Is Nothing Then podDir = ""
        If summary Is Nothing Then summary = ""
        ' Failure, skip and interrupt counts are appended only when non-empty and not "0".
        Dim msg = "单据下载完成：成功 " & ok & " 件" & If(fail <> "" AndAlso fail <> "0", "，失败 " & fail & " 件", "") & If(skip <> "" AndAlso skip <> "0", "，跳过(已有) " & skip & " 件", "") & If(intr <> "" AndAlso intr <> "0", "，中断 " & intr & " 件", "") & If(podDir <> "", "，目录 " & podDir, "")
        If fail <> "0" Then msg &= "；失败票保持选中，重跑即补"
        Log("[业务] " & msg & If(summary <> "", "（" & summary & "）", ""), True)
        ' 按成功票数累计
        Dim voteCount As Integer = 0 : Int32.TryParse(ok, voteCount) : If voteCount > 0 Then BusinessRunner.RecordBizVotes("综合处理软件", "小助理综合", voteCount)
        BusinessRunner.SwLog("[业务] " & msg & If(summary <> "", "（" & summary & "）", ""))
        ' ---- 失败行逐条记日志 ----
        Try
            ' 数据 is read as a 2-D array indexed from 1. Columns 1 to 4 hold number, declaration
            ' number, status and file.
            Dim arr = dic("数据")
            If arr IsNot Nothing AndAlso TypeOf arr Is System.Array AndAlso CType(arr, System.Array).Rank = 2 Then
                Dim a2 = CType(arr, System.Array) : Dim n1 = a2.GetLength(0)
                For r = 1 To n1
                    Dim num = Convert.ToString(a2.GetValue(r, 1)).Trim(), dNo = Convert.ToString(a2.GetValue(r, 2)).Trim(), stat = Convert.ToString(a2.GetValue(r, 3)).Trim(), file = Convert.ToString(a2.GetValue(r, 4)).Trim()
                    ' A row is logged as failed when its status is non-empty, contains neither 成功
                    ' nor 跳过, and it has a number.
                    If stat <> "" AndAlso Not stat.Contains("成功") AndAlso Not stat.Contains("跳过") AndAlso num <> "" Then Log("[业务] 失败 " & num & "｜" & dNo & "｜" & file, True) : BusinessRunner.SwLog("[业务] 失败 " & num & "｜" & dNo & "｜" & file)
                Next
            End If
        Catch : End Try

        ' ---- 完成票（成功+跳过，排除失败编号）取消选中 ----
        Try
            ' Done set = success numbers minus failed numbers, plus numbers of rows whose status
            ' contains 跳过 and which are not failed.
            Dim failedNos As New HashSet(Of String), doneNos As New HashSet(Of String)
            Dim failD = "", succD = ""
            Try : failD = CType(dic("失败编号"), String) : Catch : End Try
            Try : succD = CType(dic("成功编号"), String) : Catch : End Try
            If failD Is Nothing Then failD = ""
            If succD Is Nothing Then succD = ""
            ' Lists may use ASCII or full-width commas; blank entries are dropped.
            For Each f In failD.Split(","c, "，"c)
                If f.Trim() <> "" Then failedNos.Add(f.Trim())
            Next
            For Each s In succD.Split(","c, "，"c)
                If s.Trim() <> "" AndAlso Not failedNos.Contains(s.Trim()) Then doneNos.Add(s.Trim())
            Next
            Try
                Dim arr = dic("数据")
                If arr IsNot Nothing AndAlso TypeOf arr Is System.Array AndAlso CType(arr, System.Array).Rank = 2 Then
                    Dim a2 = CType(arr, System.Array) : Dim n1 = a2.GetLength(0)
                    For r = 1 To n1
                        Dim num = Convert.ToString(a2.GetValue(r, 1)).Trim(), stat = Convert.ToString(a2.GetValue(r, 3)).Trim()
                        If num <> "" AndAlso stat.Contains("跳过") AndAlso Not failedNos.Contains(num) Then doneNos.Add(num)
                    Next
                End If
            Catch : End Try

            If doneNos.Count > 0 Then
                ' OutDeselectByNos returns how many grid rows it deselected.
                Dim deselected = OutDeselectByNos(String.Join(",", doneNos.ToArray))
                If deselected > 0 Then
                    Log("[业务] 已取消完成票选中 " & deselected & " 行（成功+跳过；失败票保持选中，重跑即补）", True) : BusinessRunner.SwLog("[业务] 已取消完成票选中 " & deselected & " 行（成功+跳过；失败票保持选中，重跑即补）")
                Else
                    ' When no row matched, a diagnostic logs one sample number, the row and
                    ' selection counts, and columns 1 and 2 of the first row for comparison.
                    Dim sample = ""
                    For Each x In doneNos
                        sample = x
                        Exit For
                    Next
                    Dim firstRow = ""
                    If _outRows.Count > 0 AndAlso _outRows(0) IsNot Nothing AndAlso _outRows(0).Length > 2 Then firstRow = _outRows(0)(1) & "｜" & If(_outRows(0)(2) IsNot Nothing, _outRows(0)(2).ToString(), "")
                    Dim probe = "[业务] 选中态诊断：完成集 " & doneNos.Count & " 个（样本[" & sample & "]）零命中；行数 " & _outRows.Count & "，选中 " & lvBizOut.SelectedIndices.Count & "，首行[统一编号|报关单号]=" & firstRow
                    Log(probe, True) : BusinessRunner.SwLog(probe)
                End If
            ElseIf ok <> "0" Then
                ' Success was reported but no number was collected; the raw 成功编号 text is logged,
                ' cut to 60 characters plus an ellipsis.
                Dim ids = "" : Try : ids = CType(dic("成功编号"), String) : Catch : End Try : If ids.Length > 60 Then ids = ids.Substring(0, 60) & "…"
                Dim probe = "[业务] 选中态诊断：完成集为空但汇总成功 " & ok & "（成功编号=[" & ids & "]）" : Log(probe, True) : BusinessRunner.SwLog(probe)
            End If
        Catch : End Try

        ' Set last so the summary replaces any earlier status text.
        SetBizStatus(msg, False)
    End Sub

    ''' <summary>内嵌浏览器按钮入口：对当前详情页做报关单逻辑检查</summary>
    Private Sub EmbedLogicCheckFromButton()

        ' The check runs synchronously on the calling thread; the result or exception message
        ' reaches the form through RunOnUi.
        SetBizStatus("正在校验内嵌浏览器当前详情页…", False)
        Log("[业务] 内嵌窗体按钮：报关单逻辑检查（当前页面）", True)
        Try
            Dim res = BusinessRunner.SwLogicCheckDeclaration("", True)
            RunOnUi(Sub() BizReportLogicCheck(res, "内嵌窗体当前详情页", False))
        Catch ex As Exception
            RunOnUi(Sub() SetBizStatus("》报关单逻辑检查异常：" & ex.Message, True))
        End Try
    End Sub

#End Region

End Class
