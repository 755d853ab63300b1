' Extracts a sub-view of a 2-D array according to a spec and returns it, or Nothing when nothing
' matches. It tries the spec forms in a fixed order: directional "@" strings, a missing spec, an
' integer row, then string forms. The string forms are header/body aliases, index expressions,
' comma row+column mixes, letter columns with negative rows, single letter columns, area strings,
' 行/列 prefixes, 查 searches and keywords with a number suffix. Most branches slice through
' Slice2DByIndices and pass the slice, the source array and the picked 1-based row numbers to
' BuildPickResult. BuildPickResult applies includeHeader, addRowIndex and the return code computed
' once at the start.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace ArrayCOM
Partial Public Class ArrayCOM

    Implements IArrayCOM



    ''' <summary>
    ''' Pick 方法 —— 二维数组子集提取（行列切片 / 关键字 / 查 搜索式取行）
    ''' <br/>
    ''' Pick：从 Matrix 数组中按 spec 取出行/列/区域/关键字/查 匹配的局部视图。
    ''' <example>
    '''   arr.Pick(2)          ' 取第2行
    '''   arr.Pick(-1)         ' 取最后一行
    ''' ── 行/列切片 ──
    '''   arr.Pick("2:4")      ' 取第2到4行（连续行区间）
    '''   arr.Pick("2,4")      ' 取第2行和第4行（离散行）
    '''   arr.Pick("1:2,4")    ' 取第1-2行和第4行（区间+离散混合）
    '''   arr.Pick("1:2,B,C")  ' 取第1-2行的 B、C 列（前置数字段为行，之后的段为列）
    '''   arr.Pick("A,B")      ' 取 A、B 列（全部行）
    ''' ── 字母列 ──
    '''   arr.Pick("B")        ' 取 B 列（全部行）
    '''   arr.Pick("B-2")      ' 取 B 列的倒数第2行
    ''' ── 关键字 ──
    '''   arr.Pick("首行")      ' 取第1行
    '''   arr.Pick("尾行")      ' 取最后一行
    '''   arr.Pick("前")        ' 取前5行（默认），arg 或数字后缀可指定数量
    '''   arr.Pick("后列", 2)   ' 取最后2列
    '''   arr.Pick("隔3")       ' 每隔3行取一行
    ''' </example>
    ''' </summary>
    ''' <param name="spec">行列定位规格。支持：数字（单行）、"start:end"（区间）、"r1,r2"（多行）、"行段,列段"（行+列混合）、字母列、区域串、关键字与"查"搜索规格。省略则取全部行。</param>
    ''' <param name="arg">辅助参数。行/列关键字未带规格时作为索引串；数量类关键字未带数字后缀时作为数量；"查"时作为搜索用的正则表达式。</param>
    ''' <param name="includeHeader">取行时是否包含第一行（默认不含）。</param>
    ''' <param name="addRowIndex">是否在结果中附加原始行索引。</param>
    ''' <param name="returnFirst">与 returnMode 一起决定返回模式。</param>
    ''' <param name="expandJudge">行扩展判定，提供时按其扩展取到的行。</param>
    ''' <param name="expandMode">行扩展的方式，默认 "same"。</param>
    ''' <param name="returnMode">返回模式，与 returnFirst 一起决定。</param>
    ''' <returns>匹配结果的子集数组；"查"单格模式返回单值、一维数组或带行索引的二维数组。未命中时返回 Nothing。</returns>
    ''' <remarks>
    ''' ── "查"关键字说明 ──
    ''' spec 以"查"开头时按搜索规格在指定的行或列上逐格用 arg（正则，不区分大小写）搜索，
    ''' 命中后按规格的整体偏移与单格偏移取值或取行/列。
    ''' </remarks>
    Public Function Pick(data As Object, Optional spec As Object = Nothing, Optional arg As Object = Nothing, Optional includeHeader As Boolean = False, Optional addRowIndex As Boolean = False, Optional returnFirst As Boolean = False, Optional expandJudge As Object = Nothing, Optional expandMode As String = "same", Optional returnMode As String = "") As Object Implements IArrayCOM.Pick
        ' Input that is Nothing, not an Array, or not two-dimensional gives Nothing, so 1-D arrays
        ' and scalars are never picked from.
        If data Is Nothing Then Return Nothing
        Dim m As Array = TryCast(data, Array) : If m Is Nothing OrElse m.Rank <> 2 Then Return Nothing
        ' returnCode is fixed here for every branch. The 查 search tests it directly: 0 keeps all
        ' hits on a line, any other value stops at the first hit, and 2 also scans backwards.
        Dim returnCode As Integer = NormalizeReturnMode(returnFirst, returnMode)
        ' Counts are taken from the bounds so later 1-based positions work for any lower bound; an
        ' array with row bounds 0..9 gives totalRows 10.
        Dim rowUpper As Integer = m.GetUpperBound(0), totalRows As Integer = rowUpper - m.GetLowerBound(0) + 1, totalCols As Integer = m.GetLength(1)
        ' labelQty stays 0 unless the number-suffix keyword section near the end sets it.
        Dim labelQty As Integer = 0
        ' ── spec 是含 @ 的 String → 方向指示符类型 ──
        If TypeOf spec Is String AndAlso CStr(spec).Contains("@") Then
            ' A Nothing result from the directional parser does not end the call; the spec then
            ' continues through the later branches, so an "@" inside a 查 spec still reaches the
            ' search branch.
            Dim dirHit As Object = TryPickDirectional(m, CStr(spec), totalRows, totalCols)
            If dirHit IsNot Nothing Then Return dirHit
        End If

        ' ── spec 明确缺省（Nothing / 空字符串 ""） → 返回整张表 ──
        If spec Is Nothing OrElse (TypeOf spec Is String AndAlso CStr(spec).Trim() = "") Then
            ' With no spec, every row 1..totalRows is passed with includeHeader forced to False,
            ' so the header flag has no effect here.
            Dim allRowIndices As New List(Of Integer)()
            For i = 1 To totalRows : allRowIndices.Add(i) : Next
            Return BuildPickResult(m, m, allRowIndices.ToArray(), False, addRowIndex, returnCode, Nothing)
        End If
        ' ── 单值 Integer/Long → 取单行（-1 尾行，-2 次尾行） ──
        If TypeOf spec Is Integer OrElse TypeOf spec Is Long OrElse TypeOf spec Is Short Then
            ' Negative values count from the end: with 10 rows, -1 gives 10 and -2 gives 9. Then
            ' -11 gives 0 and is rejected by the range check below.
            Dim singleRow As Integer = CInt(spec)
            If singleRow < 0 Then
                singleRow = totalRows + singleRow + 1  ' -1→最后一行, -2→次尾行
            End If
            If singleRow < 1 OrElse singleRow > totalRows Then Return Nothing
            If expandJudge IsNot Nothing Then

                ' When expandJudge is given, the single row is widened by
                ' ExpandArrayRowListIfNeeded and rejoined into a comma string for slicing. Return
                ' code 0 is passed so every expanded row is kept, and includeHeader is honoured
                ' here, unlike the plain single-row path below.
                Dim rowIndices As New List(Of Integer) From {singleRow}
                rowIndices = ExpandArrayRowListIfNeeded(m, data, rowIndices, expandJudge, expandMode, returnCode)
                Dim rowSpec As New StringBuilder
                For i As Integer = 0 To rowIndices.Count - 1
                    If i > 0 Then rowSpec.Append(",")
                    rowSpec.Append(rowIndices(i))
                Next
                Dim psl = Slice2DByIndices(data, rowSpec.ToString, "")
                Return BuildPickResult(psl, m, rowIndices.ToArray(), includeHeader, addRowIndex, 0, Nothing)
            End If
            ' The plain single-row path passes includeHeader as False, so a header row is not
            ' added to an integer pick.
            Dim ps = Slice2DByIndices(data, CStr(singleRow), "")
            Return BuildPickResult(ps, m, New Integer() {singleRow}, False, addRowIndex, returnCode, Nothing)


        End If

        ' ══════════════════════════════════════════════════════════════════
        '  String：关键字 / 索引区间 / 查找 / 字母列
        ' ══════════════════════════════════════════════════════════════════

        If Not TypeOf spec Is String Then Return Nothing

        Dim p_spec As String = CStr(spec).Trim()
        If p_spec = "" Then
            ' 空字符串 → 返回全量（不含标题）
            Dim allRows As New List(Of Integer)()
            For i = 1 To totalRows : allRows.Add(i) : Next
            Return BuildPickResult(m, m, allRows.ToArray(), False, addRowIndex, returnCode, Nothing)
        End If

        ' ── 已知关键字映射 ──

        Dim pLow As String = p_spec.ToLower()
        ' 处理 "header"/"标题" 与 includeHeader 冲突：关键字优先
        If pLow = "header" OrElse pLow = "标题" Then
            ' includeHeader only triggers a console warning here; the alias is rewritten to the
            ' first-row keyword 首行 while p_spec keeps the original text.
            If includeHeader Then Console.WriteLine("[ArrayCOM.Pick] 警告：关键字 'header' 已隐含标题处理，includeHeader 被忽略")
            pLow = "首行"
        End If
        ' "body"/"数据体" — 从第2行到末行（排除首行）
        If pLow = "body" OrElse pLow = "数据体" Then
            If includeHeader Then Console.WriteLine("[ArrayCOM.Pick] 警告：关键字 'body' 已隐含排除标题，includeHeader 被忽略")
            ' The body needs at least two rows; with 5 rows, bodySpec is "2:5", giving rows 2 to
            ' 5.
            If totalRows <= 1 Then Return Nothing  ' 只有1行无数据体
            Dim bodySpec As String = "2:" & CStr(totalRows)
            Dim pb = Slice2DByIndices(data, bodySpec, "")
            ' The same bodySpec string is parsed into row numbers, so the indices given to
            ' BuildPickResult match the rows the slice holds.
            Dim bodyRows As List(Of Integer) = ParseIndexString(bodySpec, totalRows)
            Return BuildPickResult(pb, m, bodyRows.ToArray(), False, addRowIndex, returnCode, Nothing)
        End If
        ' Only whether NormalizeAreaKeyword returns an empty string is tested. Empty means the
        ' spec is not a known keyword and is tried as an index, column or area expression;
        ' otherwise control skips to the keyword branches.
        Dim pCanon As String = NormalizeAreaKeyword(pLow)
        If pCanon = "" Then
            ' ── spec 不是已知关键字 → 可能是索引区间/字母列/区域串 ──
            ' 纯索引区间字符串："2"/"-3"/"2:-5"/"1,2:-5" 等含数字/符号的索引表达式
            Dim idxOnly = Regex.IsMatch(p_spec, "^[-\d:,]+$")
            ' The pattern accepts only digits, '-', ':' and ',', for example "1,3:-2". A space
            ' breaks the match and sends the spec on to the comma branch below.
            If idxOnly Then
                ' Parsing against totalRows resolves negative entries. An empty result, with no
                ' usable row, ends the call.
                Dim listIdx As List(Of Integer) = ParseIndexString(p_spec, totalRows)
                If listIdx.Count = 0 Then Return Nothing
                If expandJudge IsNot Nothing Then
                    listIdx = ExpandArrayRowListIfNeeded(m, data, listIdx, expandJudge, expandMode, returnCode)
                End If
                ' The slice uses the resolved, possibly expanded list rather than the raw text.
                ' When expandJudge is set, the False passed as the return code converts to 0 so
                ' all expanded rows survive.
                Dim ps = Slice2DByIndices(data, String.Join(",", listIdx), "")
                ' expandJudge 已扩展 → returnCode 传 0 保留全部行组；否则按用户意图
                Return BuildPickResult(ps, m, listIdx.ToArray(), includeHeader, addRowIndex,
                                       If(expandJudge IsNot Nothing, False, returnCode), Nothing)

            End If

            ' ── 逗号串：前置数字段为行，之后的段为列 ──
            If p_spec.Contains(",") Then
                ' ── 解析逗号串，逐个判断 ──
                Dim specItems As String() = p_spec.Split(","c)
                ' Segments are sorted by position: numeric segments before the first non-numeric
                ' one become rows, and everything after that becomes columns.
                Dim newRows As New List(Of String)()   ' 数字/区间/冒号段 → 行
                Dim newCols As New List(Of String)()   ' 其余段 → 列

                ' atFront only flips once, so in "1:2,B,3" the trailing "3" is treated as a
                ' column, not a row.
                Dim atFront As Boolean = True           ' 还在前置阶段（还没遇到任何非数字段）
                For Each rawItm As String In specItems
                    Dim itmTrimmed As String = rawItm.Trim()
                    ' Segments are trimmed before the test, so "1, 3" with a space puts both parts
                    ' in newRows even though the index-only pattern above rejected it.
                    If atFront AndAlso Regex.IsMatch(itmTrimmed, "^[-\d:]+$") Then
                        ' 前置数字段 → 行
                        newRows.Add(itmTrimmed)
                    Else
                        ' 遇到非数字段 → 进入"之后"阶段，后续全是列
                        atFront = False
                        newCols.Add(itmTrimmed)
                    End If
                Next

                ' ── 全数字（新列为空），按行索引取 ──
                If newCols.Count = 0 Then
                    ' Reached only when every trimmed segment was numeric; the untrimmed p_spec is
                    ' handed to ParseIndexString and Slice2DByIndices as written.
                    Dim rowList As List(Of Integer) = ParseIndexString(p_spec, totalRows)
                    If rowList.Count = 0 Then Return Nothing
                    Dim rowsSlice = Slice2DByIndices(data, p_spec, "")
                    Return BuildPickResult(rowsSlice, m, rowList.ToArray(), includeHeader, addRowIndex, returnCode, Nothing)
                End If

                ' ── 前置行 + 后加列（newRows 非空, newCols 非空）──
                If newRows.Count > 0 AndAlso newCols.Count > 0 Then
                    ' Row segments and column segments are rejoined separately so each can be
                    ' resolved by its own parser.
                    Dim rowsStr As String = String.Join(",", newRows.ToArray())
                    Dim colsStr As String = String.Join(",", newCols.ToArray())
                    Dim rangeRows As List(Of Integer) = ParseIndexString(rowsStr, totalRows)
                    If rangeRows.Count = 0 Then Return Nothing

                    Dim colIndices As New List(Of Integer)()
                    Dim colIndicesStr As String

                    Dim colStrs As String() = colsStr.Split(","c)
                    ' ★ 列段用 ResolveColumnRef 解析为绝对列索引
                    For Each colSeg As String In colStrs
                        ' Each column segment goes through ResolveColumnRef; results outside
                        ' 1..totalCols are dropped without error, and only when none survive does
                        ' the call return Nothing.
                        Dim resolved As Integer = ResolveColumnRef(data, colSeg.Trim())
                        If resolved >= 1 AndAlso resolved <= totalCols Then
                            colIndices.Add(resolved)
                        End If
                    Next
                    If colIndices.Count = 0 Then Return Nothing
                    ' Expansion runs after the columns are validated, so an invalid column list
                    ' returns before any row expansion work.
                    If expandJudge IsNot Nothing Then
                        rangeRows = ExpandArrayRowListIfNeeded(m, data, rangeRows, expandJudge, expandMode, returnCode)
                    End If
                    colIndicesStr = String.Join(",", colIndices)
                    Dim rowColSlice = Slice2DByIndices(data, String.Join(",", rangeRows), colIndicesStr)
                    ' The slice and BuildPickResult both receive the resolved column list; the
                    ' return code is fixed at 0 here whatever returnMode asked for.
                    Return BuildPickResult(rowColSlice, m, rangeRows.ToArray(), includeHeader, addRowIndex, 0, colIndices.ToArray())
                End If

                ' ── 无前置行 + 纯列（newRows 为空, newCols 非空）→ 列索引模式，全行取 ──
                If newRows.Count = 0 AndAlso newCols.Count > 0 Then
                    ' Reached when the first segment is already non-numeric, so every segment is a
                    ' column. The empty row string in the slice is paired with BuildAllRowNumbers
                    ' for the row list.
                    Dim colsStr As String = String.Join(",", newCols.ToArray())
                    Dim colIndices As New List(Of Integer)()
                    For Each colSeg As String In colsStr.Split(","c)
                        Dim resolved As Integer = ResolveColumnRef(data, colSeg.Trim())
                        If resolved >= 1 AndAlso resolved <= totalCols Then
                            colIndices.Add(resolved)
                        End If
                    Next
                    If colIndices.Count = 0 Then Return Nothing
                    Dim colIndicesStr As String = String.Join(",", colIndices)
                    Dim colsSlice = Slice2DByIndices(data, "", colIndicesStr)
                    Return BuildPickResult(colsSlice, m, BuildAllRowNumbers(totalRows), includeHeader, addRowIndex, returnCode, colIndices.ToArray())
                End If
            End If

            ' ── 字母列 + 负行号：如 "B-2" / "A-3:C-1" ──
            Dim colNegRowMatch As Match = Regex.Match(p_spec, "^([A-Za-z]+)(-\d+)$")
            ' "B-2" matches the first pattern, giving row "-2" and column "B". "A-3:C-1" matches
            ' the second, giving rows "-3:-1" and columns "A:C". Only letters followed by a
            ' negative number qualify.
            Dim colNegRangeMatch As Match = Regex.Match(p_spec, "^([A-Za-z]+)(-\d+):([A-Za-z]+)(-\d+)$")
            If colNegRowMatch.Success OrElse colNegRangeMatch.Success Then
                Dim negRowSpec As String, negColSpec As String
                If colNegRowMatch.Success Then
                    negRowSpec = colNegRowMatch.Groups(2).Value
                    negColSpec = colNegRowMatch.Groups(1).Value
                Else
                    negRowSpec = colNegRangeMatch.Groups(2).Value & ":" & colNegRangeMatch.Groups(4).Value
                    negColSpec = colNegRangeMatch.Groups(1).Value & ":" & colNegRangeMatch.Groups(3).Value
                End If
                ' Negative rows resolve from the end; with 10 rows, "-2" gives row 9 and "-3:-1"
                ' gives rows 8 to 10.
                Dim negRows As List(Of Integer) = ParseIndexString(negRowSpec, totalRows)
                If negRows.Count = 0 Then Return Nothing
                Dim negCols As New List(Of Integer)()
                For Each negColSeg As String In negColSpec.Split(","c)
                    Dim negColTrimmed As String = negColSeg.Trim()
                    ' A column range is resolved at both ends and filled low-to-high whatever the
                    ' written order, so "C:A" gives the same columns as "A:C". Columns past
                    ' totalCols are skipped.
                    If negColTrimmed.Contains(":") Then
                        Dim negColParts As String() = negColTrimmed.Split(":"c)
                        Dim negColFrom As Integer = ResolveColumnRef(data, negColParts(0).Trim())
                        Dim negColTo As Integer = ResolveColumnRef(data, negColParts(1).Trim())
                        If negColFrom >= 1 AndAlso negColTo >= 1 Then
                            Dim negColLo As Integer = Math.Min(negColFrom, negColTo)
                            Dim negColHi As Integer = Math.Max(negColFrom, negColTo)
                            For negCol As Integer = negColLo To negColHi
                                If negCol <= totalCols Then negCols.Add(negCol)
                            Next
                        End If
                    Else
                        Dim negColIdx As Integer = ResolveColumnRef(data, negColTrimmed)
                        If negColIdx >= 1 AndAlso negColIdx <= totalCols Then negCols.Add(negColIdx)
                    End If
                Next
                If negCols.Count = 0 Then Return Nothing
                Dim negPsl = Slice2DByIndices(data, String.Join(",", negRows), String.Join(",", negCols))
                Return BuildPickResult(negPsl, m, negRows.ToArray(), includeHeader, addRowIndex, returnCode, negCols.ToArray())
            End If

            ' ── 字母列：无冒号、无逗号且不是 "B1" 这类单元格地址 ──
            If Not p_spec.Contains(":") AndAlso Not p_spec.Contains(",") AndAlso
               Not Regex.IsMatch(p_spec, "^[A-Za-z]{1,3}\d+$") Then
                ' Guarded so that only colon-free, comma-free specs that do not look like a cell
                ' address such as "B1" get here. If ResolveColumnRef gives a column outside the
                ' table, the spec falls through to the area parse below.
                Dim singleColIdx As Integer = ResolveColumnRef(data, p_spec)
                If singleColIdx >= 1 AndAlso singleColIdx <= totalCols Then
                    Dim psc = Slice2DByIndices(data, "", CStr(singleColIdx))
                    Dim colPick As New List(Of Integer)
                    colPick.Add(singleColIdx)
                    Return BuildPickResult(psc, m, BuildAllRowNumbers(totalRows), includeHeader, addRowIndex, returnCode, colPick.ToArray())
                End If
            End If


            ' ── 区域串（字母:字母 / 字母行号 等），直接交给 Range2D 切片 ──
            Try
                ' Range2D does the actual area slicing; any exception inside this block, including
                ' from Range2D, turns into Nothing.
                Dim areaResult = Range2D(m, p_spec, Nothing)
                If areaResult Is Nothing Then Return Nothing
                Dim areaArr = TryCast(areaResult, Array)
                If areaArr Is Nothing OrElse areaArr.Rank <> 2 Then Return Nothing
                ' ── 计算返回区域的行号列表 ──
                ' 使用 Regex.Matches 提取所有数字
                ' 只有一个数字时取该行；多个数字时取首尾区间；没有数字时取全部行
                Dim entireAreaRowList As List(Of Integer)
                ' The row list comes from the digits in the spec text. "B2:D5" gives rows 2 to 5,
                ' "A3" gives row 3, and "B:D" has no digits and gives all rows. When the first
                ' number is larger than the last, the loop adds no rows.
                Dim numMatches = Regex.Matches(p_spec, "\d+")
                entireAreaRowList = New List(Of Integer)()
                If numMatches.Count > 0 Then
                    Dim firstRow As Integer = CInt(numMatches(0).Value)
                    Dim lastRow As Integer = If(numMatches.Count > 1, CInt(numMatches(numMatches.Count - 1).Value), firstRow)
                    For rr As Integer = firstRow To lastRow
                        If rr >= 1 AndAlso rr <= totalRows Then entireAreaRowList.Add(rr)
                    Next
                Else
                    For rr = 1 To totalRows
                        entireAreaRowList.Add(rr)
                    Next
                End If
                Return BuildPickResult(areaResult, m, entireAreaRowList.ToArray(), includeHeader, addRowIndex, returnCode, Nothing)
            Catch
                Return Nothing
            End Try
        End If

        ' ── 行类关键字 ──
        If pLow.StartsWith("行") OrElse pLow.StartsWith("row") Then
            ' The prefix is stripped from the lowercased spec: "行2:4" leaves "2:4", and "ROW-1"
            ' becomes "row-1" and leaves "-1". With nothing after the prefix, arg supplies the
            ' index string.
            Dim rowSpec As String = If(pLow.StartsWith("行"), pLow.Substring(1), pLow.Substring(3)).Trim()
            If String.IsNullOrEmpty(rowSpec) AndAlso arg IsNot Nothing Then rowSpec = CStr(arg).Trim()
            If String.IsNullOrEmpty(rowSpec) Then
                Return Nothing
            Else
                Dim keyRowList As List(Of Integer) = ParseIndexString(rowSpec, totalRows)
                If keyRowList.Count = 0 Then Return Nothing
                ' Expanded rows are rejoined and sliced by that list with return code 0. The
                ' unexpanded path below slices by the raw rowSpec text instead.
                If expandJudge IsNot Nothing Then
                    keyRowList = ExpandArrayRowListIfNeeded(m, data, keyRowList, expandJudge, expandMode, returnCode)
                    Dim rowExpandStr As New StringBuilder
                    For kj As Integer = 0 To keyRowList.Count - 1
                        If kj > 0 Then rowExpandStr.Append(",")
                        rowExpandStr.Append(keyRowList(kj))
                    Next
                    Dim expPsl As Object = Slice2DByIndices(data, rowExpandStr.ToString(), "")
                    Return BuildPickResult(expPsl, m, keyRowList.ToArray(), includeHeader, addRowIndex, 0, Nothing)
                End If
                Dim kp = Slice2DByIndices(data, rowSpec, "")
                Return BuildPickResult(kp, m, keyRowList.ToArray(), includeHeader, addRowIndex, returnCode, Nothing)
            End If
        End If


        ' ── 列类关键字 ──
        If pLow.StartsWith("列") OrElse pLow.StartsWith("col") Then
            ' Uses the same prefix and arg fallback as the row keywords. The column text goes
            ' straight to Slice2DByIndices, and BuildPickResult gets no column list, includeHeader
            ' False and return code 0.
            Dim colSpec As String = If(pLow.StartsWith("列"), pLow.Substring(1), pLow.Substring(3)).Trim()
            If String.IsNullOrEmpty(colSpec) AndAlso arg IsNot Nothing Then colSpec = CStr(arg).Trim()
            If String.IsNullOrEmpty(colSpec) Then Return Nothing
            Dim kc = Slice2DByIndices(data, "", colSpec)
            Return BuildPickResult(kc, m, BuildAllRowNumbers(totalRows), False, addRowIndex, 0, Nothing)
        End If
        ' ── 查 关键字：解析搜索规格并就地查找 ──
        ' 处理流程：
        '   1. 解析搜索规格 → SearchSpecInfo（行/列搜索、搜索轴、整体偏移、单格偏移、单格模式）
        '   2. 在搜索轴上逐格用 arg 的正则匹配，收集命中坐标（找到命中的轴后停止）
        '   3. 单格模式：按偏移取单格值；否则按命中索引取行或列
        If pLow.StartsWith("查") AndAlso pLow.Length > 1 Then
            Dim dataLb_p As Integer = m.GetLowerBound(0)
            Dim colLb_p As Integer = m.GetLowerBound(1)
            ' The lowercased spec is parsed by RangeCOM.ParseSearchSpec. Both a parsed spec and a
            ' non-Nothing arg are required, and arg is compiled once as a case-insensitive regex.
            Dim qSpec As VelreDex.RangeCOM.RangeCOM.SearchSpecInfo = VelreDex.RangeCOM.RangeCOM.ParseSearchSpec(pLow)
            If qSpec Is Nothing Then Return Nothing
            If arg Is Nothing Then Return Nothing
            Dim searchText As String = CStr(arg)
            ' 查模式：构建一次正则用于匹配
            Dim searchRegex As Regex = Nothing
            ' An invalid pattern is logged to the console and gives Nothing instead of throwing.
            Try : searchRegex = New Regex(searchText,
            RegexOptions.IgnoreCase) : Catch ex As Exception
                Console.WriteLine($"[ArrayCOM.Pick] 查 正则表达式无效: '{searchText}' - {ex.Message}") : Return Nothing
            End Try

            ' These lists are kept in step. hitPositions holds where along the scanned line a
            ' match sat: the column for a row search, the row for a column search.
            ' hitAxisPositions holds which row or column was scanned.
            Dim hitPositions As New List(Of Integer)()   ' 命中的扫描位置（1基）
            Dim hitAxisPositions As New List(Of Integer)()   ' 命中所在的搜索轴（1基）
            If qSpec.IsRowSearch Then
                ' ── 行搜索: 将 AxisSpec 解析为要扫描的行 ──
                Dim axisRowsLst As List(Of Integer) = Nothing
                Try
                    ' Any parse failure is turned into an empty list, which then returns Nothing.
                    axisRowsLst = ParseIndexString(qSpec.AxisSpec, totalRows)
                Catch
                    axisRowsLst = New List(Of Integer)()
                End Try
                If axisRowsLst.Count = 0 Then Return Nothing
                For Each axisRow As Integer In axisRowsLst
                    hitPositions.Clear()
                    hitAxisPositions.Clear()
                    ' A return code of 2 scans a row right to left. Any non-zero code stops at the
                    ' first match, and 0 collects every match in that row. The outer loop stops at
                    ' the first row that has a hit.
                    Dim rowDirStep As Integer = If(returnCode = 2, -1, 1)
                    Dim rowScanStart As Integer = If(returnCode = 2, totalCols, 1)
                    Dim rowScanEnd As Integer = If(returnCode = 2, 1, totalCols)
                    For sci As Integer = rowScanStart To rowScanEnd Step rowDirStep
                        ' 1-based positions are converted to array indices by adding the lower
                        ' bounds less one, so the scan works for zero-based and one-based arrays
                        ' alike.
                        Dim sv As Object = m.GetValue(dataLb_p + axisRow - 1, colLb_p + sci - 1)
                        If sv Is Nothing OrElse IsDBNull(sv) Then Continue For
                        If searchRegex.IsMatch(sv.ToString()) Then
                            hitAxisPositions.Add(axisRow) : hitPositions.Add(sci) : If returnCode <> 0 Then Exit For
                        End If
                    Next
                    If hitPositions.Count > 0 Then Exit For
                Next
            Else
                ' ── 列搜索: 将 AxisSpec 解析为要扫描的列 ──
                Dim rowLbForCols As Integer = m.GetLowerBound(0)
                Dim axisColSegs As String() = qSpec.AxisSpec.Split(","c)
                Dim targetCols As New List(Of Integer)
                Dim tLb As Integer, tUb As Integer
                For Each colSegment As String In axisColSegs
                    ' The resolved value is used as a zero-based offset from colLb_p; negative
                    ' results are discarded. When no column resolves, the call returns Nothing.
                    Dim colIdx As Integer = AdvResolveColToIndex(colSegment.Trim(), m, rowLbForCols, colLb_p, totalCols)
                    If colIdx >= 0 Then targetCols.Add(colIdx)
                Next
                If targetCols.Count = 0 Then Return Nothing
                tLb = m.GetLowerBound(0)
                tUb = m.GetUpperBound(0)
                For Each targetCol As Integer In targetCols
                    hitPositions.Clear()
                    hitAxisPositions.Clear()
                    Dim colDirStep As Integer = If(returnCode = 2, -1, 1)
                    ' Column scans start at tLb + 1, skipping the first row, and a return code of
                    ' 2 runs from the last row back up to that second row. Row scans do not skip
                    ' the first column.
                    Dim colScanStart As Integer = If(returnCode = 2, tUb, tLb + 1)
                    Dim colScanEnd As Integer = If(returnCode = 2, tLb + 1, tUb)
                    For scanRow As Integer = colScanStart To colScanEnd Step colDirStep
                        Dim sv As Object = m.GetValue(scanRow, colLb_p + targetCol)
                        If sv Is Nothing OrElse IsDBNull(sv) Then Continue For
                        If searchRegex.IsMatch(sv.ToString()) Then
                            ' scanRow is an absolute array index and is turned into a 1-based
                            ' position. For example, with tLb = 0 and scanRow = 4, the stored row is
                            ' 5.
                            hitAxisPositions.Add(targetCol + 1) : hitPositions.Add(scanRow - tLb + 1) : If returnCode <> 0 Then Exit For
                        End If
                    Next
                    If hitPositions.Count > 0 Then Exit For
                Next
            End If
            ' Finding no match on any scanned line gives Nothing.
            If hitPositions.Count = 0 Then Return Nothing
            ' ── 单格模式(@)：直接偏移+取值 ──
            If qSpec.SingleMode Then
                If includeHeader Then Console.WriteLine("[ArrayCOM.Pick] 查单格模式(@)忽略 includeHeader")
                If expandJudge IsNot Nothing Then Console.WriteLine("[ArrayCOM.Pick] 查单格模式(@)与 expandJudge 互斥，expandJudge 被忽略")
                Dim sv_results As New List(Of Object)()
                Dim sv_rowIdxList As New List(Of Integer)()
                ' Each hit becomes one cell. For a row search hitting row 3 at column 4, with
                ' WholeShift 1, SingleDC 0 and SingleDR 2, the cell is row 5, column 5. Cells
                ' outside the table are dropped.
                For sv_i As Integer = 0 To hitPositions.Count - 1
                    Dim sv_baseR As Integer, sv_baseC As Integer
                    If qSpec.IsRowSearch Then
                        ' 行搜索：命中列 + 整体偏移 + 单格列偏移；搜索行 + 单格行偏移
                        sv_baseC = hitPositions(sv_i) + qSpec.WholeShift + qSpec.SingleDC
                        sv_baseR = hitAxisPositions(sv_i) + qSpec.SingleDR
                    Else
                        ' 列搜索：命中行 + 整体偏移 + 单格行偏移；搜索列 + 单格列偏移
                        sv_baseR = hitPositions(sv_i) + qSpec.WholeShift + qSpec.SingleDR
                        sv_baseC = hitAxisPositions(sv_i) + qSpec.SingleDC
                    End If
                    If sv_baseR >= 1 AndAlso sv_baseR <= totalRows AndAlso sv_baseC >= 1 AndAlso sv_baseC <= totalCols Then
                        sv_results.Add(m.GetValue(dataLb_p + sv_baseR - 1, colLb_p + sv_baseC - 1))
                        sv_rowIdxList.Add(If(qSpec.IsRowSearch, sv_baseC, sv_baseR)) ' 行搜索:记列号 列搜索:记行号
                    End If
                Next
                If sv_results.Count = 0 Then Return Nothing
                ' With a non-zero return code only one hit was collected, and the bare value of
                ' its cell is returned.
                If returnCode <> 0 Then
                    Return sv_results(0)
                End If
                If addRowIndex Then
                    ' With addRowIndex, an N×2 array with 1-based bounds holds each value beside
                    ' its recorded position. Without it, a plain 1-D Object array is returned.
                    Dim srArr As Array = Array.CreateInstance(GetType(Object), New Integer() {sv_results.Count, 2}, New Integer() {1, 1})
                    For si As Integer = 0 To sv_results.Count - 1
                        srArr.SetValue(sv_results(si), si + 1, 1)
                        srArr.SetValue(CObj(sv_rowIdxList(si)), si + 1, 2)
                    Next
                    Return srArr
                End If
                Return sv_results.ToArray()
            End If
            ' ── 普通查模式(无@)：整体偏移后按命中索引切片 ──
            Dim hitIndices As List(Of Integer) = hitPositions   ' 1基
            ' The shift bound is the length of the axis the hits lie on, which is the column count
            ' for a row search. If the shift pushes every hit out of range, the call returns
            ' Nothing.
            Dim totalRowsCount As Integer = If(qSpec.IsRowSearch, totalCols, totalRows)
            If qSpec.WholeShift <> 0 Then
                hitIndices = VelreDex.RangeCOM.RangeCOM.ShiftHitIndices(hitIndices, qSpec.WholeShift, totalRowsCount)
                If hitIndices.Count = 0 Then Return Nothing
            End If
            If qSpec.IsRowSearch Then
                If includeHeader Then Console.WriteLine("[ArrayCOM.Pick] 查行模式忽略 includeHeader（整列天然含首行）")
                If expandJudge IsNot Nothing Then Console.WriteLine("[ArrayCOM.Pick] 查行模式与 expandJudge 互斥，expandJudge 被忽略")
                ' A row search returns whole columns: the hit columns are sliced over all rows and
                ' copied into a new array with 1-based bounds.
                Dim rowSliced As Object = Slice2DByIndices(data, "", String.Join(",", hitIndices))
                If rowSliced Is Nothing Then Return Nothing
                Dim rowArr As Array = TryCast(rowSliced, Array)
                If rowArr Is Nothing OrElse rowArr.Rank <> 2 Then Return Nothing
                Dim rowLb_p As Integer = rowArr.GetLowerBound(0), colLbSub_p As Integer = rowArr.GetLowerBound(1)
                Dim subRowCnt As Integer = rowArr.GetLength(0), subColCnt As Integer = rowArr.GetLength(1)
                Dim rowResultArr As Array = Array.CreateInstance(GetType(Object), New Integer() {subRowCnt + If(addRowIndex, 1, 0), subColCnt}, New Integer() {1, 1})
                For subR As Integer = 0 To subRowCnt - 1
                    For subC As Integer = 0 To subColCnt - 1
                        rowResultArr.SetValue(rowArr.GetValue(rowLb_p + subR, colLbSub_p + subC), subR + 1, subC + 1)
                    Next
                Next
                ' The index row is appended below the data and holds one hit index per column, in
                ' hit order.
                If addRowIndex Then
                    For rj As Integer = 0 To subColCnt - 1
                        rowResultArr.SetValue(CObj(hitIndices(rj)), subRowCnt + 1, rj + 1)
                    Next
                End If
                Return rowResultArr
            Else
                ' A column search returns whole rows. The hit rows go through
                ' ExpandArrayRowListIfNeeded, and return code 0 is used when expandJudge is set so
                ' that expanded groups are kept.
                hitIndices = ExpandArrayRowListIfNeeded(m, data, hitIndices, expandJudge, expandMode, returnCode)
                Dim rowIdxSpec As New StringBuilder
                For modeResIdx As Integer = 0 To hitIndices.Count - 1
                    If modeResIdx > 0 Then rowIdxSpec.Append(",")
                    rowIdxSpec.Append(hitIndices(modeResIdx))
                Next
                Dim slicedCellResult As Object = Slice2DByIndices(data, rowIdxSpec.ToString(), "")
                If slicedCellResult Is Nothing Then Return Nothing
                Return BuildPickResult(slicedCellResult, m, hitIndices.ToArray(), includeHeader, addRowIndex, If(expandJudge IsNot Nothing, 0, returnCode), Nothing)
            End If
        End If

        ' ── 以上关键字处理分支均未命中，尝试匹配带数字后缀的关键字 ──
        ' 分离非数字后缀 → labelKey 为关键字名称
        ' labelNumStr 为末尾连续数字（可能为空）→ 若有则作为数量
        Dim labelNumStr As String = ""
        ' Trailing digits are peeled off from the end. "前列12" gives labelNumStr "12", labelKey
        ' "前列" and quantity 12, while "尾行" has no suffix and keeps the whole text as key.
        Dim splitIdx As Integer = pLow.Length - 1
        While splitIdx >= 0 AndAlso Char.IsDigit(pLow(splitIdx))
            labelNumStr = CStr(pLow(splitIdx)) & labelNumStr
            splitIdx -= 1
        End While
        Dim labelKey As String = pLow  ' 默认（无后缀则整个 spec 为 key）
        If labelNumStr <> "" Then
            ' spec 包含数字后缀：关键字 + 数量，如 "前列5", "隔3"
            labelKey = pLow.Substring(0, pLow.Length - labelNumStr.Length)
            labelQty = CInt(labelNumStr)
        ElseIf arg IsNot Nothing Then
            ' spec 无数字后缀，尝试从 arg 读取数量：Pick("后", 2) 等价于 Pick("后2")
            Dim argVal As Integer
            ' Without a suffix, a numeric arg supplies the quantity and negative values clamp to
            ' 0. A non-numeric arg leaves it at 0, which the keywords below turn into their
            ' default or reject.
            If Integer.TryParse(CStr(arg), argVal) Then
                labelQty = Math.Max(argVal, 0)
            End If
        End If

        ' ── 检查关键字是否匹配已知区域 ──
        Dim piece As Object = Nothing

        ' 命中的行索引收集到 v_resIdx 中，由 BuildPickResult 统一处理
        Dim v_resIdx As New List(Of Integer)

        If labelKey = "首行" OrElse labelKey = "firstrow" Then
            piece = Slice2DByIndices(data, "1", "")
            v_resIdx.Add(1)
            Return BuildPickResult(piece, m, v_resIdx.ToArray(), includeHeader, addRowIndex, returnCode, Nothing)

        ElseIf labelKey = "尾行" OrElse labelKey = "lastrow" Then
            piece = Slice2DByIndices(data, CStr(totalRows), "")
            v_resIdx.Add(totalRows)
            Return BuildPickResult(piece, m, v_resIdx.ToArray(), includeHeader, addRowIndex, returnCode, Nothing)

        ElseIf labelKey = "前" OrElse labelKey = "head" Then
            ' The quantity defaults to 5, and the recorded row numbers run from 1 to that
            ' quantity.
            If labelQty <= 0 Then labelQty = 5
            piece = Head(data, labelQty)
            For rIdx As Integer = 1 To labelQty : v_resIdx.Add(rIdx) : Next
            Return BuildPickResult(piece, m, v_resIdx.ToArray(), includeHeader, addRowIndex, returnCode, Nothing)

        ElseIf labelKey = "后" OrElse labelKey = "tail" Then
            If labelQty <= 0 Then labelQty = 5
            piece = Tail(data, labelQty)
            ' With 10 rows and a quantity of 3, the tail rows are 8 to 10. A quantity of 20 clamps
            ' the start to row 1.
            Dim tailStartRow As Integer = Math.Max(totalRows - labelQty + 1, 1)
            For rIdx As Integer = tailStartRow To totalRows : v_resIdx.Add(rIdx) : Next
            Return BuildPickResult(piece, m, v_resIdx.ToArray(), includeHeader, addRowIndex, returnCode, Nothing)

        ElseIf labelKey = "隔" OrElse labelKey = "stride" Then
            Dim stepN As Integer = labelQty
            If stepN <= 0 Then Return Nothing
            Dim rowSpecParts As New List(Of String)
            ' Without a step, stride returns Nothing. With 10 rows and step 3, rows 1, 4, 7 and 10
            ' are taken.
            For ri = 1 To totalRows Step stepN
                v_resIdx.Add(ri)
                rowSpecParts.Add(CStr(ri))
            Next
            piece = Slice2DByIndices(data, String.Join(",", rowSpecParts.ToArray), "")
            Return BuildPickResult(piece, m, v_resIdx.ToArray(), includeHeader, addRowIndex, returnCode, Nothing)

        ElseIf labelKey = "首列" OrElse labelKey = "firstcol" Then
            ' Column keywords pass every row number, includeHeader False and return code 0, like
            ' the 列 prefix branch.
            piece = Slice2DByIndices(data, "", "1")
            Return BuildPickResult(piece, m, BuildAllRowNumbers(totalRows), False, addRowIndex, 0, Nothing)

        ElseIf labelKey = "尾列" OrElse labelKey = "lastcol" Then
            piece = Slice2DByIndices(data, "", CStr(totalCols))
            Return BuildPickResult(piece, m, BuildAllRowNumbers(totalRows), False, addRowIndex, 0, Nothing)

        ElseIf labelKey = "前列" OrElse labelKey = "headcol" Then
            If labelQty <= 0 Then labelQty = 5
            piece = Slice2DByIndices(data, "", "1:" & CStr(labelQty))
            Return BuildPickResult(piece, m, BuildAllRowNumbers(totalRows), False, addRowIndex, 0, Nothing)

        ElseIf labelKey = "后列" OrElse labelKey = "tailcol" Then
            If labelQty <= 0 Then labelQty = 5
            ' With 8 columns and a quantity of 3, the slice is "6:8"; a larger quantity clamps the
            ' start to column 1.
            piece = Slice2DByIndices(data, "", CStr(Math.Max(totalCols - labelQty + 1, 1)) & ":" & CStr(totalCols))
            Return BuildPickResult(piece, m, BuildAllRowNumbers(totalRows), False, addRowIndex, 0, Nothing)

        ElseIf labelKey = "首格" OrElse labelKey = "firstcell" Then
            ' Single-cell keywords return the slice directly, so addRowIndex, includeHeader and
            ' the return mode have no effect on them.
            Return Slice2DByIndices(data, "1", "1")

        ElseIf labelKey = "尾格" OrElse labelKey = "lastcell" Then
            Return Slice2DByIndices(data, CStr(totalRows), CStr(totalCols))

        End If

        ' A spec that matches no branch returns Nothing.
        Return Nothing

    End Function

End Class
End Namespace
