' Implements the output table of the form's built-in target: context-menu commands that reorder
' rows, tab-separated copy and paste, sorting by column header, dragging text in and out, keyboard
' shortcuts, selection handling and column layout. Table commands edit _outRows, whose String()
' arrays hold the row data, and then call OutSyncCount(True). OutSelectByRefs then reselects rows
' by array reference, so rows keep their selection after they move. Selection is written to the
' native control with LVM_SETITEMSTATE, and the managed SelectedIndices collection is used when
' that call throws. Dragging out depends on LvBizOut_DragMouseDown having recorded the selection
' first; if the drop target refuses, the payload goes to the clipboard, and a timer retries the
' write while the clipboard is busy.
Imports System.Text

Partial Public Class FormMain
    Inherits Form

    ' ===== 内置靶 =====

    ' 把当前选中状态"写进 ListView 的数据层"(LVM_SETITEMSTATE)。

    ' ===== 内置靶·输出区右键菜单：表格与行级编辑 =====

    ' 置顶
    Private Sub OutMenu_ToTop(ByVal sender As Object, ByVal e As EventArgs)
        ' Because the indices are sorted and distinct, the last one equals Count-1 only when the
        ' selection is exactly rows 0..Count-1.
        Dim sel As List(Of Integer) = OutSelectedRowsAsc()
        ' Does nothing when the selected rows already form the top block.
        If sel.Count = 0 OrElse sel(sel.Count - 1) = sel.Count - 1 Then Return
        Dim selSet As New HashSet(Of Integer)(sel)
        Dim outRows As New List(Of String())
        Dim restRows As New List(Of String())
        ' This is a stable partition: the selected rows keep their relative order and go first,
        ' and the other rows keep theirs. For example, rows A B C D with B and D selected become B
        ' D A C.
        For i As Integer = 0 To _outRows.Count - 1
            If selSet.Contains(i) Then outRows.Add(_outRows(i)) Else restRows.Add(_outRows(i))
        Next
        outRows.AddRange(restRows)
        _outRows = outRows
        OutSyncCount(True)
        OutSelectByRefs(outRows)
        SetBizStatus("已移动至首行 " & sel.Count & " 行（当前选中 " & lvBizOut.SelectedIndices.Count & " 行）", False)
    End Sub


    ' 置底
    Private Sub OutMenu_ToBottom(ByVal sender As Object, ByVal e As EventArgs)
        Dim sel As List(Of Integer) = OutSelectedRowsAsc()
        ' Does nothing when the selected rows already form the bottom block.
        If sel.Count = 0 OrElse sel(0) = _outRows.Count - sel.Count Then Return
        Dim selSet As New HashSet(Of Integer)(sel)
        Dim outRows As New List(Of String())
        Dim restRows As New List(Of String())
        For i As Integer = 0 To _outRows.Count - 1
            If selSet.Contains(i) Then outRows.Add(_outRows(i)) Else restRows.Add(_outRows(i))
        Next
        ' After this line, outRows holds only the selected rows, so passing it to OutSelectByRefs
        ' reselects exactly those rows in their new positions.
        restRows.AddRange(outRows)
        _outRows = restRows
        OutSyncCount(True)
        OutSelectByRefs(outRows)
        SetBizStatus("已移动至尾行 " & sel.Count & " 行（当前选中 " & lvBizOut.SelectedIndices.Count & " 行）", False)
    End Sub


    ' 跳转（滚动视图并选中首/尾行）
    Private Sub OutMenu_JumpFirst(ByVal sender As Object, ByVal e As EventArgs)
        If _outRows.Count = 0 Then Return
        ' Clearing first makes the jump leave only one selected row. EnsureVisible then scrolls
        ' the row into view.
        OutClearSelection() : OutSetRowSelected(0, True)
        lvBizOut.EnsureVisible(0)
        SetBizStatus("已跳转至首行（共 " & _outRows.Count & " 行）", False)
    End Sub


    Private Sub OutMenu_JumpLast(ByVal sender As Object, ByVal e As EventArgs)
        If _outRows.Count = 0 Then Return
        OutClearSelection() : OutSetRowSelected(_outRows.Count - 1, True)
        lvBizOut.EnsureVisible(_outRows.Count - 1)
        SetBizStatus("已跳转至尾行（共 " & _outRows.Count & " 行）", False)
    End Sub


    ' 上移一行
    Private Sub OutMenu_MoveUp(ByVal sender As Object, ByVal e As EventArgs)
        Dim sel As List(Of Integer) = OutSelectedRowsAsc()
        ' If the topmost selected row is already row 0, the whole block stays put, including any
        ' selected rows further down.
        If sel.Count = 0 OrElse sel(0) = 0 Then Return
        Dim selSet As New HashSet(Of Integer)(sel)
        Dim moved As New List(Of String())
        ' Rows are visited in ascending order, and selSet is updated after each swap. This lets a
        ' contiguous block move together: {2,3} swaps 2 with 1 (set becomes {1,3}), then 3 with 2
        ' (set becomes {1,2}).
        For Each i As Integer In sel
            If i > 0 AndAlso Not selSet.Contains(i - 1) Then
                Dim tmp As String() = _outRows(i)
                _outRows(i) = _outRows(i - 1)
                _outRows(i - 1) = tmp
                ' moved keeps the array references of the moved rows. Selection is later restored
                ' by identity, not by index.
                moved.Add(tmp)
                selSet.Remove(i) : selSet.Add(i - 1)
            Else
                moved.Add(_outRows(i))
            End If
        Next
        OutSyncCount(True)
        OutSelectByRefs(moved)
        SetBizStatus("选中块已上移一行（当前选中 " & lvBizOut.SelectedIndices.Count & " 行）", False)
    End Sub


    ' 下移一行
    Private Sub OutMenu_MoveDown(ByVal sender As Object, ByVal e As EventArgs)
        Dim sel As List(Of Integer) = OutSelectedRowsAsc()
        If sel.Count = 0 OrElse sel(sel.Count - 1) = _outRows.Count - 1 Then Return
        Dim selSet As New HashSet(Of Integer)(sel)
        Dim moved As New List(Of String())
        ' This mirrors MoveUp, but walks from the bottom up so each row below a selected row is
        ' freed before the next upper row swaps down. For example, {3,4} in 6 rows becomes {4,5}.
        For k As Integer = sel.Count - 1 To 0 Step -1
            Dim i As Integer = sel(k)
            If i < _outRows.Count - 1 AndAlso Not selSet.Contains(i + 1) Then
                Dim tmp As String() = _outRows(i)
                _outRows(i) = _outRows(i + 1)
                _outRows(i + 1) = tmp
                moved.Add(tmp)
                selSet.Remove(i) : selSet.Add(i + 1)
            Else
                moved.Add(_outRows(i))
            End If
        Next
        OutSyncCount(True)
        OutSelectByRefs(moved)
        SetBizStatus("选中块已下移一行（当前选中 " & lvBizOut.SelectedIndices.Count & " 行）", False)
    End Sub


    ' 集中：把选中行聚到首个选中行的位置
    Private Sub OutMenu_Gather(ByVal sender As Object, ByVal e As EventArgs)
        Dim sel As List(Of Integer) = OutSelectedRowsAsc()
        ' A single selected row is already gathered.
        If sel.Count < 2 Then Return
        Dim selSet As New HashSet(Of Integer)(sel)
        Dim picked As New List(Of String())
        Dim restRows As New List(Of String())
        Dim before As Integer = 0
        Dim merged As List(Of String())
        For i As Integer = 0 To _outRows.Count - 1
            If selSet.Contains(i) Then
                picked.Add(_outRows(i))
            Else
                restRows.Add(_outRows(i))
                ' before counts the unselected rows above the first selected row. Every row above
                ' sel(0) is unselected, so this equals sel(0).
                If i < sel(0) Then before += 1
            End If
        Next
        merged = New List(Of String())
        ' The picked rows are spliced in at the first selected position. For example, rows 0..5
        ' with {1,4} selected become r0 r1 r4 r2 r3 r5.
        merged.AddRange(restRows.GetRange(0, before))
        merged.AddRange(picked)
        merged.AddRange(restRows.GetRange(before, restRows.Count - before))
        _outRows = merged
        OutSyncCount(True)
        OutSelectByRefs(picked)
        SetBizStatus("已集中 " & picked.Count & " 行相邻（当前选中 " & lvBizOut.SelectedIndices.Count & " 行）", False)
    End Sub


    ' 复制全部（列间制表符分隔）
    Private Sub OutMenu_CopyAll(ByVal sender As Object, ByVal e As EventArgs)
        Dim sb As StringBuilder
        If _outRows.Count = 0 Then
            SetBizStatus("输出区为空", True)
        Else
            sb = New StringBuilder()
            For Each row As String() In _outRows
                ' Each row is joined with tabs and ends with CRLF, so the text ends with a
                ' trailing line break. Paste splits text back into rows using the same layout.
                sb.Append(String.Join(vbTab, row)).Append(vbCrLf)
            Next
            CopyBizToClipboard(sb.ToString(), Nothing)
            SetBizStatus("已复制全部 " & _outRows.Count & " 行（列间制表符分隔）", False)
        End If
    End Sub


    ' 粘贴：插入到首个选中行处，无选中则追加到表尾
    Private Sub OutMenu_Paste(ByVal sender As Object, ByVal e As EventArgs)
        Dim clip As String = OutClipGetText()
        If clip = "" Then
            SetBizStatus("剪贴板无文本", True)
        Else
            ' CRLF is listed before LF and CR so that a Windows line break is matched as one
            ' separator. Blank lines are skipped below in any case.
            Dim lines() As String = clip.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            Dim rows As New List(Of String())
            For Each ln As String In lines
                If ln <> "" Then rows.Add(ln.Split(ControlChars.Tab))
            Next
            If rows.Count = 0 Then
                SetBizStatus("剪贴板无有效行", True)
            Else
                ' colCount becomes the widest of the current columns and all pasted rows.
                Dim colCount As Integer = lvBizOut.Columns.Count
                For Each r As String() In rows
                    If r.Length > colCount Then colCount = r.Length
                Next
                ' Columns are rebuilt only when they need to widen. Existing header texts are
                ' kept, extra columns are named 列N, and widths are measured against the first
                ' pasted row.
                If colCount > lvBizOut.Columns.Count Then
                    Dim heads As New List(Of String)
                    For j As Integer = 0 To colCount - 1
                        If j < lvBizOut.Columns.Count Then heads.Add(lvBizOut.Columns(j).Text) Else heads.Add("列" & (j + 1).ToString())
                    Next
                    OutSetColumns(heads.ToArray(), rows(0))
                End If
                ' Rows go before the first entry of SelectedIndices, or after the last row. For
                ' example, with 10 rows and nothing selected, insertAt is 10 and the status
                ' reports row 11.
                Dim insertAt As Integer = If(lvBizOut.SelectedIndices.Count > 0, lvBizOut.SelectedIndices(0), _outRows.Count)
                _outRows.InsertRange(insertAt, rows)
                OutSyncCount(True)
                SetBizStatus("已粘贴 " & rows.Count & " 行（插入至第 " & (insertAt + 1) & " 行）", False)
            End If
        End If
    End Sub


    ' 读剪贴板文本：被占用时间隔 100ms 重试，共 10 次
    Private Function OutClipGetText() As String
        ' This waits at most about one second on the calling thread. If every attempt throws, the
        ' empty result makes Paste report that the clipboard has no text.
        For i As Integer = 0 To 9
            Try
                Return Clipboard.GetText()
            Catch
                System.Threading.Thread.Sleep(100)
            End Try
        Next
        Return ""
    End Function


    ' ===== 列头排序：点击列头切换升/降序 =====
    Private Sub LvBizOut_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs)
        If _outRows.Count = 0 Then Return
        ' _sortColumn and _sortAsc persist between clicks. Clicking the same column twice gives
        ' ascending, then descending.
        If _sortColumn = e.Column Then
            _sortAsc = Not _sortAsc                               ' 再点同一列 → 反转方向
        Else
            _sortColumn = e.Column : _sortAsc = True              ' 新列默认升序
        End If
        Dim ci As Integer = e.Column
        ' Descending order is produced by sorting ascending and then reversing the whole list, so
        ' rows with equal keys also come out in reverse order.
        _outRows.Sort(Function(a, b) OutCompareCol(a, b, ci))
        If Not _sortAsc Then _outRows.Reverse()
        OutSyncCount(True)
        SetBizStatus("已按第 " & (ci + 1) & " 列" & If(_sortAsc, "升序", "降序") & "排序", False)
    End Sub

    ' ===== 内置靶·拖拽：文本出入（靶内两端打通）=====
    ' 出：ListView 作为拖拽源 —— 提供文本数据。
    ' 入：文档内 TextBox 拖入文本。
    ' 拖拽分帧重试：当 Clipboard 句柄被他者短暂占用（0x800401D0 类错误）时定时补写。


    ' 侦测占用 Clipboard 的进程。
    Private Shared Function ClipHolderName() As String
        Try
            ' GetOpenClipboardWindow returns the window that currently has the clipboard open, or
            ' zero when the clipboard is not held.
            Dim w As IntPtr = GetOpenClipboardWindow()
            If w = IntPtr.Zero Then Return ""
            Dim pid As UInteger = 0
            GetWindowThreadProcessId(w, pid)
            If pid = 0 Then Return "(占用窗口 " & w.ToString & "，进程未知)"
            Dim s As String = "(PID " & pid.ToString & ")"
            Try
                ' The process may have exited or be inaccessible. In that case only the PID text
                ' is returned.
                Dim p As Process = Process.GetProcessById(CInt(pid))
                s = p.ProcessName & " " & s
            Catch
            End Try
            Return s
        Catch
            Return "(侦测失败)"
        End Try
    End Function

    Private Sub BizIn_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Only text formats are accepted. Any other data shows the no-drop cursor, and DragDrop is
        ' never reached for it.
        If e.Data.GetDataPresent(DataFormats.Text) OrElse _
           e.Data.GetDataPresent(DataFormats.UnicodeText) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub


    Private Sub BizIn_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            ' 文本优先取 Unicode（含 CJK），勿退化到 ANSI 导致字符变义。
            Dim text As String = TryCast(e.Data.GetData(DataFormats.UnicodeText, _
                                                            True), String)
            If text Is Nothing Then text = TryCast(e.Data.GetData(DataFormats.Text, _
                                                             True), String)
            If Not String.IsNullOrEmpty(text) Then
                ' The text is appended with a newline, so successive drops stack as separate lines
                ' in the input box.
                txtBizIn.AppendText(text & Environment.NewLine)
                Log("[拖拽] ✚ 内置靶收到拖入文本（长度 " & text.Length.ToString & "）", True)
                SetBizStatus("拖入已落入输入框", False)
            End If
        Catch ex As Exception
            Log("[拖拽] 内置靶异常：" & ex.Message, True)
        End Try
    End Sub


    ' 左键按下时记录原选中（供拖拽判断是否按选区拖出）


    Private Sub LvBizOut_DragMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' This runs on mouse-down, before a click changes the ListView selection. ItemDrag can
        ' then tell whether the drag began on a row that was already selected.
        If e.Button = MouseButtons.Left Then
            Try : _preDragSel = New HashSet(Of Integer)(lvBizOut.SelectedIndices.Cast(Of Integer)())
            Catch : _preDragSel = New HashSet(Of Integer)() : End Try
        End If
    End Sub


    Private Sub LvBizOut_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs)
        ' 右键由菜单处理，不参与拖拽。
        If (e.Button And MouseButtons.Left) <> MouseButtons.Left Then Return
        Log("[拖拽] ItemDrag 触发（按钮=" & e.Button.ToString & "）", True)
        Try
            ' 拖拽源
            Dim lv As ListView = TryCast(sender, ListView)
            If lv Is Nothing OrElse _outRows Is Nothing OrElse _outRows.Count = 0 Then Return
            Dim anchor As Integer = -1
            If e.Item IsNot Nothing Then anchor = CType(e.Item, ListViewItem).Index
            Dim preSel As List(Of Integer) = New List(Of Integer)()
            Dim cellText As String = Nothing, singleCell As Boolean = False
            ' 分派：抓在已选行 → 按选中行集拖；抓在未选行 → 只拖这一格。
            If anchor >= 0 AndAlso anchor < _outRows.Count AndAlso _
               _preDragSel IsNot Nothing AndAlso _preDragSel.Contains(anchor) Then
                ' 按选区抓取：拖出选中各行
                For Each i As Integer In _preDragSel : preSel.Add(i) : Next
                preSel.Sort()
            ElseIf anchor >= 0 AndAlso anchor < _outRows.Count Then
                ' 按点击格抓取：拖出单元格
                singleCell = True
                ' 实测鼠标所在列，避免总是拖出首列
                Dim coli As Integer = 0
                Try
                    ' The column is found by hit-testing the current cursor position. IndexOf
                    ' returns the sub-item's column index, or -1, which keeps column 0.
                    Dim hit = lv.HitTest(lv.PointToClient(Cursor.Position))
                    If hit IsNot Nothing AndAlso hit.Item IsNot Nothing AndAlso hit.SubItem IsNot Nothing Then
                        Dim ci As Integer = hit.Item.SubItems.IndexOf(hit.SubItem)
                        If ci >= 0 Then coli = ci
                    End If
                Catch : End Try
                ' A row with fewer cells than the hit column falls back to its first cell.
                If coli >= _outRows(anchor).Length Then coli = 0
                cellText = _outRows(anchor)(coli)
            Else
                Return
            End If
            ' 取拖拽载荷。
            Dim payload As String
            If singleCell Then
                payload = cellText
            Else
                Dim sb As New StringBuilder()
                For Each idx As Integer In preSel
                    ' Each row is tab-joined, and AppendLine ends each line with
                    ' Environment.NewLine. Stale indices beyond the current row count are skipped.
                    If idx >= 0 AndAlso idx < _outRows.Count Then sb.AppendLine(String.Join(vbTab, _outRows(idx)))
                Next
                payload = sb.ToString()
            End If
            ' The log preview shows at most 40 characters, with tabs drawn as ⇥ and CRLF as ↵.
            Log(String.Format("[拖拽] 载荷就绪：单格={0}，长度={1}，预览={2}", singleCell, If(payload, "").Length, If(payload, "").Substring(0, Math.Min(40, If(payload, "").Length)).Replace(vbTab, "⇥").Replace(vbCrLf, "↵")), True)
            If String.IsNullOrEmpty(payload) Then SetBizStatus("拖出内容为空，未启动拖拽", False) : Return
            Dim d As New DataObject()
            d.SetText(payload, TextDataFormat.Text)
            ' DoDragDrop blocks until the drop completes or is cancelled, and returns the effect
            ' chosen by the target.
            Log("[拖拽] DoDragDrop 启动，等待投放…", True) : Dim eff As DragDropEffects = lv.DoDragDrop(d, DragDropEffects.Copy)
            Log("[拖拽] DoDragDrop 返回：" & eff.ToString, True)
            ' Any result other than Copy, including None from a refusing target, leads to the
            ' clipboard fallback.
            If eff = DragDropEffects.Copy Then
                If singleCell Then SetBizStatus("已拖出单格值：" & If(cellText = "", "(空)", cellText), False) Else SetBizStatus("已拖出 " & preSel.Count.ToString & " 行文本", False)
            Else
                ' 系统拖放不被接受（目标未注册拖放）→ 降级到剪贴板。
                Try
                    Dim what As String = If(singleCell, ("单格值：" & If(cellText = "", "(空)", cellText)), (preSel.Count.ToString & " 行"))
                    Try
                        ' If the clipboard write throws, for example because another process holds
                        ' the clipboard, the payload is handed to the timer-based retry instead.
                        Clipboard.SetText(payload)
                        SetBizStatus("目标不接受拖放，已转复制 " & what & "（Ctrl+V 粘贴）", False)
                        Log("[拖拽] 目标拒绝拖放（None），载荷已转写入剪贴板", True)
                    Catch ce As Exception
                        StartClipRetry(payload, what)  ' 分帧重试。
                        Log("[拖拽] 剪贴板暂被占用，已转分帧后台补写：" & ce.Message, True)
                    End Try

                Catch cex As Exception
                    ' This is reached only when something in the fallback outside the inner Try
                    ' throws. It reports the process currently holding the clipboard.
                    Dim who As String = ClipHolderName()  ' 谁占着剪贴板
                    SetBizStatus("拖放与剪贴板均不可用（占用者：" & If(who = "", "无", who) & "）", True)
                    Log("[拖拽] ✘ 剪贴板降级也失败：" & cex.Message & "；当前占用者：" & If(who = "", "无", who), True)
                End Try
            End If
        Catch ex As Exception
            Log("[拖拽] ✘ 异常：" & ex.ToString, True)
            SetBizStatus("拖出失败: " & ex.Message, True)
        End Try

    End Sub



    Private Sub StartClipRetry(ByVal payload As String, ByVal desc As String)
        ' The timer is created and its Tick handler attached only once. Later calls reuse them, so
        ' the handler is not attached twice.
        If _clipRetryTimer Is Nothing Then
            _clipRetryTimer = New System.Windows.Forms.Timer()
            AddHandler _clipRetryTimer.Tick, AddressOf ClipRetry_Tick
        End If
        ' Each call replaces any pending payload and resets the budget to 8 attempts, 200 ms apart
        ' (about 1.6 s). A WinForms timer ticks on the UI thread, where clipboard calls are made.
        _clipRetryPayload = payload : _clipRetryDesc = desc : _clipRetryLeft = 8
        _clipRetryTimer.Interval = 200
        _clipRetryTimer.Start()
    End Sub


    Private Sub ClipRetry_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            System.Windows.Forms.Clipboard.SetText(_clipRetryPayload)
            _clipRetryTimer.Stop()
            SetBizStatus("已转复制 " & _clipRetryDesc & "（Ctrl+V 粘贴）", False)
            Log("[拖拽] ✚ 分帧补写剪贴板成功（" & _clipRetryDesc & "）", True)
        Catch
            ' The timer keeps running until a write succeeds or the attempt counter reaches zero.
            _clipRetryLeft -= 1
            If _clipRetryLeft <= 0 Then
                _clipRetryTimer.Stop()
                Dim who As String = ClipHolderName()  ' 失败：谁占着
                SetBizStatus("剪贴板补写未成（占用者：" & _
                             If(who = "", "无", who) & "）", True)
                Log("[拖拽] ✘ 分帧补写 8 发仍失败；占用者：" & _
                    If(who = "", "无", who), True)
            End If
        End Try
    End Sub


    ' ===== 内置靶·输出区快捷键 =====


    Private Sub LvBizOut_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Each shortcut sets Handled so the ListView does not also process the key.
        If e.Control AndAlso e.KeyCode = Keys.A Then
            ' Ctrl+A：全选（复用菜单项逻辑）
            e.Handled = True : OutMenu_SelectAll(Nothing, EventArgs.Empty)
        ElseIf e.Control AndAlso e.KeyCode = Keys.C Then
            ' Ctrl+C：复制选中行（复用菜单项逻辑）
            e.Handled = True : OutMenu_CopySelected(Nothing, EventArgs.Empty)
        ElseIf e.Control AndAlso e.KeyCode = Keys.V Then
            ' Ctrl+V：在选中处或表尾粘贴（复用菜单项逻辑）
            e.Handled = True : OutMenu_Paste(Nothing, EventArgs.Empty)
        ElseIf e.Control AndAlso e.KeyCode = Keys.R Then
            ' Ctrl+R：反转
            e.Handled = True : LvBizOutMenu().LvBind(lvBizOut, _outRows)
            Dim rs As String = LvBizOutMenu().LvMenu(lvBizOut, "op", "反转", -1, -1)
            If rs <> "" Then SetBizStatus(rs, False)
        ElseIf e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.F Then
            ' Ctrl+Shift+F：精确查找
            e.Handled = True : LvBizOutMenu().LvBind(lvBizOut, _outRows)
            Dim rs As String = LvBizOutMenu().LvMenu(lvBizOut, "op", "精确查找", -1, -1)
            If rs <> "" Then SetBizStatus(rs, False)
        ElseIf e.Control AndAlso e.KeyCode = Keys.F Then
            ' Ctrl+F：查找
            e.Handled = True : LvBizOutMenu().LvBind(lvBizOut, _outRows)
            Dim rs As String = LvBizOutMenu().LvMenu(lvBizOut, "op", "查找", -1, -1)
            If rs <> "" Then SetBizStatus(rs, False)
        End If
    End Sub


    ' ===== 选中状态：直接写 LVM_SETITEMSTATE =====


    Private Sub OutSelectAllFast()
        If _outRows.Count = 0 Then Return
        Try
            ' For LVM_SETITEMSTATE, index -1 applies the state to every item in one message. The
            ' mask limits the change to the selected bit.
            Dim lvi As New LVITEM() : lvi.state = LVIS_SELECTED : lvi.stateMask = LVIS_SELECTED
            LvmSetItemState(lvBizOut.Handle, LVM_SETITEMSTATE, -1, lvi)
        Catch : End Try
        ' If the bulk message did not select every row, including when it threw, rows are selected
        ' one at a time, which may use the managed fallback.
        If lvBizOut.SelectedIndices.Count <> _outRows.Count Then
            For i As Integer = 0 To _outRows.Count - 1 : OutSetRowSelected(i, True) : Next
        End If
    End Sub


    Private Sub OutSetRowSelected(ByVal i As Integer, ByVal on_ As Boolean)
        Try
            ' Only the LVIS_SELECTED bit is masked, so other item states such as focus are left
            ' unchanged.
            Dim lvi As New LVITEM() : lvi.iItem = i : lvi.state = If(on_, LVIS_SELECTED, 0) : lvi.stateMask = LVIS_SELECTED
            LvmSetItemState(lvBizOut.Handle, LVM_SETITEMSTATE, i, lvi)
        Catch ' 无 user32（Mono）：经托管选中集合
            If on_ Then lvBizOut.SelectedIndices.Add(i) Else lvBizOut.SelectedIndices.Remove(i)
        End Try
    End Sub


    ' 全清
    Private Sub OutClearSelection()
        Try
            Dim lvi As New LVITEM() : lvi.state = 0 : lvi.stateMask = LVIS_SELECTED
            LvmSetItemState(lvBizOut.Handle, LVM_SETITEMSTATE, -1, lvi)
        Catch : End Try
        ' Indices are copied first because deselecting changes SelectedIndices, and that must not
        ' happen while it is being enumerated.
        If lvBizOut.SelectedIndices.Count > 0 Then
            Dim sel As New List(Of Integer)
            For Each i As Integer In lvBizOut.SelectedIndices : sel.Add(i) : Next
            For Each i As Integer In sel : OutSetRowSelected(i, False) : Next
        End If
    End Sub
    ' 按行数据精确回填选中
    Private Sub OutSelectByRefs(ByVal selRows As List(Of String()))
        For i As Integer = 0 To _outRows.Count - 1
            ' List.Contains on String() arrays compares references. Two rows with identical text
            ' are still told apart, and only the exact moved arrays become selected. Each row is
            ' set explicitly on or off.
            OutSetRowSelected(i, selRows.Contains(_outRows(i)))
        Next
    End Sub


    ' 已选中行索引（升序）
    Private Function OutSelectedRowsAsc() As List(Of Integer)
        Dim rows As New List(Of Integer)
        ' The indices are copied and sorted, so callers can rely on ascending order and on a list
        ' that does not change when selection changes later.
        For Each i As Integer In lvBizOut.SelectedIndices : rows.Add(i) : Next
        rows.Sort() : Return rows
    End Function


    ' ===== 内置靶·按输出判断进出口 =====


    Private Function OutDetectIeFlag() As String
        Try
            If lvBizOut Is Nothing OrElse lvBizOut.Columns.Count = 0 OrElse _outRows.Count = 0 Then Return ""
            ' 按列名查找"进出口标识"列。
            Dim ieCol As Integer = -1
            For j As Integer = 0 To lvBizOut.Columns.Count - 1
                If lvBizOut.Columns(j).Text = "进出口标识" Then ieCol = j : Exit For
            Next
            If ieCol < 0 Then Return ""
            Dim sel As List(Of Integer) = OutSelectedRowsAsc()
            ' The first selected row is used, or row 0 if none is selected. Out-of-range values
            ' fall back to row 0.
            Dim pick As Integer = If(sel.Count > 0, sel(0), 0)
            If pick >= _outRows.Count Then pick = 0
            Dim v As String = OutColAt(_outRows(pick), ieCol)
            ' A value containing E or 出 (for example 出口) yields E. A blank value yields an empty
            ' string. Any other value, such as 进口 or I, yields I.
            If v.Contains("E") OrElse v.Contains("出") Then Return "E"
            If v.Trim() = "" Then Return ""
            Return "I"
        Catch : Return ""
        End Try
    End Function


    ' ===== 内置靶·输出形式多列：列定义/取单元/比较 =====


    ' 列宽：取表头与首行数据较宽者，另加四个数字宽的余量，限制在 60～480 像素
    Private Sub OutSetColumns(ByVal headers() As String, Optional ByVal firstRow() As String = Nothing)
        lvBizOut.Columns.Clear()
        If headers Is Nothing OrElse headers.Length = 0 Then
            ' Without headers, the table falls back to a single value column 260 pixels wide.
            lvBizOut.Columns.Add("值", 260)
            Return
        End If
        Dim dig As Integer = 8      ' 单个数字的像素宽：默认 8，下方按字体实测
        For i As Integer = 0 To headers.Length - 1
            Dim h As String = If(headers(i) = "", "列" & (i + 1).ToString(), headers(i))
            ' This first estimate uses the digit width from the previous column, or 8 for the
            ' first column. It is replaced whenever measuring succeeds.
            Dim w As Integer = h.Length * dig          ' 初值
            Try
                Using g As Graphics = lvBizOut.CreateGraphics()
                    ' The width of one digit is measured as a quarter of "0000" in the list's
                    ' font, and is used for the margin below.
                    dig = CInt(g.MeasureString("0000", lvBizOut.Font).Width / 4.0)
                    w = CInt(g.MeasureString(h, lvBizOut.Font).Width)     ' 表头实测宽（像素）
                    If firstRow IsNot Nothing AndAlso i < firstRow.Length Then
                        Dim d As Integer = CInt(g.MeasureString(firstRow(i), lvBizOut.Font).Width)  ' 数据实测宽，适用 CJK
                        If d > w Then w = d                     ' 取表头、数据较长者
                    End If
                End Using
            Catch
                w = h.Length * dig
            End Try
            ' For example, with a 7-pixel digit, a 40-pixel header and a 100-pixel first cell, the
            ' width is 100 + 28 + 6 = 134, then clamped to 60–480.
            w += (4 * dig + 6)                  ' 余量：四个数字宽 + 6
            If w < 60 Then
                w = 60
            ElseIf w > 480 Then
                w = 480
            End If
            lvBizOut.Columns.Add(h, w)
        Next
    End Sub


    ' 单元取值（安全）
    Private Shared Function OutColAt(ByVal row() As String, ByVal i As Integer) As String
        ' Null rows and out-of-range indices give an empty string instead of throwing, so rows
        ' shorter than the column count are handled.
        If row Is Nothing OrElse i < 0 OrElse i >= row.Length Then Return ""
        Return row(i)
    End Function
    ' 列比较：两者都能解析为数值则按数值比较，否则按文本比较。
    Private Shared Function OutCompareCol(ByVal a() As String, ByVal b() As String, _
                                          ByVal ci As Integer) As Integer
        Dim x As String = OutColAt(a, ci), y As String = OutColAt(b, ci)
        Dim nx As Double, ny As Double
        ' A numeric comparison is used only when both cells parse with the current culture. For
        ' example, "10" sorts after "9", but "10" compared with "abc" falls back to culture-aware
        ' text comparison.
        If Double.TryParse(x, nx) AndAlso Double.TryParse(y, ny) Then
            Return nx.CompareTo(ny)
        End If
        Return String.Compare(x, y)
    End Function


End Class
