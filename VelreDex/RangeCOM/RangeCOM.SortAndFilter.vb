' Sorts the wrapped worksheet range in place, and filters its rows into a new 1-based
' two-dimensional array. Filter reads the range value through GetValue and asks FilterRowsCore for
' the matching source-array row indices. FilterRowsCore gets its conditions from
' ParseFilterConditions, which turns a column spec, op and value (or a ListCOM of DictionaryCOM
' items) into FilterCondition objects. Each column spec is resolved through a header-name cache
' built from the array's first row. A row must pass every condition, and an optional max/min
' condition then keeps only the top N rows. MatchValue applies the same DataFrameCOM comparison to
' a single value, and GetName reads the range's name.
Imports System.Runtime.InteropServices

Namespace RangeCOM
    Partial Public Class RangeCOM
        Implements IRangeCOM

        ''' <summary>
        ''' 对当前区域数据排序
        ''' </summary>
        ''' <param name="key1">第1排序列，可传 RangeCOM 或区域可接受的排序键；为 Nothing 时用区域第1列</param>
        ''' <param name="order1">第1排序方式: 1=升序(默认), 2=降序</param>
        ''' <param name="key2">第2排序列，格式同key1；不需要时传Nothing</param>
        ''' <param name="order2">第2排序方式: 1=升序, 2=降序</param>
        ''' <param name="key3">第3排序列</param>
        ''' <param name="order3">第3排序方式: 1=升序, 2=降序</param>
        ''' <param name="header">标题参数(传给区域排序的 Header)，默认2</param>
        ''' <returns>自身引用(排序修改了源数据)</returns>
        Public Function Sort(Optional key1 As Object = Nothing, Optional order1 As Integer = 1, _
                             Optional key2 As Object = Nothing, Optional order2 As Integer = 1, _
                             Optional key3 As Object = Nothing, Optional order3 As Integer = 1, _
                             Optional header As Integer = 2) As RangeCOM Implements IRangeCOM.Sort
            ' When the range cannot be obtained, nothing is sorted and the caller still gets this
            ' instance back, so Sort can be chained in every case.
            If Not EnsureRange() Then Return Me
            Try
                Dim oKey1 As Object = key1
                ' A RangeCOM key is unwrapped to its internal COM range, because the range's Sort
                ' method cannot use the wrapper; keys of any other type are passed through
                ' unchanged.
                If oKey1 IsNot Nothing AndAlso TypeOf oKey1 Is RangeCOM Then oKey1 = DirectCast(oKey1, RangeCOM).GetInternalRange()
                Dim oKey2 As Object = key2
                If oKey2 IsNot Nothing AndAlso TypeOf oKey2 Is RangeCOM Then oKey2 = DirectCast(oKey2, RangeCOM).GetInternalRange()
                Dim oKey3 As Object = key3
                If oKey3 IsNot Nothing AndAlso TypeOf oKey3 Is RangeCOM Then oKey3 = DirectCast(oKey3, RangeCOM).GetInternalRange()
                ' With no first key, the sort uses the first column of this range. The Columns
                ' collection is released after Item(1) is taken, but the column object itself is
                ' kept as the key.
                If oKey1 Is Nothing Then
                    Dim cols = _range.Columns
                    If cols IsNot Nothing Then
                        oKey1 = cols.Item(1)
                        ReleaseComObjectInternal(cols)
                    End If
                End If
                ' Arguments follow the COM Range.Sort order: Key1, Order1, Key2, Type, Order2,
                ' Key3, Order3, Header, OrderCustom, MatchCase, Orientation, SortMethod. The
                ' constant 2 fills the Type slot, and order1/order2/order3/header go into their
                ' matching slots.
                _range.Sort(oKey1, order1, oKey2, 2, order2, oKey3, order3, header, 1, False, 1, 1)
            Catch ex As Exception
                ' Errors are only written to the console and Me is still returned, so a caller
                ' cannot tell a failed sort from a successful one.
                Console.WriteLine("[RangeCOM.Sort] 异常: " & ex.Message)
            End Try
            Return Me
        End Function


        ''' <summary>
        ''' 按条件筛选行，返回满足条件的行数据(二维数组，下标从1开始)
        ''' </summary>
        ''' <param name="colSpec">列定义(Integer/String/RangeCOM/ListCOM)</param>
        ''' <param name="op">比较运算符: =,>=,<=,>,<,<>,=~,~=,~,IsEmpty,IsNotEmpty</param>
        ''' <param name="value">比较值</param>
        ''' <param name="takeNot">是否取反</param>
        ''' <param name="includeHeader">是否包含标题行</param>
        ''' <param name="addRowIndex">是否追加行号列到末尾</param>
        ''' <returns>筛选结果二维数组；失败返回Nothing</returns>
        Public Function Filter(colSpec As Object, _
                               Optional op As String = "=", _
                               Optional value As Object = Nothing, _
                               Optional takeNot As Boolean = False, _
                               Optional includeHeader As Boolean = False, _
                               Optional addRowIndex As Boolean = False) As Object Implements IRangeCOM.Filter
            If Not EnsureRange() Then Return Nothing
            Try
                ' FilterRowsCore reads the range value itself. The indices it returns are row
                ' indices of that array, and they are applied here to a second read, so both reads
                ' must give arrays with the same bounds.
                Dim matchingRows = FilterRowsCore(colSpec, op, value, takeNot, includeHeader)
                ' Both no match and a parse failure give Nothing rather than an empty array.
                If matchingRows Is Nothing OrElse matchingRows.Count = 0 Then
                    Return Nothing
                End If
                Dim rawValue = GetValue(Nothing, False)
                If rawValue Is Nothing Then
                    Return Nothing
                End If
                Dim srcArray = TryCast(rawValue, System.Array)
                If srcArray Is Nothing Then
                    Return Nothing
                End If
                Dim lowerRow As Integer = srcArray.GetLowerBound(0)
                Dim lowerCol As Integer = srcArray.GetLowerBound(1)
                Dim totalCols As Integer = srcArray.GetLength(1)
                ' With includeHeader the first array row is copied as result row 1, and
                ' FilterRowsCore has already skipped it as data.
                Dim headerOffset As Integer = If(includeHeader, 1, 0)
                Dim resultRows As Integer = matchingRows.Count + headerOffset
                ' Example: 3 matching rows, 4 columns, includeHeader and addRowIndex give a 4×5
                ' result. The header is in row 1, the matches are in rows 2–4, and the row numbers
                ' are in column 5.
                Dim resultCols As Integer = If(addRowIndex, totalCols + 1, totalCols)
                ' The result is created with lower bounds of 1 in both dimensions, like a COM
                ' range value, whatever the source array's lower bounds are.
                Dim result As System.Array = System.Array.CreateInstance(GetType(Object), New Integer() {resultRows, resultCols}, New Integer() {1, 1})

                If headerOffset = 1 Then
                    For c As Integer = 0 To totalCols - 1
                        result.SetValue(srcArray.GetValue(lowerRow, lowerCol + c), 1, c + 1)
                    Next
                    If addRowIndex Then result.SetValue("行号", 1, resultCols)
                End If

                ' Rows are written in the order FilterRowsCore returned them. After a max/min
                ' condition that is the ranked order, not the sheet order.
                For ri As Integer = 0 To matchingRows.Count - 1
                    Dim srcRow As Integer = matchingRows(ri)
                    For c As Integer = 0 To totalCols - 1
                        result.SetValue(srcArray.GetValue(srcRow, lowerCol + c), ri + 1 + headerOffset, c + 1)
                    Next
                Next

                If addRowIndex Then
                    Dim totalDataRows As Integer = srcArray.GetLength(0)
                    ' BuildExcelRowNumbers gives one entry per source-array row. It is indexed
                    ' from 0, which is why srcRow - lowerRow is used below.
                    Dim excelRowNumbers() As Integer = BuildExcelRowNumbers(totalDataRows)
                    If _range IsNot Nothing Then
                        Try
                            ' Each area is fetched and released at once, and any COM error in this
                            ' block is swallowed, so the row-number column is still written.
                            Dim areas = _range.Areas
                            Dim areaCount As Integer = areas.Count
                            For areaIndex As Integer = 1 To areaCount
                                Dim area = areas.Item(areaIndex)
                                ReleaseComObjectInternal(area)
                            Next
                            ReleaseComObjectInternal(areas)
                        Catch
                        End Try
                    End If
                    For ri As Integer = 0 To matchingRows.Count - 1
                        Dim arrayIndex As Integer = matchingRows(ri) - lowerRow
                        ' Any index outside the row-number table gets 0 instead of throwing.
                        Dim excelRow As Integer = If(arrayIndex >= 0 AndAlso arrayIndex < excelRowNumbers.Length, excelRowNumbers(arrayIndex), 0)
                        result.SetValue(excelRow, ri + 1 + headerOffset, resultCols)
                    Next
                End If

                Return result
            Catch ex As Exception
                ' Any exception during copying makes the whole filter return Nothing.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 按条件筛选行号，返回满足条件的行号列表（Filter 基于此构建完整数组）
        ''' 逻辑：
        '''   - 每行须满足全部条件
        '''   - max/min 取前N行：按指定列数值降序/升序排序后取前N个行号
        ''' </summary>
        ''' <param name="colSpec">列定义(Integer/String/RangeCOM/ListCOM)</param>
        ''' <param name="op">比较运算符: =,>=,<=,>,<,<>,=~,~=,~,IsEmpty,IsNotEmpty</param>
        ''' <param name="value">比较值</param>
        ''' <param name="takeNot">是否取反</param>
        ''' <param name="includeHeader">是否包含标题行</param>
        ''' <returns>满足条件的行号列表(源数组行下标)；失败返回Nothing</returns>
        Private Function FilterRowsCore(colSpec As Object, op As String, value As Object, _
                                        takeNot As Boolean, includeHeader As Boolean) As List(Of Integer)
            ' The result holds row indices of this array, not worksheet row numbers, even though
            ' the loop variable below is named excelRow.
            Dim rawValue = GetValue(Nothing, False)
            If rawValue Is Nothing Then Return Nothing
            Dim data = TryCast(rawValue, System.Array)
            If data Is Nothing Then Return Nothing
            Dim lowerRow As Integer = data.GetLowerBound(0)
            Dim upperRow As Integer = data.GetUpperBound(0)
            Dim lowerCol As Integer = data.GetLowerBound(1)
            Dim colCount As Integer = data.GetLength(1)

            ' Column names are always looked up in the array's first row (lowerRow is passed as
            ' headerRow), even when includeHeader is False and that row is also matched as data.
            Dim dataStartRow As Integer = lowerRow + If(includeHeader, 1, 0)
            ' When includeHeader is set and the range has only one row, there is no data to filter
            ' and Nothing is returned.
            If dataStartRow > upperRow Then Return Nothing

            '=== 解析条件项 ===
            Dim conditions = ParseFilterConditions(colSpec, op, value, takeNot, data, lowerRow, lowerCol, colCount)
            If conditions Is Nothing Then Return Nothing

            '=== 提取 max/min 排序条件（取前N行） ===
            Dim sortColIdx As Integer = -1
            Dim sortDir As String = Nothing
            Dim sortN As Integer = 0
            Dim remaining = New List(Of FilterCondition)()
            ' Only the first max/min condition is kept as the ranking rule, and it is removed from
            ' the row tests. Any later max/min conditions stay in the list and go to
            ' CompareValuesShared like other ops.
            For Each cond In conditions
                Dim nop = DataFrameCOM.DataFrameCOM.NormalizeOp(cond.Op)
                If (nop = "max" OrElse nop = "min") AndAlso sortColIdx < 0 Then
                    sortColIdx = cond.ColIndex
                    sortDir = nop
                    ' The ranking condition's value is read as N. When it is missing or not an
                    ' integer, sortN stays 0: no ranking happens, and the condition still filters
                    ' nothing.
                    If cond.Value IsNot Nothing Then Integer.TryParse(cond.Value.ToString(), sortN)
                Else
                    remaining.Add(cond)
                End If
            Next

            '=== 逐行匹配 ===
            Dim matchingRows = New List(Of Integer)()
            ' With no ordinary conditions every data row matches, including when the column could
            ' not be resolved and ParseFilterConditions returned an empty list.
            If remaining.Count > 0 Then
                For excelRow As Integer = dataStartRow To upperRow
                    Dim rowMatches = True
                    For Each cond In remaining
                        ' ColIndex is a 0-based offset from the array's lower column bound.
                        Dim cellValue = data.GetValue(excelRow, lowerCol + cond.ColIndex)
                        Dim cellOk = DataFrameCOM.DataFrameCOM.CompareValuesShared(cellValue, cond.Op, cond.Value)
                        ' takeNot is applied per condition, before the AND with the other
                        ' conditions.
                        If cond.TakeNot Then cellOk = Not cellOk
                        ' Conditions are combined with AND, and the first failing condition ends
                        ' the checks for that row.
                        If Not cellOk Then
                            rowMatches = False
                            Exit For
                        End If
                    Next
                    If rowMatches Then matchingRows.Add(excelRow)
                Next
            Else
                For excelRow As Integer = dataStartRow To upperRow
                    matchingRows.Add(excelRow)
                Next
            End If

            '=== max/min: 取前N行 ===
            If sortColIdx >= 0 AndAlso sortN > 0 Then
                Dim rowValues = New List(Of System.Tuple(Of Double, Integer))()
                For Each excelRow In matchingRows
                    Dim cellValue = data.GetValue(excelRow, lowerCol + sortColIdx)
                    ' Rows whose ranking cell is empty, DBNull or not parseable as a Double are
                    ' dropped from the result altogether, not just moved to the end.
                    If cellValue Is Nothing OrElse IsDBNull(cellValue) Then Continue For
                    Dim numVal As Double
                    If Double.TryParse(DataFrameCOM.DataFrameCOM.CellToTextShared(cellValue), numVal) Then
                        rowValues.Add(System.Tuple.Create(numVal, excelRow))
                    End If
                Next
                ' Example with max and N=2: matching rows whose values are 5, 9, "x" and 7 sort to
                ' 9, 7, 5, and the rows holding 9 and 7 are kept. List.Sort is not stable, so the
                ' order of tied values is not fixed.
                If sortDir = "max" Then
                    rowValues.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))
                Else
                    rowValues.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
                End If
                matchingRows.Clear()
                ' When fewer than N rows are numeric, all of them are kept.
                For i As Integer = 0 To Math.Min(sortN, rowValues.Count) - 1
                    matchingRows.Add(rowValues(i).Item2)
                Next
            End If

            Return matchingRows
        End Function

        ''' <summary>
        ''' 解析筛选条件列表
        ''' colSpec 为 ListCOM：每项 DictionaryCOM{column, op, value, takeNot} 为一个条件（value 含换行则每行一个条件）
        ''' 非ListCOM colSpec（op 可用逗号分隔多个运算符）：
        '''   1. 单运算符：value 为空则无条件（IsEmpty/IsNotEmpty 除外）；value 含换行 → 每行一个条件；否则单条件
        '''   2. 多运算符：value 按换行拆分，与运算符逐项配对
        ''' </summary>
        Private Function ParseFilterConditions(colSpec As Object, op As String, value As Object, _
                                               takeNot As Boolean, data As System.Array, _
                                               headerRow As Integer, colLower As Integer, colCount As Integer) As List(Of FilterCondition)
            Dim conditions = New List(Of FilterCondition)()

            ' A ListCOM spec ignores the op, value and takeNot arguments. Each DictionaryCOM item
            ' carries its own column, op, value and takeNot, and items of any other type are
            ' skipped.
            If TypeOf colSpec Is Global.VelreDex.ListCOM.ListCOM Then
                Dim lcolSpec As Global.VelreDex.ListCOM.ListCOM = CType(colSpec, Global.VelreDex.ListCOM.ListCOM)
                Dim spec As Global.VelreDex.ListCOM.ListCOM = lcolSpec
                Dim count As Integer = spec.Count
                For i As Integer = 0 To count - 1
                    Dim item As Object = spec(i)
                    If TypeOf item Is Global.VelreDex.DictionaryCOM.DictionaryCOM Then
                        Dim dict As Global.VelreDex.DictionaryCOM.DictionaryCOM = CType(item, Global.VelreDex.DictionaryCOM.DictionaryCOM)
                        Dim dictCol As Integer = -1
                        Dim dictOp As String = "="
                        Dim dictVal As Object = Nothing
                        Dim dictTakeNot As Boolean = False
                        Try
                            ' A missing "column" key, or a failing conversion of op or takeNot,
                            ' drops only this item. The keys op, value and takeNot fall back to
                            ' "=", Nothing and False.
                            dictCol = ResolveColToIndex(dict("column"), data, headerRow, colLower, colCount)
                            dictOp = If(dict.ContainsKey("op"), CStr(dict("op")), "=")
                            dictVal = If(dict.ContainsKey("value"), dict("value"), Nothing)
                            dictTakeNot = If(dict.ContainsKey("takeNot"), CBool(dict("takeNot")), False)
                        Catch
                            Continue For
                        End Try
                        If dictCol < 0 Then Continue For
                        ' An item with no value, or only blanks, adds no condition unless its op
                        ' is IsEmpty or IsNotEmpty.
                        Dim isEmptyVal = (dictVal Is Nothing OrElse (TypeOf dictVal Is String AndAlso CStr(dictVal).Trim() = ""))
                        If isEmptyVal AndAlso Not IsEmptinessOp(dictOp) Then Continue For
                        ' Each non-blank trimmed line of a multi-line value becomes its own
                        ' condition on the same column and op. Because FilterRowsCore requires all
                        ' conditions, the lines are combined with AND.
                        If TypeOf dictVal Is String AndAlso ContainsNewline(CStr(dictVal)) Then
                            Dim segs = CStr(dictVal).Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                            For Each seg In segs
                                seg = seg.Trim()
                                If seg = "" Then Continue For
                                Dim cond As New FilterCondition()
                                cond.ColIndex = dictCol
                                cond.Op = dictOp
                                cond.Value = seg
                                cond.TakeNot = dictTakeNot
                                conditions.Add(cond)
                            Next
                        Else
                            Dim cond As New FilterCondition()
                            cond.ColIndex = dictCol
                            cond.Op = dictOp
                            cond.Value = dictVal
                            cond.TakeNot = dictTakeNot
                            conditions.Add(cond)
                        End If
                    End If
                Next
            Else
                ' An unresolved column returns an empty list, which makes FilterRowsCore keep
                ' every data row.
                Dim colIdx As Integer = ResolveColToIndex(colSpec, data, headerRow, colLower, colCount)
                If colIdx < 0 Then Return conditions
                Dim opList = New List(Of String)()
                If Not String.IsNullOrEmpty(op) Then
                    ' Several comma-separated ops are allowed. Example: op ">,<" with value "10" &
                    ' vbLf & "20" gives the conditions (> 10) and (< 20) on the same column.
                    Dim parts = op.Split(","c)
                    For Each part In parts
                        part = part.Trim()
                        If part <> "" Then opList.Add(part)
                    Next
                End If
                If opList.Count = 0 Then opList.Add("=")
                If opList.Count = 1 Then
                    Dim isEmptyVal = (value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Trim() = ""))
                    ' A single op with an empty value adds no condition, so all rows pass,
                    ' unless the op is IsEmpty or IsNotEmpty.
                    If isEmptyVal AndAlso Not IsEmptinessOp(opList(0)) Then Return conditions
                    If TypeOf value Is String AndAlso ContainsNewline(CStr(value)) Then
                        Dim segs = CStr(value).Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        For Each seg In segs
                            seg = seg.Trim()
                            If seg = "" Then Continue For
                            Dim cond As New FilterCondition()
                            cond.ColIndex = colIdx
                            cond.Op = opList(0)
                            cond.Value = seg
                            cond.TakeNot = takeNot
                            conditions.Add(cond)
                        Next
                    Else
                        Dim cond As New FilterCondition()
                        cond.ColIndex = colIdx
                        cond.Op = opList(0)
                        cond.Value = value
                        cond.TakeNot = takeNot
                        conditions.Add(cond)
                    End If
                Else
                    ' Unlike the single-op case, empty lines are kept here, so operators and
                    ' values stay paired by position.
                    Dim valList = New List(Of Object)()
                    If value IsNot Nothing Then
                        If TypeOf value Is String Then
                            Dim valStr As String = CStr(value)
                            Dim parts = valStr.Split(New String() {vbCrLf, vbLf, vbLf, vbCr}, StringSplitOptions.None)
                            For Each part In parts
                                valList.Add(part)
                            Next
                        Else
                            valList.Add(value)
                        End If
                    Else
                        valList.Add(Nothing)
                    End If
                    ' Ops and values are paired by index. Extra values reuse the first op, and
                    ' extra ops get Nothing as their value.
                    Dim maxItem As Integer = Math.Max(opList.Count, valList.Count)
                    For i As Integer = 0 To maxItem - 1
                        Dim cond As New FilterCondition()
                        cond.ColIndex = colIdx
                        cond.Op = If(i < opList.Count, opList(i), opList(0))
                        cond.Value = If(i < valList.Count, valList(i), Nothing)
                        cond.TakeNot = takeNot
                        conditions.Add(cond)
                    Next
                End If
            End If

            Return conditions
        End Function

        Private Shared Function ContainsNewline(s As String) As Boolean
            ' Either a lone CR or a lone LF counts, so text with any line-ending style takes the
            ' multi-line path.
            Return s.IndexOf(ControlChars.Lf) >= 0 OrElse s.IndexOf(ControlChars.Cr) >= 0
        End Function

        Private Shared Function IsEmptinessOp(op As String) As Boolean
            If op Is Nothing Then Return False
            ' The op is compared after DataFrameCOM.NormalizeOp, then trimmed and lower-cased, so
            ' IsEmpty and isempty are treated the same.
            Dim nop As String = DataFrameCOM.DataFrameCOM.NormalizeOp(op).Trim().ToLower()
            Return nop = "isempty" OrElse nop = "isnotempty"
        End Function

        Private Function ResolveColToIndex(colSpec As Object, data As System.Array, _
                                           headerRow As Integer, colLower As Integer, _
                                           colCount As Integer) As Integer
            ' The header cache is built only when NeedsHeaderLookup says the spec needs a name
            ' lookup, so purely numeric specs skip the scan of the first row.
            Dim cache As Dictionary(Of String, Integer) = Nothing
            If NeedsHeaderLookup(colSpec) Then
                cache = LoadHeaderCacheFromArray(data, headerRow, colLower, colCount)
            End If
            Dim indices = ResolveColumnsCore(colSpec, colCount, cache)
            If indices.Count = 0 Then Return -1
            ' ResolveColumnsCore gives 1-based column numbers, as the header cache does. Only the
            ' first is used, converted to a 0-based offset. Example: a header "Price" in the third
            ' column is cached as 3 and returned as 2.
            Return indices(0) - 1
        End Function

        Private Function LoadHeaderCacheFromArray(data As System.Array, headerRow As Integer, _
                                                  colLower As Integer, _
                                                  colCount As Integer) As Dictionary(Of String, Integer)
            If data Is Nothing Then Return Nothing
            ' Names are trimmed and matched case-insensitively. When two headers share a name, the
            ' leftmost column wins, and blank, Nothing or DBNull headers are never cached.
            Dim cache As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For c As Integer = 0 To colCount - 1
                Dim hdr = data.GetValue(headerRow, colLower + c)
                If hdr Is Nothing OrElse IsDBNull(hdr) Then Continue For
                Dim hdrName As String = hdr.ToString().Trim()
                If hdrName <> "" AndAlso Not cache.ContainsKey(hdrName) Then
                    cache(hdrName) = c + 1
                End If
            Next
            Return cache
        End Function


        ''' <summary>
        ''' 判断单元格值是否匹配指定的条件（单个值比较）
        ''' </summary>
        ''' <param name="cellValue">单元格的值</param>
        ''' <param name="op">比较运算符: =,>=,<=,>,<,<>,=~,~=,~,IsEmpty,IsNotEmpty</param>
        ''' <param name="value">比较值</param>
        ''' <param name="takeNot">是否取反</param>
        ''' <param name="ignoreCase">是否忽略大小写</param>
        ''' <returns>匹配结果</returns>
        Public Function MatchValue(cellValue As Object, _
                                   Optional op As String = "=", _
                                   Optional value As Object = Nothing, _
                                   Optional takeNot As Boolean = False, _
                                   Optional ignoreCase As Boolean = True) As Boolean Implements IRangeCOM.MatchValue
            Try
                ' With an empty comparison value, any op other than IsEmpty, IsNotEmpty, max or
                ' min skips the comparison entirely. It returns True, or False when takeNot is
                ' set.
                Dim nop As String = DataFrameCOM.DataFrameCOM.NormalizeOp(op)
                Dim normOp As String = nop.Trim().ToLower()
                If normOp <> "isempty" AndAlso normOp <> "isnotempty" AndAlso _
                   normOp <> "max" AndAlso normOp <> "min" AndAlso _
                   DataFrameCOM.DataFrameCOM.IsEmptyConditionValue(value) Then
                    Return Not takeNot
                End If
                Dim normOpLower As String = nop
                ' max and min rank rows over a column and cannot be decided for one value, so they
                ' always give False here.
                If normOpLower = "max" OrElse normOpLower = "min" Then
                    Return False
                End If
                ' ignoreCase is passed on to the shared comparison. Any exception in this method
                ' gives False, whatever takeNot is.
                Dim ok As Boolean = DataFrameCOM.DataFrameCOM.CompareValuesShared(cellValue, op, value, ignoreCase)
                If takeNot Then ok = Not ok
                Return ok
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>获取当前 Range 对象的名称</summary>
        ''' <returns>如 "sheet2"</returns>
        Public Function GetName() As String Implements IRangeCOM.GetName
            ' 如果 _range 是 Nothing，尝试重新初始化
            If _range Is Nothing Then
                If Not EnsureRange() Then
                    Return ""
                End If
            End If
            Try
                ' The Name property may give a plain string or a COM name object. For the COM
                ' object, its own Name is read late-bound, and the object is released right after.
                Dim rangeName As Object = _range.Name
                If rangeName Is Nothing Then
                    Return ""
                End If
                If TypeOf rangeName Is String Then
                    Return CStr(rangeName)
                End If
                ' 取 COM 对象的 Name 属性
                Dim nameStr As Object = rangeName.Name
                ReleaseComObjectInternal(rangeName)
                If nameStr Is Nothing Then
                    Return ""
                End If
                Return CStr(nameStr)
            Catch
                ' Any COM error while reading the name gives an empty string, the same result as a
                ' range with no name.
                Return ""
            End Try
        End Function

    End Class
End Namespace
