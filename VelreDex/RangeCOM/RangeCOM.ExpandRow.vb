' Expands chosen rows of a table into whole row blocks, judged by the values in one column, and
' scans columns or rows for regular-expression matches. ExpandRow turns its row argument into
' 1-based start rows and reads the judge column as trimmed strings through ReadJudgeColumnValues.
' It then gets a sorted list of block rows from ExpandRowsCore and fetches those rows with
' GetRows, optionally putting row 1 on top. ExpandPickRangeResult sends a picked sub-range through
' the same core, using the sub-range's row offset to choose start rows, and cuts the result back
' to the sub-range's columns. The two scan functions hand back hits through ByRef lists and stop
' at the first column or row that has any hit.
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VelreDex.RangeCOM.RangeCOM

' =============================================
' RangeCOM 类 - 表格数据转换工具的 COM 接口
' =============================================
Namespace RangeCOM
Partial Public Class RangeCOM

    Implements IRangeCOM

    '===== _range成员变量 =====

#Region "Pick功能实现"
    ''' <summary>
    ''' Reads each listed column separately and walks relative rows from 2 to the end, so row 1 is
    ''' never tested. Rows run bottom-up when rMode is 2, and any nonzero rMode keeps only one hit
    ''' per column. Hits are relative row numbers paired with the caller's column index.
    ''' </summary>
    Private Function ScanSearchByColumns(
        findRegex As System.Text.RegularExpressions.Regex,
        colList As List(Of Integer),
        rMode As Integer,
        ByRef hitRows As List(Of Integer),
        ByRef hitCols As List(Of Integer)) As Boolean

        ' Both lists are replaced on entry, so the caller gets non-Nothing lists even when the
        ' function returns False.
        hitRows = New List(Of Integer)()
        hitCols = New List(Of Integer)()

        Dim colArrays As New List(Of Array)
        Dim colIndices As New List(Of Integer)

        For Each colIdx As Integer In colList
            Dim colRange = GetColumns(colIdx, "", "")
            If colRange.IsEmptyRange() Then Continue For
            Dim val = colRange.GetValue2(Nothing, False)
            If val IsNot Nothing AndAlso Not TypeOf val Is System.Array Then
                ' A single-cell column comes back as a scalar; wrapping it in a 1x1 array with
                ' lower bounds 1 keeps the loop below uniform. With only one row, the loop from 2
                ' runs zero times, so such a column yields no hit.
                Dim tmp As Array = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
                tmp.SetValue(If(val Is DBNull.Value, Nothing, val), 1, 1)
                val = tmp
            End If
            If TypeOf val Is Array Then
                colArrays.Add(CType(val, Array))
                colIndices.Add(colIdx)
            End If
        Next

        If colArrays.Count = 0 Then Return False

        ' The first column's row lower bound is applied to every column array.
        Dim startRow As Integer = colArrays(0).GetLowerBound(0)

        For arrIdx As Integer = 0 To colArrays.Count - 1
            Dim arr As Array = colArrays(arrIdx)
            Dim lb1 As Integer = arr.GetLowerBound(1)
            Dim cnt0 As Integer = arr.GetLength(0)

            ' Clearing here means the lists only ever hold hits from one column.
            hitRows.Clear()
            hitCols.Clear()

            ' Example with five rows: rMode 2 visits r = 5, 4, 3, 2, and any other mode visits 2,
            ' 3, 4, 5.
            Dim step_ As Integer = If(rMode = 2, -1, 1)
            For r As Integer = If(rMode = 2, cnt0, 2) _
                To If(rMode = 2, 2, cnt0) Step step_

                ' The array index startRow + r - 1 maps relative row r onto the array; with lower
                ' bound 1, r = 2 reads element 2.
                Dim cell = arr.GetValue(startRow + r - 1, lb1)
                ' Cells that are Nothing, DBNull, or whitespace only are skipped and never tested
                ' against the regex.
                If cell Is Nothing OrElse IsDBNull(cell) Then Continue For
                Dim cellStr As String = cell.ToString()
                If cellStr.Trim() = "" Then Continue For

                If findRegex.IsMatch(cellStr) Then
                    hitRows.Add(r)
                    hitCols.Add(colIndices(arrIdx))
                    ' rMode 1 keeps the topmost match and rMode 2 the bottommost match; rMode 0
                    ' collects every match in the column.
                    If rMode <> 0 Then Exit For
                End If
            Next

            ' The first column with any hit wins, and later columns are not scanned.
            If hitRows.Count > 0 Then Exit For
        Next

        Return hitRows.Count > 0
    End Function

    ''' <summary>
    ''' Reads the whole range's values once, then scans each requested relative row across columns 1
    ''' to the column count, right to left when rMode is 2. Column 1 is included here. Note that
    ''' hitCols comes before hitRows in the parameter list.
    ''' </summary>
    Private Function ScanSearchByRows(
        findRegex As System.Text.RegularExpressions.Regex,
        rowList As List(Of Integer),
        rMode As Integer,
        ByRef hitCols As List(Of Integer),
        ByRef hitRows As List(Of Integer)) As Boolean

        hitCols = New List(Of Integer)()
        hitRows = New List(Of Integer)()

        Dim rawData = GetValue2(Nothing, False)
        ' Unlike the column scan, a scalar result is not wrapped, so a single-cell range returns
        ' False.
        If Not TypeOf rawData Is Array Then Return False
        Dim arr As Array = CType(rawData, Array)
        Dim lb0 As Integer = arr.GetLowerBound(0)
        Dim lb1 As Integer = arr.GetLowerBound(1)
        Dim cnt1 As Integer = arr.GetLength(1)

        For Each rel As Integer In rowList
            hitCols.Clear()
            hitRows.Clear()

            Dim rStep As Integer = If(rMode = 2, -1, 1)
            For c As Integer = If(rMode = 2, cnt1, 1) _
                 To If(rMode = 2, 1, cnt1) Step rStep
                ' rel is a 1-based row within the range, and c is a 1-based column; both are
                ' shifted by the array's lower bounds.
                Dim cell = arr.GetValue(lb0 + rel - 1, lb1 + c - 1)
                If cell Is Nothing OrElse IsDBNull(cell) Then Continue For
                Dim cellStr As String = cell.ToString()
                If cellStr.Trim() = "" Then Continue For
                If findRegex.IsMatch(cellStr) Then
                    hitRows.Add(rel)
                    hitCols.Add(c)
                    If rMode <> 0 Then Exit For
                End If
            Next

            ' The scan stops at the first requested row, in rowList order, that has a hit.
            If hitCols.Count > 0 Then Exit For
        Next
        Return hitCols.Count > 0
    End Function
#End Region

#Region "ExpandRow 实现"

    ''' <summary>
    ''' ExpandRow 核心：处理 List 的扩展逻辑，供内外共享
    ''' </summary>
    ''' <param name="startRows">起始行号列表（1-based，调用方已解析好）</param>
    ''' <param name="colVals">当前表判断列的值数组（已读取完毕）</param>
    ''' <param name="rowCount">判断列行数</param>
    ''' <param name="judgeMode">判断模式（已规范化）</param>
    ''' <param name="rMode">返回模式：0=全部, 1=首个, 2=最后一个</param>
    ''' <returns>扩展后的 1-based 行号列表</returns>
    Private Function ExpandRowsCore(startRows As List(Of Integer), colVals As String(),
                                    rowCount As Integer, judgeMode As String,
                                    Optional rMode As Integer = 0) As List(Of Integer)
        ' Every recognised mode branch sets both 0-based bounds before CollectBlank reads them.
        Dim lowIdx As Integer                        ' 扩展下界（0-based）
        Dim highIdx As Integer                       ' 扩展上界（0-based）
        ' Collects the union of all blocks. Overlapping blocks from start rows in the same run are
        ' merged by the set.
        Dim hs As New HashSet(Of Integer)            ' 全部行号的扩展
        ' Holds only the block of the row equal to startRows(0); it is used only when rMode is 1.
        Dim firstRs As New List(Of Integer)          ' 第一个起始行的扩展（供 mode=1）

        ' ── rMode=2：只取 startRows 的最后一个元素，只处理末尾一行 ──
        Dim effectiveStartRows As List(Of Integer) = startRows
        ' Example: startRows {3, 7, 9} becomes {9} when rMode is 2.
        If rMode = 2 AndAlso startRows.Count > 1 Then
            effectiveStartRows = New List(Of Integer) From {startRows(startRows.Count - 1)}
        End If

        ' ── 逐个起始行处理 ──────────────────────────────────────────────
        ' 注意：效果等价于"所有起始行扩展后取并集"。
        ' 原因：同一列的扩展是确定性的，多个起始行落在同一连续区间时
        ' 扩展结果完全相同；HashSet 自动去重，最终结果不变。
        For Each r As Integer In effectiveStartRows
            ' rowCount equals the length of colVals as both callers pass it, so this check also
            ' guards the colVals indexing below.
            If r < 1 OrElse r > rowCount Then Continue For               ' 跳过越界起始行
            Dim ri As Integer = r - 1                                    ' 转 0-based

            ' ── sameValue（相同值）模式：向上下扩展相同值的区域 ─────────
            If judgeMode = "same" Then
                ' Example: colVals {"A","B","B","B","C"} with r = 3 (ri = 2) gives lowIdx 1 and
                ' highIdx 3, which is rows 2 to 4. An empty start cell gives just that row.
                Dim curVal As String = colVals(ri)
                If String.IsNullOrEmpty(curVal) Then
                    ' 定位在空值单元格上，无块可扩展
                    lowIdx = ri
                    highIdx = ri
                Else
                    lowIdx = ri
                    For lo As Integer = ri - 1 To 0 Step -1       ' 向上扩展下界
                        ' Comparison is an exact, case-sensitive string equality on values that
                        ' ReadJudgeColumnValues has already trimmed.
                        If colVals(lo) = curVal Then
                            lowIdx = lo
                        Else
                            Exit For
                        End If
                    Next
                    highIdx = ri
                    For hi As Integer = ri + 1 To rowCount - 1    ' 向下扩展上界
                        If colVals(hi) = curVal Then
                            highIdx = hi
                        Else
                            Exit For
                        End If
                    Next
                End If

            ' ── nonblank（非空块/空行分隔块）模式：向上下扩展到最近空行 ─────
            ElseIf judgeMode = "nonempty" Then
                ' 向上扩展：停在第一个空行之后
                lowIdx = ri
                ' The start row is always included, even when empty. Example:
                ' {"x","","a","b","","c"} with r = 4 (ri = 3): going up takes index 2 and stops at
                ' the empty index 1, and going down stops at index 4, so the result is rows 3 to
                ' 4.
                For lo As Integer = ri - 1 To 0 Step -1
                    If String.IsNullOrEmpty(colVals(lo)) Then
                        Exit For
                    Else
                        lowIdx = lo
                    End If
                Next
                ' 向下扩展：停在最后一个非空行
                highIdx = ri
                For hi As Integer = ri + 1 To rowCount - 1
                    If String.IsNullOrEmpty(colVals(hi)) Then
                        Exit For
                    Else
                        highIdx = hi
                    End If
                Next

            ' ── blank（空体票头）模式：从票头向下扩展连续空行 ───────
            ' 语义：票头=上方最近的非空行，票头下方连续空行=空体
            ElseIf judgeMode = "blank" Then
                ' 向上扩展：从当前行往上找最近的非空行作为票头
                lowIdx = ri
                ' A non-empty start row is its own header. An empty start row moves lowIdx up to
                ' the nearest non-empty row. Example: {"H","","","K",""} with r = 3 finds header
                ' index 0, then takes the empty rows at indexes 1 and 2 and stops before "K",
                ' giving rows 1 to 3.
                If String.IsNullOrEmpty(colVals(ri)) Then
                    ' 当前行是空行：往上扩展下界到最近的非空行
                    Dim headerFound As Boolean = False
                    For lo As Integer = ri - 1 To 0 Step -1
                        If Not String.IsNullOrEmpty(colVals(lo)) Then
                            ' 找到最近的非空行（票头），下界从票头行开始
                            lowIdx = lo
                            headerFound = True
                            Exit For
                        End If
                    Next
                    ' 向上越界（整个上方全空），上下界保持 ri
                    If Not headerFound Then
                        ' No non-empty row above means no header, so only the start row is kept,
                        ' and the jump skips the downward scan.
                        lowIdx = ri : highIdx = ri
                        GoTo CollectBlank
                    End If
                End If
                ' 向下扩展：上界停在下一个非空行之前
                highIdx = rowCount - 1
                ' highIdx starts at the last row so that a block with no later non-empty row runs
                ' to the end; if the header is the last row, the loop does not run and the block
                ' is that single row.
                For hi As Integer = lowIdx + 1 To rowCount - 1
                    If Not String.IsNullOrEmpty(colVals(hi)) Then
                        highIdx = hi - 1
                        Exit For
                    Else
                        highIdx = hi
                    End If
                Next

            ' ── sequence（序号）模式：向上下扩展到连续序号 ──────────────────
            ElseIf judgeMode = "sequence" Then
                Dim curVal As Double
                ' Double.TryParse uses the current culture, and matching is exact Double equality.
                ' Example: {"1","2","3","5"} with r = 2 (curVal 2) takes index 0 (value 1) upward
                ' and index 2 (value 3) downward, then stops at 5 because 4 was expected, giving
                ' rows 1 to 3.
                If Not Double.TryParse(colVals(ri), curVal) Then
                    ' 非数字，无法判断序号制
                    lowIdx = ri
                    highIdx = ri
                Else
                    ' 向上扩展：当前值 -1, -2, -3... 只要存在且为数字就纳入
                    lowIdx = ri
                    Dim expect As Double = curVal - 1
                    For lo As Integer = ri - 1 To 0 Step -1
                        Dim d As Double
                        If Double.TryParse(colVals(lo), d) AndAlso d = expect Then
                            lowIdx = lo
                            expect -= 1
                        Else
                            Exit For
                        End If
                    Next
                    ' 向下扩展：当前值 +1, +2, +3...
                    highIdx = ri
                    Dim expectH As Double = curVal + 1
                    For hi As Integer = ri + 1 To rowCount - 1
                        Dim d As Double
                        If Double.TryParse(colVals(hi), d) AndAlso d = expectH Then
                            highIdx = hi
                            expectH += 1
                        Else
                            Exit For
                        End If
                    Next
                End If

            End If
' All mode branches meet here, and the blank-mode no-header path jumps here directly.
CollectBlank:
            ' 收集行号
            For j As Integer = lowIdx To highIdx
                hs.Add(j + 1)
                ' The test is against the original startRows(0), not the effective list, so in
                ' mode 2 firstRs plays no part in the result.
                If r = startRows(0) Then firstRs.Add(j + 1)
            Next
            ' mode=1：此起始行处理完毕即停止
            If rMode = 1 Then Exit For
        Next

        ' ── mode=1：只返回首个起始行的扩展（按行号排序去重）────────────────
        ' ── mode0/2：两者均返回全部扩展行（按行号排序）────────────────
        Dim result As List(Of Integer)
        If rMode = 1 Then
            ' Distinct removes repeats that appear when startRows(0) occurs more than once in the
            ' list.
            result = firstRs.Distinct().OrderBy(Function(x) x).ToList()
        Else
            ' Modes 0 and 2 both return the union in ascending order; mode 2 differs only in which
            ' start rows were processed.
            result = hs.OrderBy(Function(x) x).ToList()
        End If
        Return result
    End Function

    ''' <summary>读取判断列值数组（用于 ExpandRow）</summary>
    Private Function ReadJudgeColumnValues(judgeCol As Object) As String()
        ' Returns one trimmed string per relative row, with "" for Nothing or DBNull, so that
        ' colVals(r - 1) lines up with 1-based row r. Any failure returns Nothing.
        Try
            Dim rowCount As Integer = Me.GetRowCount()
            If rowCount <= 0 Then Return Nothing

            ' 字符串表头优先于纯字母列规格判断
            If TypeOf judgeCol Is String Then
                Dim judgeColStr As String = CStr(judgeCol).Trim()
                ' Numeric strings and strings made only of letters and colons, such as "AB" or
                ' "AB:CE", skip the header lookup and go to GetColumns as written. Other strings,
                ' for example one containing a space or a digit among letters, are looked up in
                ' row 1 first.
                If judgeColStr <> "" AndAlso Not IsNumeric(judgeColStr) AndAlso Not IsPureColLetterSpec(judgeColStr) Then
                    Dim headerIdx = Me.ResolveHeaderToColIndex(judgeColStr)
                    ' When no header matches, judgeCol is left unchanged and passed on to
                    ' GetColumns.
                    If headerIdx IsNot Nothing Then judgeCol = headerIdx
                End If
            End If
            ' ★ 通过 GetColumns() 获取判断列
            Dim colRng = Me.GetColumns(judgeCol, "", "")
            If colRng.IsEmptyRange() Then Return Nothing
            Dim raw = colRng.GetValue2(Nothing, False)
            If Not TypeOf raw Is Array Then Return Nothing

            Dim arr As Array = CType(raw, Array)
            ' Only two-dimensional arrays are accepted; anything else gives Nothing.
            If arr.Rank <> 2 Then Return Nothing

            Dim lb0 As Integer = arr.GetLowerBound(0)
            Dim lb1 As Integer = arr.GetLowerBound(1)

            Dim result As String() = New String(rowCount - 1) {}
            For rel As Integer = 0 To rowCount - 1
                Dim v = arr.GetValue(lb0 + rel, lb1)
                ' Because of the trim, whitespace-only cells count as empty in the blank and
                ' nonempty modes.
                result(rel) = If(v IsNot Nothing AndAlso Not IsDBNull(v), v.ToString().Trim(), "")
            Next
            Return result
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.ReadJudgeColumnValues] 异常: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 字符串是否为纯列字母规格（如 "AC"、"AB:CE"）
    ''' </summary>
    Private Shared Function IsPureColLetterSpec(s As String) As Boolean
        ' Char.IsLetter follows Unicode, so letters of any script count. For example, "AB:CE"
        ' returns True, "A1" returns False, and "" returns False because of the length check.
        For Each c In s
            If c <> ":"c AndAlso Not Char.IsLetter(c) Then Return False
        Next
        Return s.Length > 0
    End Function

    ''' <summary>将表头名（如 "金额"）解析为列序列号</summary>
    Private Function ResolveHeaderToColIndex(headerName As String) As Object
        Try
            ' Searches only row 1 of the range and returns the first cell whose trimmed text
            ' equals headerName exactly, as a boxed 1-based relative column. No match or any error
            ' gives Nothing.
            Dim hdrRng = Me.GetRows(1, "", "")            ' 第一行为表头
            If hdrRng Is Nothing OrElse hdrRng.IsEmptyRange() Then Return Nothing
            Dim hdrVal = hdrRng.GetValue2(Nothing, False)
            If Not TypeOf hdrVal Is Array Then Return Nothing
            Dim arr As Array = CType(hdrVal, Array)
            Dim lb0 As Integer = arr.GetLowerBound(0)
            Dim lb1 As Integer = arr.GetLowerBound(1)
            For ci As Integer = 0 To arr.GetLength(1) - 1
                Dim v = arr.GetValue(lb0, lb1 + ci)
                If v IsNot Nothing AndAlso v.ToString().Trim() = headerName Then
                    Return ci + 1                  ' 1-based 列序号
                End If
            Next
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>标准化判断模式名（支持中英文别名）</summary>
    Private Shared Function NormalizeJudgeMode(judgeMode As String) As String
        ' Nothing becomes "same", but an empty or blank string stays "" and is reported as
        ' unsupported. Aliases are compared after trimming and lower-casing.
        Dim m As String = If(judgeMode?.Trim().ToLower(), "same")
        ' same：相同值
        If m = "same" OrElse m = "相同" OrElse m = "相同值" OrElse m = "samevalue" Then Return "same"
        ' blank：空体票头（票头下方连续空行=空体）
        If m = "blank" OrElse m = "空" OrElse m = "空值" OrElse m = "票头空体" OrElse m = "向下空" Then Return "blank"
        ' nonempty：非空值/非空块（空行分隔的同一个体）
        If m = "nonempty" OrElse m = "非空" OrElse m = "非空块" OrElse m = "空行分隔" OrElse m = "nonblank" OrElse m = "blankborder" Then Return "nonempty"
        If m = "sequence" OrElse m = "序号" OrElse m = "seq" Then Return "sequence"
        Return ""   ' 不支持的模式
    End Function

    ''' <summary>
    ''' 体扩展：以起始行号为中心，按列判断模式向上下扩展，找到所有联通行。
    ''' 不扩展列，只扩展行！！
    ''' </summary>
    ''' <param name="rowSpec">起始行号（1-based）— 支持 Integer/String/Array</param>
    ''' <param name="judgeCol">判断依据列（可以是表头名[字符串]、列号[int]、多列范围[逗号列表]、列字母[如'AB']）</param>
    ''' <param name="judgeMode">判断模式：相同值/相同(same) | 空(blank) | 空行分隔(nonempty) | 序号(sequence)</param>
    ''' <param name="includeHeader">返回结果是否带表头行（第 1 行）</param>
    ''' <param name="addRowIndex">是否在返回结果首列前插入原始行号（用于溯源）</param>
    ''' <returns>扩展后的行数据数组</returns>
    Public Function ExpandRow(rowSpec As Object, judgeCol As Object,
            Optional judgeMode As String = "same", Optional includeHeader As Boolean = False,
            Optional addRowIndex As Boolean = False, Optional returnFirst As Boolean = False,
            Optional returnMode As String = "") As Object Implements IRangeCOM.ExpandRow
        ' EnsureRange is consulted only when no range is held yet.
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Nothing
        Try
            ' rMode is passed unchanged to ExpandRowsCore, where the values 1 and 2 are handled
            ' specially.
            Dim rMode As Integer = ArrayCOM.ArrayCOM.NormalizeReturnMode(returnFirst, returnMode)
            Dim rowCount As Integer = Me.GetRowCount()
            If rowCount <= 0 Then Return Nothing

            ' ① 解析判断列序列号（校验判断列有效）
            Dim colList As List(Of Integer) = Me.ResolveColumns(judgeCol, False)
            ' colList only validates judgeCol here; the values are read later from the raw
            ' judgeCol by ReadJudgeColumnValues.
            If colList Is Nothing OrElse colList.Count = 0 Then
                Console.WriteLine("[RangeCOM.ExpandRow] 判断列无效: " & If(judgeCol?.ToString(), "Nothing"))
                Return Nothing
            End If

            ' ② 标准化判断模式
            Dim mode As String = NormalizeJudgeMode(judgeMode)
            If mode = "" Then
                Console.WriteLine("[RangeCOM.ExpandRow] 不支持的判断模式: " & judgeMode & "，支持 same/blank/nonempty/sequence")
                Return Nothing
            End If

            ' ③ 将 rowSpec 解析为判断列中的起始行号列表
            Dim startRows As New List(Of Integer)
            ' CInt on a Long outside the Integer range throws, and the Catch below then returns
            ' Nothing.
            If (TypeOf rowSpec Is Integer OrElse TypeOf rowSpec Is Long) OrElse TypeOf rowSpec Is Short Then
                ' 单个整数行号
                Dim idx As Integer = CInt(rowSpec)
                If idx >= 1 AndAlso idx <= rowCount Then startRows.Add(idx)
            ElseIf TypeOf rowSpec Is String Then
                ' ★ 字符串形式（如逗号列表）
                startRows.AddRange(ParseRowIndexList(CStr(rowSpec), rowCount))
            ElseIf TypeOf rowSpec Is Array Then
                ' Out-of-range entries are dropped silently, but a non-numeric element makes CInt
                ' throw, so the whole call returns Nothing.
                For Each item In CType(rowSpec, Array)
                    Dim idx As Integer = CInt(item)
                    If idx >= 1 AndAlso idx <= rowCount Then startRows.Add(idx)
                Next
            Else
                ' 其他类型：尝试先转整数
                Dim idx As Integer
                ' Example: a Double 3.0 becomes "3" and is accepted, while 3.5 fails to parse and
                ' is ignored.
                If Integer.TryParse(rowSpec?.ToString(), idx) AndAlso idx >= 1 AndAlso idx <= rowCount Then
                    startRows.Add(idx)
                End If
            End If

            If startRows.Count = 0 Then Return Nothing

            ' ④ 获取完整判断列值数组
            Dim vals As String() = ReadJudgeColumnValues(judgeCol)
            If vals Is Nothing Then Return Nothing

            ' ⑤ 调用共享核心逻辑做扩展
            Dim resultRows As List(Of Integer) = ExpandRowsCore(startRows, vals, rowCount, mode, rMode)
            ' Mode 1 can yield an empty list even when valid start rows exist, which ends here.
            If resultRows.Count = 0 Then Return Nothing

            ' ⑥ 取结果行范围
            Dim resultRowList As New List(Of String)
            For Each r As Integer In resultRows
                ' Example: rows {2, 3, 4} become "2,3,4", the row list format passed to GetRows.
                resultRowList.Add(CStr(r))
            Next

            Dim expanded As RangeCOM = Me.GetRows(String.Join(",", resultRowList.ToArray()), "", "")
            If expanded.IsEmptyRange() Then Return Nothing

            ' addRowIndex is forwarded as the second argument of GetValue2.
            Dim values = expanded.GetValue2(Nothing, addRowIndex)
            If Not TypeOf values Is Array Then Return Nothing

            ' ⑦ 可选添加表头（第 1 行，从原 range 取第 1 行）
            If includeHeader Then
                ' Builds a new array with lower bounds 1 and one extra row. Row 1 gets the range's
                ' row 1, and data starts at row 2.
                Dim src As Array = CType(values, Array)
                Dim srcLbr As Integer = src.GetLowerBound(0)
                Dim srcLbc As Integer = src.GetLowerBound(1)
                Dim rowCount2 As Integer = src.GetLength(0)
                Dim colCount2 As Integer = src.GetLength(1)
                ' 创建带表头的数组
                Dim withHeader = Array.CreateInstance(GetType(Object), New Integer() {rowCount2 + 1, colCount2}, New Integer() {1, 1})
                ' 填入表头行（原 range 第 1 行）
                Dim rhRng = Me.GetRows(1, "", "")
                ' If row 1 does not come back as an array, the header row of the result stays
                ' Nothing.
                Dim rhRaw = rhRng.GetValue2(Nothing, False)
                If TypeOf rhRaw Is Array Then
                    Dim rhArr As Array = CType(rhRaw, Array)
                    Dim rhLb1 As Integer = rhArr.GetLowerBound(1)
                    ' Header cells beyond the data width are dropped, and missing header cells
                    ' stay Nothing.
                    For ci As Integer = 0 To Math.Min(colCount2, rhArr.GetLength(1)) - 1
                        withHeader.SetValue(rhArr.GetValue(rhArr.GetLowerBound(0), rhLb1 + ci), 1, ci + 1)
                    Next
                End If
                ' 填入数据行
                For r As Integer = 0 To rowCount2 - 1
                    For c As Integer = 0 To colCount2 - 1
                        withHeader.SetValue(src.GetValue(srcLbr + r, srcLbc + c), r + 2, c + 1)
                    Next
                Next
                Return withHeader
            End If

            Return values

        Catch ex As Exception
            ' Any exception is logged to the console and Nothing is returned.
            Console.WriteLine("[RangeCOM.ExpandRow] 异常: " & ex.Message)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Pick 外置扩展"

    ''' <summary>
    ''' 将 PickRange 的 Pick 步骤抽离，在外置接口层执行扩展扫描
    ''' </summary>
    Private Function ExpandPickRangeResult(subRc As RangeCOM, judgeCol As Object,
            judgeMode As String, rMode As Integer) As RangeCOM
        ' Every failure or empty case returns subRc unchanged, so the caller always gets a usable
        ' range.
        Try
            If subRc Is Nothing OrElse subRc.IsEmptyRange() Then Return subRc

            ' ① 读取当前表判断列的完整值数组
            ' 兼容用户把 judgeMode 误放到第二参数的情况
            If TypeOf judgeCol Is String Then
                ' A non-numeric judgeCol string that normalises to a known mode is taken as the
                ' mode, and column 1 is used. For example, "same" becomes mode "same" on column 1,
                ' so a header named like a mode alias cannot be chosen this way.
                Dim jcTrim As String = CStr(judgeCol).Trim()
                If jcTrim <> "" AndAlso NormalizeJudgeMode(jcTrim) <> "" AndAlso Not IsNumeric(jcTrim) Then
                    judgeMode = jcTrim
                    judgeCol = 1
                End If
            End If
            Dim vals As String() = ReadJudgeColumnValues(judgeCol)
            If vals Is Nothing Then
                ' ★ 诊断日志：帮助定位具体失败位置
                Console.WriteLine($"[ExpandPickRangeResult] ReadJudgeColumnValues 返回 Nothing — judgeCol={judgeCol}, rowCount={GetRowCount()}, 请检查列名是否存在")
                Return subRc
            End If

            ' ② 模式解析
            Dim mode As String = NormalizeJudgeMode(judgeMode)
            If mode = "" Then
                Console.WriteLine("[RangeCOM.PickRange] 不支持的判断模式: " & judgeMode & "，支持 same/blank/nonempty/sequence")
                Return subRc
            End If

            ' ③ 获取子集行/列信息
            Dim subRowStart As Integer = Me.GetRow()
            Dim subColStart As Integer = Me.GetColumn()
            Dim subRowEnd As Integer = subRc.GetRow()
            Dim subColCount As Integer = Me.GetColumnCount()
            Dim subColList As Global.VelreDex.ListCOM.ListCOM = subRc.GetColumnList()

            ' 记录原始列序列号（相对）
            Dim origRelCols As New List(Of Integer)
            For Each colAbs In subColList
                ' Converts columns to positions relative to this range; for example, this range
                ' starting at column 3 with a sub-range column 5 gives 3.
                origRelCols.Add(CInt(colAbs) - subColStart + 1)
            Next

            Dim rowCount As Integer = Me.GetRowCount()
            ' Example: GetRow() of 1 for this range and 5 for subRc, with 3 rows in subRc, gives
            ' rangeRows 4 and candidate rows 5 to 7.
            Dim rangeRows As Integer = subRowEnd - subRowStart   ' 起始行-结束行（1-based间隔行数）
            Dim subRows As Integer = subRc.GetRowCount()

            ' ④ 生成候选起始行
            Dim expandStart As Integer = rangeRows + 1   ' 第一个候选行 = 起始行+1（1-based与excel一致）
            ' A sub-range starting on this range's first row would give candidate 1; moving it to
            ' 2 keeps row 1 out of the candidates.
            If expandStart <= 1 Then expandStart = 2     ' 跳过表头行
            Dim expandEnd As Integer = rangeRows + subRows
            Dim candidateRows As New List(Of Integer)
            For r As Integer = expandStart To expandEnd
                candidateRows.Add(r)
            Next
            If candidateRows.Count = 0 Then Return subRc

            ' ⑤ 调用共享核心逻辑做扩展（★ 传入 rMode，mode=1 只返回首个起始行的扩展）
            Dim expandedFullRows As List(Of Integer) = ExpandRowsCore(candidateRows, vals, rowCount, mode, rMode)
            ' The core works on the full judge column of this range, so blocks can reach rows
            ' outside subRc.
            If expandedFullRows.Count = 0 Then Return subRc

            ' ⑥ 按扩展行号取行
            Dim expandedRowStrs As New List(Of String)
            For Each r As Integer In expandedFullRows
                expandedRowStrs.Add(CStr(r))
            Next
            ' Rows are taken from this range, so they carry all of its columns until the trim
            ' below.
            Dim expandedRows As RangeCOM = Me.GetRows(String.Join(",", expandedRowStrs.ToArray()), "", "")
            If expandedRows.IsEmptyRange() Then Return subRc

            ' ⑦ 如果 subRc 有特定列选择限制（非全宽），则通过 GetColumns 裁剪回原列范围
            If origRelCols.Count > 0 AndAlso origRelCols.Count < subColCount Then
                Dim colSpecParts(origRelCols.Count - 1) As String
                For ci As Integer = 0 To origRelCols.Count - 1
                    colSpecParts(ci) = CStr(origRelCols(ci))
                Next
                expandedRows = expandedRows.GetColumns(String.Join(",", colSpecParts), "", "")
            End If

            Return expandedRows

        Catch ex As Exception
            Console.WriteLine("[RangeCOM.ExpandPickRangeResult] 异常: " & ex.Message)
            ' Exceptions are logged and the original sub-range is returned.
            Return subRc
        End Try
    End Function

#End Region

End Class
End Namespace
