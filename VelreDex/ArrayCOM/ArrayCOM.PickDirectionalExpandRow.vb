' Resolves text specs such as "B3@down+2" to one cell of a 2D array, and grows starting rows into
' contiguous blocks judged by one column before returning those rows with an optional header and
' row-number column. TryPickDirectional parses an anchor and a direction, then scans the anchor's
' column or row for the outermost non-empty cell using IsNotEmpty, and clamps any offset.
' ExpandRow checks the judge column and mode, collects 1-based start rows and copies the judge
' column as trimmed text. It then lets ExpandRowsCoreArray widen the rows, slices them with
' Slice2DByIndices and shapes the output with BuildPickResult. ExpandArrayRowListIfNeeded applies
' the same widening to a row list that is already known.
Option Strict Off

Imports System.Text
Imports System.Text.RegularExpressions

Namespace ArrayCOM
Partial Public Class ArrayCOM
    Implements IArrayCOM

    ' ============================================================================
    ' Excel VBA 万能方向跳转（按 -4121 / -4161 / -4159 / -4162）
    ' ============================================================================

    ''' <summary>
    ''' 尝试将方向关键词+可选偏移路由到方向跳转处理。
    ''' 识别包含 @ 且 @ 右侧为 方向关键词(或 方向关键词+偏移数字 ) 的描述，
    ''' 例如 "A1@down", "A1@右", "B3@down+2"。
    ''' </summary>
    Private Function TryPickDirectional(arr As System.Array, spec As String, totalRows As Integer, totalCols As Integer) As Object
        ' Every parse failure returns Nothing instead of throwing, so the caller can try other
        ' spec formats.
        Try
            Dim atPos = spec.IndexOf("@"c)
            ' Requires at least one character on each side of "@". "@down" and "A1@" both return
            ' Nothing.
            If atPos <= 0 OrElse atPos >= spec.Length - 1 Then Return Nothing

            Dim head = spec.Substring(0, atPos).Trim()
            Dim dirPart = spec.Substring(atPos + 1).Trim().ToLowerInvariant()

            ' 判断方向关键词: down/下/xldown, up/上/xlup, right/右/xlright, left/左/xlleft
            Dim offset As Integer = 0

            ' 先尝试切分偏移: 如 down+2 / up-1
            Dim offsetMatch = Regex.Match(dirPart, "([+-]\d+)$")
            ' The offset must end the direction text. "down+2" gives offset 2 and direction
            ' "down". If Integer.TryParse overflows, the offset is 0 but the digits are still
            ' stripped.
            If offsetMatch.Success Then
                Integer.TryParse(offsetMatch.Groups(1).Value, offset)
                dirPart = dirPart.Substring(0, offsetMatch.Index).Trim()
            End If

            Dim dir As String = Nothing
            ' dirPart was lowercased, so "XLDown" and "Down" match. Any other word, including a
            ' bare "down+", rejects the whole spec.
            Select Case dirPart
                Case "xldown", "down", "下"       : dir = "xldown"
                Case "xlup", "up", "上"           : dir = "xlup"
                Case "xlright", "right", "右"     : dir = "xlright"
                Case "xlleft", "left", "左"       : dir = "xlleft"
                Case Else : Return Nothing
            End Select

            Dim anchorRow As Integer = -1
            Dim anchorCol As Integer = -1
            ' A1-style anchor: "B3" gives column B and row 3. A row outside 1..totalRows becomes
            ' -1, which only blocks left/right scans.
            Dim m = Regex.Match(head, "^([A-Za-z]{1,3})(\d+)$")
            If m.Success Then
                anchorCol = ColumnLetterToIndexInternal(m.Groups(1).Value.ToUpper())
                anchorRow = CInt(m.Groups(2).Value)
                If anchorRow < 1 Then anchorRow = -1
                If anchorRow > totalRows Then anchorRow = -1
            ElseIf head.Contains(",") Then
                ' 逗号格式: 行,列
                Dim parts = head.Split(","c)
                ' In "row,col" form the first part made only of digits, '-' or ':' is the row and
                ' the first other part is the column. Later parts are ignored, so "Name,5" works
                ' like "5,Name".
                Dim rowPart As String = ""
                Dim colPart As String = ""
                For Each p In parts
                    Dim t = p.Trim()
                    If Regex.IsMatch(t, "^[-\d:]+$") Then
                        If rowPart = "" Then rowPart = t
                    Else
                        If colPart = "" Then colPart = t
                    End If
                Next
                If rowPart <> "" Then
                    ' Only the first index that ParseIndexString yields is used as the anchor row.
                    Dim ri = ParseIndexString(rowPart, totalRows)
                    If ri.Count > 0 Then anchorRow = ri(0)
                End If
                If colPart <> "" Then
                    anchorCol = ResolveColumnRef(arr, colPart)
                    ' An unresolvable column aborts, even when a valid row was found.
                    If anchorCol <= 0 Then Return Nothing
                End If
            ElseIf Regex.IsMatch(head, "^[-\d:]+$") Then
                Dim ri = ParseIndexString(head, totalRows)
                If ri.Count > 0 Then anchorRow = ri(0)
            Else
                ' "C:C" anchors column C. Any other text goes to ResolveColumnRef, for example a
                ' header name.
                Dim cm = Regex.Match(head, "^([A-Za-z]{1,3}):[A-Za-z]{1,3}$")
                If cm.Success Then
                    anchorCol = ColumnLetterToIndexInternal(cm.Groups(1).Value.ToUpper())
                Else
                    anchorCol = ResolveColumnRef(arr, head)
                End If
                If anchorCol <= 0 Then Return Nothing
            End If

            ' ---- 在 2D 数组上实现方向跳转 ----
            Dim scanVertical As Boolean = (dir = "xldown" OrElse dir = "xlup")
            Dim targetRow As Integer = -1
            Dim targetCol As Integer = -1

            ' Vertical scans need a column and ignore the anchor row. Horizontal scans need a row
            ' and ignore the anchor column.
            If scanVertical Then
                ' xldown / xlup: 沿列方向扫描，需要锚点列
                If anchorCol < 1 Then Return Nothing
                ' ci and r are zero-based offsets added to the array's own lower bounds, so
                ' 0-based and 1-based arrays both index correctly.
                Dim ci As Integer = anchorCol - 1

                If dir = "xldown" Then
                    ' 自下而上: 从第 totalRows-1 行向 0 行扫描，找第一个非空行
                    For r As Integer = totalRows - 1 To 0 Step -1
                        ' Scanning starts at the bottom, so the result is the last non-empty cell
                        ' in the column, wherever the anchor row sits.
                        If IsNotEmpty(arr.GetValue(arr.GetLowerBound(0) + r, arr.GetLowerBound(1) + ci)) Then
                            targetRow = r
                            targetCol = ci
                            Exit For
                        End If
                    Next
                Else
                    ' 自上而下: 从第 0 行向 totalRows-1 行扫描，找第一个非空行
                    For r As Integer = 0 To totalRows - 1
                        ' The result is the first non-empty cell from the top of the column.
                        If IsNotEmpty(arr.GetValue(arr.GetLowerBound(0) + r, arr.GetLowerBound(1) + ci)) Then
                            targetRow = r
                            targetCol = ci
                            Exit For
                        End If
                    Next
                End If
            Else
                ' xlright / xlleft: 沿行方向扫描，需要锚点行
                If anchorRow < 1 Then Return Nothing
                Dim ri As Integer = anchorRow - 1

                If dir = "xlright" Then
                    ' 从右向左: 从第 totalCols-1 列向 0 列扫描，找第一个非空列
                    For c As Integer = totalCols - 1 To 0 Step -1
                        ' The result is the last non-empty cell in the anchor row.
                        If IsNotEmpty(arr.GetValue(arr.GetLowerBound(0) + ri, arr.GetLowerBound(1) + c)) Then
                            targetRow = ri
                            targetCol = c
                            Exit For
                        End If
                    Next
                Else
                    ' 从左向右: 从第 0 列向 totalCols-1 列扫描，找第一个非空列
                    For c As Integer = 0 To totalCols - 1
                        ' The result is the first non-empty cell in the anchor row.
                        If IsNotEmpty(arr.GetValue(arr.GetLowerBound(0) + ri, arr.GetLowerBound(1) + c)) Then
                            targetRow = ri
                            targetCol = c
                            Exit For
                        End If
                    Next
                End If
            End If

            ' ---- 没有找到可跳转的目标 ----
            If targetRow < 0 OrElse targetCol < 0 Then
                ' This is reached only when the whole scanned column or row is empty.
                Return Nothing
            End If

            ' ---- 应用偏移 ----
            If offset <> 0 Then
                If scanVertical Then
                    ' The offset moves along the scan axis and is clamped to the array. With 10
                    ' rows and the last non-empty cell at row 8, "down+5" gives row 10 and
                    ' "down-2" gives row 6.
                    targetRow = Math.Max(0, Math.Min(totalRows - 1, targetRow + offset))
                Else
                    targetCol = Math.Max(0, Math.Min(totalCols - 1, targetCol + offset))
                End If
            End If

            ' A single cell value is returned, not a 1x1 array.
            Return arr.GetValue(arr.GetLowerBound(0) + targetRow, arr.GetLowerBound(1) + targetCol)
        Catch ex As Exception
            ' The exception is logged and the spec is treated as not matched.
            Console.WriteLine($"[TryPickDirectional] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Excel 非空判断: Null/DBNull/空串/空白 返回 False，其他返回 True。
    ''' </summary>
    Private Function IsNotEmpty(val As Object) As Boolean
        ' Only null, DBNull and blank or whitespace-only strings count as empty. Values such as 0
        ' or False count as non-empty.
        If val Is Nothing Then Return False
        If IsDBNull(val) Then Return False
        Dim s = TryCast(val, String)
        If s IsNot Nothing AndAlso s.Trim() = "" Then Return False
        Return True
    End Function

    ''' <summary>万能定位 — 构建 1-based 的行号数组 [1, 2, ..., totalRows]。</summary>
    Private Function BuildAllRowNumbers(totalRows As Integer) As Integer()
        ' With totalRows = 3 this yields {1, 2, 3}. With 0 the bound is -1 and the array is empty.
        Dim arr(totalRows - 1) As Integer
        For i As Integer = 0 To totalRows - 1
            arr(i) = i + 1
        Next
        Return arr
    End Function

    ''' <summary>
    ''' 将切片结果组装为最终输出。
    '''
    ''' sliceResult: 按行号切出的 2D 数组
    ''' srcArr: 原始完整 2D 数组，用于读取表头行
    ''' rowNumbers: 每个数据行在原始数组中的 1-based 行号
    ''' 输出: 表头行(如有) + 数据行 + (如启用) 末列写入行号
    '''
    ''' rMode: 0=全部, 1=第一个, 2=最后一个
    ''' colNumbers 为 1-based 列号数组 [c1, c2, ...]，用于选取表头列
    ''' </summary>
    Private Function BuildPickResult(
        sliceResult As Object,
        srcArr As System.Array,
        rowNumbers As Integer(),
        includeHeader As Boolean,
        addRowIndex As Boolean,
        Optional ByVal rMode As Integer = 0,
        Optional ByVal colNumbers As Integer() = Nothing) As Object

        ' sliceResult may be a 2D array or any other value; only 2D arrays are reshaped below.
        If sliceResult Is Nothing Then Return Nothing

        ' ---- rMode=1/2 且 sliceResult 是多行数组: 只保留一行 ----
        '   rMode=1: 取第一个  rMode=2: 取最后一个
        If rMode = 1 OrElse rMode = 2 Then
            Dim sr = TryCast(sliceResult, System.Array)
            ' A slice that already has a single row is left as it is.
            If sr IsNot Nothing AndAlso sr.Rank = 2 AndAlso sr.GetLength(0) > 1 Then
                Dim srLb0 = sr.GetLowerBound(0)
                Dim srLb1 = sr.GetLowerBound(1)
                Dim srRows = sr.GetLength(0)
                Dim srCols = sr.GetLength(1)
                ' The picked row is rebuilt 1-based as 1 x srcCols so the steps below handle it
                ' like any slice.
                Dim picked As System.Array = System.Array.CreateInstance(GetType(Object), {1, srCols}, {1, 1})
                ' rMode 1 takes the slice's top row and rMode 2 its bottom row.
                Dim ri0 = If(rMode = 1, srLb0, srLb0 + srRows - 1)
                For ci As Integer = 0 To srCols - 1
                    picked.SetValue(sr.GetValue(ri0, srLb1 + ci), 1, ci + 1)
                Next
                sliceResult = picked
                ' rowNumbers 同样要截成单行
                If rowNumbers.Length > 1 Then
                    ' rowNumbers is cut the same way so the row-index column still labels the kept
                    ' row.
                    rowNumbers = New Integer() {If(rMode = 1, rowNumbers(0), rowNumbers(rowNumbers.Length - 1))}
                End If
            End If
        End If

        ' With no header and no index column the slice needs no copying.
        If Not includeHeader AndAlso Not addRowIndex Then
            Return sliceResult
        End If

        Dim sliceArr As System.Array = TryCast(sliceResult, System.Array)
        ' Scalars and 1D results cannot take a header row or an extra column, so they pass through
        ' unchanged.
        If sliceArr Is Nothing OrElse sliceArr.Rank <> 2 Then
            Return sliceResult
        End If

        ' ---- 组装结果数组 ----
        Dim sliceLb0 = sliceArr.GetLowerBound(0)
        Dim sliceLb1 = sliceArr.GetLowerBound(1)
        Dim sliceRows = sliceArr.GetLength(0)
        Dim sliceCols = sliceArr.GetLength(1)

        ' 如果有表头，源数组第 1 行做表头，数据行从 2 开始
        Dim hasHeader = (includeHeader AndAlso rowNumbers.Length > 0 AndAlso rowNumbers(0) > 1)
        Dim headerOffset = If(hasHeader, 1, 0)

        Dim totalCols = If(addRowIndex, sliceCols + 1, sliceCols)
        Dim totalRows = sliceRows + headerOffset
        ' The output is always 1-based and sized for the optional header row and the optional
        ' index column.
        Dim result As System.Array = System.Array.CreateInstance(GetType(Object), {totalRows, totalCols}, {1, 1})

        ' 表头行: 从原始源数组取表头，只保留指定列（colNumbers 指定的列号）
        If hasHeader Then
            Dim srcLb0 = srcArr.GetLowerBound(0)
            Dim srcLb1 = srcArr.GetLowerBound(1)
            Dim srcColCount = srcArr.GetLength(1)
            ' colNumbers maps each output column to a source column. With {3, 1} the header cells
            ' come from source columns 3 and 1. Numbers outside the source width leave that header
            ' cell empty.
            If colNumbers IsNot Nothing AndAlso colNumbers.Length > 0 Then
                Dim n = Math.Min(sliceCols, colNumbers.Length)
                For ci As Integer = 0 To n - 1
                    Dim origColNum = colNumbers(ci) ' 1-based column number
                    If origColNum >= 1 AndAlso origColNum <= srcColCount Then
                        result.SetValue(srcArr.GetValue(srcLb0, srcLb1 + origColNum - 1), 1, ci + 1)
                    End If
                Next
            Else
                ' Without colNumbers the header takes the first sliceCols source columns in order.
                Dim n = Math.Min(sliceCols, srcColCount)
                For ci As Integer = 0 To n - 1
                    result.SetValue(srcArr.GetValue(srcLb0, srcLb1 + ci), 1, ci + 1)
                Next
            End If
        End If

        ' 数据行: 从 sliceArr 复制
        For r As Integer = 0 To sliceRows - 1
            For c As Integer = 0 To sliceCols - 1
                result.SetValue(sliceArr.GetValue(sliceLb0 + r, sliceLb1 + c), r + 1 + headerOffset, c + 1)
            Next
        Next

        ' 在末列写入行号
        If addRowIndex Then
            ' If rowNumbers is shorter than the slice, the extra rows get no index. With
            ' rowNumbers {4, 5} and a header, output rows 2 and 3 end with 4 and 5.
            For r As Integer = 0 To sliceRows - 1
                If r < rowNumbers.Length Then
                    result.SetValue(CObj(rowNumbers(r)), r + 1 + headerOffset, totalCols)
                End If
            Next
        End If

        ' The result is a new array; the slice and the source array are only read.
        Return result
    End Function

    ' ======================================================================
    '  Pick / ExpandRow 的行集处理 — 行集展开
    ' ======================================================================

    ''' <summary>
    ''' 规范化判断模式文本。中文 → 英文。
    ''' </summary>
    Private Shared Function NormalizeArrayJudgeMode(judgeMode As String) As String
        ' Matching is case-insensitive, and Chinese aliases map to the same four English modes.
        Dim m = judgeMode?.Trim().ToLower()
        ' A null mode defaults to "same".
        If m Is Nothing Then Return "same"
        If m = "same" OrElse m = "相同" OrElse m = "相同值" OrElse m = "samevalue" Then Return "same"
        If m = "blank" OrElse m = "空" OrElse m = "空值" OrElse m = "票头空体" OrElse m = "向下空" Then Return "blank"
        If m = "nonempty" OrElse m = "非空" OrElse m = "非空块" OrElse m = "空行分隔" OrElse m = "nonblank" OrElse m = "blankborder" Then Return "nonempty"
        If m = "sequence" OrElse m = "序号" OrElse m = "seq" Then Return "sequence"
        ' The empty string means unsupported, and both callers check for it. Empty input also
        ' lands here.
        Return ""
    End Function

    ''' <summary>
    ''' 基于 1D 数组扩大选取指定行号列表。
    ''' rMode: 0=全部 1=第一个 2=最后一个
    ''' </summary>
    Private Shared Function ExpandRowsCoreArray(
        startRows As List(Of Integer),
        colVals As String(),
        rowCount As Integer,
        judgeMode As String,
        Optional ByVal rMode As Integer = 0
    ) As List(Of Integer)
        ' expandedSet merges overlapping blocks. expandedList is only returned for rMode 1.
        Dim expandedSet As New HashSet(Of Integer)
        Dim expandedList As New List(Of Integer)
        Dim sourceRows = startRows
        ' rMode 2 expands only the last start row.
        If rMode = 2 AndAlso startRows.Count > 1 Then
            sourceRows = New List(Of Integer) From {startRows(startRows.Count - 1)}
        End If
        For Each startRow In sourceRows
            ' Out-of-range start rows are skipped silently, so ParseIndexString output needs no
            ' pre-filtering.
            If startRow < 1 OrElse startRow > rowCount Then Continue For
            Dim idx = startRow - 1
            Dim value = colVals(idx)
            Dim firstIdx As Integer, lastIdx As Integer

            If judgeMode = "same" Then
                ' same: the block is the run of equal text around the start row. With
                ' {"A","A","B","B","B"} and start 4, the result is rows 3..5. An empty start value
                ' does not expand.
                If String.IsNullOrEmpty(value) Then
                    firstIdx = idx : lastIdx = idx
                Else
                    firstIdx = idx
                    For i = idx - 1 To 0 Step -1
                        If colVals(i) = value Then firstIdx = i Else Exit For
                    Next
                    lastIdx = idx
                    For i = idx + 1 To rowCount - 1
                        If colVals(i) = value Then lastIdx = i Else Exit For
                    Next
                End If
            ElseIf judgeMode = "nonempty" Then
                ' nonempty: the block is bounded by empty cells on both sides. The start cell
                ' itself is not tested, so for {"x","","y"} with start 2 the result is rows 1..3.
                firstIdx = idx
                For i = idx - 1 To 0 Step -1
                    If String.IsNullOrEmpty(colVals(i)) Then Exit For Else firstIdx = i
                Next
                lastIdx = idx
                For i = idx + 1 To rowCount - 1
                    If String.IsNullOrEmpty(colVals(i)) Then Exit For Else lastIdx = i
                Next
            ElseIf judgeMode = "blank" Then
                ' blank: a non-empty start is a header whose block runs down to the row before the
                ' next non-empty cell, or to the end. An empty start first climbs to the nearest
                ' non-empty cell above.
                firstIdx = idx
                If String.IsNullOrEmpty(value) Then
                    Dim hasData = False
                    For i = idx - 1 To 0 Step -1
                        If Not String.IsNullOrEmpty(colVals(i)) Then firstIdx = i : hasData = True : Exit For
                    Next
                    ' An empty start with nothing above stays a single row. The jump skips the
                    ' downward scan.
                    If Not hasData Then firstIdx = idx : lastIdx = idx : GoTo NextStartRow
                End If
                ' With {"H","","","K",""}, start 3 climbs to "H" and gives rows 1..3. Start 4
                ' gives rows 4..5.
                lastIdx = rowCount - 1
                For i = firstIdx + 1 To rowCount - 1
                    If Not String.IsNullOrEmpty(colVals(i)) Then lastIdx = i - 1 : Exit For
                    lastIdx = i
                Next
            ElseIf judgeMode = "sequence" Then
                Dim numVal As Double
                ' sequence: a non-numeric start value stays a single row.
                If Not Double.TryParse(value, numVal) Then
                    firstIdx = idx : lastIdx = idx
                Else
                    firstIdx = idx
                    Dim curVal = numVal - 1
                    For i = idx - 1 To 0 Step -1
                        Dim neighborVal As Double
                        ' Each step up must be exactly one less than the last. With
                        ' {"1","2","3","1","2"} and start 2, the result is rows 1..3.
                        If Double.TryParse(colVals(i), neighborVal) AndAlso neighborVal = curVal Then
                            firstIdx = i : curVal -= 1
                        Else
                            Exit For
                        End If
                    Next
                    lastIdx = idx
                    Dim curNextVal = numVal + 1
                    For i = idx + 1 To rowCount - 1
                        Dim neighborVal As Double
                        ' Each step down must be exactly one more than the previous value.
                        If Double.TryParse(colVals(i), neighborVal) AndAlso neighborVal = curNextVal Then
                            lastIdx = i : curNextVal += 1
                        Else
                            Exit For
                        End If
                    Next
                End If
            End If

NextStartRow:
            ' firstIdx and lastIdx are zero-based and converted back to 1-based rows here.
            For i = firstIdx To lastIdx
                expandedSet.Add(i + 1)
                ' Only rows expanded from a start row equal to startRows(0) go into the rMode 1
                ' list.
                If startRow = startRows(0) Then expandedList.Add(i + 1)
            Next
            ' rMode 1 stops after the first start row that was actually processed.
            If rMode = 1 Then Exit For
        Next
        ' Both branches return sorted rows. For example, start rows {2, 5} with blocks 1..3 and
        ' 4..6 give 1..6 for rMode 0.
        Return If(rMode = 1, expandedList.Distinct().OrderBy(Function(x) x).ToList(), expandedSet.OrderBy(Function(x) x).ToList())
    End Function

    ''' <summary>
    ''' 若存在 expandJudge，用其列作为判断列对 rowList 扩大边界。
    ''' </summary>
    Private Function ExpandArrayRowListIfNeeded(
        arr As System.Array,
        data As Object,
        rowList As List(Of Integer),
        expandJudge As Object,
        expandMode As String,
        rMode As Integer
    ) As List(Of Integer)
        ' With no judge column or no rows, the list is returned unchanged.
        If expandJudge Is Nothing Then Return rowList
        If rowList Is Nothing OrElse rowList.Count = 0 Then Return rowList
        Try
            Dim rowCount = arr.GetLength(0)
            Dim colCount = arr.GetLength(1)
            Dim expandCol = ResolveColumnRef(data, expandJudge)
            ' An unresolvable or out-of-range judge column leaves the rows as they are instead of
            ' failing.
            If expandCol < 1 OrElse expandCol > colCount Then Return rowList
            Dim lb1 = arr.GetLowerBound(1)
            Dim realCol = lb1 + expandCol - 1
            Dim colVals(rowCount - 1) As String
            For i As Integer = 0 To rowCount - 1
                Dim v = arr.GetValue(arr.GetLowerBound(0) + i, realCol)
                ' Values are compared as trimmed text, and null and DBNull become empty strings,
                ' matching ExpandRow.
                colVals(i) = If(v IsNot Nothing AndAlso Not IsDBNull(v), v.ToString().Trim(), "")
            Next
            Dim normalizedEM = NormalizeArrayJudgeMode(expandMode)
            If normalizedEM = "" Then
                Console.WriteLine("[ArrayCOM.Pick] 不支持的判断模式: " & expandMode & "，支持 same/blank/nonempty/sequence")
                Return rowList
            End If
            Dim expanded = ExpandRowsCoreArray(rowList, colVals, rowCount, normalizedEM, rMode)
            ' If expansion yields nothing, the caller keeps its original rows.
            If expanded.Count > 0 Then Return expanded
            Return rowList
        Catch ex As Exception
            Console.WriteLine("[ArrayCOM.ExpandArrayRowListIfNeeded] 异常: " & ex.Message)
            ' Errors are logged and the unexpanded list is kept, so a Pick call still returns
            ' data.
            Return rowList
        End Try
    End Function

    ''' <summary>
    ''' 基于 2D 数组按判断列扩大行号区间，返回对应行的数据。
    ''' </summary>
    Public Function ExpandRow(data As Object,
                               rowSpec As Object,
                               judgeCol As Object,
                               Optional ByVal judgeMode As String = "same",
                               Optional ByVal includeHeader As Boolean = False,
                               Optional ByVal addRowIndex As Boolean = False,
                               Optional ByVal returnFirst As Boolean = False,
                               Optional ByVal returnMode As String = "") As Object Implements IArrayCOM.ExpandRow
        If data Is Nothing Then Return Nothing
        Dim arr = TryCast(data, Array)
        ' Only 2D arrays are handled. Anything else returns Nothing.
        If arr Is Nothing OrElse arr.Rank <> 2 Then Return Nothing
        ' The combined flag and text become the 0/1/2 code that ExpandRowsCoreArray reads as
        ' rMode.
        Dim rMode = NormalizeReturnMode(returnFirst, returnMode)

        Try
            Dim lb0 = arr.GetLowerBound(0)
            Dim lb1 = arr.GetLowerBound(1)
            Dim rowCount = arr.GetLength(0)
            Dim colCount = arr.GetLength(1)

            ' ---- 解析判断列（参数为列号/列名/Excel列字母） ----
            Dim judgeColNum = ResolveColumnRef(data, judgeCol)
            ' The judge column is checked against the real width before any cells are read.
            If judgeColNum < 1 OrElse judgeColNum > colCount Then
                Console.WriteLine($"[ArrayCOM.ExpandRow] 判断列无效: {If(judgeCol?.ToString(), "Nothing")}")
                Return Nothing
            End If
            Dim judgeColArrayCol = lb1 + judgeColNum - 1

            ' ---- 解析判断模式 ----
            Dim modeStr = NormalizeArrayJudgeMode(judgeMode)
            If modeStr = "" Then
                Console.WriteLine($"[ArrayCOM.ExpandRow] 不支持的判断模式: {judgeMode}，支持 same/blank/nonempty/sequence")
                Return Nothing
            End If

            ' ---- 转换行号列表（全部 1-based） ----
            Dim startRows As New List(Of Integer)
            ' Integer types are range-checked here. String specs go through ParseIndexString, and
            ' arrays are converted item by item.
            If TypeOf rowSpec Is Integer OrElse TypeOf rowSpec Is Long OrElse TypeOf rowSpec Is Short Then
                Dim n = CInt(rowSpec)
                If n >= 1 AndAlso n <= rowCount Then startRows.Add(n)
            ElseIf TypeOf rowSpec Is String Then
                Dim parsed = ParseIndexString(CStr(rowSpec), rowCount)
                startRows.AddRange(parsed)
            ElseIf TypeOf rowSpec Is Array Then
                For Each item In CType(rowSpec, Array)
                    ' A non-numeric item makes CInt throw, which the Catch turns into Nothing.
                    Dim r = CInt(item)
                    If r >= 1 AndAlso r <= rowCount Then startRows.Add(r)
                Next
            Else
                Dim parsed As Integer
                ' Any other type is parsed from its text. A Double 3.0 gives "3" and is accepted,
                ' while 3.5 is rejected.
                If Integer.TryParse(rowSpec?.ToString(), parsed) AndAlso parsed >= 1 AndAlso parsed <= rowCount Then
                    startRows.Add(parsed)
                End If
            End If
            If startRows.Count = 0 Then Return Nothing

            ' ---- 提取判断列的列文本（按实际行索引） ----
            Dim colVals(rowCount - 1) As String
            For i As Integer = 0 To rowCount - 1
                Dim v = arr.GetValue(lb0 + i, judgeColArrayCol)
                ' Trimming makes "A " and "A" equal in same mode. Numbers are compared as their
                ' text.
                colVals(i) = If(v IsNot Nothing AndAlso Not IsDBNull(v), v.ToString().Trim(), "")
            Next

            ' ---- 扩大行范围 ----
            Dim expandedRows = ExpandRowsCoreArray(startRows, colVals, rowCount, modeStr, rMode)
            ' An empty expansion ends with Nothing rather than an empty array.
            If expandedRows.Count = 0 Then Return Nothing

            ' ---- 拼为行范围 spec 调用 Slice2DByIndices 获取数据 ----
            Dim rowsSb As New StringBuilder()
            ' Rows are joined into a list such as "3,4,5" so Slice2DByIndices copies exactly those
            ' rows.
            For i As Integer = 0 To expandedRows.Count - 1
                If i > 0 Then rowsSb.Append(","c)
                rowsSb.Append(expandedRows(i))
            Next
            Dim sliceResult = Slice2DByIndices(data, rowsSb.ToString(), "")
            If sliceResult Is Nothing Then Return Nothing

            ' The expanded rows serve as the row numbers, so the index column shows source row
            ' numbers and the header rule of BuildPickResult applies.
            Return BuildPickResult(sliceResult, arr, expandedRows.ToArray(), includeHeader, addRowIndex)
        Catch ex As Exception
            Console.WriteLine("[ArrayCOM.ExpandRow] 异常: " & ex.Message)
            ' Any failure during slicing or building is logged and reported as Nothing.
            Return Nothing
        End Try
    End Function

End Class
End Namespace
