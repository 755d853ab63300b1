' Helpers for the customs-clearance business module that move CDP and Excel results into the
' output grid and read declaration numbers back out of it. OutFill2D converts a 2D array into
' string rows in _outRows and records _outBizType, which decides whether the next fill appends or
' replaces. The Collect and Deselect helpers then locate columns in lvBizOut by header text, read
' the checked rows (or all rows) and uncheck matches through OutSetRowSelected. The test entry
' points run a function registered in _bizFunctions inside a log group, then report the status
' text, the output rows and the business type as a snapshot.
Imports System.IO.Ports

Partial Public Class FormMain

    Inherits Form

    '====================== 通关业务模块的控件引用 ======================
    ' 通关业务模块的成员变量

#Region "通关业务模块的私有功能函数"
    ''' <summary>
    ''' 校验内嵌浏览器的CDP字典，返回true表示有效且可继续；
    ''' 失败则状态报红、返回false。
    ''' 注意：dic 可能为 Nothing，故须在解析 dic("status") 之前校验。
    ''' </summary>
    Private Function CheckCdpDicStatus(dic As VelreDex.DictionaryCOM.DictionaryCOM, what As String, Optional useEmbed As Boolean = False) As Boolean
        ' The Nothing check has to come before dic("status") is read. In embedded mode, the
        ' message shows BusinessRunner.EmbedCdpLastError, or a generic hint when that text is
        ' empty.
        If dic Is Nothing Then
            If useEmbed Then
                Dim embedErr As String = BusinessRunner.EmbedCdpLastError
                SetBizStatus($"获取{what}失败：内嵌浏览器未就绪——{If(embedErr = "", "启动失败或 CDP 端口未开（详见日志）", embedErr)}", True)
            Else
                SetBizStatus($"获取{what}失败：未连接到 Chrome 浏览器（CDP 通道失败，详见日志）", True)
            End If
            Return False
        End If
        ' A status starting with "error" means failure. Any other status, including an empty one,
        ' falls through to success.
        Dim status As String = dic("status")
        If status.StartsWith("error") Then
            ' An error status that mentions authorization gets a fixed status message, but the
            ' full raw status is still written to the log in both branches.
            If status.Contains("授权") Then
                Log($"[业务] 获取{what}失败：{status}", True)
                SetBizStatus($"授权未通过：本功能需授权使用，请联系软件提供方获取授权后再重试", True)
            Else
                Log($"[业务] 获取{what}失败：{status}", True)
                SetBizStatus($"获取{what}失败：{status}（详见日志）", True)
            End If
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 从CDP返回的字典中按 dataKey 取一张决定书的二维数据，写入输出区（同类型累加追加）。
    ''' </summary>
    Private Sub OutDecSheet(dic As VelreDex.DictionaryCOM.DictionaryCOM, dataKey As String, titles As String(), what As String)
        Try
            Dim v = dic(dataKey)
            ' Only an Array value is accepted. A missing key or any other type stops here with a
            ' red status, and the output area is left as it was.
            If Not TypeOf v Is Array Then
                SetBizStatus($"未取得{what}数据（{dataKey} 键缺失）", True) : Exit Sub
            End If
            ' The caller's label doubles as the business type, so repeated calls with the same
            ' label append rows instead of replacing them.
            OutFill2D(v, titles, what)
            Dim ciq As String = ""
            ' cusCiqNo is optional. Any failure to read it leaves the value empty, and the status
            ' message then omits the bracketed number.
            Try : ciq = dic("cusCiqNo") : Catch : End Try
            Log($"[业务] {what}已提取（{ciq}）输出区累计 {_outRows.Count} 行", True)
            SetBizStatus($"{what}已提取{If(ciq <> "", "（" & ciq & "）", "")}，输出区累计 {_outRows.Count} 行（同类型自动累加，可勾选行后批量导出）")
        Catch ex As Exception
            SetBizStatus($"{what}填入输出区失败：{BusinessRunner.GetInner(ex).Message}", True)
        End Try
    End Sub

    ''' <summary>
    ''' 整理数据表：用VelreDex的 ExcelHelper.SortDeclarationSheets 整理报关数据表。
    ''' byList=True 按【数据输出列表】编号集批量整理；False 按【表头数据】整理。
    ''' 该方法是阻塞式，宜后台执行，避免冻结UI。
    ''' </summary>
    Private Function OutSortDeclarationSheets(byList As Boolean) As String
        Dim tag As String = If(byList, "列表编号为准", "表头数据为准")
        Try
            ' declNos stays Nothing in header-data mode. Only list mode replaces it with a String
            ' array of numbers.
            Dim declNos As Object = Nothing
            If byList Then
                ' 从数据输出 lvBizOut 收集编号集；有勾选行则只整勾选
                Dim nos = CollectDecNos()
                ' With no numbers collected, the method returns early with a marker string and
                ' never calls the helper.
                If nos.Count = 0 Then
                    SetBizStatus("整理数据表：数据输出列表未取到编号——请先获取列表或检查编号列", True) : Return "无编号可取"
                End If
                ' Copies the list into a fixed array, e.g. three numbers fill arr(0) to arr(2).
                Dim arr(nos.Count - 1) As String
                For i As Integer = 0 To nos.Count - 1 : arr(i) = nos(i) : Next
                declNos = arr : ' Object包装传入（Nothing→按表头数据，数组→按编号集）
            End If
            SetBizStatus($"正在整理数据表（{tag}）…")
            ' 阻塞调用
            Dim helper = BusinessRunner.NewExcelHelper
            Dim dic As VelreDex.DictionaryCOM.DictionaryCOM = helper.SortDeclarationSheets(declNos, "", "表头数据", "表体数据", "合并导出数据", "excel", True, Nothing, False, False)
            Dim summary As String = ""
            ' A missing 總览 key, or a Nothing dictionary, is swallowed here, and the default text
            ' is used instead.
            Try : summary = CStr(dic("总览")) : Catch : End Try
            If summary = "" Then summary = "整理完成（无总览信息）"
            Log($"[业务] 整理数据表（{tag}）：{summary}", True)
            SetBizStatus($"整理数据表完成（{tag}）——总览详见弹窗")
            MessageBox.Show(summary, "【整理数据表】")
            ' On success the summary is returned. On failure the text starts with "失败：", so
            ' callers can tell the two outcomes apart by that prefix.
            Return summary
        Catch ex As Exception
            Dim m As String = BusinessRunner.GetInner(ex).Message
            Log($"[业务] 整理数据表（{tag}）失败：{m}", True)
            SetBizStatus($"整理数据表失败：{m}", True)
            Return "失败：" + m
        End Try
    End Function
    ''' <summary>
    ''' 从数据输出表 lvBizOut 收集待整理的【统一编号】集；有勾选行则只取勾选，否则取全部，并去重。
    ''' 统一编号为空时用同行的海关编号代替；须排除空值及与表头文字相同的值。
    ''' </summary>
    Private Function CollectDecNos() As List(Of String)
        Dim decNos As New List(Of String)
        If _outRows.Count = 0 Then Return decNos
        ' 定位 lvBizOut 的【"统一编号"】列索引（表头文字含"统一编号"），海关编号亦顺带定位
        Dim colIdx As Integer = -1, cusColIdx As Integer = -1, colTitle As String = "", cusTitle As String = ""
        ' A single pass over the headers finds the first column containing each keyword. A later
        ' column with the same keyword is ignored.
        For c As Integer = 0 To lvBizOut.Columns.Count - 1
            Dim ti = lvBizOut.Columns(c).Text
            If colIdx < 0 AndAlso ti.Contains("统一编号") Then colIdx = c : colTitle = ti
            If cusColIdx < 0 AndAlso (ti.Contains("海关编号") OrElse ti.Contains("报关单号")) Then cusColIdx = c : cusTitle = ti
        Next
        ' When no header matches, fixed positions are used: index 1 is the second column and index
        ' 2 is the third.
        If colIdx < 0 Then colIdx = 1 ' 取不到按表头定位就用列2（统一编号）
        If cusColIdx < 0 Then cusColIdx = 2 ' 海关编号取不到就用列3
        ' 取勾选行索引；无勾选→整全部
        Dim idxList As New List(Of Integer)
        ' Only checked rows are read when any are checked. Otherwise every row is read, in grid
        ' order.
        Dim selIdx = LvmGetSelectedIndices()
        If selIdx.Count > 0 Then
            For Each i In selIdx : idxList.Add(i) : Next
        Else
            For i As Integer = 0 To _outRows.Count - 1 : idxList.Add(i) : Next
        End If
        For Each idx In idxList
            Dim row = _outRows(idx) : If row Is Nothing Then Continue For
            ' 取统一编号，空则用海关编号
            Dim v As String = If(colIdx < row.Length, row(colIdx), "")
            If String.IsNullOrWhiteSpace(v) Then v = If(cusColIdx < row.Length, row(cusColIdx), "")
            v = If(v, "").Trim()
            ' 排除空值及表头文字
            If v = "" OrElse v = colTitle OrElse v = cusTitle Then Continue For
            ' List.Contains keeps the first-seen order while removing duplicates.
            If Not decNos.Contains(v) Then decNos.Add(v)
        Next
        Return decNos
    End Function
    ''' <summary>
    ''' 收集 (统一编号, 海关编号) 配对；海关编号与统一编号相同时留空。
    ''' 与 CollectDecNos 同逻辑，但同时取同行的海关编号。
    ''' </summary>
    Private Function CollectDecNoPairs() As List(Of String())
        Dim pairs As New List(Of String())
        If _outRows.Count = 0 Then Return pairs
        ' hasCusCol is set only when a header actually matched. The fallback index 2 can still
        ' supply a substitute unified number, but it never supplies the paired customs value.
        Dim colIdx As Integer = -1, cusColIdx As Integer = -1, hasCusCol As Boolean = False
        For c As Integer = 0 To lvBizOut.Columns.Count - 1
            Dim ti = lvBizOut.Columns(c).Text
            If colIdx < 0 AndAlso ti.Contains("统一编号") Then colIdx = c
            If cusColIdx < 0 AndAlso (ti.Contains("海关编号") OrElse ti.Contains("报关单号")) Then cusColIdx = c : hasCusCol = True
        Next
        If colIdx < 0 Then colIdx = 1
        If cusColIdx < 0 Then cusColIdx = 2
        Dim idxList As New List(Of Integer)
        Dim selIdx = LvmGetSelectedIndices()
        If selIdx.Count > 0 Then
            For Each i In selIdx : idxList.Add(i) : Next
        Else
            For i As Integer = 0 To _outRows.Count - 1 : idxList.Add(i) : Next
        End If
        Dim seen As New List(Of String)
        For Each idx In idxList
            Dim row = _outRows(idx) : If row Is Nothing Then Continue For
            Dim v As String = If(colIdx < row.Length, row(colIdx), "")
            If String.IsNullOrWhiteSpace(v) Then v = If(cusColIdx < row.Length, row(cusColIdx), "")
            v = If(v, "").Trim()
            ' Duplicates are judged on the unified number alone, so the first row wins. Unlike
            ' CollectDecNos, values equal to header text are not excluded here.
            If v = "" OrElse seen.Contains(v) Then Continue For
            seen.Add(v)
            ' 同行的海关编号（无海关编号列时留空）
            Dim cus As String = If(hasCusCol AndAlso cusColIdx < row.Length, If(row(cusColIdx), "").Trim(), "")
            ' Example: unified "A1" with customs "123" gives {"A1","123"}. A blank unified number
            ' with customs "123" gives v = "123", so the pair becomes {"123",""}.
            pairs.Add(New String() {v, If(cus <> v, cus, "")})
        Next
        Return pairs
    End Function
    ''' <summary>
    ''' 按【统一编号】或【海关编号】定位并取消勾选对应行（nos 以逗号/分号/竖线分隔）。返回取消勾选的行数，查无归0。
    ''' </summary>
    Private Function OutDeselectByNos(nos As String) As Integer
        If nos Is Nothing OrElse nos = "" OrElse _outRows.Count = 0 Then Return 0
        Dim targets As New HashSet(Of String)
        ' Half- and full-width commas and semicolons plus the pipe all separate numbers, e.g.
        ' "A1，B2|C3" yields three targets.
        For Each p In nos.Split(New Char() {","c, "，"c, ";"c, "；"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim s = p.Trim() : If s <> "" Then targets.Add(s)
        Next : If targets.Count = 0 Then Return 0
        ' 定位 lvBizOut 的【"统一编号"】与【"海关编号"】列（按表头文字）
        Dim colIdx As Integer = -1, cusColIdx As Integer = -1
        For c As Integer = 0 To lvBizOut.Columns.Count - 1
            Dim ti = lvBizOut.Columns(c).Text
            If colIdx < 0 AndAlso ti.Contains("统一编号") Then colIdx = c
            If cusColIdx < 0 AndAlso (ti.Contains("海关编号") OrElse ti.Contains("报关单号")) Then cusColIdx = c
        Next
        If colIdx < 0 Then colIdx = 1
        If cusColIdx < 0 Then cusColIdx = 2
        Dim count As Integer = 0
        For i As Integer = 0 To _outRows.Count - 1
            Dim row = _outRows(i) : If row Is Nothing Then Continue For
            Dim unifiedNo As String = If(colIdx < row.Length AndAlso row(colIdx) IsNot Nothing, row(colIdx).ToString().Trim(), "")
            Dim cus As String = If(cusColIdx < row.Length AndAlso row(cusColIdx) IsNot Nothing, row(cusColIdx).ToString().Trim(), "")
            If unifiedNo = "" AndAlso cus = "" Then Continue For
            ' 匹配其一：统一编号命中或海关编号命中即取消该行勾选
            If targets.Contains(unifiedNo) OrElse targets.Contains(cus) Then OutSetRowSelected(i, False) : count += 1
        Next : Return count
    End Function
    ''' <summary>
    ''' 收集数据输出表的【预录入统一编号】集（不重复，空则用【清单编号】）。有勾选行只取勾选行，否则取全部。列按表头文字定位，取不到时回退列5/6。
    ''' </summary>
    Private Function CollectInvtNos() As List(Of String)
        Dim invtNos As New List(Of String)
        If _outRows.Count = 0 Then Return invtNos
        ' 定位列：按表头文字(含匹配)，默认回退列5/6
        Dim preColIdx As Integer = -1, listColIdx As Integer = -1
        For c As Integer = 0 To lvBizOut.Columns.Count - 1
            Dim ti = lvBizOut.Columns(c).Text
            If preColIdx < 0 AndAlso ti.Contains("预录入统一编号") Then preColIdx = c
            If listColIdx < 0 AndAlso ti.Contains("清单编号") Then listColIdx = c
        Next
        ' Fallback positions are the fifth and sixth columns, used when the headers are not found.
        If preColIdx < 0 Then preColIdx = 4 ' 列5(0-based 4) 预录入统一编号
        If listColIdx < 0 Then listColIdx = 5 ' 列6(0-based 5) 清单编号
        ' 取勾选行索引；无勾选→整全部
        Dim idxList As New List(Of Integer)
        Dim selIdx = LvmGetSelectedIndices()
        If selIdx.Count > 0 Then
            For Each i In selIdx : idxList.Add(i) : Next
        Else
            For i As Integer = 0 To _outRows.Count - 1 : idxList.Add(i) : Next
        End If
        For Each idx In idxList
            Dim row = _outRows(idx) : If row Is Nothing Then Continue For
            Dim v As String = If(preColIdx < row.Length, row(preColIdx), "")
            ' A blank pre-entry number is replaced by the list number from the same row. The row
            ' is skipped only if both are blank.
            If String.IsNullOrWhiteSpace(v) Then v = If(listColIdx < row.Length, row(listColIdx), "")
            v = If(v, "").Trim()
            If v = "" Then Continue For
            If Not invtNos.Contains(v) Then invtNos.Add(v)
        Next : Return invtNos
    End Function

    ''' <summary>
    ''' 按【预录入统一编号】或【清单编号】定位并取消勾选对应行（noStr 以逗号/分号/空格分隔）。返回取消勾选的行数，查无归0。
    ''' </summary>
    Private Function OutDeselectByInvtNos(noStr As String) As Integer
        Dim count As Integer = 0
        If _outRows.Count = 0 OrElse String.IsNullOrEmpty(noStr) Then Return count
        Dim noList As New List(Of String)
        ' This separator set includes the space but not the pipe, the reverse of OutDeselectByNos,
        ' e.g. "X1 X2；X3" yields three numbers.
        For Each s As String In noStr.Split(New Char() {","c, "，"c, ";"c, "；"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim t As String = s.Trim() : If t <> "" Then noList.Add(t)
        Next
        If noList.Count = 0 Then Return count
        ' 定位列（复用 CollectInvtNos 逻辑）
        Dim preColIdx As Integer = -1, listColIdx As Integer = -1
        For c As Integer = 0 To lvBizOut.Columns.Count - 1
            Dim ti = lvBizOut.Columns(c).Text
            If preColIdx < 0 AndAlso ti.Contains("预录入统一编号") Then preColIdx = c
            If listColIdx < 0 AndAlso ti.Contains("清单编号") Then listColIdx = c
        Next
        If preColIdx < 0 Then preColIdx = 4
        If listColIdx < 0 Then listColIdx = 5
        For i As Integer = 0 To _outRows.Count - 1
            Dim row = _outRows(i) : If row Is Nothing Then Continue For
            Dim preNo As String = If(preColIdx < row.Length AndAlso row(preColIdx) IsNot Nothing, row(preColIdx).ToString().Trim(), "")
            Dim listNo As String = If(listColIdx < row.Length AndAlso row(listColIdx) IsNot Nothing, row(listColIdx).ToString().Trim(), "")
            If preNo = "" AndAlso listNo = "" Then Continue For
            ' Membership is a linear List lookup. A row is counted once even when both of its
            ' numbers are listed.
            If noList.Contains(preNo) OrElse noList.Contains(listNo) Then OutSetRowSelected(i, False) : count += 1
        Next : Return count
    End Function

    ''' <summary>
    ''' 把二维数据中【加密字符串】列清空后返回副本；无此列、非二维或出错时原样返回。
    ''' </summary>
    Private Function OutMaskEncryptColumn(rows As Array, headers As String()) As Array
        Try
            Dim encCol As Integer = -1
            For j As Integer = 0 To UBound(headers)
                ' The header comparison is exact after trimming, and the last matching header wins
                ' if it repeats.
                If Convert.ToString(headers(j)).Trim() = "加密字符串" Then encCol = j
            Next
            If encCol < 0 OrElse rows.Rank <> 2 Then Return rows
            ' The clone is a shallow copy of the array. Blanking its cells leaves the caller's
            ' array untouched.
            Dim copy As Array = CType(rows.Clone(), Array)
            Dim r0 As Integer = copy.GetLowerBound(0), r1 As Integer = copy.GetUpperBound(0)
            Dim c0 As Integer = copy.GetLowerBound(1)
            ' Adding c0 handles arrays that do not start at zero. Example: lower bound 1 with
            ' header index 3 blanks column 4.
            For r As Integer = r0 To r1 : copy.SetValue("", r, c0 + encCol) : Next
            Return copy
        Catch
            Return rows
        End Try
    End Function

    ''' <summary>
    ''' 把二维数据写入输出区（同类型自动累加、异类型重置列标题并替换）。
    ''' <paramref name="append"/> 为 True 且业务类型与上次相同时追加，默认 True。
    ''' </summary>
    Private Sub OutFill2D(arr As Array, headers As String(), bizType As String, Optional append As Boolean = True)
        ' Input that is not 2D only prints a placeholder line, and _outRows and _outBizType are
        ' left unchanged.
        If arr Is Nothing OrElse arr.Rank <> 2 Then BizOut("(无二维数据)") : Return
        Dim r0 As Integer = arr.GetLowerBound(0), r1 As Integer = arr.GetUpperBound(0)
        Dim c0 As Integer = arr.GetLowerBound(1), c1 As Integer = arr.GetUpperBound(1)
        Dim rows As New List(Of String())
        For r As Integer = r0 To r1
            ' The array declares an upper bound of c1 - c0, so it holds c1 - c0 + 1 cells.
            ' Example: columns 1..5 become cells 0..4.
            Dim rowCells(c1 - c0) As String
            For c As Integer = c0 To c1
                Dim cell = arr.GetValue(r, c) : rowCells(c - c0) = If(cell Is Nothing, "", cell.ToString())
            Next
            rows.Add(rowCells)
        Next
        Dim ncols = c1 - c0 + 1 ' 数据列数；标题不足则补空
        If headers Is Nothing Then headers = {}
        ' Headers are padded with empty titles up to the data width, e.g. 3 titles for 5 columns
        ' gives two blanks. Longer header arrays are kept as they are.
        If headers.Length < ncols Then
            Dim h2(ncols - 1) As String
            For j As Integer = 0 To ncols - 1 : h2(j) = If(j < headers.Length, headers(j), "") : Next
            headers = h2
        End If
        ' Appending requires four conditions: the append flag, a non-empty type, the same type as
        ' the last fill, and existing rows. The columns are not rebuilt, so appended rows are
        ' expected to fit the current layout.
        If append AndAlso bizType <> "" AndAlso _outBizType = bizType AndAlso _outRows.Count > 0 Then
            Dim oldCount = _outRows.Count
            _outRows.AddRange(rows)
            OutSyncCount(True)
            ' Scrolls to the first newly appended row, whose index equals the old row count.
            lvBizOut.EnsureVisible(oldCount)
        Else
            _outRows.Clear()
            _outBizType = ""
            _outRows.AddRange(rows)
            ' The replace path rebuilds the columns from the padded headers, passing the first
            ' data row (or Nothing when the data is empty).
            OutSetColumns(headers, If(rows.Count > 0, rows(0), Nothing))
            OutSyncCount(True)
        End If
        ' The type is recorded after both branches, so the next fill with the same type appends.
        _outBizType = bizType
    End Sub
    ''' <summary>
    ''' 输出任意值的内容：处理字符串（多行逐行）、二维数组（网格格式化）、一维数组及其它可枚举集合
    ''' </summary>
    Private Sub BizOutData(data As Object)
        If data Is Nothing Then
            BizOut("(空)")
        ElseIf TypeOf data Is String Then
            Dim s = CStr(data)
            If s = "" Then
                BizOut("(空字符串)")
            ElseIf s.Contains(vbCr) OrElse s.Contains(vbLf) Then
                ' vbCrLf is listed first so a CR-LF pair splits once, rather than leaving an empty
                ' line between CR and LF.
                For Each ln In s.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None) : BizOut(ln) : Next
            Else
                BizOut(s)
            End If
        Else
            Dim arr = TryCast(data, Array)
            If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                BizOut($"共 {arr.GetLength(0)} 行 × {arr.GetLength(1)} 列：")
                FormatGridOut(arr)
            ElseIf arr IsNot Nothing AndAlso arr.Rank = 1 Then
                For Each v In arr : BizOut(If(v Is Nothing, "(空)", v.ToString())) : Next
            ElseIf TypeOf data Is System.Collections.IEnumerable Then
                For Each v In CType(data, System.Collections.IEnumerable) : BizOut(If(v Is Nothing, "(空)", v.ToString())) : Next
            Else
                BizOut(data.ToString())
            End If
        End If
    End Sub
    ''' <summary>
    ''' 二维数组按网格格式化，每列自适应宽度对齐，长文本截断显示，一行一行输出到BizOut
    ''' </summary>
    Private Sub FormatGridOut(arr As Array)
        Dim rowCount As Integer = arr.GetLength(0)
        Dim colCount As Integer = arr.GetLength(1)
        Dim sAll(rowCount - 1, colCount - 1) As String
        Dim colW(colCount - 1) As Integer
        For row As Integer = 0 To rowCount - 1
            For col As Integer = 0 To colCount - 1
                Dim cell = arr.GetValue(row + arr.GetLowerBound(0), col + arr.GetLowerBound(1))
                Dim v As String = If(cell Is Nothing, "", cell.ToString())
                ' Cells longer than 60 characters are cut to 60 plus an ellipsis, so a column is
                ' at most 61 characters wide.
                If v.Length > 60 Then v = v.Substring(0, 60) & "…"
                sAll(row, col) = v
                ' Each column's width is its longest cell, e.g. cells "ab" and "abcd" give width
                ' 4, and "ab" is padded to "ab  ".
                If v.Length > colW(col) Then colW(col) = v.Length
            Next
        Next
        For row As Integer = 0 To rowCount - 1
            Dim line As New List(Of String)
            For col As Integer = 0 To colCount - 1 : line.Add(sAll(row, col).PadRight(colW(col))) : Next
            BizOut(String.Join(" | ", line.ToArray()))
        Next
    End Sub
#End Region

#Region "测试执行入口，把一个业务功能作为测试用例执行"
    ''' <summary>
    ''' 测试执行入口。作为一个测试用例执行一个业务功能：同步跑完，日志整段归集于一个日志组。
    ''' 失败/异常中止时把原因返回给调用方。
    ''' </summary>
    Friend Sub BizTestRun(name As String, ByRef errText As String)
        ' errText is reset first, so an empty result means the function finished without an
        ' exception.
        errText = ""
        LogGroupBegin("通关业务 · " + name)
        Try
            Try
                ' Both the lookup and the invocation sit inside this Try, so a failure of either
                ' is reported through errText and a red status.
                _bizFunctions(name).Invoke() '同步调用
            Catch ex As Exception
                errText = BusinessRunner.GetInner(ex).Message
                SetBizStatus($"执行失败：{errText}", True)
            End Try
        Finally
            ' Finally closes the log group even on an early exit, keeping it paired with
            ' LogGroupBegin.
            LogGroupEnd("通关业务 · " + name)
        End Try
    End Sub
    ''' <summary>
    ''' 返回当前状态快照（状态栏文字/是否报错(1错0正常)/输出行数/首行摘要/业务类型），供测试用例备份、比对。
    ''' </summary>
    Friend Function BizTestSnapshot() As String()
        Dim snap(4) As String
        ' The error flag is "1" only when the status color equals exactly RGB(200,60,50). Any
        ' other color reads as "0".
        Try : snap(0) = txtBizStatus.Text : snap(1) = If(txtBizStatus.ForeColor = Color.FromArgb(200, 60, 50), "1", "0") : Catch : snap(0) = "" : snap(1) = "0" : End Try
        ' The first row is summarised by joining its cells with " | ". A read failure falls back
        ' to a zero row count and an empty summary.
        Try : snap(2) = _outRows.Count.ToString() : snap(3) = If(_outRows.Count > 0, String.Join(" | ", _outRows(0)), "") : Catch : snap(2) = "0" : snap(3) = "" : End Try
        Try : snap(4) = _outBizType : Catch : snap(4) = "" : End Try
        Return snap
    End Function
    ''' <summary>
    ''' 查询业务功能名是否已注册到业务功能注册表。
    ''' </summary>
    Friend Function BizTestHasFunction(name As String) As Boolean
        Return _bizFunctions.ContainsKey(name)
    End Function
    ''' <summary>
    ''' 在数据输出表格中勾选前n行、取消其余行（模拟手动选择）。
    ''' 勾选数达到目标即停；最多重试3轮。
    ''' </summary>
    Friend Sub BizTestSelectTop(n As Integer)
        ' m clamps n into the range from zero to the row count, e.g. n = 5 with 3 rows gives 3,
        ' and n = -2 gives 0.
        Dim m = Math.Min(If(n > 0, n, 0), _outRows.Count) ' 目标勾选行数（前m行）
        For attempt As Integer = 1 To 3
            For i As Integer = 0 To _outRows.Count - 1
                ' Each row is checked if its index is below n and unchecked otherwise. The checked
                ' count is then compared with m, and after three rounds the method returns
                ' silently even if they still differ.
                OutSetRowSelected(i, i < n)
            Next
            If LvmGetSelectedCount() = m Then Return ' 达到目标即停
        Next
    End Sub
    ''' <summary>
    ''' 在功能列表 ListBox 中高亮所执行的功能名（模拟手动选择），出错时忽略。
    ''' </summary>
    Friend Sub BizTestHighlight(name As String)
        Try
            If name = "" OrElse lbBiz Is Nothing Then Return
            ' IndexOf looks for an item equal to the name. A name that is not listed leaves the
            ' current selection unchanged.
            Dim idx = lbBiz.Items.IndexOf(name)
            If idx < 0 Then Return
            ' Clearing first ensures only the named item stays selected when the list allows
            ' multiple selection.
            lbBiz.ClearSelected()
            lbBiz.SelectedIndex = idx
        Catch : End Try
    End Sub
#End Region

End Class
