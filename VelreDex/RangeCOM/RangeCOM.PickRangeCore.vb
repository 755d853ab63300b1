' Turns a loosely typed selection spec into a RangeCOM by trying interpretations in a fixed order,
' where the first that matches wins: an empty spec, an integer index, fixed keywords, keywords
' recognised by ArrayCOM.NormalizeAreaKeyword (row and column words, the 查 regex search, and
' numeric-offset words), cross-sheet or anchor specs, and finally address-like patterns. Most
' branches first call EnsureRange(wb, sht) and then work on this instance's current range through
' GetRows, GetColumns and GetCell. Failure paths return New RangeCOM(Nothing) rather than Nothing.
' Large non-contiguous row results go through CreateDeferredRangeCOM instead of touching Excel
' directly.
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM



    ''' <summary>
    ''' 抽选单元格区域（最新版，表自动解析）
    ''' </summary>
    ''' <param name="spec">抽选 spec（字符串、索引/字母、或含工作簿名的 "表名!地址"）</param>
    ''' <param name="arg">附加参数（额外的索引值、查的 value、Range 等）</param>
    ''' <param name="wb">工作簿名（作为前置回退，可空）</param>
    ''' <param name="sht">工作表名（作为前置回退，可空）</param>
    ''' <param name="includeHeader">是否包含首行</param>
    ''' <param name="rMode">正则匹配模式：1=匹配任何位置，2=匹配整格</param>
    Private Function PickRangeCore(spec As Object, arg As Object, wb As String, sht As String, includeHeader As Boolean, rMode As Integer) As RangeCOM
        ' The whole body sits in one Try, so any exception, such as an OverflowException from CInt
        ' on a large Long spec, ends in the empty RangeCOM returned by the Catch below.
        Try

            ' 1. 处理空或简单关键字
            If spec Is Nothing OrElse (TypeOf spec Is String AndAlso CStr(spec).Trim() = "") Then
                ' A blank spec with no workbook or sheet reuses the current range as is, while a
                ' blank spec that names a workbook or sheet builds a fresh range through
                ' FromDataRange instead.
                If wb = "" AndAlso sht = "" Then
                    If Not EnsureRange() Then Return New RangeCOM(Nothing)
                    Return Me
                Else
                    Dim flatRng = FromDataRange(1, 1, "excel", wb, sht, 0, 0)
                    If flatRng.IsEmptyRange() Then Return New RangeCOM(Nothing)
                    Return flatRng
                End If
            End If

            ' 2. 处理数字（单列）
            If TypeOf spec Is Integer OrElse TypeOf spec Is Long OrElse TypeOf spec Is Short Then

                ' Integer, Long and Short specs all arrive here, and a Long outside the Integer
                ' range throws and is caught by the outer handler.
                Dim colIdx As Integer = CInt(spec)
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)
                Dim rng2 As RangeCOM
                ' When arg is given, the number and arg address one cell through GetCell, and
                ' without arg the number is passed to GetRows.
                If arg IsNot Nothing Then
                    rng2 = GetCell(colIdx, arg)
                Else
                    rng2 = GetRows(colIdx, "", "")
                End If
                Return ApplyIncludeHeaderIfNeeded(rng2, includeHeader)
            End If

            ' Any other non-string spec, such as a Double or a COM object, is rejected here.
            If Not TypeOf spec Is String Then Return New RangeCOM(Nothing)

            Dim s As String = CStr(spec).Trim()
            If s = "" Then
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)
                Return Me
            End If

            Dim lower As String = s.ToLower()
            Dim num As Integer = 0

            ' 3. 处理区域关键字（带数字偏移）
            If lower = "first" OrElse lower = "首格" OrElse lower = "firstcell" Then
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)
                Return GetFirstCell()
            End If

            If lower = "last" OrElse lower = "尾格" OrElse lower = "lastcell" Then
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)
                Return GetLastCell()
            End If

            If lower = "active" OrElse lower = "活动" OrElse lower = "当前" Then
                ' Unlike the other keywords, 'active' skips EnsureRange and ignores wb and sht
                ' entirely.
                Return GetActiveCell("excel")
            End If

            If lower = "header" OrElse lower = "标题" Then
                ' The header keyword always returns row 1, so includeHeader has nothing to add and
                ' is only warned about.
                If includeHeader Then
                    Console.WriteLine("[PickRange] 警告：关键字 'header' 已隐含标题处理，includeHeader 被忽略")
                End If
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)
                Return GetRows(1, "", "")
            End If

            If lower = "body" OrElse lower = "数据体" Then
                If includeHeader Then
                    Console.WriteLine("[PickRange] 警告：关键字 'body' 已隐含排除标题，includeHeader 被忽略")
                End If
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)
                ' Body is rows 2 through the last: with 10 rows this asks GetRows for "2:10", and
                ' a range with one row or none has no body, so it returns empty.
                Dim totalRows2 As Integer = GetRowCount()
                If totalRows2 <= 1 Then Return New RangeCOM(Nothing)
                Return GetRows("2:" & CStr(totalRows2), "", "")
            End If

            If lower = "selection" OrElse lower = "选择" Then
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)
                Return ResolveSelectionToRange()
            End If

            If lower = "所有" OrElse lower = "all" Then
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)
                Return Me
            End If

            ' 策略：先用 ArrayCOM.NormalizeAreaKeyword 统一关键字识别，覆盖中英文/罗马数字/别名。
            Dim baseKey As String = Global.VelreDex.ArrayCOM.ArrayCOM.NormalizeAreaKeyword(lower)
            ' A non-empty normalised key is required to enter sections 4 and 5; otherwise the spec
            ' falls through to cross-sheet, anchor and address parsing in steps 6 and 7.
            If baseKey <> "" Then
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)

                ' 4. 处理行列关键字（行1, 列A, 查找）
                If lower.StartsWith("行") OrElse lower.StartsWith("row") Then
                    ' "行" is one character and "row" is three, so "row5" or "行5" both give rowSpec
                    ' "5"; "row" alone leaves it empty so arg can supply the rows.
                    Dim rowSpec As String = If(lower.StartsWith("行"), lower.Substring(1), lower.Substring(3)).Trim()
                    ' 支持附加参数：行号为空时取 arg
                    If String.IsNullOrEmpty(rowSpec) AndAlso arg IsNot Nothing Then
                        rowSpec = CStr(arg).Trim()
                    End If
                    If String.IsNullOrEmpty(rowSpec) Then Return New RangeCOM(Nothing)
                    ' Row selections go through ApplyIncludeHeaderIfNeeded, but the column branch
                    ' below returns GetColumns directly without it.
                    Return ApplyIncludeHeaderIfNeeded(GetRows(rowSpec, "", ""), includeHeader)
                End If

                If lower.StartsWith("列") OrElse lower.StartsWith("col") Then
                    Dim colSpec As String = If(lower.StartsWith("列"), lower.Substring(1), lower.Substring(3)).Trim()
                    ' 支持附加参数：列号为空时取 arg
                    If String.IsNullOrEmpty(colSpec) AndAlso arg IsNot Nothing Then
                        colSpec = CStr(arg).Trim()
                    End If
                    If String.IsNullOrEmpty(colSpec) Then Return New RangeCOM(Nothing)
                    Return GetColumns(colSpec, "", "")
                End If

                ' The search needs both a parseable compact spec and arg, which is used as a
                ' case-insensitive regex pattern; a missing arg or an invalid pattern gives an
                ' empty range.
                If lower.StartsWith("查") AndAlso lower.Length > 1 Then
                    ' 紧凑语法：查A~H3、查行2~4、查所有$3、查单格行$2列B
                    Dim ssi As SearchSpecInfo = ParseSearchSpec(lower)
                    If ssi Is Nothing Then Return New RangeCOM(Nothing)
                    If arg Is Nothing Then Return New RangeCOM(Nothing)
                    Dim pattern As String = CStr(arg)
                    Dim reCustom As Regex = Nothing
                    Try
                        reCustom = New Regex(pattern, RegexOptions.IgnoreCase)
                    Catch ex As Exception
                        Console.WriteLine($"[PickRange] 查 正则表达式无效: '{pattern}' - {ex.Message}")
                        Return New RangeCOM(Nothing)
                    End Try
                    Dim hitIdx As List(Of Integer) = Nothing
                    Dim hitAnchor As List(Of Integer) = Nothing
                    If ssi.IsRowSearch Then
                        ' 查行模式：轴=行，扫描整行
                        Dim rowList2 As List(Of Integer) = ParseRowIndexList(ssi.AxisSpec, GetRowCount())
                        If rowList2.Count = 0 Then Return New RangeCOM(Nothing)
                        If Not ScanSearchByRows(reCustom, rowList2, rMode, hitIdx, hitAnchor) Then Return New RangeCOM(Nothing)
                    Else
                        ' 查列模式：轴=列，扫描整列
                        Dim headerCacheQ As Dictionary(Of String, Integer) = Nothing
                        ' The header cache is loaded only when the axis spec needs header lookup,
                        ' so purely positional column specs skip reading the header row.
                        If NeedsHeaderLookup(ssi.AxisSpec) Then
                            headerCacheQ = LoadHeaderCache()
                        End If
                        Dim colList2 As List(Of Integer) = ResolveColumnsCore(ssi.AxisSpec, GetColumnCount(), headerCacheQ)
                        If colList2 Is Nothing OrElse colList2.Count = 0 Then Return New RangeCOM(Nothing)
                        ' The scan fills hitIdx and hitAnchor through its parameters and returns
                        ' False when it cannot produce hits, which ends the search with an empty
                        ' range.
                        If Not ScanSearchByColumns(reCustom, colList2, rMode, hitIdx, hitAnchor) Then Return New RangeCOM(Nothing)
                    End If

                    ' 单格模式（锚点!）：在命中上应用偏移得到目标格，取首个有效格
                    If ssi.SingleMode Then
                        ' Single mode needs the range bounds up front so each shifted target can
                        ' be checked before GetCell is called.
                        Dim ncS As Integer = GetColumnCount()
                        Dim nrS As Integer = GetRowCount()
                        '---- 全部命中 + 偏移 + 越界 + GetCell，candidates累积 ----
                        Dim candidates As New List(Of Object)()
                        For c As Integer = 0 To hitIdx.Count - 1
                            Dim tr As Integer, tc As Integer
                            ' The two lists swap roles by axis: in a row search hitIdx holds
                            ' columns and hitAnchor holds rows, and in a column search the
                            ' reverse. For example, a column search hit at row 5 in column 2 with
                            ' WholeShift 0, DR 0 and DC 1 targets cell (5,3).
                            If ssi.IsRowSearch Then
                                tc = hitIdx(c) + ssi.WholeShift + ssi.SingleDC
                                tr = hitAnchor(c) + ssi.SingleDR
                            Else
                                tr = hitIdx(c) + ssi.WholeShift + ssi.SingleDR
                                tc = hitAnchor(c) + ssi.SingleDC
                            End If
                            ' Targets outside rows 1..nrS or columns 1..ncS are logged and
                            ' skipped, so the next hit is tried instead of failing the whole
                            ' search.
                            If tr < 1 OrElse tr > nrS OrElse tc < 1 OrElse tc > ncS Then
                                Console.WriteLine("[查单格诊断] (" & tr & "," & tc & ")越界(行1~" & nrS & ",列1~" & ncS & ")，丢弃")
                                Continue For
                            End If

                            '---- GetCell，候选取cell ----
                            Dim cel = GetCell(tr, tc)
                            If cel Is Nothing OrElse cel.IsEmptyRange() Then
                                Console.WriteLine("[查单格诊断] GetCell(" & tr & "," & tc & ") 返回空（出口在 GetCell 内部，看 [RangeCOM.GetCell] 日志）")
                                Continue For
                            End If
                            candidates.Add(cel.GetInternalRange())
                            ' The loop stops at the first cell that resolves, so the result is the
                            ' earliest hit whose shifted target is valid and non-empty.
                            If candidates.Count >= 1 Then Exit For
                        Next
                        '---- 只有全部失败，才输出统一错误摘要 ----
                        If candidates.Count = 0 Then
                            Console.WriteLine("[查单格诊断] 命中" & hitIdx.Count & "个但取格全失败")
                            Console.WriteLine("[查单格诊断] hitIdx(0)=" & hitIdx(0) & " hitAnchor(0)=" & hitAnchor(0) & " WholeShift=" & ssi.WholeShift & " DR=" & ssi.SingleDR & " DC=" & ssi.SingleDC)
                            Return New RangeCOM(Nothing)
                        End If
                        Console.WriteLine("[查单格诊断] 单格模式取首命中格（命中共" & hitIdx.Count & "个）")
                        ' The returned RangeCOM wraps the raw range taken from GetInternalRange,
                        ' not the candidate wrapper itself.
                        Return New RangeCOM(candidates(0))
                    End If

                    ' 非单格（扩展）模式：命中索引集在调用侧偏移（不限边界，由GetCell/GetColumns/GetRows兜底）
                    ' 扩展模式不使用 hitAnchor，anchor已在ScanSearch内部
                    Dim resultDimLen As Integer = If(ssi.IsRowSearch, GetColumnCount(), GetRowCount())
                    If ssi.WholeShift <> 0 Then
                        hitIdx = ShiftHitIndices(hitIdx, ssi.WholeShift, resultDimLen)
                        ' If shifting leaves no indices, the result is empty rather than the
                        ' unshifted hits.
                        If hitIdx.Count = 0 Then Return New RangeCOM(Nothing)
                    End If

                    If ssi.IsRowSearch Then
                        ' **查行: 扩展模式 → 整列命中值串(天然含首行,includeHeader不加)**
                        If includeHeader Then
                            Console.WriteLine("[PickRange] 查行模式忽略 includeHeader（整列天然含首行）")
                        End If
                        Dim rowIdxs As New List(Of String)()
                        For Each rv As Integer In hitIdx
                            rowIdxs.Add(CStr(rv))
                        Next
                        ' In row search the hit indices are column numbers, so hits [2,5] become
                        ' GetColumns("2,5") and return whole columns.
                        Return GetColumns(String.Join(",", rowIdxs.ToArray()), "", "")
                    End If

                    ' **延迟求值**: 结果行数超阈值时，返回「镜像」不立即操作底层 Excel
                    If hitIdx.Count > MIRROR_DEFER_THRESHOLD OrElse hitIdx.Count > 22 Then
                        Console.WriteLine($"[PickRange] 查 匹配 {hitIdx.Count} 行(预估地址超限或超镜像阈值)，转延迟求值")
                        Return CreateDeferredRangeCOM(hitIdx, wb, sht)
                    End If

                    ' 命中行列索引联动取行（逐行组合，而非所有列）
                    Dim rowSpecs As New List(Of String)()
                    For Each col As Integer In hitIdx
                        rowSpecs.Add(CStr(col))
                    Next
                    ' In column search the hits are row numbers, so hits [3,7,9] become
                    ' GetRows("3,7,9").
                    Dim rJoin As RangeCOM = GetRows(String.Join(",", rowSpecs.ToArray()), "", "")
                    Return ApplyIncludeHeaderIfNeeded(rJoin, includeHeader)
                End If

                ' 5. 处理数字偏移（首行, 尾行, 首列, 尾列 等）
                Dim baseWord As String = ""
                ' Trailing digits are peeled off from the right, so "前10" gives baseWord "10",
                ' keyWord "前" and num 10.
                Dim i As Integer = lower.Length - 1
                While i >= 0 AndAlso Char.IsDigit(lower(i))
                    baseWord = lower(i) & baseWord
                    i -= 1
                End While

                Dim keyWord As String = lower
                If baseWord <> "" Then
                    keyWord = lower.Substring(0, lower.Length - baseWord.Length)
                    num = CInt(baseWord)
                ElseIf arg IsNot Nothing AndAlso Integer.TryParse(CStr(arg), num) Then
                    ' 使用 arg 作为偏移（已取最大0）
                    num = Math.Max(num, 0)
                End If

                ' Firstrow returns row 1 without ApplyIncludeHeaderIfNeeded, while lastrow passes
                ' includeHeader through.
                If keyWord = "首行" OrElse keyWord = "firstrow" Then Return GetRows(1, "", "")
                If keyWord = "尾行" OrElse keyWord = "lastrow" Then Return ApplyIncludeHeaderIfNeeded(GetRows(GetRowCount(), "", ""), includeHeader)
                If keyWord = "前" OrElse keyWord = "head" Then
                    ' A zero count defaults to 5, so a bare "head" selects "1:5".
                    If num <= 0 Then num = 5
                    Return GetRows("1:" & num, "", "")
                End If
                If keyWord = "后" OrElse keyWord = "tail" Then
                    If num <= 0 Then num = 5
                    Dim total As Integer = GetRowCount()
                    ' Math.Max keeps the start at row 1 when the count exceeds the total: with 100
                    ' rows and num 5 this is "96:100", and with 3 rows it is "1:3".
                    Return ApplyIncludeHeaderIfNeeded(GetRows(Math.Max(total - num + 1, 1) & ":" & total, "", ""), includeHeader)
                End If
                If keyWord = "隔" OrElse keyWord = "stride" Then
                    ' A zero or negative stride would make the Step loop below invalid, so it
                    ' returns empty instead.
                    If num <= 0 Then Return New RangeCOM(Nothing)
                    Dim totalRows As Integer = GetRowCount()
                    ' The VB "/" operator yields a Double here, so the ceiling is exact: 100 rows
                    ' with stride 3 gives 34 rows, namely 1, 4, …, 100.
                    Dim estimatedRows As Integer = CInt(Math.Ceiling(totalRows / num))

                    ' **延迟求值**: 不连续行超30时，返回「镜像」
                    If estimatedRows > MIRROR_DEFER_THRESHOLD Then
                        Console.WriteLine($"[PickRange] 隔{num} 生成 {estimatedRows} 个不连续行，超阈值30，返回镜像（延迟求值）")
                        Dim strideHits As New List(Of Integer)()
                        ' The deferred list holds the same 1-based row numbers that the direct
                        ' path below would join into a GetRows spec.
                        For r As Integer = 1 To totalRows Step num
                            strideHits.Add(r)
                        Next
                        Return CreateDeferredRangeCOM(strideHits, wb, sht)
                    End If

                    Dim rowList As New List(Of String)()
                    For r As Integer = 1 To totalRows Step num
                        rowList.Add(CStr(r))
                    Next
                    Return ApplyIncludeHeaderIfNeeded(GetRows(String.Join(",", rowList.ToArray()), "", ""), includeHeader)
                End If

                ' None of the column keywords apply includeHeader, since they select whole
                ' columns.
                If keyWord = "首列" OrElse keyWord = "firstcol" Then Return GetColumns(1, "", "")
                If keyWord = "尾列" OrElse keyWord = "lastcol" Then Return GetColumns(GetColumnCount(), "", "")
                If keyWord = "前列" OrElse keyWord = "headcol" Then
                    If num <= 0 Then num = 5
                    Return GetColumns("1:" & num, "", "")
                End If
                If keyWord = "后列" OrElse keyWord = "tailcol" Then
                    If num <= 0 Then num = 5
                    Dim totalCols As Integer = GetColumnCount()
                    Return GetColumns(Math.Max(totalCols - num + 1, 1) & ":" & totalCols, "", "")
                End If

                If keyWord = "首格" OrElse keyWord = "firstcell" Then Return GetFirstCell()
                If keyWord = "尾格" OrElse keyWord = "lastcell" Then Return GetLastCell()
                If keyWord = "选择行" OrElse keyWord = "selrow" Then
                    ' Selected rows honour includeHeader, while the selected-column variant below
                    ' does not.
                    Return ApplyIncludeHeaderIfNeeded(ResolveSelectionRowsToRange(), includeHeader)
                End If
                If keyWord = "选择列" OrElse keyWord = "selcol" Then Return ResolveSelectionColsToRange()

                ' A recognised key that matches no branch here returns empty and does not fall
                ' through to the address parsing in step 7.
                Return New RangeCOM(Nothing)
            End If

            ' 6. 处理跨表与锚点（交给辅助方法进行智能解析）
            Dim xRng As RangeCOM
            ' TryCrossSheetFlexPick signals "not handled" with Nothing, but a spec containing "!"
            ' that it could not resolve is treated as a failure rather than retried as a local
            ' address.
            Dim crossResult As RangeCOM = TryCrossSheetFlexPick(s, arg, includeHeader, rMode)
            If crossResult IsNot Nothing Then
                Return crossResult
            ElseIf s.Contains("!") Then
                Console.WriteLine($"[PickRange] 跨表 spec 解析失败，返回空: {s}")
                Return New RangeCOM(Nothing)
            Else
                Dim baseR As RangeCOM = Nothing
                Dim baseArgs As Object = arg
                ' baseR starts as Nothing and is only non-Nothing afterwards if
                ' ResolveAnchorToRange sets it, and baseArgs starts as arg.
                ResolveAnchorToRange(s, baseR, baseArgs)
                If baseR IsNot Nothing AndAlso Not baseR.IsEmptyRange() AndAlso baseArgs IsNot Nothing Then
                    ' When the anchor resolves and arguments remain, those arguments select
                    ' columns inside the anchor range.
                    Return baseR.GetColumns(baseArgs, "", "")
                Else
                    ' Otherwise the anchor result, even if empty, is kept as the fallback that the
                    ' final line returns.
                    xRng = baseR
                End If

            End If

            ' 7. 处理其他所有情况（交给辅助方法进行智能解析）
            If xRng Is Nothing OrElse xRng.IsEmptyRange() Then
                ' Step 7 runs only when no usable anchor range was found, and from here on the
                ' current range must be ready.
                If Not EnsureRange(wb, sht) Then Return New RangeCOM(Nothing)

                ' **智能地址解析**：单格地址先交给 Excel 解释
                If Regex.IsMatch(s, "^[A-Za-z]+\d+$") Then
                    Try
                        Dim result = _range.Range(s)
                        If result IsNot Nothing Then Return New RangeCOM(result)
                    Catch
                    End Try
                End If

                ' 支持无断行的行范围如 "2:4"（无空格）→ 按行解析
                If Regex.IsMatch(s, "^-?\d+:-?\d+$") Then
                    Return ApplyIncludeHeaderIfNeeded(GetRows(s, "", ""), includeHeader)
                End If
                If Regex.IsMatch(s, "^[A-Za-z]+:[A-Za-z]+$") Then
                    Return GetColumns(s, "", "")
                End If
                ' Two-corner addresses such as "A1:C5" are also handed to Excel, and errors are
                ' swallowed.
                If Regex.IsMatch(s, "^[A-Za-z]+\d+:[A-Za-z]+\d+$") Then
                    Try
                        Dim rangeResult = _range.Range(s)
                        If rangeResult IsNot Nothing Then Return New RangeCOM(rangeResult)
                    Catch
                    End Try
                End If

                ' **支持逗号分隔的列表**，如 "2,3,5,4:5,C"
                If s.Contains(",") Then
                    Dim items = s.Split(","c)
                    Dim rowSpecs As New List(Of String)()
                    Dim colSpecs As New List(Of String)()
                    ' Items count as rows only until the first item that is not made of digits,
                    ' '-' and ':', so "2,C,5" gives rows [2] and columns [C,5].
                    Dim parsingRows As Boolean = True  ' **开头的纯数字被认为是行**

                    For Each item In items
                        Dim trimmedItem = item.Trim()
                        ' 纯数字或数字范围（无字母）视为行，遇到字母则转为列
                        If parsingRows AndAlso Regex.IsMatch(trimmedItem, "^[-\d:]+$") Then
                            rowSpecs.Add(trimmedItem)
                        Else
                            parsingRows = False
                            colSpecs.Add(trimmedItem)
                        End If
                    Next

                    ' 若只有行，返回所有匹配行（无论是单个数字6还是范围2:4）
                    If colSpecs.Count = 0 Then
                        ' With no column items the whole original string goes to GetRows, and with
                        ' no leading row items the whole string goes to GetColumns below.
                        Return ApplyIncludeHeaderIfNeeded(GetRows(s, "", ""), includeHeader)
                    End If
                    ' 若既有行又有列，使用链式调用：先选行，再选列
                    If rowSpecs.Count > 0 Then
                        Dim rowsStr = String.Join(",", rowSpecs.ToArray())
                        Dim colsStr = String.Join(",", colSpecs.ToArray())
                        ' Rows are selected first and columns are then taken from that result, so
                        ' "2,3,C" returns column C restricted to rows 2 and 3.
                        Dim rowResult = GetRows(rowsStr, "", "")
                        If rowResult.IsEmptyRange() Then Return New RangeCOM(Nothing)
                        Dim colResult = rowResult.GetColumns(colsStr, "", "")
                        Return ApplyIncludeHeaderIfNeeded(colResult, includeHeader)
                    End If
                    Return GetColumns(s, "", "")
                End If

                Dim singleNum As Integer
                ' Only a lone integer reaches here, because comma lists were handled above, and it
                ' is treated as a row number.
                If Int32.TryParse(s, singleNum) Then Return ApplyIncludeHeaderIfNeeded(GetRows(s, "", ""), includeHeader)
                If Regex.IsMatch(s, "^[A-Za-z]+$") Then Return GetColumns(s, "", "")
                ' Column letters with negative row numbers are split apart: "A-1" gives rows "-1"
                ' and columns "A", and "A-2:C-1" gives rows "-2:-1" and columns "A:C".
                Dim shortNegativeRowMatch = Regex.Match(s, "^([A-Za-z]+)(-\d+)$")
                Dim longNegativeRowMatch = Regex.Match(s, "^([A-Za-z]+)(-\d+):([A-Za-z]+)(-\d+)$")
                If shortNegativeRowMatch.Success OrElse longNegativeRowMatch.Success Then
                    Try
                        Dim rowSpecPart As String
                        Dim colSpecPart As String
                        If shortNegativeRowMatch.Success Then
                            rowSpecPart = shortNegativeRowMatch.Groups(2).Value  ' 完整的 "-1"
                            colSpecPart = shortNegativeRowMatch.Groups(1).Value
                        Else
                            rowSpecPart = longNegativeRowMatch.Groups(2).Value & ":" & longNegativeRowMatch.Groups(4).Value  ' "-2:-1"
                            colSpecPart = longNegativeRowMatch.Groups(1).Value & ":" & longNegativeRowMatch.Groups(3).Value
                        End If
                        ' As with comma lists, rows are picked before columns, and an empty row
                        ' result or any exception moves on to the next attempt.
                        Dim rowRng = GetRows(rowSpecPart, "", "")
                        If rowRng IsNot Nothing AndAlso Not rowRng.IsEmptyRange() Then
                            Dim colRng = rowRng.GetColumns(colSpecPart, "", "")
                            Return ApplyIncludeHeaderIfNeeded(colRng, includeHeader)
                        End If
                    Catch
                    End Try
                End If

                ' Any remaining all-ASCII spec gets one more chance as an Excel address before the
                ' column fallback.
                If Regex.IsMatch(s, "^[\x00-\x7F]+$") Then
                    Try
                        Dim result = _range.Range(s)
                        If result IsNot Nothing Then Return New RangeCOM(result)
                    Catch
                    End Try
                End If

                Try
                    ' Text that matched nothing else, including non-ASCII text, is offered to
                    ' GetColumns as a last resort, and only a non-empty result is returned.
                    Dim colResult = GetColumns(s, "", "")
                    If colResult IsNot Nothing AndAlso Not colResult.IsEmptyRange() Then Return colResult
                Catch
                End Try
            End If
            ' If everything failed, the anchor result from step 6 is returned when it exists, even
            ' if empty, and otherwise a new empty RangeCOM is returned.
            Return If(xRng, New RangeCOM(Nothing))
        Catch ex As Exception
            ' Exceptions are logged with their message only and turned into an empty range, so
            ' callers see failure as emptiness.
            Console.WriteLine("[RangeCOM.PickRange] 异常: " & ex.Message)
            Return New RangeCOM(Nothing)
        End Try
    End Function


End Class
End Namespace
