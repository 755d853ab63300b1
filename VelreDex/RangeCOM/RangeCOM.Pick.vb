' Reads values from a worksheet range and returns them as a scalar or as a two-dimensional Object
' array whose bounds start at 1. Pick sorts spec in a fixed order: an "@" cell coordinate, an
' empty spec, an integer row, a fixed keyword, a comma list of rows and columns, then area
' keywords (row list, stride, selected rows, selected columns, regex search), and finally
' PickRange. Most branches first call EnsureRange to bind this instance's range to wb and sht.
' They then cache GetRow and GetRowCount so that row indices inside the range can be turned into
' Excel row numbers. Header rows and the extra index column are added by copying into a newly
' built array, and most failure paths return Nothing.
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports VelreDex.ArrayCOM
Imports VelreDex.ExcelCallbackCOM
Imports VelreDex.ExcelSheetCOM

Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM


#Region "Pick 统一智能取值"

    ''' <summary>
    ''' 统一智能取值方法：按 spec 含义与 arg 自动路由到单元格、关键字区域、行号列表、隔行、选择行/列、查找或 PickRange。
    ''' </summary>
    ''' <param name="spec">行列区域规格。可为 Integer/Long/Short 行号，或 String（单元格坐标、关键字、行号列表、后缀、查找规格等）。</param>
    ''' <param name="arg">位置参数。字符串时承载列名/行号/查找正则；数值时作为隔行步长等。</param>
    ''' <param name="wb">工作簿路径。为空时使用活动工作簿。</param>
    ''' <param name="sht">工作表名。为空时使用活动工作表。</param>
    ''' <param name="includeHeader">是否在结果首行插入工作表标题行。</param>
    ''' <param name="addRowIndex">是否在最后一列（行模式查找时为最后一行）追加 Excel 行号或列号。</param>
    ''' <param name="returnFirst">只返回首行。</param>
    ''' <param name="expandJudge">跨行的向量条件，传给行列表扩展与区域选取。</param>
    ''' <param name="expandMode">条件求值模式，默认 "same"。</param>
    ''' <param name="returnMode">"first"=首行 / "last"=尾行 / ""=全部。</param>
    ''' <param name="refresh">刷新标志。为真且 wb、sht 为空时刷新当前选区。</param>
    Public Function Pick(Optional ByVal spec As Object = Nothing,
                         Optional ByVal arg As Object = Nothing,
                         Optional ByVal wb As String = "",
                         Optional ByVal sht As String = "",
                         Optional ByVal includeHeader As Boolean = False,
                         Optional ByVal addRowIndex As Boolean = False,
                         Optional ByVal returnFirst As Boolean = False,
                         Optional ByVal expandJudge As Object = Nothing,
                         Optional ByVal expandMode As String = "same",
                         Optional ByVal returnMode As String = "",
                         Optional ByVal refresh As Object = Nothing) As Object Implements IRangeCOM.Pick

        ' Refresh intent is resolved once here, but only the case where both wb and sht are empty
        ' acts on it.
        Dim resolvedRefresh = ResolveRefreshIntent(refresh)

        ' 0. 需要刷新且未指定工作簿/工作表：刷新当前选区
        If resolvedRefresh AndAlso wb = "" AndAlso sht = "" Then
            ' Reads the current Excel data range through a temporary instance and hands its
            ' underlying range to this instance. Clearing refreshed._range means the temporary no
            ' longer refers to that range, so every later step in this call works on this
            ' instance's _range.
            Dim refreshed = FromDataRange(1, 1, "excel", "", "", 0, 0)
            ' If the refreshed range is empty, the call ends before _range is replaced, so the
            ' previous range stays bound.
            If refreshed.IsEmptyRange Then Return Nothing
            Dim refreshedRange = refreshed.GetInternalRange()
            refreshed._range = Nothing
            _range = refreshedRange
        End If
        ' returnFirst + returnMode 归一化
        Dim normalizedReturnMode = ArrayCOM.ArrayCOM.NormalizeReturnMode(returnFirst, returnMode)

        ' 1. 含 @ 字符串 spec（非查找）→ 单元格绝对坐标，直接 GetCell
        If TypeOf spec Is String AndAlso CStr(spec).Contains("@") AndAlso Not CStr(spec).TrimStart.StartsWith("查") Then
            Dim targetRow As Integer = -1, targetCol As Integer = -1
            ' FindDirectionalEndpoint returns the coordinate through targetRow and targetCol,
            ' which are passed ByRef. If it fails or the cell is empty, nothing is returned here
            ' and control falls through to the later branches, so an "@" spec can still reach
            ' PickRange. Specs starting with "查" are excluded because search specs use "@" for
            ' their single-cell mode.
            If FindDirectionalEndpoint(CStr(spec), wb, sht, targetRow, targetCol) Then
                Dim cellResult = GetCell(targetRow, targetCol)
                If cellResult IsNot Nothing AndAlso Not cellResult.IsEmptyRange() Then
                    ' Returns the raw cell value; addRowIndex, includeHeader and returnMode play
                    ' no part in this path.
                    Return cellResult.GetValue2(Nothing, False)
                End If
            End If
        End If

        ' 2. spec 为 null 或空字符串
        If spec Is Nothing OrElse (TypeOf spec Is String AndAlso CStr(spec).Trim = "") Then
            ' With no spec, the whole bound range is read. Binding has to succeed first, or there
            ' is nothing to read.
            If Not EnsureRange(wb, sht) Then
                Return Nothing
            End If
            ' addRowIndex is forwarded, so GetValue2 decides how the index is appended for the
            ' full range.
            Return GetValue2(Nothing, addRowIndex)
        End If

        ' 3. spec 为整数（Integer / Long / Short）
        If TypeOf spec Is Integer OrElse TypeOf spec Is Long OrElse TypeOf spec Is Short Then
            ' arg 为非空字符串时先尝试行列交叉取值
            If arg IsNot Nothing AndAlso TypeOf arg Is String AndAlso
               CStr(arg).Trim <> "" Then
                ' An integer spec with a non-blank string arg is treated as row intersected with
                ' column. For example, spec 3 with a column name in arg asks for row 3 of that
                ' column. The row number is passed in string form, just as the comma-list path
                ' below passes its row tokens.
                If Not EnsureRange(wb, sht) Then Return Nothing
                Dim pickRow = GetRow()
                Dim totalRows = GetRowCount()
                Dim dcResult = PickIntersectionByArray(CStr(spec), CStr(arg), includeHeader, addRowIndex, normalizedReturnMode, expandJudge, expandMode, pickRow, totalRows)
                ' If the intersection gives Nothing, the same spec and arg fall back to PickRange
                ' instead of failing.
                If dcResult IsNot Nothing Then
                    Return dcResult
                End If
            End If
            ' PickRange receives the raw returnFirst and returnMode, not the normalized mode used
            ' by the intersection call above.
            Dim intResult = PickRange(spec, arg, wb, sht, includeHeader, returnFirst, expandJudge, expandMode, returnMode, False)
            If intResult Is Nothing OrElse intResult.IsEmptyRange() Then Return Nothing
            Return intResult.GetValue2(Nothing, addRowIndex)
        End If

        ' === 非整数 spec 的关键字/后缀处理 ===
        If Not TypeOf spec Is String Then
            ' Any spec that is not a string and not Integer, Long or Short (for example a Double)
            ' is rejected here.
            Return Nothing
        End If
        ' specLower is used for all keyword and prefix matching. specStr keeps the original case
        ' for the comma-list split, and PickRange is still handed the untrimmed original spec.
        Dim specStr = CType(spec, String).Trim()
        Dim specLower = specStr.ToLower()

        ' 关键字大小写无关匹配
        Select Case specLower
            ' These fixed keywords are all resolved by PickRange. For header and body words the
            ' warning is only printed, and includeHeader is still passed on unchanged.
            Case "header", "标题", "body", "数据体", "active", "活动", "当前", "selection", "选择", "first", "首格", "firstcell", "last", "尾格", "lastcell"
                If (specLower = "header" OrElse specLower = "标题" OrElse specLower = "body" OrElse specLower = "数据体") AndAlso includeHeader Then
                    Console.WriteLine($"[Pick] 警告：关键字 '{specLower}' 已隐含标题处理，includeHeader 被忽略")
                End If
                Dim kwResult = PickRange(spec, arg, wb, sht, includeHeader, returnFirst, expandJudge, expandMode, returnMode, False)
                If kwResult Is Nothing OrElse kwResult.IsEmptyRange() Then Return Nothing
                Return kwResult.GetValue2(Nothing, addRowIndex)
        End Select

        ' 3.5 区域关键字：行/隔/选择行/选择列/查
        Dim areaKw = ArrayCOM.ArrayCOM.NormalizeAreaKeyword(specLower)
        ' An empty normalized keyword means spec is not one of the area keywords handled further
        ' down.
        If areaKw = "" Then
            ' 不是区域关键字：检查"逗号列表"
            ' 逗号前段为行号/行区间（数字、- 或 :），其后为列规格（如 "1,列信息"）→ 行列交叉取值
            If specStr.Contains(",") Then
                ' Leading tokens made only of digits, "-" or ":" become row tokens. The first
                ' token that does not match switches to column mode, and every token after it
                ' counts as a column, even a numeric one. For example, "1,3:5,名称,2" gives rows
                ' "1,3:5" and columns "名称,2".
                Dim tokens = specStr.Split(","c)
                Dim rowTokens As New List(Of String)
                Dim colTokens As New List(Of String)
                Dim seenCol = False
                For Each tk As String In tokens
                    Dim tv = tk.Trim()
                    If Not seenCol AndAlso Regex.IsMatch(tv, "^[-\d:]+$") Then
                        rowTokens.Add(tv)
                    Else
                        seenCol = True
                        colTokens.Add(tv)
                    End If
                Next
                ' Both lists must be non-empty. A purely numeric list such as "1,2,3" has no
                ' column tokens, so it skips the intersection and goes to PickRange.
                If colTokens.Count > 0 AndAlso rowTokens.Count > 0 Then
                    Dim rowSpecStr = String.Join(",", rowTokens.ToArray())
                    Dim colSpecStr = String.Join(",", colTokens.ToArray())
                    If Not EnsureRange(wb, sht) Then Return Nothing
                    Dim pickRow = GetRow()
                    Dim totalRows = GetRowCount()
                    ' If the intersection yields Nothing, control continues to the generic
                    ' PickRange call below instead of returning.
                    Dim dcResult = PickIntersectionByArray(rowSpecStr, colSpecStr, includeHeader, addRowIndex, normalizedReturnMode, expandJudge, expandMode, pickRow, totalRows)
                    If dcResult IsNot Nothing Then
                        Return dcResult
                    End If
                End If
            End If
            ' This catches every non-keyword string, including comma lists that could not be split
            ' or whose intersection was empty.
            Dim result = PickRange(spec, arg, wb, sht, includeHeader, returnFirst, expandJudge, expandMode, returnMode, Nothing)
            If result Is Nothing OrElse result.IsEmptyRange() Then Return Nothing
            Return result.GetValue2(Nothing, addRowIndex)
        End If
        ' EnsureRange 在需要区域行/列数或稳定正文索引时再执行
        If Not EnsureRange(wb, sht) Then Return Nothing

        ' 缓存行列标识，避免反复调用
        Dim pickRowX = GetRow()
        ' Row indices used below are 1-based within the range, and pickRowX is the sheet row of
        ' the range's first row. So the Excel row is pickRowX + index - 1. For example, a range
        ' starting at sheet row 5 with index 3 gives row 7.
        Dim totalRowsX = GetRowCount()

        ' 行/row 前缀：按行号列表读取（行号写在前缀后或放在 arg 中）
        If specLower.StartsWith("行") OrElse specLower.StartsWith("row") Then
            ' Strips the "行" or "row" prefix from the lowercased spec. If nothing follows the
            ' prefix, arg supplies the row list, so "行" with arg "2,4" reads the same rows as
            ' "行2,4".
            Dim rowSpecText = If(specLower.StartsWith("行"), specLower.Substring(1), specLower.Substring(3)).Trim()
            If String.IsNullOrEmpty(rowSpecText) AndAlso arg IsNot Nothing Then rowSpecText = CStr(arg).Trim()
            If String.IsNullOrEmpty(rowSpecText) Then Return Nothing
            ' The range's row count is passed in along with the text; an empty parse ends the call
            ' with Nothing.
            Dim rowList = ParseRowIndexList(rowSpecText, totalRowsX)
            If rowList.Count = 0 Then Return Nothing
            ' The list may be replaced according to expandJudge and the normalized return mode.
            ' The final list length decides how many body rows are written.
            rowList = ExpandRowListIfNeeded(rowList, expandJudge, expandMode, normalizedReturnMode)
            Dim rowStartCol = 0
            ' rowStartCol is filled ByRef with the number of columns in the returned block. That
            ' count sizes the result and bounds the copy loops.
            Dim rowArr = ReadRowsByIndex(rowList, rowStartCol)
            If rowArr Is Nothing Then Return Nothing
            Dim rowLowerBound0 = rowArr.GetLowerBound(0)
            Dim rowLowerBound1 = rowArr.GetLowerBound(1)
            Dim rowBodyCount = rowList.Count
            ' The smallest picked index decides whether a header is needed. If row 1 is among the
            ' picks, the header is already in the body. For example, rows {3,1} give a minimum of
            ' 1, so no header is inserted.
            Dim rowFirst = rowList(0)
            For ri As Integer = 1 To rowList.Count - 1
                If rowList(ri) < rowFirst Then rowFirst = rowList(ri)
            Next
            Dim rowHasHeader = includeHeader AndAlso rowFirst > 1
            Dim rowHeaderCount = If(rowHasHeader, 1, 0)
            Dim rowFinalCol = If(addRowIndex, rowStartCol + 1, rowStartCol)
            ' The result is 1-based in both dimensions and has one optional header row on top.
            ' When addRowIndex is set, one extra column on the right holds the row numbers.
            Dim rowResult = Array.CreateInstance(GetType(Object), {rowBodyCount + rowHeaderCount, rowFinalCol}, {1, 1})
            If rowHasHeader Then
                ' The header comes from the first row of the bound range. Only as many cells as
                ' both widths share are copied, so a narrower header leaves the trailing cells as
                ' Nothing.
                Dim hr = GetRows(1, "", "")
                Dim hv = hr.GetValue2(Nothing, False)
                If TypeOf hv Is System.Array Then
                    Dim hArr = DirectCast(hv, System.Array)
                    Dim hl1 = hArr.GetLowerBound(1)
                    For ci As Integer = 0 To Math.Min(rowStartCol, hArr.GetLength(1)) - 1
                        rowResult.SetValue(hArr.GetValue(hArr.GetLowerBound(0), hl1 + ci), 1, ci + 1)
                    Next
                End If
            End If
            For ri As Integer = 0 To rowBodyCount - 1
                For ci As Integer = 0 To rowStartCol - 1
                    ' Source positions are offset by arr's own lower bounds, so a 0-based or
                    ' 1-based block copies the same way.
                    rowResult.SetValue(rowArr.GetValue(rowLowerBound0 + ri, rowLowerBound1 + ci), ri + 1 + rowHeaderCount, ci + 1)
                Next
            Next
            If addRowIndex Then
                For ri As Integer = 0 To rowBodyCount - 1
                    ' Writes the Excel row number for each body row. With pickRowX = 5 and an
                    ' index of 3, the value 7 goes into the last column.
                    rowResult.SetValue(pickRowX + rowList(ri) - 1, ri + 1 + rowHeaderCount, rowFinalCol)
                Next
            End If
            Return rowResult
        End If

        ' Peels trailing digits off the spec. For example, "隔3" gives numStr "3" and kw "隔", so a
        ' step written in the spec takes priority over arg.
        Dim numStr = ""
        Dim i = specLower.Length - 1
        While i >= 0 AndAlso Char.IsDigit(specLower(i))
            numStr = specLower(i) & numStr
            i -= 1
        End While
        Dim kw = specLower
        ' 数字后缀或数值 arg
        Dim num As Integer = 0
        If numStr <> "" Then
            kw = specLower.Substring(0, specLower.Length - numStr.Length)
            num = CInt(numStr)
        ElseIf arg IsNot Nothing AndAlso Integer.TryParse(CStr(arg), num) Then
            num = Math.Max(num, 0)
        End If

        ' 隔：数字后缀或 arg 即步长（必须大于 0）
        If kw = "隔" OrElse kw = "stride" Then
            ' A step of zero or less cannot advance the loop, so it returns Nothing.
            If num <= 0 Then Return Nothing
            ' 从第一行开始按步长取行
            Dim strideRows As New List(Of Integer)
            ' Starts at the first row and steps through the range. For example, 10 rows with a
            ' step of 3 give rows 1, 4, 7 and 10.
            For r As Integer = 1 To totalRowsX Step num
                strideRows.Add(r)
            Next
            If strideRows.Count = 0 Then Return Nothing
            ' 按 expandJudge 条件扩展行列表
            strideRows = ExpandRowListIfNeeded(strideRows, expandJudge, expandMode, normalizedReturnMode)
            Dim strideStartCol = 0
            Dim strideArr = ReadRowsByIndex(strideRows, strideStartCol)
            If strideArr Is Nothing Then Return Nothing
            Dim sLowerBound0 = strideArr.GetLowerBound(0)
            Dim sLowerBound1 = strideArr.GetLowerBound(1)
            Dim sRowCount = strideRows.Count
            Dim sFinalCol = If(addRowIndex, strideStartCol + 1, strideStartCol)
            ' Unlike the row-list branch, this branch never inserts a header row, so includeHeader
            ' has no effect here.
            Dim sResult = Array.CreateInstance(GetType(Object), {sRowCount, sFinalCol}, {1, 1})
            For ri As Integer = 0 To sRowCount - 1
                For ci As Integer = 0 To strideStartCol - 1
                    sResult.SetValue(strideArr.GetValue(sLowerBound0 + ri, sLowerBound1 + ci), ri + 1, ci + 1)
                Next
            Next
            If addRowIndex Then
                For ri As Integer = 0 To sRowCount - 1
                    ' The index column holds Excel rows: pickRowX + index - 1.
                    sResult.SetValue(pickRowX + strideRows(ri) - 1, ri + 1, sFinalCol)
                Next
            End If
            Return sResult
        End If

        ' 选择行
        If kw = "选择行" OrElse kw = "selrow" Then
            ' The selected rows are used as 1-based indices within the range, as the Excel row
            ' calculation further down shows.
            Dim rowIndices = ResolveSelectionRowIndices()
            If rowIndices Is Nothing OrElse rowIndices.Count = 0 Then Return Nothing
            Dim selColCount = 0
            Dim arr = ReadRowsByIndex(rowIndices, selColCount)
            If arr Is Nothing Then Return Nothing
            Dim lowerBound0 = arr.GetLowerBound(0)
            Dim lowerBound1 = arr.GetLowerBound(1)
            Dim dataColCount = selColCount
            Dim bodyCount = rowIndices.Count

            ' 首个选择行不是第 1 行时才插入标题行
            Dim hasHeader = includeHeader AndAlso rowIndices(0) > 1
            Dim headerCount = If(hasHeader, 1, 0)
            Dim finalCol = If(addRowIndex, dataColCount + 1, dataColCount)
            Dim result = Array.CreateInstance(GetType(Object), {bodyCount + headerCount, finalCol}, {1, 1})

            If hasHeader Then
                Dim hr = GetRows(1, "", "")
                Dim hv = hr.GetValue2(Nothing, False)
                If TypeOf hv Is System.Array Then
                    Dim hArr = DirectCast(hv, System.Array)
                    Dim hl1 = hArr.GetLowerBound(1)
                    For ci As Integer = 0 To Math.Min(dataColCount, hArr.GetLength(1)) - 1
                        result.SetValue(hArr.GetValue(hArr.GetLowerBound(0), hl1 + ci), 1, ci + 1)
                    Next
                End If
            End If

            For ri As Integer = 0 To bodyCount - 1
                For ci As Integer = 0 To dataColCount - 1
                    result.SetValue(arr.GetValue(lowerBound0 + ri, lowerBound1 + ci), ri + 1 + headerCount, ci + 1)
                Next
            Next

            If addRowIndex Then
                For ri As Integer = 0 To bodyCount - 1
                    Dim excelRow = pickRowX + rowIndices(ri) - 1
                    result.SetValue(excelRow, ri + 1 + headerCount, finalCol)
                Next
            End If

            Return result
        End If

        ' 选择列
        If kw = "选择列" OrElse kw = "selcol" Then
            ' Each entry is an inclusive {start, end} column pair. A HashSet keeps only the first
            ' occurrence, so pairs {2,4} and {3,5} expand to 2, 3, 4, 5 in selection order.
            Dim colRanges = ResolveSelectionColRanges()
            If colRanges Is Nothing OrElse colRanges.Count = 0 Then Return Nothing
            ' 逐列展开并去重，保持选择顺序
            Dim seenCols As New HashSet(Of Integer)
            Dim colIndices As New List(Of Integer)
            For Each cr As Integer() In colRanges
                For c As Integer = cr(0) To cr(1)
                    If seenCols.Add(c) Then colIndices.Add(c)
                Next
            Next
            Dim colCount = colIndices.Count
            ' 拼为逗号列表，交给 GetColumns 一次取出
            Dim colSpecList As New List(Of String)
            For Each c As Integer In colIndices
                colSpecList.Add(CStr(c))
            Next
            ' All selected columns are fetched in one call by joining them into a list such as
            ' "2,3,4,5".
            Dim colResult = GetColumns(String.Join(",", colSpecList.ToArray()), "", "")
            If colResult.IsEmptyRange() Then Return Nothing
            Dim gv = colResult.GetValue2(Nothing, False)
            ' GetColumns 可能返回标量或二维数组
            Dim gArr As System.Array = TryCast(gv, System.Array)
            ' A single cell comes back as a scalar, and any result that is not two-dimensional
            ' ends the branch with Nothing.
            If gArr Is Nothing OrElse gArr.Rank <> 2 Then Return Nothing
            Dim gLowerBound0 = gArr.GetLowerBound(0)
            Dim gLowerBound1 = gArr.GetLowerBound(1)
            ' The row count is taken from the bound range's row count, not from the fetched
            ' array's length.
            Dim dataRowCount = totalRowsX
            Dim finalCol = If(addRowIndex, colCount + 1, colCount)
            Dim result = Array.CreateInstance(GetType(Object), {dataRowCount, finalCol}, {1, 1})
            For ri As Integer = 0 To dataRowCount - 1
                For ci As Integer = 0 To colCount - 1
                    result.SetValue(gArr.GetValue(gLowerBound0 + ri, gLowerBound1 + ci), ri + 1, ci + 1)
                Next
            Next
            If addRowIndex Then
                For ri As Integer = 0 To dataRowCount - 1
                    ' Every row of the range is emitted in order, so the index is simply pickRowX
                    ' + ri. No header row is added in this branch.
                    result.SetValue(pickRowX + ri, ri + 1, finalCol)
                Next
            End If
            Return result
        End If

        ' 查：第一步按正则扫描整行或整列，第二步对命中位置取值
        ' @ 单格模式：只取首个命中的单元格，与 expandJudge 互斥
        ' 非 @ 模式：行模式取命中列，列模式取命中行
        If specLower.StartsWith("查") AndAlso specLower.Length > 1 Then
            ' ParseSearchSpec decides the scan axis (IsRowSearch and AxisSpec), the single-cell
            ' mode and the offsets. arg is the regex, and it is compiled case-insensitively; an
            ' invalid pattern is logged and Nothing is returned.
            Dim sspec = ParseSearchSpec(specLower)
            If sspec Is Nothing Then Return Nothing
            If arg Is Nothing Then Return Nothing
            Dim searchArgStr = CStr(arg)
            Dim compiledRegex As System.Text.RegularExpressions.Regex = Nothing
            Try
                compiledRegex = New System.Text.RegularExpressions.Regex(searchArgStr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Catch ex As Exception
                Console.WriteLine($"[Pick] 查 正则表达式无效: '{searchArgStr}' - {ex.Message}")
                Return Nothing
            End Try

            ' 按 spec 的轴线扫描（整行或整列）
            Dim scanHits As List(Of Integer) = Nothing
            Dim scanPositions As List(Of Integer) = Nothing
            Dim scanOk As Boolean
            ' In row mode, scanHits receive column numbers and scanPositions receive the scanned
            ' row of each hit. Column mode swaps these roles, which is how the target cell is
            ' computed below.
            If sspec.IsRowSearch Then
                ' 行模式：扫描指定行，命中为列号
                Dim rowIdx As List(Of Integer) = Nothing
                ' If parsing the row list throws, the list becomes empty and the branch returns
                ' Nothing instead of passing the exception on.
                Try
                    rowIdx = ParseRowIndexList(sspec.AxisSpec, totalRowsX)
                Catch
                    rowIdx = New List(Of Integer)
                End Try
                If rowIdx.Count = 0 Then Return Nothing
                scanOk = ScanSearchByRows(compiledRegex, rowIdx, normalizedReturnMode, scanHits, scanPositions)
            Else
                ' 列模式：扫描指定列，命中为行号
                ' 仅当轴规格需要按列名查找时才加载标题缓存
                Dim hdrCache As Dictionary(Of String, Integer) = Nothing
                ' The header-name cache is loaded only when the axis spec refers to columns by
                ' name, so purely numeric specs skip it.
                If NeedsHeaderLookup(sspec.AxisSpec) Then hdrCache = LoadHeaderCache()
                Dim colIdx = ResolveColumnsCore(sspec.AxisSpec, GetColumnCount(), hdrCache)
                If colIdx Is Nothing OrElse colIdx.Count = 0 Then Return Nothing
                scanOk = ScanSearchByColumns(compiledRegex, colIdx, normalizedReturnMode, scanHits, scanPositions)
            End If
            If Not scanOk Then Return Nothing
            ' === @ 单格模式：只取首个命中，expandJudge 互斥 ===
            If sspec.SingleMode Then
                If includeHeader Then
                    Console.WriteLine("[Pick] 查单格模式(@)忽略 includeHeader")
                End If
                If expandJudge IsNot Nothing Then
                    Console.WriteLine("[Pick] 查单格模式(@)与 expandJudge 互斥，expandJudge 被忽略")
                End If

                Dim totalCols = GetColumnCount()
                Dim totalRowsK = totalRowsX
                Dim rowVal = GetColumn()
                Dim values As New List(Of Object)
                Dim rowNumbers As New List(Of Integer)
                For h = 0 To scanHits.Count - 1
                    Dim targetCol As Integer
                    Dim targetRow As Integer
                    If sspec.IsRowSearch Then
                        ' The target cell is the hit moved along the scan axis by WholeShift and
                        ' SingleDC (or SingleDR), with the other offset applied to the hit's
                        ' position. For example, in row mode a hit at column 4 of row 2 with
                        ' SingleDC 1 and no other offsets reads cell (2,5).
                        targetCol = scanHits(h) + sspec.WholeShift + sspec.SingleDC
                        targetRow = scanPositions(h) + sspec.SingleDR
                    Else
                        targetRow = scanHits(h) + sspec.WholeShift + sspec.SingleDR
                        targetCol = scanPositions(h) + sspec.SingleDC
                    End If
                    ' 单格取值：越界跳过，成功取值则收集并退出
                    If targetRow >= 1 AndAlso targetRow <= totalRowsK AndAlso
                       targetCol >= 1 AndAlso targetCol <= totalCols Then
                        Dim cellRange = GetCell(targetRow, targetCol)
                        If cellRange IsNot Nothing AndAlso Not cellRange.IsEmptyRange() Then
                            values.Add(cellRange.GetValue2(Nothing, False))
                            ' rowVal is the sheet column of the range's first column. In row mode
                            ' the recorded number is a sheet column; in column mode it is an Excel
                            ' row.
                            rowNumbers.Add(If(sspec.IsRowSearch, rowVal + targetCol - 1, pickRowX + targetRow - 1))
                            Console.WriteLine($"[Pick查@诊断] 首命中({targetRow},{targetCol})取值成功，剩余{scanHits.Count - 1}个命中按契约跳过")
                            Exit For
                        End If
                    End If
                Next
                If values.Count = 0 Then Return Nothing
                ' A first or last mode returns the bare value. addRowIndex returns a 1×2 array
                ' holding the value and its number. Otherwise a one-element zero-based array is
                ' returned.
                If normalizedReturnMode <> 0 Then
                    ' 指定首行/尾行时直接返回单值
                    Return values(0)
                ElseIf addRowIndex Then
                    Dim neArr = Array.CreateInstance(GetType(Object), {values.Count, 2}, {1, 1})
                    For ri = 0 To values.Count - 1
                        neArr.SetValue(values(ri), ri + 1, 1)
                        neArr.SetValue(rowNumbers(ri), ri + 1, 2)
                    Next
                    Return neArr
                End If
                Return values.ToArray()
            End If

            ' alignedLen is the length of the axis the hits lie on: column count for row search,
            ' row count for column search. ShiftHitIndices receives it together with the shift,
            ' and if no hits are left the result is Nothing.
            Dim alignedLen = If(sspec.IsRowSearch, GetColumnCount(), totalRowsX)
            If sspec.WholeShift <> 0 Then
                scanHits = ShiftHitIndices(scanHits, sspec.WholeShift, alignedLen)
                If scanHits.Count = 0 Then Return Nothing
            End If


            ' === 行模式：取所有命中列的整列 ===
            If sspec.IsRowSearch Then
                ' 行模式忽略 includeHeader（整列天然含首行）与 expandJudge
                If includeHeader Then
                    Console.WriteLine("[Pick] 查行模式忽略 includeHeader（整列天然含首行）")
                End If
                If expandJudge IsNot Nothing Then
                    Console.WriteLine("[Pick] 查行模式与 expandJudge 互斥，expandJudge 被忽略")
                End If
                Dim colSpecList As New List(Of String)
                For Each colNum As Integer In scanHits
                    colSpecList.Add(CStr(colNum))
                Next
                ' Every hit column is read as a whole column of the range in one GetColumns call.
                Dim colResult = GetColumns(String.Join(",", colSpecList.ToArray()), "", "")
                If colResult Is Nothing OrElse colResult.IsEmptyRange() Then Return Nothing
                Dim gv = colResult.GetValue2(Nothing, False)
                Dim gArr As System.Array = TryCast(gv, System.Array)
                If gArr Is Nothing Then Return Nothing
                Dim gLowerBound0 = gArr.GetLowerBound(0)
                Dim gLowerBound1 = gArr.GetLowerBound(1)
                Dim gRows = gArr.GetLength(0)  ' 取实际数据行数，非命中数
                Dim gColsCount = gArr.GetLength(1)
                ' With addRowIndex the extra data is an extra bottom row, not a column, because
                ' each result column corresponds to one hit.
                Dim rResult = Array.CreateInstance(GetType(Object), {gRows + If(addRowIndex, 1, 0), gColsCount}, {1, 1})
                For ri As Integer = 0 To gRows - 1
                    For ci As Integer = 0 To gColsCount - 1
                        rResult.SetValue(gArr.GetValue(gLowerBound0 + ri, gLowerBound1 + ci), ri + 1, ci + 1)
                    Next
                Next
                If addRowIndex Then
                    Dim startR = GetColumn()
                    For ci As Integer = 0 To gColsCount - 1
                        ' Stores sheet column numbers. For example, if the range starts in column
                        ' 3 and the hit is column 2, the stored number is 4.
                        rResult.SetValue(startR + scanHits(ci) - 1, gRows + 1, ci + 1)
                    Next
                End If
                Return rResult
            End If

            ' 列模式：按命中行读取整行
            scanHits = ExpandRowListIfNeeded(scanHits, expandJudge, expandMode, normalizedReturnMode)
            Dim inStartCol = 0
            Dim inArr = ReadRowsByIndex(scanHits, inStartCol)
            If inArr Is Nothing Then Return Nothing
            Dim inLowerBound0 = inArr.GetLowerBound(0)
            Dim inLowerBound1 = inArr.GetLowerBound(1)
            Dim inBodyCount = scanHits.Count
            ' As in the row-list branch, the smallest hit row decides whether the header must be
            ' added above the body.
            Dim inFirstHit = scanHits(0)
            For h = 1 To scanHits.Count - 1
                If scanHits(h) < inFirstHit Then inFirstHit = scanHits(h)
            Next
            Dim inHasHeader = includeHeader AndAlso inFirstHit > 1
            Dim inHeaderCount = If(inHasHeader, 1, 0)
            Dim inFinalCol = If(addRowIndex, inStartCol + 1, inStartCol)
            Dim inResult = Array.CreateInstance(GetType(Object), {inBodyCount + inHeaderCount, inFinalCol}, {1, 1})
            If inHasHeader Then
                Dim hr = GetRows(1, "", "")
                Dim hv = hr.GetValue2(Nothing, False)
                If TypeOf hv Is System.Array Then
                    Dim hArr = DirectCast(hv, System.Array)
                    Dim hl1 = hArr.GetLowerBound(1)
                    For ci As Integer = 0 To Math.Min(inStartCol, hArr.GetLength(1)) - 1
                        inResult.SetValue(hArr.GetValue(hArr.GetLowerBound(0), hl1 + ci), 1, ci + 1)
                    Next
                End If
            End If
            For ri As Integer = 0 To inBodyCount - 1
                For ci As Integer = 0 To inStartCol - 1
                    inResult.SetValue(inArr.GetValue(inLowerBound0 + ri, inLowerBound1 + ci), ri + 1 + inHeaderCount, ci + 1)
                Next
            Next
            If addRowIndex Then
                For ri As Integer = 0 To inBodyCount - 1
                    ' Excel row number for each hit row, computed relative to the range's first
                    ' sheet row.
                    inResult.SetValue(pickRowX + scanHits(ri) - 1, ri + 1 + inHeaderCount, inFinalCol)
                Next
            End If
            Return inResult
        End If

        ' 4. 其他字符串 spec 统一通过 PickRange，再按需裁剪、插入标题与行号
        Dim rngResult = PickRange(spec, arg, wb, sht, includeHeader, returnFirst, expandJudge, expandMode, returnMode, False)
        If rngResult Is Nothing OrElse rngResult.IsEmptyRange() Then Return Nothing
        Dim cleanResult = rngResult.GetValue2(Nothing, False)
        ' A scalar or Nothing is returned as it is, because header and index handling only apply
        ' to arrays.
        If cleanResult Is Nothing OrElse Not (TypeOf cleanResult Is System.Array) Then Return cleanResult
        ' 指定首行/尾行时，多行二维数组只保留该行
        If normalizedReturnMode = 1 OrElse normalizedReturnMode = 2 Then
            Dim ca = DirectCast(cleanResult, System.Array)
            If ca.Rank = 2 AndAlso ca.GetLength(0) > 1 Then
                Dim lb0 = ca.GetLowerBound(0), lb1 = ca.GetLowerBound(1)
                Dim rr = ca.GetLength(0), cc = ca.GetLength(1)
                Dim newArr = Array.CreateInstance(GetType(Object), {1, cc}, {1, 1})
                Dim idx As Integer
                If normalizedReturnMode = 1 Then
                    idx = lb0
                Else
                    idx = lb0 + rr - 1
                End If
                For ci As Integer = 0 To cc - 1
                    newArr.SetValue(ca.GetValue(idx, lb1 + ci), 1, ci + 1)
                Next
                cleanResult = newArr
            End If
        End If
        ' Without a header or an index column, the possibly trimmed values are returned directly.
        If Not includeHeader AndAlso Not addRowIndex Then Return cleanResult

        Dim finalArr = DirectCast(cleanResult, System.Array)
        ' Only two-dimensional arrays can take a header row or an index column.
        If finalArr.Rank <> 2 Then Return cleanResult
        Dim finalLowerBound0 = finalArr.GetLowerBound(0)
        Dim finalLowerBound1 = finalArr.GetLowerBound(1)
        Dim finalRowCount = finalArr.GetLength(0)
        Dim finalColCount = finalArr.GetLength(1)
        ' 结果区域的起始行
        Dim pickedRow As Integer = 0
        ' If GetRow fails, pickedRow stays 0, and because the comparison below then fails, no
        ' header is inserted.
        Try
            pickedRow = rngResult.GetRow()
        Catch
        End Try
        ' 结果区域不从首行开始时才插入标题行
        Dim hasFinalHeader = includeHeader AndAlso pickedRow > pickRowX
        ' A header is inserted only when the result starts below the bound range's first row. For
        ' example, with a range starting at row 5, a result starting at row 5 already contains the
        ' header, while one starting at row 8 gets it prepended.
        Dim finalHeaderRows = If(hasFinalHeader, 1, 0)
        Dim finalCols = If(addRowIndex, finalColCount + 1, finalColCount)
        Dim finalRows = finalRowCount + finalHeaderRows
        Dim finalResult = Array.CreateInstance(GetType(Object), {finalRows, finalCols}, {1, 1})

        ' 第 1 行：标题行
        If hasFinalHeader Then
            ' The header is taken from row 1 of this instance's range, not from the PickRange
            ' result.
            Dim headerRangeInner = GetRows(1, "", "")
            Dim hv = headerRangeInner.GetValue2(Nothing, False)
            If TypeOf hv Is System.Array Then
                Dim hArr = DirectCast(hv, System.Array)
                Dim hl1 = hArr.GetLowerBound(1)
                For c As Integer = 0 To Math.Min(finalColCount, hArr.GetLength(1)) - 1
                    finalResult.SetValue(hArr.GetValue(hArr.GetLowerBound(0), hl1 + c), 1, c + 1)
                Next
            End If
        End If

        ' 数据行
        For r As Integer = 0 To finalRowCount - 1
            For c As Integer = 0 To finalColCount - 1
                ' Data is shifted down by one row when a header was inserted, keeping the output
                ' 1-based.
                finalResult.SetValue(finalArr.GetValue(finalLowerBound0 + r, finalLowerBound1 + c), r + 1 + finalHeaderRows, c + 1)
            Next
        Next

        If addRowIndex Then
            ' 由结果区域生成对应的 Excel 行号
            Dim excelRowNumbers = rngResult.BuildExcelRowNumbers(finalRowCount)
            For r As Integer = 0 To finalRowCount - 1
                finalResult.SetValue(excelRowNumbers(r), r + 1 + finalHeaderRows, finalCols)
            Next
        End If
        Return finalResult
    End Function

#End Region

End Class

End Namespace
