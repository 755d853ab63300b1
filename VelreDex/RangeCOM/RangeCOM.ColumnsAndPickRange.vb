' Resolves column references and "anchor@direction" specs against the current data region and
' returns the matching Excel ranges, materializing the underlying range lazily when needed.
' GetColumns maps 1-based indices, relative to the region, to absolute A1 addresses and builds one
' multi-area Range, falling back to pairwise Application.Union when the joined address exceeds 250
' characters. EnsureRange and EnsureUsableRange fill _range from a named workbook/sheet, from rows
' deferred in _deferredRows with their recorded _deferredWb/_deferredSht, or from the active
' sheet's data region. PickRange first optionally refreshes the region and tries directional
' endpoint lookup, then hands off to PickRangeCore with optional expansion and header handling.
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Namespace RangeCOM
Partial Public Class RangeCOM

    ''' <summary>
    ''' 按列取数据区域（GetColumn的数组版）
    ''' </summary>
    ''' <param name="columnRef">列引用，支持4种格式：
    '''  - 整数: 1
    '''  - 字母: "C"
    '''  - 列号字符串: "4"
    '''  - 表头名称: "订单号"
    '''  - 逗号分隔: "A,C,F" 或 "订单号,金额,日期"
    '''  不传则取第一列</param>
    ''' <param name="wb">Workbook名称，不传=使用调用者所在工作簿</param>
    ''' <param name="sht">Worksheet名称，不传=使用调用者所在工作表</param>
    ''' <returns>RangeCOM（所选列的数据区域行范围，逗号分隔多列的union）</returns>
    Public Function GetColumns(Optional ByVal columnRef As Object = "A", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As RangeCOM Implements IRangeCOM.GetColumns
        ' When no range can be materialized, the current instance itself is returned, unlike the
        ' later failure paths, which return a new empty RangeCOM.
        If Not EnsureRange(wb, sht) Then Return Me
        Try
            Dim totalCols As Integer = GetColumnCount()
            ' The region's column count is the upper bound for every resolved index and for the
            ' clamping below.
            If totalCols <= 0 Then Return New RangeCOM(Nothing)

            ' 1. 解析列索引列表
            Dim headerCache As Dictionary(Of String, Integer) = Nothing
            ' The header row is read only when columnRef needs name lookup, so letter and number
            ' references skip that worksheet read.
            If NeedsHeaderLookup(columnRef) Then headerCache = LoadHeaderCache()
            ' Indices are 1-based positions relative to the region's first column, as the mapping
            ' below treats them.
            Dim indices As List(Of Integer) = ResolveColumnsCore(columnRef, totalCols, headerCache)
            If indices.Count = 0 Then Return New RangeCOM(Nothing)

            ' 2. 获取人类索引的行范围
            Dim humanStartRow As Integer = GetRow() ' 人类索引 1-based
            ' Example: a region starting at row 3 with 10 rows gives rows 3 to 12.
            Dim humanEndRow As Integer = humanStartRow + GetRowCount() - 1
            Dim absColBase As Integer = GetColumn() ' 人类索引的起始列

            ' 3. 合并列索引为区域（用absColBase+人类索引 map到绝对地址）
            Dim mergedAreas As List(Of Integer()) = MergeContiguousPreserveOrder(indices)
            Dim cellParts As New List(Of String)()
            For Each area In mergedAreas
                ' Example: region starting at column D (4), area [2,3] gives absolute columns 5 to
                ' 6, producing "E3:F12" with the rows above.
                Dim absStartCol As Integer = absColBase + area(0) - 1 ' 人类索引→绝对列
                Dim absEndCol As Integer = absColBase + area(1) - 1
                ' These two clamps keep areas inside the region. An index of 0 or one beyond
                ' totalCols is cut back to the region's edge.
                If absStartCol < absColBase Then absStartCol = absColBase
                If absEndCol > absColBase + totalCols - 1 Then absEndCol = absColBase + totalCols - 1
                ' An area lying wholly outside the region ends up with start > end after clamping
                ' and is dropped.
                If absStartCol > absEndCol Then Continue For ' 跳过无效区域
                cellParts.Add(ColumnIndexToLetter(absStartCol) & humanStartRow & ":" & ColumnIndexToLetter(absEndCol) & humanEndRow)
            Next
            ' If every area was dropped, the result is an empty RangeCOM rather than a partial
            ' address.
            If cellParts.Count = 0 Then Return New RangeCOM(Nothing)

            ' 4. 拼接逗号分隔区域字符串，Union获取多区域
            Dim rngString As String = String.Join(",", cellParts.ToArray())

            Dim targetWorksheet As Object = GetWorksheet()
            If targetWorksheet Is Nothing Then Return New RangeCOM(Nothing)

            ' Long address strings are built area by area instead of being passed to one Range
            ' call. Short ones use a single Range call on the comma-joined string.
            If rngString.Length > 250 Then
                ' 逗号串过长（>250字符），逐个Range().Union()拼接（约需40个area才触发，极少见）
                Dim excelApp As Object = targetWorksheet.Application
                Dim finalRange As Object = Nothing
                For Each cellAddr In cellParts
                    Dim currentCell As Object = targetWorksheet.Range(cellAddr)
                    If finalRange Is Nothing Then
                        finalRange = currentCell
                    Else
                        ' Each Union yields a new COM object. The two inputs are released and the
                        ' new one becomes the accumulator, so only the final union remains held.
                        Dim newRange As Object = excelApp.Union(finalRange, currentCell)
                        ReleaseComObjectInternal(currentCell)
                        ReleaseComObjectInternal(finalRange)
                        finalRange = newRange
                    End If
                Next
                ' The worksheet is released, but the final range is not, because the returned
                ' RangeCOM takes it over.
                ReleaseComObjectInternal(targetWorksheet)
                Return New RangeCOM(finalRange)
            Else
                ' 正常情况：一次批量Range()
                Dim resultRange As Object = targetWorksheet.Range(rngString)
                ReleaseComObjectInternal(targetWorksheet)
                Return New RangeCOM(resultRange)
            End If

        Catch ex As System.Exception
            ' Any COM or conversion error is written to the console and turned into an empty
            ' RangeCOM.
            Console.WriteLine("[RangeCOM.GetColumns] 异常: " & ex.Message)
            Return New RangeCOM(Nothing)
        End Try
    End Function


    ' 确保当前 RangeCOM 持有有效的 Excel.Range
    ' 若 _range 为 Nothing 但有 _deferredRows（由 GetRows/GetColumn 填充），
    ' 自动调用 FromDataRange 物化 _range。
    Private Function EnsureRange() As Boolean
        ' Empty wb/sht routes to the reuse, deferred and active-sheet logic of the two-argument
        ' overload.
        Return EnsureRange("", "")
    End Function

    ''' <summary>
    ''' 带显式 wb/sht 的范围确保。
    ''' 当 wb 或 sht 非空时，强制从指定工作簿/工作表的数据区重新获取范围（不复用 _range）。
    ''' 当 wb/sht 为空时，使用原有的 _range / _deferredRows 物化逻辑。
    ''' </summary>
    Private Function EnsureRange(ByVal wb As String, ByVal sht As String) As Boolean
        ' 显式指定了 wb 或 sht → 从指定的工作簿/工作表获取范围
        If wb <> "" OrElse sht <> "" Then
            ' An explicit workbook or sheet always triggers a fresh scan of that sheet's data
            ' region, replacing any existing _range.
            Dim sourceRange = FromDataRange(1, 1, "excel", wb, sht, 0, 0)
            If sourceRange.IsEmptyRange() Then Return False
            ' The scanned range is moved into this instance, and the temporary wrapper's field is
            ' cleared so only this instance refers to it.
            _range = sourceRange.GetInternalRange() : sourceRange._range = Nothing
            Return True
        End If

        ' With no explicit target, an already materialized range is reused as is.
        If _range IsNot Nothing Then Return True
        ' 仅当 deferred_rows 有实质内容且记录了来源 wb/sht 时，才调度到 wb/sht 分支
        If _deferredRows IsNot Nothing AndAlso _deferredRows.Count > 0 AndAlso
           (_deferredWb <> "" OrElse _deferredSht <> "") Then
            ' This recursion enters the explicit branch above, because at least one of the two
            ' strings is non-empty, so it does not loop.
            Return EnsureRange(_deferredWb, _deferredSht)
        End If

        ' 活动表/工作簿：全量扫描数据区（发现真实行列范围）
        Dim sourceRange2 = FromDataRange(1, 1, "excel", "", "", 0, 0)
        If sourceRange2.IsEmptyRange() Then Return False
        _range = sourceRange2.GetInternalRange()
        sourceRange2._range = Nothing
        Return True
    End Function
    ''' <summary>
    ''' 确保当前 RangeCOM 持有有效的、非 Nothing 的 Excel.Range。
    ''' 若 _range 尚未物化，则先物化数据区，再按 _deferredRows 把各行区域 Union 成最终的 _range。
    ''' </summary>
    Private Function EnsureUsableRange() As Boolean
        ' This method differs from EnsureRange in that it applies the deferred row filter instead
        ' of returning the whole data region.
        If _range IsNot Nothing Then Return True
        ' No materialized range and no deferred rows means there is nothing to build from.
        If _deferredRows Is Nothing OrElse _deferredRows.Count = 0 Then Return False
        Try
            ' 第一步：物化 _range（通过 FromDataRange 获取列范围推断等）
            If Not EnsureRange(_deferredWb, _deferredSht) Then Return False
            ' 第二步：用 deferred_rows Union 所有行区域
            Dim sortedRows As New List(Of Integer)(_deferredRows)
            ' Sorting puts the row indices in ascending order before they are grouped into areas.
            sortedRows.Sort()
            ' After EnsureRange, GetRow and GetColumn describe the full data region. Deferred rows
            ' are 1-based positions within it.
            Dim humanStartRow As Integer = GetRow()
            Dim absColStart As Integer = GetColumn()
            Dim colLetterStart As String = ColumnIndexToLetter(absColStart)
            Dim colLetterEnd As String = ColumnIndexToLetter(absColStart + GetColumnCount() - 1)
            ' Example: region starting at row 2 spanning columns A to F, so an area [1,3] becomes
            ' "A2:F4" and [7,7] becomes "A8:F8".
            Dim mergedRowAreas As List(Of Integer()) = MergeContiguous(sortedRows)
            Dim cellAreas As New List(Of String)()
            For Each area In mergedRowAreas
                Dim absStartRow As Integer = humanStartRow + area(0) - 1
                Dim absEndRow As Integer = humanStartRow + area(1) - 1
                If absStartRow > absEndRow Then Continue For
                cellAreas.Add(colLetterStart & absStartRow & ":" & colLetterEnd & absEndRow)
            Next
            If cellAreas.Count = 0 Then Return False
            Dim targetWorksheet As Object = GetWorksheet()
            If targetWorksheet Is Nothing Then Return False
            Dim rngString As String = String.Join(",", cellAreas.ToArray())
            Dim unionRange As Object = Nothing
            ' The same 250-character cutoff as GetColumns chooses between one Range call and
            ' incremental Union.
            If rngString.Length > 250 Then
                Dim excelApp As Object = targetWorksheet.Application
                For Each cellAddr In cellAreas
                    Dim currentCell As Object = targetWorksheet.Range(cellAddr)
                    If unionRange Is Nothing Then
                        unionRange = currentCell
                    Else
                        Dim newRange As Object = excelApp.Union(unionRange, currentCell)
                        ReleaseComObjectInternal(currentCell)
                        ReleaseComObjectInternal(unionRange)
                        unionRange = newRange
                    End If
                Next
            Else
                unionRange = targetWorksheet.Range(rngString)
            End If
            ' The worksheet is released on both paths before the result is checked.
            ReleaseComObjectInternal(targetWorksheet)
            If unionRange Is Nothing Then Return False
            ' Deferred state is cleared once the union is stored, so later calls return early at
            ' the first check.
            _range = unionRange
            _deferredRows = Nothing
            _deferredCache = Nothing
            Return True
        Catch ex As System.Exception
            Console.WriteLine("[RangeCOM.EnsureUsableRange] 物化异常: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 解析 "锚点@方向[±偏移]" 格式（如 "A@down"、"3@右+1"），
    ''' 在锚点所在列/行中按方向查找端点单元格（数据区内的 1-based 行列号）。
    ''' </summary>
    Private Function FindDirectionalEndpoint(ByVal spec As String, ByVal wb As String, ByVal sht As String, ByRef outRow As Integer, ByRef outCol As Integer) As Boolean
        ' Outputs start at -1 so every False return leaves them invalid.
        outRow = -1
        outCol = -1
        Try
            Dim atPos As Integer = spec.IndexOf("@"c)
            ' Requires at least one character before "@" and at least one after it, e.g. "@down"
            ' and "A@" are rejected.
            If atPos <= 0 OrElse Not (atPos < spec.Length - 1) Then Return False
            Dim anchorSpec As String = spec.Substring(0, atPos).Trim()
            Dim direction As String = spec.Substring(atPos + 1).Trim().ToLowerInvariant()

            ' 末尾的 +n / -n 偏移
            Dim offset As Integer = 0
            ' A trailing signed integer is split off as the offset. Example: "down+1" gives offset
            ' 1 and direction "down".
            Dim offsetMatch As Match = Regex.Match(direction, "([+-]\d+)$")
            If offsetMatch.Success Then
                Integer.TryParse(offsetMatch.Groups(1).Value, offset)
                direction = direction.Substring(0, offsetMatch.Index).Trim()
            End If

            ' 方向归一化
            Dim dirKey As String = Nothing
            ' English, xl-prefixed and single Chinese character forms map to one of four keys. Any
            ' other direction text returns False before the worksheet is touched.
            Select Case direction
                Case "xldown", "down", "下"
                    dirKey = "xldown"
                Case "xlup", "up", "上"
                    dirKey = "xlup"
                Case "xlright", "right", "右"
                    dirKey = "xlright"
                Case "xlleft", "left", "左"
                    dirKey = "xlleft"
                Case Else
                    Return False
            End Select

            ' The range is materialized only after the spec has parsed, so malformed specs never
            ' scan the sheet.
            If Not EnsureRange(wb, sht) Then Return False

            ' 解析锚点：单元格地址 / "行,列" / 行号 / 列引用
            Dim targetRow As Integer = -1
            Dim targetCol As Integer = -1
            ' The first branch handles a cell address like "C5": letters give the column index and
            ' digits give the row. A digit run too long for CInt throws and is caught below,
            ' returning False.
            Dim cellMatch As Match = Regex.Match(anchorSpec, "^([A-Za-z]{1,3})(\d+)$")
            If cellMatch.Success Then
                targetCol = ColumnLetterToIndex(cellMatch.Groups(1).Value.ToUpper())
                targetRow = CInt(cellMatch.Groups(2).Value)
                If targetRow < 1 Then targetRow = -1
            ElseIf anchorSpec.Contains(",") Then
                ' In "row,column" form, the first part made only of digits, '-' and ':' becomes
                ' the row spec and the first other part becomes the column spec. Further parts of
                ' either kind are ignored.
                Dim parts As String() = anchorSpec.Split(","c)
                Dim rowPart As String = ""
                Dim colPart As String = ""
                For Each part As String In parts
                    Dim trimmedPart As String = part.Trim()
                    If Regex.IsMatch(trimmedPart, "^[-\d:]+$") Then
                        If rowPart = "" Then rowPart = trimmedPart
                    Else
                        If colPart = "" Then colPart = trimmedPart
                    End If
                Next
                If rowPart <> "" Then
                    ' Only the first index from the parsed row list is used as the anchor row.
                    Dim rowList As List(Of Integer) = ParseRowIndexList(rowPart, GetRowCount())
                    If rowList.Count > 0 Then targetRow = rowList(0)
                End If
                If colPart <> "" Then targetCol = ResolveColumnSpec(colPart)
            ElseIf Regex.IsMatch(anchorSpec, "^[-\d:]+$") Then
                Dim rowList As List(Of Integer) = ParseRowIndexList(anchorSpec, GetRowCount())
                If rowList.Count > 0 Then targetRow = rowList(0)
            Else
                ' Anything else is treated as a column description: letter, number or header name.
                targetCol = ResolveColumnSpec(anchorSpec)
            End If

            Dim found As Boolean = False
            ' Vertical directions need only the anchor column and horizontal ones only the anchor
            ' row. The other coordinate is ignored.
            If dirKey = "xldown" OrElse dirKey = "xlup" Then
                ' 纵向：在目标列中查找
                If targetCol < 1 Then Return False
                ' The column is read from this instance's materialized region, not from wb/sht
                ' again.
                Dim colRange As RangeCOM = GetColumns(targetCol, "", "")
                If colRange Is Nothing OrElse colRange.IsEmptyRange() Then Return False
                ' GetValue2 may give a scalar for one cell, or a 1-D or 2-D array. Each shape is
                ' handled separately below.
                Dim colValues As Object = colRange.GetValue2(Nothing, False)
                If colValues Is Nothing Then Return False
                Dim colArray As Array = TryCast(colValues, Array)
                ' A scalar means a single-cell column, so its only position is row 1.
                If colArray Is Nothing Then
                    If IsRangeValueNotEmpty(colValues) Then
                        outRow = 1
                        outCol = targetCol
                        found = True
                    Else
                        Return False
                    End If
                ElseIf colArray.Rank = 1 Then
                    Dim lower As Integer = colArray.GetLowerBound(0)
                    Dim length As Integer = colArray.GetLength(0)
                    ' "xldown" scans from the bottom for the last non-empty cell, and "xlup" scans
                    ' from the top for the first. Example: values [x, "", y, " "] give row 3 for
                    ' down (the blank-only string counts as empty) and row 1 for up.
                    If dirKey = "xldown" Then
                        For idx As Integer = length - 1 To 0 Step -1
                            If IsRangeValueNotEmpty(colArray.GetValue(lower + idx)) Then
                                ' The row is the 1-based position within the column, independent
                                ' of the array's lower bound.
                                outRow = idx + 1
                                outCol = targetCol
                                found = True
                                Exit For
                            End If
                        Next
                    Else
                        For idx As Integer = 0 To length - 1
                            If IsRangeValueNotEmpty(colArray.GetValue(lower + idx)) Then
                                outRow = idx + 1
                                outCol = targetCol
                                found = True
                                Exit For
                            End If
                        Next
                    End If
                ElseIf colArray.Rank = 2 Then
                    ' For a 2-D array only its first column is examined.
                    Dim lowerRow As Integer = colArray.GetLowerBound(0)
                    Dim lowerCol As Integer = colArray.GetLowerBound(1)
                    Dim rowLength As Integer = colArray.GetLength(0)
                    If dirKey = "xldown" Then
                        For idx As Integer = rowLength - 1 To 0 Step -1
                            If IsRangeValueNotEmpty(colArray.GetValue(lowerRow + idx, lowerCol)) Then
                                outRow = idx + 1
                                outCol = targetCol
                                found = True
                                Exit For
                            End If
                        Next
                    Else
                        For idx As Integer = 0 To rowLength - 1
                            If IsRangeValueNotEmpty(colArray.GetValue(lowerRow + idx, lowerCol)) Then
                                outRow = idx + 1
                                outCol = targetCol
                                found = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                ' 横向：在目标行中查找
                If targetRow < 1 Then Return False
                ' The horizontal case mirrors the vertical one, reading the anchor row through
                ' GetRows.
                Dim rowRange As RangeCOM = GetRows(targetRow, "", "")
                If rowRange Is Nothing OrElse rowRange.IsEmptyRange() Then Return False
                Dim rowValues As Object = rowRange.GetValue2(Nothing, False)
                If rowValues Is Nothing Then Return False
                Dim rowArray As Array = TryCast(rowValues, Array)
                If rowArray Is Nothing Then
                    If IsRangeValueNotEmpty(rowValues) Then
                        outRow = targetRow
                        outCol = 1
                        found = True
                    Else
                        Return False
                    End If
                ElseIf rowArray.Rank = 1 Then
                    Dim lower As Integer = rowArray.GetLowerBound(0)
                    Dim length As Integer = rowArray.GetLength(0)
                    ' "xlright" finds the last non-empty cell scanning from the right, and
                    ' "xlleft" finds the first from the left.
                    If dirKey = "xlright" Then
                        For idx As Integer = length - 1 To 0 Step -1
                            If IsRangeValueNotEmpty(rowArray.GetValue(lower + idx)) Then
                                outRow = targetRow
                                outCol = idx + 1
                                found = True
                                Exit For
                            End If
                        Next
                    Else
                        For idx As Integer = 0 To length - 1
                            If IsRangeValueNotEmpty(rowArray.GetValue(lower + idx)) Then
                                outRow = targetRow
                                outCol = idx + 1
                                found = True
                                Exit For
                            End If
                        Next
                    End If
                ElseIf rowArray.Rank = 2 Then
                    Dim lowerRow As Integer = rowArray.GetLowerBound(0)
                    Dim lowerCol As Integer = rowArray.GetLowerBound(1)
                    ' For a 2-D row result, the scan runs across dimension 1 of its first row.
                    Dim colLength As Integer = rowArray.GetLength(1)
                    If dirKey = "xlright" Then
                        For idx As Integer = colLength - 1 To 0 Step -1
                            If IsRangeValueNotEmpty(rowArray.GetValue(lowerRow, lowerCol + idx)) Then
                                outRow = targetRow
                                outCol = idx + 1
                                found = True
                                Exit For
                            End If
                        Next
                    Else
                        For idx As Integer = 0 To colLength - 1
                            If IsRangeValueNotEmpty(rowArray.GetValue(lowerRow, lowerCol + idx)) Then
                                outRow = targetRow
                                outCol = idx + 1
                                found = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            ' A line with no non-empty cell fails, leaving both outputs at -1.
            If Not found Then Return False

            ' 应用偏移
            If offset <> 0 Then
                ' The offset shifts only along the search axis. Example: "A@down+1" with the last
                ' value at row 7 yields row 8. The shifted value is not clamped here.
                If dirKey = "xldown" OrElse dirKey = "xlup" Then
                    outRow += offset
                Else
                    outCol += offset
                End If
            End If
            Return True
        Catch ex As System.Exception
            ' Exceptions from COM reads or parsing are logged and reported as a failed lookup.
            Console.WriteLine(String.Format("[FindDirectionalEndpoint] 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 将列描述（字母/字母区间/列号/表头名称）解析为首个列索引，失败返回 -1
    ''' </summary>
    Private Function ResolveColumnSpec(ByVal colSpec As String) As Integer
        Dim trimmedSpec As String = colSpec.Trim()
        ' A single letter or a letter range such as "B:D" resolves to its first column, e.g. "B:D"
        ' gives 2.
        Dim letterMatch As Match = Regex.Match(trimmedSpec, "^([A-Za-z]{1,3})(?::[A-Za-z]{1,3})?$")
        If letterMatch.Success Then Return ColumnLetterToIndex(letterMatch.Groups(1).Value.ToUpper())
        ' All other forms, such as numbers or header names, go through ResolveColumns, and its
        ' first hit is used, or -1 when none.
        Dim cols As List(Of Integer) = ResolveColumns(colSpec, False)
        If cols.Count = 0 Then Return -1
        Return cols(0)
    End Function

    ''' <summary>
    ''' 单元格值是否非空（Nothing、DBNull、空白字符串视为空）
    ''' </summary>
    Private Function IsRangeValueNotEmpty(ByVal val As Object) As Boolean
        ' Only Nothing, DBNull and whitespace-only strings count as empty. Numbers, including 0,
        ' and other values count as content.
        If val Is Nothing Then Return False
        If IsDBNull(val) Then Return False
        Dim text As String = TryCast(val, String)
        If text IsNot Nothing AndAlso text.Trim() = "" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' 通用取区域入口：支持 "锚点@方向" 端点定位、查系模式、扩展判断与表头包含
    ''' </summary>
    Public Function PickRange(Optional ByVal spec As Object = Nothing, Optional ByVal arg As Object = Nothing, Optional ByVal wb As String = "", Optional ByVal sht As String = "", Optional ByVal includeHeader As Boolean = False, Optional ByVal returnFirst As Boolean = False, Optional ByVal expandJudge As Object = Nothing, Optional ByVal expandMode As String = "same", Optional ByVal returnMode As String = "", Optional ByVal refresh As Object = Nothing) As RangeCOM Implements IRangeCOM.PickRange
        ' The refresh decision is made once, before any branching on spec.
        Dim doRefresh As Boolean = ResolveRefreshIntent(refresh)
        Dim specText As String = If(TypeOf spec Is String, CStr(spec).Trim(), "")

        ' 活动表刷新数据区
        If doRefresh AndAlso wb = "" AndAlso sht = "" AndAlso Not specText.Contains("!") Then
            ' A refresh re-scans the active sheet's data region, but only when no workbook, sheet
            ' or "!" sheet prefix is given, and it replaces _range.
            Dim refreshed As RangeCOM = FromDataRange(1, 1, "excel", "", "", 0, 0)
            ' An empty active region ends the call immediately rather than picking from a stale
            ' range.
            If refreshed.IsEmptyRange() Then
                Console.WriteLine(String.Format("[PickRange] 数据区刷新失败(活动表数据区为空)，spec='{0}' 返回空", specText))
                Return New RangeCOM(Nothing)
            End If
            Dim refreshedRange As Object = refreshed.GetInternalRange()
            refreshed._range = Nothing
            _range = refreshedRange
        End If

        ' "锚点@方向" 端点定位（查系模式除外）
        If TypeOf spec Is String AndAlso CStr(spec).Contains("@") AndAlso Not CStr(spec).TrimStart().StartsWith("查") Then
            ' Specs beginning with "查" keep their "@" for the query modes and skip this lookup.
            Dim endRow As Integer = -1
            Dim endCol As Integer = -1
            ' A successful lookup returns that single cell. On failure, the same spec falls
            ' through to PickRangeCore.
            If FindDirectionalEndpoint(CStr(spec), wb, sht, endRow, endCol) Then Return GetCell(endRow, endCol)
        End If

        ' returnFirst and returnMode are folded into one numeric code shared by the core pick and
        ' the expansion.
        Dim returnModeCode As Integer = Global.VelreDex.ArrayCOM.ArrayCOM.NormalizeReturnMode(returnFirst, returnMode)
        ' With an expansion judge, the header is left out of the core pick and added back after
        ' expansion.
        Dim effectiveIncludeHeader As Boolean = If(expandJudge IsNot Nothing, False, includeHeader)
        If expandJudge IsNot Nothing AndAlso TypeOf spec Is String Then
            Dim lowerSpec As String = CStr(spec).Trim().ToLower()
            ' Query specs containing "@" or starting with "查行" cannot be combined with expansion,
            ' so the judge is dropped and the caller's header flag is restored.
            If lowerSpec.StartsWith("查") AndAlso (lowerSpec.Contains("@") OrElse lowerSpec.StartsWith("查行")) Then
                Console.WriteLine(String.Format("[PickRange] 查系模式({0})与 expandJudge 互斥，expandJudge 被忽略", If(lowerSpec.Contains("@"), "单格@", "查行")))
                expandJudge = Nothing
                effectiveIncludeHeader = includeHeader
            End If
        End If

        Dim result As RangeCOM = PickRangeCore(spec, arg, wb, sht, effectiveIncludeHeader, returnModeCode)
        If expandJudge IsNot Nothing AndAlso result IsNot Nothing AndAlso Not result.IsEmptyRange() Then
            ' Expansion runs only on a non-empty core result. The header is applied to the
            ' expanded range afterwards.
            result = ExpandPickRangeResult(result, expandJudge, expandMode, returnModeCode)
            If includeHeader AndAlso result IsNot Nothing AndAlso Not result.IsEmptyRange() Then result = ApplyIncludeHeaderIfNeeded(result, True)
        End If
        Return result
    End Function

    ''' <summary>
    ''' 解析 refresh 参数：未传或无法转换时使用 _autoProbeBind
    ''' </summary>
    Private Function ResolveRefreshIntent(ByVal refresh As Object) As Boolean
        ' Nothing and Missing, which is what an omitted COM argument arrives as, fall back to
        ' _autoProbeBind.
        If refresh Is Nothing Then Return _autoProbeBind
        If TypeOf refresh Is System.Reflection.Missing Then Return _autoProbeBind
        Try
            ' Example: "True" or 1 gives True and 0 gives False. Text that CBool cannot convert,
            ' such as "yes", throws and falls back to _autoProbeBind.
            Return CBool(refresh)
        Catch ex As System.Exception
            Return _autoProbeBind
        End Try
    End Function

End Class
End Namespace
