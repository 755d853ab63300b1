' Drives the output area, a virtual ListView (lvBizOut) whose rows live in _outRows as string
' arrays. Rows enter from the spreadsheet's selected rows or from a folder's file names. They are
' edited in place by sort, dedupe, delete and selection commands, and leave through the clipboard
' or a write at the active cell. After each change to _outRows the code calls OutSyncCount so the
' virtual size matches, and the ListView pulls cell text on demand through
' LvBizOut_RetrieveVirtualItem. _outBizType is cleared whenever the rows are replaced, and status
' text goes through SetBizStatus with an error flag.
Imports System.ComponentModel
Imports System.IO
Imports VelreDex

Partial Public Class FormMain
    Inherits Form

    '=================================================
    '【导入】当前工作表指定行（选中行读入，第一行可选作列头）
    '=================================================
    Private Sub OutMenu_ImportRows(sender As Object, e As EventArgs)
        ' Two spreadsheet reads happen here: first the sheet name and the selection areas, then
        ' the whole data block from GetData. Selected sheet row numbers are then used as indexes
        ' into that block.
        Try
            Dim xlHelper = BusinessRunner.NewExcelHelper()

            Dim sheetName As String = ""
            ' Exceptions are swallowed so that an unavailable spreadsheet falls through to the
            ' empty-name status below instead of the outer failure message.
            Try
                sheetName = xlHelper.GetWorkSheetName("excel", "", "", "")
            Catch
            End Try
            If sheetName = "" Then
                SetBizStatus("未读到活动工作表（请先在 Excel/WPS 中选择数据行）", True)
                Return
            End If

            '读取选中区域
            Dim selRows As New List(Of Integer)
            ' The set removes rows shared by overlapping areas, and selRows keeps first-seen
            ' order; areas covering rows 3-5 and 4-7 give 3,4,5,6,7.
            Dim selSet As New HashSet(Of Integer)
            Dim areas As ListCOM.ListCOM = Nothing
            Try
                areas = xlHelper.GetSelectionAreas("excel")
            Catch
            End Try
            If Not areas Is Nothing Then
                For Each obj As Object In areas
                    Dim r = TryCast(obj, RangeCOM.RangeCOM)
                    If r Is Nothing Then Continue For
                    Dim startRow As Integer = r.GetRow()
                    Dim rowCount As Integer = r.GetRowCount()
                    ' Areas reporting a non-positive start row or row count contribute nothing, so
                    ' every collected row number is at least 1.
                    If startRow <= 0 OrElse rowCount <= 0 Then Continue For
                    For k As Integer = 0 To rowCount - 1
                        Dim row As Integer = startRow + k
                        If selSet.Add(row) Then selRows.Add(row)
                    Next
                Next
            End If

            If selRows.Count = 0 Then
                SetBizStatus("未读到选中行（请先在 Excel/WPS 中选择数据行）", True)
                Return
            End If

            '2次交互 读取数据
            Dim data As Object = Nothing
            Try
                ' The block is read from row 1, column 1, and the code maps sheet row r to array
                ' index minRow + r - 1. With a 1-based array, sheet row 5 is index 5.
                data = xlHelper.GetData("excel", 1, 1, "", "", "", Nothing)
            Catch
            End Try
            ' Anything other than an array, Nothing included, is reported as an empty sheet.
            If Not TypeOf data Is Array Then
                SetBizStatus("未读到工作表数据（工作表可能为空）", True)
                Return
            End If
            Dim arr As Array = DirectCast(data, Array)
            If arr.Rank <> 2 Then
                SetBizStatus("工作表数据不是二维区域，无法按行导入", True)
                Return
            End If
            Dim minRow As Integer = arr.GetLowerBound(0)
            Dim maxRow As Integer = arr.GetUpperBound(0)
            Dim minCol As Integer = arr.GetLowerBound(1)
            Dim maxCol As Integer = arr.GetUpperBound(1)
            Dim colCount As Integer = maxCol - minCol + 1
            ' usedRowCount is the highest sheet row the block can answer for; selected rows beyond
            ' it are skipped later.
            Dim usedRowCount As Integer = maxRow - minRow + 1

            '第一行是否作为标题行（列头文本）
            Dim headerRow As Integer = 0 '0=无标题行；否则为真实行号
            ' On these sheets row 1 is always the header with no prompt; only the first three are
            ' later tagged for merge.
            Dim headerBizSheets() As String = {"表头数据", "表体数据", "合并导出数据", "快速登记本"}
            If Array.IndexOf(headerBizSheets, sheetName) >= 0 Then
                '上述工作表：首行即标题行
                headerRow = 1
            Else
                '其他工作表：遍历选中区域，取最上边的行作为标题行候选，弹窗询问
                Dim firstSel As Integer = Integer.MaxValue
                ' The smallest selected row wins regardless of area order, so selecting 8-9 and
                ' then 2-4 offers row 2 as the header.
                For Each r In selRows
                    If r < firstSel Then firstSel = r
                Next
                ' A candidate outside the data block is never offered, leaving headerRow at 0.
                If firstSel <= usedRowCount Then
                    If MessageBox.Show("是否将选择区域的第一行作为标题行（列头显示）？", "【导入选择行】标题行", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        headerRow = firstSel
                    End If
                End If
            End If

            Dim rows As New List(Of String())
            For Each row In selRows
                ' When headerRow is 0 nothing is skipped here, because every collected row is at
                ' least 1.
                If row = headerRow Then Continue For '标题行不混入数据
                If row > usedRowCount Then Continue For
                ' Every output row gets exactly colCount cells, and Nothing values become "".
                Dim cells(colCount - 1) As String
                For c As Integer = minCol To maxCol
                    Dim v = arr.GetValue(minRow + row - 1, c)
                    cells(c - minCol) = If(v Is Nothing, "", v.ToString())
                Next
                rows.Add(cells)
            Next
            If rows.Count = 0 Then
                SetBizStatus("选中行没有有效数据（标题行除外，或选中行在数据区之外）", True)
                Return
            End If

            '列头：取自标题行，缺失或为空时用"列n"
            Dim headers As New List(Of String)
            ' Headers come from the same data block, so they align with the data columns.
            If headerRow >= 1 AndAlso headerRow <= usedRowCount Then
                For c As Integer = minCol To maxCol
                    Dim v = arr.GetValue(minRow + headerRow - 1, c)
                    headers.Add(If(v Is Nothing, "", v.ToString()))
                Next
            End If
            ' Missing or blank header cells become 列n using the 1-based position; a header row of
            ' "", "名称" yields 列1, 名称.
            For i As Integer = 0 To colCount - 1
                If i >= headers.Count Then
                    headers.Add("列" & (i + 1).ToString())
                ElseIf headers(i) = "" Then
                    headers(i) = "列" & (i + 1).ToString()
                End If
            Next

            '写入输出区
            _outRows.Clear()
            ' The old business type is dropped before the rows are replaced and is re-tagged only
            ' below, after the view is rebuilt.
            _outBizType = ""
            _outRows.AddRange(rows)
            OutSetColumns(headers.ToArray(), rows(0))
            OutSyncCount(True)
            OutClearSelection()
            '表头/表体/合并导出数据表，标记为“报关单合并”以承接后续导入
            If Array.IndexOf(New String() {"表头数据", "表体数据", "合并导出数据"}, sheetName) >= 0 Then _outBizType = "报关单合并"
            SetBizStatus("已从【" & sheetName & "】导入 " & rows.Count & " 行 × " & colCount & " 列（整表有效数据" & If(_outBizType = "报关单合并", "，已可接续【导入报关单数据】", "") & "）", False)
        Catch ex As Exception
            SetBizStatus("导入选择行失败：" & BusinessRunner.GetInner(ex).Message, True)
        End Try
    End Sub

    '=================================================
    '【比对】把选中单元格/整行，在 ListView 中命中的 与 未命中的 选中
    '=================================================
    Private Function OutCompare_SelectListRows(listOnly As Boolean) As String
        ' Collects every non-null cell of the spreadsheet selection into one set and compares each
        ' output row's chosen column against it by exact string. Rows are then selected according
        ' to listOnly. The status message is also returned to the caller.
        Try
            If _outRows.Count = 0 Then
                SetBizStatus("输出区为空，无数据可比对", True)
                Return "输出区为空"
            End If

            '用户点的是哪一列，该列就是比对依据（与右键菜单无关）
            Dim colIdx As Integer = _lastRightCol
            ' A negative _lastRightCol means no column was recorded, so the first column is used.
            If colIdx < 0 Then colIdx = 0

            Dim area As Object = BusinessRunner.ReadSelectionArray()
            If area Is Nothing OrElse Not TypeOf area Is Array Then
                SetBizStatus("未读到选中区域（请先在 Excel/WPS 中选中数据区）", True)
                Return "未读到选中区域"
            End If

            '区域值集合：遍历区域内所有单元格，不区分行列
            Dim selValues As New HashSet(Of String)
            Dim arrA As Array = DirectCast(area, Array)
            ' A two-dimensional selection is scanned over both dimensions; any other array is read
            ' as one-dimensional.
            If arrA.Rank = 2 Then
                For r As Integer = arrA.GetLowerBound(0) To arrA.GetUpperBound(0)
                    For c As Integer = arrA.GetLowerBound(1) To arrA.GetUpperBound(1)
                        Dim v = arrA.GetValue(r, c)
                        ' Values are compared through ToString, so a numeric cell matches only a
                        ' row whose text equals that number's string form.
                        If v IsNot Nothing Then selValues.Add(v.ToString())
                    Next
                Next
            Else
                For idx As Integer = arrA.GetLowerBound(0) To arrA.GetUpperBound(0)
                    Dim v = arrA.GetValue(idx)
                    If v IsNot Nothing Then selValues.Add(v.ToString())
                Next
            End If

            '同一份遍历同时统计命中
            Dim matched As Integer = 0
            Dim selected As Integer = 0
            OutClearSelection()
            For i As Integer = 0 To _outRows.Count - 1
                Dim r = _outRows(i)
                ' A row shorter than the compared column is compared as "".
                Dim cellVal As String = If(colIdx < r.Length, r(colIdx), "")
                Dim hit As Boolean = selValues.Contains(cellVal)
                If hit Then matched += 1
                ' This acts as hit XOR listOnly: with listOnly False the hits are selected, with
                ' True the rows absent from the selection are.
                If (hit AndAlso Not listOnly) OrElse (Not hit AndAlso listOnly) Then
                    OutSetRowSelected(i, True)
                    selected += 1
                End If
            Next

            Dim msg As String = (If(listOnly, "列表独有（区域中无）", "共有（区域中命中）")) & "：已选中 " & selected & " / " & _outRows.Count & " 行（比对第 " & (colIdx + 1) & " 列，区域值 " & selValues.Count & " 个）"
            ' A run that selects nothing is reported with the error flag even though nothing
            ' failed.
            If selected = 0 Then
                SetBizStatus(msg & "——无符合条件的行", True)
            Else
                SetBizStatus(msg, False)
            End If
            Return msg
        Catch ex As Exception
            Dim msg As String = "比对失败：" & BusinessRunner.GetInner(ex).Message
            SetBizStatus(msg, True)
            Return msg
        End Try
    End Function

    '=================================================
    '【导入】目录文件名（读入选择目录中的文件名，不含子目录内的文件）
    '=================================================
    Private Function OutImportDirectory() As String
        ' Directory.GetFiles with only a path returns files of that folder alone, and only the
        ' file names are kept. Cancelling returns "已取消" without touching the current rows.
        Using fbd As New FolderBrowserDialog()
            fbd.Description = "选择文件夹（读入当前层文件名，不含子目录内文件）"
            fbd.ShowNewFolderButton = False
            If fbd.ShowDialog(Me) <> DialogResult.OK Then Return "已取消"
            Try
                Dim files = Directory.GetFiles(fbd.SelectedPath)
                Dim lst As New List(Of String())
                For Each f In files
                    lst.Add(New String() {Path.GetFileName(f)})
                Next
                ' An empty folder leaves the existing output rows untouched.
                If lst.Count = 0 Then
                    SetBizStatus("该文件夹没有文件（子目录内文件不读入）", True)
                    Return "该文件夹没有文件"
                End If
                ' The output is replaced by one single-column row per file, and the business type
                ' is cleared.
                _outRows.Clear()
                _outBizType = ""
                _outRows.AddRange(lst)
                OutSetColumns(New String() {"文件名"}, lst(0))
                OutSyncCount(True)
                Dim msg As String = "已读入目录 " & Path.GetFileName(fbd.SelectedPath) & " 共 " & lst.Count.ToString() & " 个文件名"
                SetBizStatus(msg, False)
                Return msg
            Catch ex As Exception
                Dim msg As String = "读入目录失败：" & BusinessRunner.GetInner(ex).Message
                SetBizStatus(msg, True)
                Return msg
            End Try
        End Using
    End Function
    '=================================================
    '【比对】把选中单元格的值，在工作表所在文件中命中的 选中到位置
    '=================================================
    Private Function OutCompare_SelectCells(cellUnique As Boolean) As String
        ' Gathers the chosen column's values and hands them to BusinessRunner.SelectCellsByValues,
        ' which does the spreadsheet-side matching. The cellUnique flag is passed through and only
        ' changes the label here.
        Try
            If _outRows.Count = 0 Then
                SetBizStatus("输出区为空，无数据可比对", True)
                Return "输出区为空"
            End If

            '用户点的是哪一列，就以该列为依据
            Dim colIdx As Integer = _lastRightCol
            If colIdx < 0 Then colIdx = 0

            '收集要比对的列表值
            Dim fileValues As New List(Of String)
            ' Selected rows take precedence; when none are selected, every row's value is sent.
            ' Indices outside _outRows are ignored.
            If lvBizOut.SelectedIndices.Count > 0 Then
                For Each idx As Integer In lvBizOut.SelectedIndices
                    If idx >= 0 AndAlso idx < _outRows.Count Then
                        fileValues.Add(If(colIdx < _outRows(idx).Length, _outRows(idx)(colIdx), ""))
                    End If
                Next
            Else
                For Each row As String() In _outRows
                    fileValues.Add(If(colIdx < row.Length, row(colIdx), ""))
                Next
            End If

            Dim msg As String = BusinessRunner.SelectCellsByValues(fileValues, cellUnique)
            Dim result As String = (If(cellUnique, "区域独有", "列表值命中")) & "：" & msg & "（比对第 " & (colIdx + 1) & " 列，列表值 " & fileValues.Count & " 个）"
            ' The error flag depends on the returned text starting with "无符合" or "未", so changing
            ' those messages in SelectCellsByValues changes how status is shown.
            SetBizStatus(result, msg.StartsWith("无符合") OrElse msg.StartsWith("未"))
            Return result
        Catch ex As Exception
            Dim msg As String = "比对失败：" & BusinessRunner.GetInner(ex).Message
            SetBizStatus(msg, True)
            Return msg
        End Try
    End Function

    '=================================================
    '【导出】到活动单元格（表头取自列头；空单元格写空字符串）
    '=================================================
    Private Sub OutMenu_Export(sender As Object, e As EventArgs)
        Try
            If _outRows.Count = 0 Then
                SetBizStatus("输出区为空，无数据可导出", True)
                Return
            End If
            Dim active As Tuple(Of String, Object, String) = BusinessRunner.GetActiveCell()
            If active Is Nothing Then
                SetBizStatus("未检测到 Excel/WPS 活动单元格（请先选中目标起始格）", True)
                Return
            End If

            ' A new list holding the same row arrays, so inserting a header row below does not
            ' alter _outRows.
            Dim rows As New List(Of String())(_outRows)

            '弹窗询问是否写入标题行
            Dim withHead As Boolean = (MessageBox.Show("是否在目标区域首行写入标题行（列头文本）？", "【导出】标题行", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes)
            Dim resultMsg As String
            If withHead Then
                ' Header texts come from the ListView's current columns, so their count follows
                ' the columns, not the row lengths.
                Dim headArr(lvBizOut.Columns.Count - 1) As String
                For i As Integer = 0 To lvBizOut.Columns.Count - 1
                    headArr(i) = lvBizOut.Columns(i).Text
                Next
                rows.Insert(0, headArr)
            End If

            ' active.Item3 is the sheet name also used in the messages. An empty return is treated
            ' as a failed write, and any other text is quoted in the success message.
            resultMsg = BusinessRunner.WriteRowsArray(active.Item3, active.Item1, rows)

            If resultMsg = "" Then
                SetBizStatus("写入失败（工作表: " & active.Item3 & "）", True)
            Else
                ' The reported count includes the header row when one was written.
                SetBizStatus("已导出 " & rows.Count & " 行（标题行: " & (If(withHead, "含", "不含")) & "）至 " & active.Item3 & " 的 " & resultMsg, False)
            End If
        Catch ex As Exception
            SetBizStatus("导出失败：" & BusinessRunner.GetInner(ex).Message, True)
        End Try
    End Sub

    '=================================================
    '【选中】右键菜单：复制选中（列间制表符分隔）
    '=================================================
    Private Sub OutMenu_CopySelected(sender As Object, e As EventArgs)
        If lvBizOut.SelectedIndices.Count = 0 Then
            SetBizStatus("未选中任何行", True)
            Return
        End If
        Dim sb As New System.Text.StringBuilder()
        ' Each row becomes tab-separated cells ending in CRLF, the layout a spreadsheet accepts on
        ' paste. Indices beyond _outRows are skipped.
        For Each idx As Integer In lvBizOut.SelectedIndices
            If idx >= 0 AndAlso idx < _outRows.Count Then
                sb.Append(String.Join(vbTab, _outRows(idx))).Append(vbCrLf)
            End If
        Next
        CopyBizToClipboard(sb.ToString(), Nothing)
        SetBizStatus("已复制 " & lvBizOut.SelectedIndices.Count & " 行（列间制表符分隔，可直贴 Excel/WPS）", False)
    End Sub

    ''' <summary>
    ''' Asks the native list control for its selected count; if the message call throws, the managed
    ''' SelectedIndices count is used instead.
    ''' </summary>
    Friend Function LvmGetSelectedCount() As Integer
        Try
            Return CInt(LvmGetSelectedCountRaw(lvBizOut.Handle, LVM_GETSELECTEDCOUNT, IntPtr.Zero, IntPtr.Zero))
        Catch
            Return lvBizOut.SelectedIndices.Count
        End Try
    End Function
    Friend Function LvmGetSelectedIndices() As List(Of Integer)
        Dim lst As New List(Of Integer)
        Try
            Dim h As IntPtr = lvBizOut.Handle
            ' Starting from -1 makes LVM_GETNEXTITEM search from the first item. Each found index
            ' is passed back as the start until -1 signals no further selected item.
            Dim i As Integer = CInt(LvmGetNextItemRaw(h, LVM_GETNEXTITEM, New IntPtr(-1), New IntPtr(LVNI_SELECTED)))
            While i <> -1
                lst.Add(i)
                i = CInt(LvmGetNextItemRaw(h, LVM_GETNEXTITEM, New IntPtr(i), New IntPtr(LVNI_SELECTED)))
            End While
            ' An empty native walk is trusted only when the native count also reports zero;
            ' otherwise the managed SelectedIndices collection supplies the indices.
            If lst.Count > 0 OrElse LvmGetSelectedCount() = 0 Then Return lst
        Catch
        End Try
        For Each i As Integer In lvBizOut.SelectedIndices
            lst.Add(i)
        Next
        Return lst
    End Function
    Private Sub OutMenu_SelectAll(sender As Object, e As EventArgs)
        If _outRows.Count = 0 Then Return
        OutSelectAllFast()
        ' Both the row total and the count the ListView actually reports are shown, so any gap
        ' left by OutSelectAllFast is visible.
        SetBizStatus("已全选 " & _outRows.Count & " 行（实际选中 " & lvBizOut.SelectedIndices.Count & " 行）", False)
    End Sub

    '=================================================
    '【排序】右键菜单：文本排序（按首列）
    '=================================================
    Private Sub OutMenu_SortText(sender As Object, e As EventArgs)
        If _outRows.Count = 0 Then Return
        ' Sorts by the first column through OutCol, so rows that are null or empty sort as "".
        ' String.Compare here uses the current culture, and rows with equal keys may change
        ' relative order.
        _outRows.Sort(Function(a As String(), b As String()) String.Compare(OutCol(a), OutCol(b)))
        OutSyncCount(True)
        SetBizStatus("已按首列文本排序 " & _outRows.Count & " 行", False)
    End Sub

    '=================================================
    '【排序】右键菜单：数字排序（按首列；可转数字者在前并按大小排，非数字沉底并按文本排）
    '=================================================
    Private Sub OutMenu_SortNumeric(sender As Object, e As EventArgs)
        If _outRows.Count = 0 Then Return
        ' Numeric keys sort by value before all non-numeric keys, and two non-numeric keys fall
        ' back to text order; "10", "abc", "9" becomes 9, 10, abc. Double.TryParse follows the
        ' current culture.
        _outRows.Sort(Function(a As String(), b As String())
                          Dim d1, d2 As Double
                          Dim n1 As Boolean = Double.TryParse(OutCol(a), d1)
                          Dim n2 As Boolean = Double.TryParse(OutCol(b), d2)
                          If n1 AndAlso n2 Then Return d1.CompareTo(d2)
                          If n1 Then Return -1
                          If n2 Then Return 1
                          Return String.Compare(OutCol(a), OutCol(b))
                      End Function)
        OutSyncCount(True)
        SetBizStatus("已按首列数字排序（非数字沉底） " & _outRows.Count & " 行", False)
    End Sub

    '=================================================
    '【编辑】右键菜单：删除重复行（整行文本比较，保留首条）——整行重复
    '=================================================
    Private Sub OutMenu_Dedupe(sender As Object, e As EventArgs)
        If _outRows.Count = 0 Then Return
        ' Whole rows are compared as tab-joined text; the first occurrence is kept and the
        ' original order is preserved.
        Dim seen As New HashSet(Of String)
        Dim result As New List(Of String())
        For Each r In _outRows
            If seen.Add(String.Join(vbTab, r)) Then result.Add(r)
        Next
        Dim removeCount As Integer = _outRows.Count - result.Count
        ' _outRows is replaced by a new list rather than edited in place.
        _outRows = result
        OutSyncCount(True)
        SetBizStatus("去重完成：保留 " & result.Count & " 行，移除 " & removeCount & " 行", False)
    End Sub

    '=================================================
    '【右键菜单】删除行
    '=================================================
    Private Sub OutMenu_DeleteSelected(sender As Object, e As EventArgs)
        If lvBizOut.SelectedIndices.Count = 0 Then
            SetBizStatus("未选中任何行", True)
            Return
        End If
        '统一删除：先转 List
        Dim indices As New List(Of Integer)
        For Each idx As Integer In lvBizOut.SelectedIndices
            indices.Add(idx)
        Next
        ' Removing from the end of the collected list backwards keeps the remaining indices
        ' pointing at the same rows; deleting 2 and 5 removes 5 first.
        For i As Integer = indices.Count - 1 To 0 Step -1
            If indices(i) < _outRows.Count Then _outRows.RemoveAt(indices(i))
        Next
        OutSyncCount(True)
        SetBizStatus("已删除 " & indices.Count & " 行，剩 " & _outRows.Count & " 行", False)
    End Sub

    '=================================================
    '【右键菜单】清空输出区
    '=================================================
    Private Sub OutMenu_Clear(sender As Object, e As EventArgs)
        OutClearData()
        SetBizStatus("输出区已清空", False)
    End Sub

    '=================================================
    '【右键菜单】动态刷新"统计（共 xx 行 × 列，选中 yy 行）"菜单文本
    '=================================================
    Private Sub OutMenu_Opening(sender As Object, e As CancelEventArgs)
        ' The stats text is rebuilt each time the menu opens, so it reflects the current rows and
        ' selection.
        If _outStatsItem IsNot Nothing Then _outStatsItem.Text = "统计（共 " & _outRows.Count & " 行 × " & OutMaxCols() & " 列，选中 " & lvBizOut.SelectedIndices.Count & " 行）"
    End Sub
    ''' <summary>
    ''' Returns the widest row length, ignoring null rows; it is 0 when there are no rows.
    ''' </summary>
    Private Function OutMaxCols() As Integer
        Dim n As Integer = 0
        For Each r In _outRows
            If r IsNot Nothing AndAlso r.Length > n Then n = r.Length
        Next
        Return n
    End Function
    '=================================================
    '【右键菜单】统计（共 xx 行 × 列，选中 yy 行）
    '=================================================
    Private Sub OutMenu_Stats(sender As Object, e As EventArgs)
        Dim msg As String = "共 " & _outRows.Count & " 行 × " & OutMaxCols() & " 列，选中 " & lvBizOut.SelectedIndices.Count & " 行"
        SetBizStatus(msg, False)
        MessageBox.Show(msg, "【统计】")
    End Sub

    '=================================================
    '【公共方法】以上增删查改
    '=================================================
    Private Sub LvBizOut_RetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs)
        ' An index outside _outRows yields a row of blanks instead of an error.
        Dim row() As String = If(e.ItemIndex >= 0 AndAlso e.ItemIndex < _outRows.Count, _outRows(e.ItemIndex), Nothing)
        '总列数 = 已有列头数
        Dim total As Integer = 1
        Try
            If lvBizOut.Columns.Count > total Then total = lvBizOut.Columns.Count
        Catch
        End Try
        Dim rLen As Integer = If(row Is Nothing, 0, row.Length)
        ' The cell count is the largest of 1, the column count and this row's length; with 3
        ' columns, row {"a"} becomes "a", "", "".
        If rLen > total Then total = rLen
        '构造 item：缺失 → "" 补空，保证各列坐标与列头一致
        Dim item As New ListViewItem(If(rLen > 0 AndAlso row(0) IsNot Nothing, row(0), ""))
        For ci As Integer = 1 To total - 1
            item.SubItems.Add(If(ci < rLen AndAlso row(ci) IsNot Nothing, row(ci), ""))
        Next
        e.Item = item
    End Sub
    ''' <summary>
    ''' Rebuilds columns only when the count or the first header text differs. The first column is
    ''' 260 wide, and columns 2..n are named 列2..列n at 110; n below 1 is raised to 1.
    ''' </summary>
    Private Sub OutEnsureColumns(n As Integer, firstHeader As String)
        If n < 1 Then n = 1
        If lvBizOut.Columns.Count = n AndAlso lvBizOut.Columns(0).Text = firstHeader Then Return
        lvBizOut.Columns.Clear()
        lvBizOut.Columns.Add(firstHeader, 260)
        For i As Integer = 2 To n
            lvBizOut.Columns.Add("列" & i.ToString(), 110)
        Next
    End Sub
    Private Sub OutSyncCount(Optional forceReset As Boolean = False)
        If forceReset OrElse lvBizOut.VirtualListSize <> _outRows.Count Then
            lvBizOut.BeginUpdate()
            ' Dropping the virtual size to 0 before restoring it makes the ListView request items
            ' again even when the row count is unchanged, as after a sort.
            lvBizOut.VirtualListSize = 0
            lvBizOut.VirtualListSize = _outRows.Count
            lvBizOut.EndUpdate()
        End If
        ' The ListView is redrawn on every call, even when its size was left alone.
        lvBizOut.Invalidate()
    End Sub
    Private Sub OutClearData()
        ' Clears rows, business type and columns; OutSyncCount then empties the virtual list.
        _outRows.Clear()
        _outBizType = ""
        lvBizOut.Columns.Clear()
        OutSyncCount(True)
    End Sub
    ''' <summary>
    ''' Cells are joined with " | "; an index out of range gives "".
    ''' </summary>
    Private Function OutRowText(i As Integer) As String
        If i < 0 OrElse i >= _outRows.Count Then Return ""
        Return String.Join(" | ", _outRows(i))
    End Function
    ''' <summary>
    ''' Returns the sort key: the first cell, or "" for a null or empty row.
    ''' </summary>
    Private Function OutCol(row As String()) As String
        If row Is Nothing OrElse row.Length = 0 Then Return ""
        Return row(0)
    End Function

    '=================================================
    '【右键菜单】反选
    '=================================================
    Private Sub OutMenu_Invert(sender As Object, e As EventArgs)
        If _outRows.Count = 0 Then Return
        '记下当前选中，再一键设置
        Dim sel As New HashSet(Of Integer)
        For Each i As Integer In lvBizOut.SelectedIndices
            sel.Add(i)
        Next
        For i As Integer = 0 To _outRows.Count - 1
            OutSetRowSelected(i, Not sel.Contains(i))
        Next
        SetBizStatus("反转后选中 " & lvBizOut.SelectedIndices.Count & " 行", False)
    End Sub

    '以选中的第一行作为基准
    '整行文本与基准一致 → 选中
    Private Sub OutMenu_SameValue(sender As Object, e As EventArgs)
        Dim selIndices As List(Of Integer) = OutSelectedRowsAsc()
        If selIndices.Count = 0 Then
            SetBizStatus("请先点击/选中一行作为基准", True)
            Return
        End If
        ' The first index returned by OutSelectedRowsAsc is the baseline, and whole rows are
        ' compared as tab-joined text. The baseline row is selected, and every non-equal row is
        ' deselected.
        Dim baseline As String = String.Join(vbTab, _outRows(selIndices(0)))
        Dim hit As Integer = 0
        For i As Integer = 0 To _outRows.Count - 1
            Dim equal As Boolean = (String.Join(vbTab, _outRows(i)) = baseline)
            OutSetRowSelected(i, equal)
            If equal Then hit += 1
        Next
        SetBizStatus("相同值选中 " & hit & " 行", False)
    End Sub

    '选中所有重复行（同一整行文本 ≥2 次即视为重复，全部选中便于批量处理）
    Private Sub OutMenu_SelectDuplicates(sender As Object, e As EventArgs)
        If _outRows.Count = 0 Then Return
        ' Two passes: the first counts each tab-joined row, and the second selects every row whose
        ' text occurs at least twice. Rows A, B, A select rows 0 and 2; unlike the dedupe command,
        ' the first copy is included.
        Dim counts As New Dictionary(Of String, Integer)
        For Each r In _outRows
            Dim key As String = String.Join(vbTab, r)
            If counts.ContainsKey(key) Then
                counts(key) += 1
            Else
                counts(key) = 1
            End If
        Next
        Dim hit As Integer = 0
        For i As Integer = 0 To _outRows.Count - 1
            Dim dup As Boolean = (counts(String.Join(vbTab, _outRows(i))) >= 2)
            OutSetRowSelected(i, dup)
            If dup Then hit += 1
        Next
        SetBizStatus("重复项选中 " & hit & " 行", False)
    End Sub

End Class
