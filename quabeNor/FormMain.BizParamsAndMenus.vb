' Parses the business-function parameter text into a case-insensitive key/value dictionary, lays
' out the business panel, shows status text, runs the selected business function and builds the
' right-click menus of the business list and the output list. BizParamDict reads txtBizIn unless
' text is passed in, and BizParamGet queries the result with an exact match first and a
' key-substring match second. LayoutBusiness sets absolute bounds for every control from the
' client size, the widest list item and the input line count. The run button doubles as a stop
' request while _traverseRunning is set. Menus are created on first use and cached in fields, and
' both spreadsheet imports replace _outRows entirely and then reset the columns.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VelreDex.MenuCOM

Partial Public Class FormMain
    Inherits Form

' ══════════════════════════════════════════════════════════════════════
' 参数解析（"业务功能" + 参数）
' 参数格式：每行一项 键：值 → Dictionary(OrdinalIgnoreCase)
' ══════════════════════════════════════════════════════════════════════

Private Function BizParamDict(Optional text As String = Nothing) As Dictionary(Of String, String)
    ' Keys compare case-insensitively, so "Key" and "key" share one entry and a later line
    ' overwrites an earlier one.
    Dim d = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' Any exception ends parsing silently, and the entries collected so far are still returned.
    Try
        ' Explicit text wins; otherwise txtBizIn is read, and a missing control or null Text gives
        ' an empty source and an empty dictionary.
        Dim src As String = If(text Is Nothing, If(txtBizIn Is Nothing, "", If(txtBizIn.Text, "")), text)

        ' CRLF and lone CR are folded to LF first, so every line-ending style yields one entry per
        ' line.
        For Each raw In src.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
            Dim t = raw.Trim()
            If t = "" Then Continue For

            ' The full-width colon is tried first, so "a:b：c" splits at the full-width one into
            ' key "a:b" and value "c".
            Dim i = t.IndexOf("："c) ' 全角冒号
            If i < 0 Then i = t.IndexOf(":"c) ' 半角冒号
            ' A line with no colon, or one that starts with a colon, goes under 裸值, and only the
            ' last such line survives.
            If i > 0 Then
                Dim k = t.Substring(0, i).Trim()
                Dim v = t.Substring(i + 1).Trim()
                If k <> "" Then d(k) = BizCleanCycleTail(v)
            Else
                d("裸值") = t
            End If
        Next
    Catch
    End Try
    Return d
End Function

''' <summary> 从业务解析结果取参数，容忍用户写法不一：
''' 1）键名精确匹配；2）键名包含关系（如键"寄录酬"也能用"录酬"）；
''' 3）都没有 → 返回 defVal（默认空串）</summary>
Private Function BizParamGet(d As Dictionary(Of String, String), key As String, Optional defVal As String = "") As String
    If d Is Nothing OrElse key = "" Then Return defVal
    Dim v As String = "" : If d.TryGetValue(key, v) Then Return v
    ' Fallback scans in dictionary enumeration order and returns the first key that contains the
    ' request. String.Contains here is ordinal and case-sensitive, unlike the exact lookup above.
    For Each kv In d
        If kv.Key.Contains(key) Then Return kv.Value
    Next
    Return defVal
End Function

''' <summary>
''' Returns True at the first non-title line whose full-width colon sits at index 2 to 8 with every
''' character before it in U+4E00 to U+9FA5. For example, "寄件人：x" has the colon at 3 and matches,
''' while "A1：x" fails the range check.
''' </summary>
Private Function IsOtherBizParamResidue(text As String) As Boolean
    If String.IsNullOrEmpty(text) Then Return False
    ' CRLF becomes two LFs here, but the resulting empty lines have no colon and are dropped by
    ' the index check.
    For Each raw In text.Replace(vbCr, vbLf).Split(ControlChars.Lf)
        Dim t = raw.Trim()
        If IsBizTemplateTitle(t) Then Continue For
        ' 形如"键：值"：全角冒号位于第 2～8 位，且其前均为中文字符
        Dim i = t.IndexOf("："c)
        If i < 2 OrElse i > 8 Then Continue For
        Dim zh = True
        For k = 0 To i - 1
            Dim ch = AscW(t(k))
            If ch < &H4E00 OrElse ch > &H9FA5 Then zh = False : Exit For
        Next
        If zh Then Return True
    Next
    Return False
End Function


#Region "布局（随窗体尺寸平滑变化，业务功能列表按内容撑宽）"

Private Sub LayoutBusiness()
    ' Layout is skipped until both panels exist, because every coordinate below is relative to
    ' pnlHeader.Bottom.
    If pnlBiz Is Nothing OrElse pnlHeader Is Nothing Then Return
    Dim top = pnlHeader.Bottom, w = ClientSize.Width, h = ClientSize.Height - top
    pnlBiz.SetBounds(0, top, w, h)   ' 主区铺满

    ' 1) 业务功能列表宽度：跟随最长项文本，钳在 [基准, 320]
    Dim bizListW As Integer = 206                ' 基准宽
    ' Each item is measured with the list font plus 16. For example, a 250 px item gives 266, and
    ' a 400 px item gives 416, which is then clamped to 320. A measuring failure falls back to the
    ' 206 base.
    If lbBiz IsNot Nothing AndAlso lbBiz.Items.Count > 0 Then
        Try
            For Each it In lbBiz.Items
                Dim tw = TextRenderer.MeasureText(CStr(it), lbBiz.Font).Width
                If tw + 16 > bizListW Then bizListW = tw + 16   ' 16=滚动条+内边距
            Next
        Catch ex As Exception
            bizListW = 206
        End Try
    End If
    If bizListW > 320 Then bizListW = 320   ' 列表不得太宽：为右侧留点空间
    ' Left edge of the right column: a 20 margin, then the list width, then a 15 gap.
    Dim rx As Integer = 20 + bizListW + 15

    ' 2) 数据源输入框高度：跟随文字行数，自动撑高（6 行至 12 行）
    Dim rowH As Integer = 17
    Try
        If txtBizIn IsNot Nothing AndAlso txtBizIn.Font IsNot Nothing Then
            rowH = Math.Max(8, txtBizIn.Font.Height)   ' 行高 = 当前字号实高
        End If
    Catch
    End Try
    Dim neededLines As Integer = 6
    Try
        If txtBizIn IsNot Nothing Then
            Dim tlines = txtBizIn.Lines.Length
            ' The line count is clamped to 6 through 12, so 3 lines reserve 6 rows and 20 lines
            ' reserve 12.
            If tlines > neededLines Then neededLines = Math.Min(tlines, 12)
        End If
    Catch
    End Try
    ' With rowH 17 and 6 lines: 17*6 + 8 + 8 + 2 = 120.
    Dim txtH As Integer = rowH * neededLines + 8 + rowH \ 2 + 2

    ' 3) 输入框最高不超过中区可用高度的一半，并为输出区至少留 60
    Dim availH As Integer = h - 48 - 30 - 24
    ' Half the available height, but at most availH-60 so the output keeps 60, and never below 60.
    ' For example, h=400 gives availH 298 and min(149, 238)=149, while h=150 gives availH 48 and
    ' min(24, -12), which is raised to 60.
    Dim outBorderH As Integer = Math.Max(60, Math.Min(availH \ 2, availH - 60))
    If txtH > outBorderH Then txtH = outBorderH
    If txtH < 60 Then txtH = 60

    ' 4) 左列几何：标题/列表/运行
    lblBizTitle.SetBounds(20, 15, bizListW, 20)
    ' 右上：切换窗口按钮
    Dim cb As Integer = 102
    btnSwWin.SetBounds(w - 30 - cb, 9, cb, 34)
    Dim leftBlock As Integer = h - 48 - 40 - 28 - 24   ' 左列可用高度
    ' 业务功能列表
    Dim tbh As Integer = 316
    Try
        ' 以列表实际所需高度为准
        If lbBiz IsNot Nothing AndAlso lbBiz.Items.Count > 0 Then
            ' With items present, the list's preferred height wins, so all items can show without
            ' scrolling when space allows.
            tbh = lbBiz.PreferredHeight + 4
        End If
    Catch
        tbh = 316
    End Try
    If tbh < 316 Then tbh = 316
    ' The list is at least 316 tall and at most max(316, leftBlock-60). For example, leftBlock 500
    ' with tbh 400 gives 400 and a status area of 100. When space is short, statusH stays at 60
    ' even if it then runs past the bottom.
    Dim bizLb As Integer = Math.Min(tbh, Math.Max(316, leftBlock - 60))
    Dim statusH As Integer = Math.Max(60, leftBlock - bizLb)   ' 状态区高度
    lbBiz.SetBounds(20, 48, bizListW, bizLb)
    btnBizRun.SetBounds(20, 48 + bizLb + 8, 110, 32)

    ' 5) 右列：数据源/输出
    lblBizIn.SetBounds(rx, 15, 220, 20)
    cboBizChannel.SetBounds(rx + 232, 12, 150, 24)
    pnlBizInBorder.SetBounds(rx, 48, w - rx - 20, txtH)
    lblBizOut.SetBounds(rx, 48 + txtH + 8, w - rx - 20, 20)
    ' The output frame fills the rest of the height down to a 24 bottom margin, below the input
    ' frame and its 22-pixel label band.
    pnlBizOutBorder.SetBounds(rx, 48 + txtH + 30, w - rx - 20, h - (48 + txtH + 30) - 24)

    ' 6) 左下状态栏：位于运行按钮下方
    Dim statY As Integer = 48 + bizLb + 8 + 32 + 28
    lblBizStatusTitle.SetBounds(20, statY - 20, bizListW, 20)
    pnlBizStatusBorder.SetBounds(20, statY, bizListW, statusH)
End Sub

#End Region

#Region "状态文本"

''' <summary>提示信息按行拆分，每行前添加项目符号 •，以换行连接</summary>
Private Function TipLines(tip As String) As String
    ' Null or empty input is returned unchanged.
    If String.IsNullOrEmpty(tip) Then Return tip
    Dim lines = tip.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
    Dim sb As New List(Of String)()
    For Each ln In lines
        ' Only trailing whitespace is trimmed, so leading indentation survives after the bullet;
        ' blank lines are dropped.
        Dim t = ln.TrimEnd() : If t <> "" Then sb.Add("• " & t)
    Next
    ' Whitespace-only input yields no bullets and is returned as given.
    If sb.Count = 0 Then Return tip
    Return String.Join(vbCrLf, sb.ToArray())
End Function

''' <summary>设置"业务状态"文字；文本为空时显示默认提示</summary>
Private Sub SetBizStatus(text As String, Optional isWarn As Boolean = False)
    ' An empty text shows the ready prompt. A warning uses red, and anything else uses grey.
    Dim msg = If(String.IsNullOrEmpty(text), "就绪。选择功能后此显示状态提示。", text)
    SafeInvoke(Sub()
                   txtBizStatus.Text = msg
                   txtBizStatus.ForeColor = If(isWarn, Color.FromArgb(200, 60, 50), Color.FromArgb(90, 100, 110))
               End Sub)
End Sub

#End Region

#Region "通关业务 · 事件"

Private Sub BtnBizRun_Click(sender As Object, e As EventArgs)
    ' While a traversal runs, the same button only sets _traverseStop and returns, without
    ' starting another function.
    If _traverseRunning Then
        _traverseStop = True
        SetBizStatus("已请求停止——当前组完成后终止遍历（已完成部分照常写入输出区）")
        Return
    End If
    If lbBiz.SelectedIndex < 0 Then SetBizStatus("请先在列表中选择一个业务功能", True) : Return
    Dim bizName = lbBiz.SelectedItem.ToString()
    Dim origText = btnBizRun.Text
    ' The relabel, disable and log-group start are undone in Finally, so a throwing function still
    ' restores the button and closes the log group.
    btnBizRun.Text = "正在运行…" : btnBizRun.Enabled = False : LogGroupBegin("通关业务 · " & bizName)
    Try
        ' The lookup uses the item's display text. A name missing from _bizFunctions throws, and
        ' that failure is reported like any other.
        _bizFunctions(bizName).Invoke()
    Catch ex As Exception
        ' The log records the inner exception's message, while the status line shows the outer
        ' one.
        Log("[业务] ✘ 执行失败：" & BusinessRunner.GetInner(ex).Message, True)
        SetBizStatus("执行失败：" & ex.Message, True)
    Finally
        LogGroupEnd("通关业务 · " & bizName) : btnBizRun.Text = origText : btnBizRun.Enabled = True
    End Try
End Sub

''' <summary>右键：选中鼠标所在项后弹出业务列表菜单</summary>
Private Sub LbMenus_MouseUp(sender As Object, e As MouseEventArgs)
    If e.Button <> MouseButtons.Right Then Return
    Dim lb = TryCast(sender, ListBox) : If lb Is Nothing Then Return
    Dim idx = lb.IndexFromPoint(e.Location)
    ' An item that is already selected keeps the current multi-selection. A click on empty space
    ' (idx -1) leaves the selection as it is.
    If idx >= 0 AndAlso Not lb.GetSelected(idx) Then lb.SelectedIndex = idx
    LbBizMenu().LbMenu(lb, "menu", "", -1, -1)
End Sub

#End Region

#Region "业务列表右键菜单"

Private Function LbBizMenu() As MenuCOM
    ' Built once and reused; later calls return the cached menu with its handler and items intact.
    If _lbBizMenu Is Nothing Then
        _lbBizMenu = New MenuCOM()
        _lbBizMenu.BizHandler = AddressOf LbBiz_BizHandler
        _lbBizMenu.AddBizItem("执行选中功能", "run_selected")
        _lbBizMenu.AddBizItem("清空输出列表", "clear_out")
    End If
    Return _lbBizMenu
End Function

#End Region

#Region "输出列表右键菜单"

Private Function LvBizOutMenu() As MenuCOM
    If _lvMenu Is Nothing Then
        _lvMenu = New MenuCOM()
        _lvMenu.MoveOpsGrouped = True
        ' 业务扩展
        _lvMenu.AddBizItem("从单元格区域导入", "import_cells")
        _lvMenu.AddBizItem("从单元格区域导入选择行", "import_selrows")
        _lvMenu.AddBizItem("从单元格区域读入一列", "import_col")    ' 粘贴一列
        _lvMenu.AddBizItem("导出到活动单元格", "export_cells")
        _lvMenu.AddBizItem("读入目录文件名列表（选文件夹）", "import_dir")
        _lvMenu.AddBizItem("整理数据表（表头数据为准）", "sort_dec_head")
        _lvMenu.AddBizItem("整理数据表（列表编号为准）", "sort_dec_list")
        ' Labels and tags are two "|"-separated lists paired by position, so both lists must keep
        ' the same order and count.
        _lvMenu.AddBizGroup("与 Excel/WPS 选区比对（右键所在列）", "列表：把选区里也有的行选中|列表：把选区里没有的行选中|单元格：把与列表选中行相同的格选中|单元格：把列表选中行没有的格选中", "cmp_both|cmp_lb_only|cmp_sel_both|cmp_rg_only", "|")
        _lvMenu.BizHandler = AddressOf LvBizOut_BizHandler
    End If
    Return _lvMenu
End Function

''' <summary>输出列表右键菜单的业务项分派</summary>
Private Function LvBizOut_BizHandler(tag As String, ctl As Object) As String
    ' The import/export handlers report through the status line, so they get a fixed reply; the
    ' compare, directory and sort cases return their own result text.
    Select Case tag
        Case "import_cells" : OutMenu_Import(Nothing, EventArgs.Empty) : Return "导入完成（详见状态栏）"
        Case "import_selrows" : OutMenu_ImportRows(Nothing, EventArgs.Empty) : Return "导入选择行完成（详见状态栏）"
        Case "import_col" : OutMenu_ImportColumn(Nothing, EventArgs.Empty) : Return "读入一列完成（详见状态栏）"
        Case "export_cells" : OutMenu_Export(Nothing, EventArgs.Empty) : Return "导出完成（详见状态栏）"
        Case "cmp_both" : Return OutCompare_SelectListRows(False)
        Case "cmp_lb_only" : Return OutCompare_SelectListRows(True)
        Case "cmp_sel_both" : Return OutCompare_SelectCells(False)
        Case "cmp_rg_only" : Return OutCompare_SelectCells(True)
        Case "import_dir" : Return OutImportDirectory()
        Case "sort_dec_head" : Return OutSortDeclarationSheets(False)
        Case "sort_dec_list" : Return OutSortDeclarationSheets(True)
    End Select
    Return "未知业务项: " & tag
End Function

''' <summary>输出列表右键：记录所点的列号，再绑定数据并弹出菜单</summary>
Private Sub LvBizOut_MouseUp(sender As Object, e As MouseEventArgs)
    If e.Button <> MouseButtons.Right Then Return
    Try
        Dim hit = lvBizOut.HitTest(e.Location)
        If hit IsNot Nothing AndAlso hit.SubItem IsNot Nothing AndAlso hit.Item IsNot Nothing Then
            ' Stores the clicked column's index, with -1 mapped to 0. A click that hits no item
            ' leaves the previous column value in place.
            _lastRightCol = hit.Item.SubItems.IndexOf(hit.SubItem) : If _lastRightCol < 0 Then _lastRightCol = 0
        End If
    Catch
    End Try
    ' Rebinding before each popup lets the menu work on the current _outRows.
    LvBizOutMenu().LvBind(lvBizOut, _outRows)
    LvBizOutMenu().LvMenu(lvBizOut, "menu", "", -1, -1)
End Sub

#End Region

#Region "输出列表菜单（ContextMenuStrip）"

''' <summary>输出列表的右键菜单，首次调用时创建：导入/导出、复制粘贴、选择、排序去重、移动、删除与统计</summary>
Private Function OutMenu() As ContextMenuStrip
    ' Created once; later calls return the cached strip, so items and the Opening handler are
    ' never added twice.
    If _outMenu IsNot Nothing Then Return _outMenu
    _outMenu = New ContextMenuStrip()
    OutMenuAdd("从单元格区域导入", AddressOf OutMenu_Import)
    OutMenuAdd("从单元格区域导入选择行", AddressOf OutMenu_ImportRows)
    OutMenuAdd("从单元格区域读入一列", AddressOf OutMenu_ImportColumn)
    OutMenuAdd("导出到活动单元格", AddressOf OutMenu_Export)
    _outMenu.Items.Add(New ToolStripSeparator())
    OutMenuAdd("复制选中行（Ctrl+C，可直贴 Excel/WPS）", AddressOf OutMenu_CopySelected)
    OutMenuAdd("复制本列表框", AddressOf OutMenu_CopyAll)
    OutMenuAdd("粘贴至选中行（Ctrl+V，从 Excel/WPS 粘贴自动分列）", AddressOf OutMenu_Paste)
    _outMenu.Items.Add(New ToolStripSeparator())
    OutMenuAdd("全选（Ctrl+A）", AddressOf OutMenu_SelectAll)
    OutMenuAdd("反转选中", AddressOf OutMenu_Invert)
    OutMenuAdd("点击项相同值选择", AddressOf OutMenu_SameValue)
    OutMenuAdd("选中所有重复项", AddressOf OutMenu_SelectDuplicates)
    _outMenu.Items.Add(New ToolStripSeparator())
    OutMenuAddHint("提示：点击列头可按该列排序，再点同列切换升降")
    OutMenuAdd("排序_按文本（首列）", AddressOf OutMenu_SortText)
    OutMenuAdd("排序_按数字（首列）", AddressOf OutMenu_SortNumeric)
    OutMenuAdd("去重（整行）", AddressOf OutMenu_Dedupe)
    _outMenu.Items.Add(New ToolStripSeparator())
    OutMenuAdd("跳转至首行", AddressOf OutMenu_JumpFirst)
    OutMenuAdd("跳转至尾行", AddressOf OutMenu_JumpLast)
    OutMenuAdd("移动至首行", AddressOf OutMenu_ToTop)
    OutMenuAdd("移动至尾行", AddressOf OutMenu_ToBottom)
    OutMenuAdd("选中项上移", AddressOf OutMenu_MoveUp)
    OutMenuAdd("选中项下移", AddressOf OutMenu_MoveDown)
    OutMenuAdd("选中项集中", AddressOf OutMenu_Gather)
    _outMenu.Items.Add(New ToolStripSeparator())
    OutMenuAdd("删除选中行", AddressOf OutMenu_DeleteSelected)
    OutMenuAdd("清空列表", AddressOf OutMenu_Clear)
    _outMenu.Items.Add(New ToolStripSeparator())
    OutMenuAdd("统计", AddressOf OutMenu_Stats)
    ' The Stats item is captured as the last item right after it is added, so that call must stay
    ' directly before this line.
    _outStatsItem = TryCast(_outMenu.Items(_outMenu.Items.Count - 1), ToolStripMenuItem)
    AddHandler _outMenu.Opening, AddressOf OutMenu_Opening
    Return _outMenu
End Function

Private Sub OutMenuAdd(text As String, act As EventHandler)
    Dim it As New ToolStripMenuItem(text) : AddHandler it.Click, act : _outMenu.Items.Add(it)
End Sub

Private Sub OutMenuAddHint(text As String)
    ' The disabled item serves as a non-clickable hint line.
    Dim it As New ToolStripMenuItem(text) : it.Enabled = False : _outMenu.Items.Add(it)
End Sub

#End Region

#Region "从单元格区域读入一列"

''' <summary>读取 Excel/WPS 选中区域，按列依次展开为单列写入输出列表</summary>
Private Sub OutMenu_ImportColumn(sender As Object, e As EventArgs)
    Try
        Dim sel As Object = BusinessRunner.ReadSelectionArray()
        If sel Is Nothing OrElse Not TypeOf sel Is Array Then
            SetBizStatus("未读到选中区域（请先在 Excel/WPS 中选中数据区）", True) : Return
        End If
        Dim a As Array = CType(sel, Array)
        Dim newRows As New List(Of String())
        ' A 2-D selection is flattened column by column. For example, 3 rows by 2 columns gives
        ' A1, A2, A3, B1, B2, B3 as 6 rows. Bounds come from the array itself, so non-zero lower
        ' bounds also work, and null cells become "".
        If a.Rank = 2 Then
            Dim r1 = a.GetLowerBound(0), r2 = a.GetUpperBound(0)
            Dim c1 = a.GetLowerBound(1), c2 = a.GetUpperBound(1)
            ' 按列展开为单列
            For c = c1 To c2
                For r = r1 To r2
                    Dim v = a.GetValue(r, c) : newRows.Add(New String() {If(v Is Nothing, "", v.ToString())})
                Next
            Next
        Else
            Dim l1 = a.GetLowerBound(0), l2 = a.GetUpperBound(0)
            For i = l1 To l2
                Dim v = a.GetValue(i) : newRows.Add(New String() {If(v Is Nothing, "", v.ToString())})
            Next
        End If
        ' The empty check comes before Clear, so an empty selection keeps the previous output.
        If newRows.Count = 0 Then SetBizStatus("选中区域为空", True) : Return
        _outRows.Clear()
        ' The output is replaced, the business type is reset, and a single column named 列1 is set.
        _outBizType = "" : _outRows.AddRange(newRows) : OutSetColumns(New String() {"列1"}, If(newRows.Count > 0, newRows(0), Nothing))
        OutSyncCount(True) : OutClearSelection()
        ' The description reports the original shape, for example "3行×2列压平", or "单列" for a 1-D
        ' read.
        Dim desc = If(a.Rank = 2, String.Format("{0}行×{1}列压平", a.GetLength(0), a.GetLength(1)), "单列")
        SetBizStatus("已读入一列：" & desc & " 共 " & newRows.Count.ToString() & " 行")
    Catch ex As Exception : SetBizStatus("读入一列失败: " & BusinessRunner.GetInner(ex).Message, True)
    End Try
End Sub

#End Region

#Region "从单元格区域导入"

''' <summary>读取 Excel/WPS 选中区域（多列）写入输出列表；
''' 弹窗确认是否把首行作为标题行（列头）</summary>
Private Sub OutMenu_Import(sender As Object, e As EventArgs)
    Try
        Dim sel As Object = BusinessRunner.ReadSelectionAreas2D()
        If sel Is Nothing OrElse Not TypeOf sel Is Array Then
            SetBizStatus("未读到选中区域（请先在 Excel/WPS 中选中数据区）", True) : Return
        End If
        Dim a As Array = CType(sel, Array)
        Dim newRows = New List(Of String())() : Dim colCnt As Integer = 1
        If a.Rank = 2 Then
            Dim r1 = a.GetLowerBound(0), r2 = a.GetUpperBound(0)
            Dim c1 = a.GetLowerBound(1), c2 = a.GetUpperBound(1)
            ' The column count comes from the selection's width; each row array is zero-based via
            ' c - c1.
            colCnt = c2 - c1 + 1
            For r = r1 To r2
                Dim rowArr(0 To colCnt - 1) As String
                For c = c1 To c2
                    Dim v = a.GetValue(r, c) : rowArr(c - c1) = If(v Is Nothing, "", v.ToString())
                Next
                newRows.Add(rowArr)
            Next
        Else
            Dim l1 = a.GetLowerBound(0), l2 = a.GetUpperBound(0)
            For i = l1 To l2
                Dim v = a.GetValue(i) : newRows.Add(New String() {If(v Is Nothing, "", v.ToString())})
            Next
        End If
        ' 询问首行是否作为标题行
        Dim head = False : If newRows.Count > 0 Then head = (MessageBox.Show("是否把选中区域首行作为标题行（列头显示）？", "【导入】标题行", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes)
        Dim names = New List(Of String) : If head Then names.AddRange(newRows(0)) : newRows.RemoveAt(0)
        ' 缺失或为空的列名补为"列n"
        For i = 0 To colCnt - 1
            If i >= names.Count OrElse names(i) = "" Then
                If i < names.Count Then
                    names(i) = "列" & (i + 1).ToString()
                Else
                    names.Add("列" & (i + 1).ToString())
                End If
            End If
        Next
        ' The output is replaced entirely, just as the single-column import does, and the business
        ' type is cleared.
        _outRows.Clear() : _outBizType = "" : _outRows.AddRange(newRows)
        OutSetColumns(names.ToArray(), If(newRows.Count > 0, newRows(0), Nothing))
        OutSyncCount(True) : SetBizStatus("已导入 " & newRows.Count & " 行 × " & colCnt & " 列（标题行: " & If(head, "是", "否") & "）")
    Catch ex As Exception : SetBizStatus("导入失败：" & BusinessRunner.GetInner(ex).Message, True)
    End Try
End Sub

#End Region

End Class
