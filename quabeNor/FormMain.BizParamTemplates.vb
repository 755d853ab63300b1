' Implements the business panel of the main form. A list-box dispatcher runs the selected named
' functions from _bizFunctions, and thin wrappers pass BusinessRunner results (form and table
' JSON, spreadsheet reads, DLL types, app probes) to the output area and status line. Output rows
' show a preview on click and a detail dialog on double-click, and that dialog can write edits
' back into _outRows. Parameter-box support maps function names to template families, builds each
' family's "key：default （options）" template and aligns saved archives with it. It also migrates
' archives between families and checks that the embedded browser is ready and logged in.
Imports System.Text.RegularExpressions

Partial Public Class FormMain
    Inherits Form

    ''' <summary>
    ''' Dispatches on the action tag. "run_selected" needs a ListBox with at least one selected
    ''' item. Any other tag than the two handled returns an "unknown item" message rather than
    ''' throwing.
    ''' </summary>
    Private Function LbBiz_BizHandler(tag As String, ctl As Object) As String
        Select Case tag
            Case "run_selected"
                Dim lb = TryCast(ctl, ListBox)
                If lb Is Nothing OrElse lb.SelectedIndex < 0 Then Return "未选中任何功能"
                ' Copies the selected items first, so the run loops over a fixed list rather than
                ' the live SelectedItems collection.
                Dim selected As New List(Of String)
                For Each it In lb.SelectedItems
                    selected.Add(it.ToString())
                Next
                For Each nm In selected
                    LogGroupBegin("通关业务 · " & nm)
                    Try
                        ' A name missing from _bizFunctions throws here and is handled like any
                        ' other failure. One function failing does not stop the rest, and Finally
                        ' always closes the log group it opened.
                        _bizFunctions(nm).Invoke()
                    Catch ex As Exception
                        Log("[业务] ✘ 执行失败：" & BusinessRunner.GetInner(ex).Message, True)
                    Finally
                        LogGroupEnd("通关业务 · " & nm)
                    End Try
                Next
                ' The count is the number of functions attempted, failures included.
                Return "已执行 " & selected.Count & " 个功能"
            Case "clear_out"
                SafeInvoke(Sub() OutClearData())
                Return "输出区已清空"
            Case Else
                Return "未知业务项: " & tag
        End Select
    End Function

    Private Sub Biz_SerializeForm()
        Dim js = BusinessRunner.SerializeForm()
        If String.IsNullOrEmpty(js) Then BizOut("未获取到当前表单json数据")
        BizOut(js)
    End Sub

    Private Sub Biz_SerializeTable()
        Dim js = BusinessRunner.SerializeTable()
        If String.IsNullOrEmpty(js) Then BizOut("未获取到当前列表json数据")
        BizOut(js)
    End Sub

    Private Sub Biz_SwSerializeTable()
        ' The status is shown before the blocking call because the first initialisation takes
        ' seconds. An empty result is reported as an initialisation failure or timeout.
        SetBizStatus("正在初始化内嵌浏览器（首次约数秒）…", False)
        Dim js = BusinessRunner.SwSerializeTable()
        If String.IsNullOrEmpty(js) Then
            SetBizStatus("内嵌浏览器初始化失败：请确认已安装 WebView2 Runtime，或初始化超时（详见日志）", True)
        Else
            BizOut(js)
            SetBizStatus("内嵌浏览器列表json已取得", False)
        End If
    End Sub

    Private Sub Biz_ReadActiveCell()
        ' The result is a tuple read as address (Item1), value (Item2) and sheet name (Item3).
        ' Nothing means no running Excel/WPS workbook was reached.
        Dim r = BusinessRunner.GetActiveCell()
        If r Is Nothing Then
            Log("[业务] 未检测到打开的工作簿（若已打开，检查本程序是否以管理员运行）", True)
            SetBizStatus("未附着到运行中的 Excel/WPS——请先打开工作簿再执行", True)
            Return
        End If
        ' A cell with no value shows as "(空)" instead of failing on ToString.
        Dim msg As String = $"工作表[{r.Item3}] {r.Item1} = {If(r.Item2 Is Nothing, "(空)", r.Item2.ToString)}"
        BizOut(msg)
        Log("[业务] " & msg, True)
        SetBizStatus("已读取 " & r.Item1, False)
    End Sub

    Private Sub Biz_ListWorkbooks()
        Dim wbs = BusinessRunner.ListWorkbooks()
        If wbs.Count = 0 Then
            SetBizStatus("无打开的工作簿", True)
            Return
        End If
        BizOut($"共 {wbs.Count} 个工作簿：")
        BizOutData(wbs)
        SetBizStatus($"共 {wbs.Count} 个工作簿", False)
    End Sub

    Private Sub Biz_ReadSelection()
        Dim d As Object = BusinessRunner.ReadSelectionArray()
        ' Anything that is not an Array, such as Nothing, is reported as no selection.
        ' GetLength(1) below assumes a two-dimensional array.
        Dim arr As Array = TryCast(d, Array)
        If arr Is Nothing Then
            SetBizStatus("无选区数据——请先在工作簿中选中单元格区域", True)
            Return
        End If
        BizOutData(arr)
        SetBizStatus($"选区 {arr.GetLength(0)}×{arr.GetLength(1)}", False)
    End Sub

    Private Sub Biz_ReadDataRange()
        Dim ls = txtBizIn.Lines
        ' Needs a non-blank first line; only that line is read. The sheet defaults to "" and
        ' the column spec to Nothing when omitted.
        If ls Is Nothing OrElse ls.Length < 1 OrElse ls(0).Trim() = "" Then
            SetBizStatus("输入框第1行填：工作簿名|工作表名|列规格(可省)", True)
            Return
        End If
        ' For example, "Book1.xlsx|Sheet1|A:C" gives workbook "Book1.xlsx", sheet "Sheet1" and
        ' spec "A:C". A line of just "Book1.xlsx" gives sheet "" and spec Nothing, and segments
        ' past the third are ignored.
        Dim head = ls(0).Split("|"c)
        Dim wbn As String = head(0).Trim()
        Dim shN As String = If(head.Length > 1, head(1).Trim(), "")
        Dim rng As Object = If(head.Length > 2 AndAlso head(2).Trim() <> "", CObj(head(2).Trim()), Nothing)
        Dim d As Object = BusinessRunner.ReadDataArray(wbn, shN, rng, 1, False)
        If d Is Nothing Then
            SetBizStatus("读取失败——未读取到数据（确认工作簿已打开、表名正确）", True)
            Return
        End If
        BizOutData(d)
        ' d is typed Object, so GetLength is resolved late at run time.
        SetBizStatus($"已读取 {d.GetLength(0)} 行", False)
    End Sub

    Private Sub Biz_ListDllTypes()
        ' The filter is the trimmed first input line, or "" when the box has no lines.
        Dim f = If(txtBizIn.Lines IsNot Nothing AndAlso txtBizIn.Lines.Length > 0, txtBizIn.Lines(0).Trim(), "")
        Dim lst = BusinessRunner.ListDllTypes(f)
        BizOut($"匹配 ""{f}"" 的公开类型 {lst.Count} 个：")
        For Each t In lst
            BizOut("  " & t)
        Next
        SetBizStatus($"共 {lst.Count} 个类型，明细见输出列表", False)
    End Sub

    Private Sub Biz_ProbeApps()
        For Each line In BusinessRunner.ProbeRunningApps()
            BizOut(line)
            Log("[诊断] " & line, True)
        Next
        SetBizStatus("诊断完成，明细见输出列表", False)
    End Sub

    ' ---- 输出区互动：单击状态栏显示 / 双击弹窗（自动换行·可缩放·带复制按钮）----

    Private Sub LvBizOut_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' The event also fires when the selection is cleared; with no selected index there is
        ' nothing to show.
        If lvBizOut.SelectedIndices.Count = 0 Then Return
        Dim t = OutRowText(lvBizOut.SelectedIndices(0))
        ' The status line shows at most 100 characters and points to the double-click dialog for
        ' the rest.
        SetBizStatus(If(t.Length > 100, t.Substring(0, 100) & " …（双击查看全文）", t), False)
    End Sub

    Private Sub LvBizOut_DoubleClick(sender As Object, e As EventArgs)
        If lvBizOut.SelectedIndices.Count = 0 Then Return
        ShowBizDetail(OutRowText(lvBizOut.SelectedIndices(0)), lvBizOut.SelectedIndices(0))
    End Sub

    ' 明细弹窗：rowIndex>=0 且该行带行记录 → 可编辑，可「保存回该行」（方便补料号等字段后再导入）
    Private Sub ShowBizDetail(text As String, Optional rowIndex As Integer = -1)
        Dim row As String() = Nothing
        ' A row record is attached only when the index falls inside _outRows. Without one, the
        ' dialog is a read-only viewer with just the copy button.
        If rowIndex >= 0 AndAlso rowIndex < _outRows.Count Then row = _outRows(rowIndex)
        Dim dlg As New Form()
        dlg.Text = "数据明细（自动换行 · 可拖边缩放 · Ctrl+A 全选 / Ctrl+C 复制）" & If(row Is Nothing, "", " · 可编辑保存")
        dlg.Size = New Drawing.Size(780, 560)
        dlg.StartPosition = FormStartPosition.CenterParent
        dlg.ShowInTaskbar = False
        dlg.BackColor = Drawing.Color.White
        dlg.MinimizeBox = False
        Dim tb As New TextBox() With {
            .Multiline = True,
            .ReadOnly = (row Is Nothing),
            .Dock = DockStyle.Fill,
            .ScrollBars = ScrollBars.Vertical,
            .WordWrap = True,
            .Font = New Drawing.Font("Consolas", 10),
            .BackColor = Drawing.Color.White,
            .Text = text
        }
        Dim btnCopyAll As New Button() With {.Text = "复制全文", .Size = New Drawing.Size(110, 32), .Dock = DockStyle.Left}
        Dim bot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 38}
        If row IsNot Nothing Then
            Dim btnSave As New Button() With {.Text = "保存回该行", .Size = New Drawing.Size(120, 32), .Dock = DockStyle.Left, .Enabled = False}
            ' Save stays disabled until the text changes and is disabled again after each save.
            AddHandler tb.TextChanged, Sub() btnSave.Enabled = True
            AddHandler btnSave.Click,
                Sub()
                    ' Rebuilds the stored row cell by cell from OutColumns, pairing entry i with
                    ' cell i. The handler does not read tb.Text directly.
                    Dim arr = _outRows(rowIndex)
                    Dim kps = OutColumns
                    For i = 0 To arr.Length - 1
                        ' Splits on the first " = " only, so values may themselves contain " = ".
                        ' Entries without it leave that cell unchanged.
                        Dim kv = kps(i).Split({" = "}, 2, StringSplitOptions.None)
                        If kv.Length < 2 Then Continue For
                        Dim k As String = kv(0)
                        Dim v As String = kv(1)
                        Dim j As Integer = k.IndexOf(" ")
                        ' The field name is the trailing run of CJK, Latin, "_" or "/" characters.
                        ' For example, key "3 序号" gives pure "序号" and idx "3". Without a match it
                        ' falls back to the text before the first space, or the whole key.
                        Dim m As Match = Regex.Match(k, "[\u4E00-\u9FA5A-Za-z_/]+$")
                        Dim pure As String = If(m.Success, m.Value, If(j > 0, k.Substring(0, j), k))
                        Dim idx As String = ""
                        Dim mi As Match = Regex.Match(k, "^\s*(\d+)")
                        If mi.Success Then idx = mi.Groups(1).Value
                        ' 序号 takes the number captured from the key. 历史记录 is normalised to "已保存"
                        ' or blank. Every other field takes the value as written.
                        Select Case pure
                            Case "序号"
                                If idx <> "" AndAlso idx <> "-1" Then arr(i) = idx
                            Case "历史记录"
                                If v = "已保存" OrElse idx = "-1" Then arr(i) = "已保存" Else arr(i) = ""
                            Case Else
                                If v = "√" Then arr(i) = "√" Else If v = "×" Then arr(i) = "×" Else arr(i) = v
                        End Select
                    Next
                    ' Redraws the output page so the saved row shows at once.
                    UpdateOutPage()
                    btnSave.Enabled = False
                    SetBizStatus("已保存回第 " & (rowIndex + 1) & " 行（可继续在输出区双击其它行编辑）", False)
                End Sub
            bot.Controls.Add(btnSave)
        End If
        bot.Controls.Add(btnCopyAll)
        AddHandler btnCopyAll.Click, Sub() CopyBizToClipboard(tb.Text, btnCopyAll)
        ' Keeps a reference to this dialog's text box in the _bizDetailBox field.
        _bizDetailBox = tb
        dlg.Controls.Add(tb)
        dlg.Controls.Add(bot)
        tb.SelectionStart = 0
        tb.SelectionLength = 0
        If row IsNot Nothing Then tb.Focus()
        ' Modal: this call blocks until the dialog closes.
        dlg.ShowDialog(Me)
    End Sub

    Private Sub CopyBizToClipboard(text As String, btn As Button)
        If String.IsNullOrEmpty(text) Then SetBizStatus("内容为空，无需复制", True) : Return
        Try
            ' Keeps the data on the clipboard after the program exits, retrying up to 10 times 100
            ' ms apart when the clipboard is locked. If it still fails, the Catch suggests copying
            ' by keyboard instead.
            Clipboard.SetDataObject(text, True, 10, 100)
            SetBizStatus("已复制到剪贴板", False)
        Catch ex As Exception
            Log("[业务] 剪贴板被占用，复制失败：" & BusinessRunner.GetInner(ex).Message, True)
            SetBizStatus("剪贴板被占用：请在明细窗内 Ctrl+A 全选后按 Ctrl+C 复制", True)
        End Try
    End Sub

    ' ---- 全局通道 & 跨版块共享参数框 ----

    Private Function BizParamFamily(name As String) As String
        ' Maps a business function name to the family key under which its parameter template and
        ' archive are kept. Several functions can share a family, for example the two that both
        ' use 报关单编号清单. Unknown names map to themselves.
        Select Case name
            Case "登录单一窗口" : Return "登录"
            Case "报关数据查询" : Return "报关数据查询"
            Case "核注数据查询" : Return "核注数据查询"
            Case "遍历查询提取" : Return "遍历查询提取"
            Case "获取报关单数据", "报关单逻辑检查" : Return "报关单编号清单"
            Case "批量导出报关单" : Return "批量导出"
            Case "批量导出核注清单" : Return "批量导出核注"
            Case "下载报关单" : Return "下载报关单"
            Case "获取报关查询列表" : Return "查询列表"
            Case "获取核注清单查询列表" : Return "查询列表核注"
            Case "导入报关单数据" : Return "导入报关单数据"
            Case "导入核注清单数据" : Return "导入核注清单数据"
            Case "导入转关单数据" : Return "转关单数据导入"
            Case "转关单模版上传" : Return "转关单模版上传"
            Case Else : Return name
        End Select
    End Function

    ' 读盘时把存档按当前模版对齐：补缺键、同步可选项尾注，通道行置顶
    Private Function AlignSavedWithTemplate(family As String, saved As String) As String
        ' An empty archive is returned as is, and so is any archive whose family has no template.
        If String.IsNullOrEmpty(saved) Then Return saved
        Dim tmpl = BizParamTemplate(family)
        If tmpl = "" Then Return saved
        ' 模版拆行
        Dim tmplLines As New List(Of String)
        ' Line endings are normalised to LF so CRLF, CR and LF input all split the same way. Blank
        ' lines are dropped and every line is trimmed.
        For Each ln0 In tmpl.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            If ln0.Trim() <> "" Then tmplLines.Add(ln0.Trim())
        Next
        ' 存档拆行
        Dim savedLines As New List(Of String)
        For Each ln0 In saved.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            If ln0.Trim() <> "" Then savedLines.Add(ln0.Trim())
        Next
        ' 存档同名项同步模版的可选项尾注；存档缺的键补到末尾
        For Each t In tmplLines
            Dim tt As String = t.Trim()
            If tt = "" Then Continue For
            ' Template lines are keyed on the full-width colon only; saved lines below accept
            ' either colon. A line whose colon is first or missing is skipped.
            Dim ti As Integer = tt.IndexOf("："c)
            If ti <= 0 Then Continue For
            Dim key As String = tt.Substring(0, ti).Trim()
            Dim sv As String = BizCycleTailText(tt.Substring(ti + 1))
            Dim repl As Boolean = False
            For i = 0 To savedLines.Count - 1
                Dim sl As String = If(savedLines(i), "").Trim()
                Dim si As Integer = sl.IndexOf("："c)
                If si < 0 Then si = sl.IndexOf(":"c)
                ' Only the first saved line with the same key is matched. When the template's
                ' option tail is non-empty, it is appended if the saved line has none, or swapped
                ' in after BizCleanCycleTail if it differs.
                If si > 0 AndAlso sl.Substring(0, si).Trim() = key Then
                    repl = True
                    If sv <> "" Then
                        Dim cur0 As String = BizCycleTailText(sl)
                        If cur0 = "" Then
                            savedLines(i) = sl & sv
                        ElseIf cur0 <> sv Then
                            savedLines(i) = BizCleanCycleTail(sl) & sv
                        End If
                    End If
                    Exit For
                End If
            Next
            ' A key the archive lacks is appended with the template's whole line, default
            ' included. For example, template keys A, B and C against an archive holding only B
            ' give B then A then C.
            If Not repl Then savedLines.Add(tt)
        Next
        ' 通道键移到第 0 行
        If tmpl.Contains("通道：") OrElse tmpl.Contains("通道:") Then
            For i = 0 To savedLines.Count - 1
                Dim sl As String = If(savedLines(i), "").Trim()
                Dim si As Integer = sl.IndexOf("："c)
                If si < 0 Then si = sl.IndexOf(":"c)
                If si > 0 AndAlso sl.Substring(0, si).Trim() = "通道" Then
                    If i > 0 Then savedLines.RemoveAt(i) : savedLines.Insert(0, sl)
                    Exit For
                End If
            Next
        End If
        ' Rejoined with CRLF; blank lines from the archive do not survive.
        Return String.Join(vbCrLf, savedLines.ToArray())
    End Function

    ' 数据查询类「核心骨架」（不带通道行，供各分支拼模版用）
    Private Function BizTplQueryListCore() As String
        ' Shared core for both query-list families: 查询列表 puts a channel row before it, while
        ' 查询列表核注 uses it alone.
        Return "获取范围：当前页 （当前页|全量）" & vbCrLf &
            "累加模式：替换 （替换|累加）" & vbCrLf &
            "筛选方式： （空|排除|保留）" & vbCrLf &
            "筛选栏目：" & vbCrLf &
            "筛选文本："
    End Function
    ''' <summary>
    ''' Shared export core: 批量导出 adds a channel row, and 批量导出核注 uses it alone.
    ''' </summary>
    Private Function BizTplBatchExportCore() As String
        Return "编号清单：" & vbCrLf &
            "填表模式：批量填表 （批量填表|缓存填表|逐票填表|输出区表头|输出区表体|输出区合并）" & vbCrLf &
            "保存格式：Excel表格 （Excel表格|JSON文件）" & vbCrLf &
            "保存目录：D:\Chrome下载"
    End Function

    ''' <summary>
    ''' Each line is "key：default （opt1|opt2|…）" with full-width colon and parentheses. The text is
    ''' rebuilt on each call, so parts from DecQueryDateWordNow and TransitDateRing may differ
    ''' between calls.
    ''' </summary>
    Private Function BizParamTemplate(family As String) As String
        Select Case family
            Case "报关数据查询"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf &
                       "报关单类型：一般报关单 （一般报关单|备案清单）" & vbCrLf &
                       "进出口标志：进口 （进口|出口）" & vbCrLf &
                       "是否结关：是 （是|否）" & vbCrLf &
                       "企业类别：报关申报单位 （报关申报单位|报关收发货人）" & vbCrLf &
                       "日期区间：" & DecQueryDateWordNow("本月") & " （今天|本周|上周|本月|上月|最近7天|最近1月|半年|今年）"
            Case "核注数据查询"
                Return "企业类型：申报单位 （经营单位|申报单位）" & vbCrLf &
                       "企业海关编码：" & vbCrLf &
                       "进出口：进口 （进口|出口）" & vbCrLf &
                       "日期组：录入日期 （录入日期|申报日期）" & vbCrLf &
                       "查询区间：默认 （今天|昨天|本周|本月|默认）" & vbCrLf &
                       "数据状态：全部" & vbCrLf &
                       "清单编号：" & vbCrLf &
                       "统一编号："
            Case "遍历查询提取"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf &
                       "日期区间：" & DecQueryDateWordNow("本月") & " （今天|本周|上周|本月|上月|最近7天|最近1月|半年|今年）" & vbCrLf &
                       "间隔月数：6 （1|3|6|12）" & vbCrLf &
                       "去重：是 （是|否）" & vbCrLf &
                       "报关单类型：一般报关单 （空|一般报关单|备案清单）" & vbCrLf &
                       "进出口标志： （空|进口|出口）" & vbCrLf &
                       "是否结关： （空|是|否）" & vbCrLf &
                       "企业类别：报关申报单位 （报关申报单位|报关收发货人）"
            Case "批量导出"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf & BizTplBatchExportCore()
            Case "批量导出核注"
                Return BizTplBatchExportCore()
            Case "下载报关单"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf &
                       "单据类型：" & vbCrLf &
                       "水印PDF：" & vbCrLf &
                       "保存目录：D:\Chrome下载"
            Case "报关单编号清单"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf &
                       "编号清单："
            Case "查询列表"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf & BizTplQueryListCore()
            Case "查询列表核注"
                Return BizTplQueryListCore()
            Case "登录"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf &
                       "版块序号/网址：1 （1=货物申报|2=转关系统|3=手册|4=账册|5=特区|6=保税|7=税费支付|8=减免税）" & vbCrLf &
                       "卡口令："
            Case "转关单模版上传"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf &
                       "版块序号：2 （1|2|3|4|5|6|7|8）" & vbCrLf &
                       "模版文件路径：C:\.torvevel\单一窗口平台转关单数据导入模板（2007版）.xlsx"
            Case "转关单数据导入"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf &
                       "执行环节：两者均做 （仅生成模版|仅上传模版|两者均做）" & vbCrLf &
                       "关区模式：重庆关区 （重庆关区|成都关区|郑州关区|测试模式）" & vbCrLf &
                       "转关方式： （22=直转|33=联运中转|BB=跨境电商/免税品|EE=中欧班列|ZZ=其他）" & vbCrLf &
                       "预计抵运指运地日期： （" & TransitDateRing() & "）" & vbCrLf &
                       "特殊模式： （空|西安模式=重庆关区模式内分流）" & vbCrLf &
                       "箱号模式：2 （1=录首个箱号|2=录全部箱号）" & vbCrLf &
                       "所有商品完整录入：否 （是|否）" & vbCrLf &
                       "成交数量：否 （是|否）" & vbCrLf &
                       "品名加等：是 （是|否）" & vbCrLf &
                       "境内运输方式名称：" & vbCrLf &
                       "境内运输工具编号：" & vbCrLf &
                       "车次号/航次：" & vbCrLf &
                       "运输工具英文名：" & vbCrLf &
                       "英文航次：" & vbCrLf &
                       "关锁号：" & vbCrLf &
                       "承运单位名称：" & vbCrLf &
                       "备注：" & vbCrLf &
                       "保存路径：C:\.torvevel\单一窗口平台转关单数据导入模板（2007版）.xlsx"
            Case "导入报关单数据"
                Return "通道：Chrome （Chrome|内嵌浏览器）" & vbCrLf &
                       "导入内容：表头 （表头|表体|全部）" & vbCrLf &
                       "表体模式：追加 （追加|重载）"
            Case "导入核注清单数据"
                Return "导入模式：报关单合并 （报关单合并|核注清单合并）" & vbCrLf &
                       "表体模式：追加 （追加|重载）" & vbCrLf &
                       "料号前段：" & vbCrLf &
                       "料号起始值：001" & vbCrLf &
                       "报关单商品序号：否 （否|是）" & vbCrLf &
                       "危化品标志：" & vbCrLf &
                       "进出口： （进口|出口）"
            ' Unknown families return "", which AlignSavedWithTemplate treats as having no
            ' template.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' True only when the current parameter box has a 通道 value containing "内嵌", for example
    ''' "内嵌浏览器". A missing box or any exception counts as Chrome.
    ''' </summary>
    Private Function BizUseEmbedChannel() As Boolean
        Try
            If txtBizIn Is Nothing Then Return False
            Return BizParamGet(BizParamDict(Nothing), "通道", "").Contains("内嵌")
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Two checks run in order: the embedded browser must be ready, and its current URL must look
    ''' logged in.
    ''' </summary>
    Private Function BizEmbedGate() As Boolean
        If Not BusinessRunner.SwLightReady() Then
            SetBizStatus("内嵌浏览器未打开：请先运行 登录单一窗口（通道行选 内嵌浏览器）登录并打开内嵌浏览器，再执行本功能", True)
            Return False
        End If
        Dim u As String = ""
        ' If the URL call throws, u stays "" and the check below fails.
        Try : u = BusinessRunner.SwLightUrl() : Catch : End Try
        Dim ul = u.ToLower()
        ' Fails when the URL is empty, contains "cas." or "/cas/", or contains "login", compared
        ' in lower case. For example, ".../cas/login" and "" both fail.
        If Not (u <> "" AndAlso Not ul.Contains("cas.") AndAlso Not ul.Contains("/cas/")) OrElse ul.Contains("login") Then
            SetBizStatus("内嵌浏览器未登录单一窗口：请先运行 登录单一窗口（通道行选 内嵌浏览器）登录，再执行本功能", True)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copies an old family's archive into a new family only when the new one is still empty and
    ''' the old one is not. 通道 lines are dropped on the way, for example "通道：Chrome" then "编号清单：…"
    ''' becomes just "编号清单：…". Any error is swallowed, leaving the archive as it was.
    ''' </summary>
    Private Sub MigrateSplitFamilyArchive(newFam As String, oldFam As String)
        Try
            If ConfigStore.GetString("参数框", newFam, "") <> "" Then Return
            Dim old = ConfigStore.GetString("参数框", oldFam, "")
            If old = "" Then Return
            Dim ln As New List(Of String)
            For Each raw In old.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
                Dim t = raw.Trim()
                If t = "" Then Continue For
                Dim i = t.IndexOf("："c)
                If i < 0 Then i = t.IndexOf(":"c)
                If i > 0 AndAlso t.Substring(0, i).Trim() = "通道" Then Continue For
                ln.Add(t)
            Next
            If ln.Count > 0 Then ConfigStore.SetValue("参数框", newFam, String.Join(vbCrLf, ln.ToArray()))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The combo works as an action picker. Index 0 is a placeholder, and picking any later item
    ''' applies that channel globally, then resets to 0. _cboChannelBusy keeps the reset from
    ''' re-entering this handler.
    ''' </summary>
    Private Sub CboBizChannel_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _cboChannelBusy OrElse cboBizChannel Is Nothing Then Return
        Dim idx = cboBizChannel.SelectedIndex
        If idx <= 0 Then Return
        Dim v As String = CStr(cboBizChannel.SelectedItem)
        _cboChannelBusy = True
        Try
            BizApplyGlobalChannel(v)
        Finally
            cboBizChannel.SelectedIndex = 0
            _cboChannelBusy = False
        End Try
    End Sub

End Class
