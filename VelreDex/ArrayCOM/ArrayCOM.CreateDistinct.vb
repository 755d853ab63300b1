' Builds empty or sample-filled 2D object arrays with 0-based, 1-based or custom lower bounds,
' optionally topped by a header row, and removes duplicates from 1D arrays or from 2D arrays keyed
' on one or more columns. Column selectors flow from Distinct2D into ResolveColumnsForArray, which
' splits lists and ranges and passes each piece to ResolveSingleColumnEx, giving column positions
' counted from 1 relative to the array's lower bound. Cell reads in the dedup paths go through
' GetArrayValueSafely, which returns Nothing instead of throwing. Distinct2D rebuilds its rows
' through Create1Based2DArray, so the result is 1-based whatever the input bounds were. Two shared
' helpers map English and Chinese option aliases to canonical mode strings.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Text
Imports VelreDex.ListCOM

Namespace ArrayCOM
    Partial Public Class ArrayCOM

        ''' <summary>
        ''' 规范化 Set 的返回方式参数（值 / 行，支持中英文别名）
        ''' </summary>
        Friend Shared Function NormalizeSetReturnMode(s As String) As String
            ' Null or empty input defaults to value mode, the same result as any unrecognised
            ' alias at the end.
            If String.IsNullOrEmpty(s) Then Return "values"
            ' Trimming and lowercasing let " Rows " match "rows"; the Chinese aliases are
            ' unaffected by case folding.
            s = s.Trim().ToLowerInvariant()
            Select Case s
                Case "values", "value", "key", "keys", "值", "键值", "键"
                    Return "values"
                Case "rows", "row", "full", "all", "行", "完整行", "全行"
                    Return "rows"
                Case "index", "idx", "indices", "索引", "序号"
                    Return "index"
            End Select
            ' Unknown text such as "xyz" falls back to "values" rather than raising, so a misspelt
            ' mode silently selects value mode.
            Return "values"
        End Function

        ''' <summary>
        ''' 规范化 Area 关键词（中英文别名 → 首选写法）
        ''' </summary>
        Friend Shared Function NormalizeAreaKeyword(s As String) As String
            ' An empty result means no keyword was recognised, and callers must treat "" that way.
            If String.IsNullOrEmpty(s) Then Return ""
            ' From here s is trimmed and lowercased, so the prefix branches below return that
            ' normalised form, e.g. " Row3 " becomes "row3".
            s = s.Trim().ToLowerInvariant()
            Select Case s
                ' The canonical outputs are mixed: Chinese for first/last cell, row and column
                ' keywords, English for active, header, body, selection and all, so callers must
                ' compare against these exact strings.
                Case "first", "首格", "firstcell" : Return "首格"
                Case "last", "尾格", "lastcell" : Return "尾格"
                Case "active", "活动", "当前" : Return "active"
                Case "header", "标题" : Return "header"
                Case "body", "数据体" : Return "body"
                Case "selection", "选择" : Return "selection"
                Case "all", "所有" : Return "all"
                Case "firstrow", "首行" : Return "首行"
                Case "lastrow", "尾行" : Return "尾行"
                Case "firstcol", "首列" : Return "首列"
                Case "lastcol", "尾列" : Return "尾列"
                Case "selrow", "选择行" : Return "选择行"
                Case "selcol", "选择列" : Return "选择列"
                ' Parameterised keywords are not validated here: any string starting with one of
                ' the listed prefixes is returned unchanged, so "rowabc" passes through and
                ' reading its number is left to the caller. Overlapping prefixes such as "前列" and
                ' "前" give the same result in any order, because every branch returns s.
                Case Else
                    ' 查+列名 前缀解析
                    If s.StartsWith("查") AndAlso s.Length > 1 Then Return s
                    ' 行前缀解析
                    If s.StartsWith("行") OrElse s.StartsWith("row") Then Return s
                    ' 列前缀解析
                    If s.StartsWith("列") OrElse s.StartsWith("col") Then Return s
                    ' 前列N / headcol
                    If s.StartsWith("前列") OrElse s.StartsWith("headcol") Then Return s
                    ' 后列N / tailcol
                    If s.StartsWith("后列") OrElse s.StartsWith("tailcol") Then Return s
                    ' 前N / headN
                    If s.StartsWith("前") OrElse s.StartsWith("head") Then Return s
                    ' 后N / tailN
                    If s.StartsWith("后") OrElse s.StartsWith("tail") Then Return s
                    ' 隔行/隔列/隔格
                    If s.StartsWith("隔") OrElse s.StartsWith("stride") Then Return s
            End Select
            ' Reached only when neither an alias nor a prefix matched.
            Return ""
        End Function


        ''' <summary>
        ''' 获取DLL的版本信息
        ''' </summary>
        Public Function Version() As String Implements IArrayCOM.Version
            ' Returns a fixed literal; nothing is read from assembly metadata.
            Return "2026-08-30-01"
        End Function
        '1. 辅助函数：安全地获取数组值（处理跳步/边界）
        Private Function GetArrayValueSafely(arr As Array, index1 As Integer, Optional index2 As Integer = -1) As Object
            ' Any exception while reading is swallowed and turned into Nothing, so callers cannot
            ' tell an invalid index from an empty cell.
            Try
                If arr Is Nothing Then Return Nothing

                Dim value As Object = Nothing
                ' For rank 1 the second index is ignored; for rank 2 the caller must pass it,
                ' since the default of -1 lies outside any dimension whose lower bound is 0 or
                ' more.
                If arr.Rank = 1 Then
                    Dim lower As Integer = arr.GetLowerBound(0)
                    Dim upper As Integer = arr.GetUpperBound(0)
                    ' Indices are absolute, not offsets: on an array bounded 1..3, index 0 returns
                    ' Nothing.
                    If index1 < lower OrElse index1 > upper Then Return Nothing
                    value = arr.GetValue(index1)
                ElseIf arr.Rank = 2 Then
                    Dim lower1 As Integer = arr.GetLowerBound(0)
                    Dim upper1 As Integer = arr.GetUpperBound(0)
                    Dim lower2 As Integer = arr.GetLowerBound(1)
                    Dim upper2 As Integer = arr.GetUpperBound(1)

                    If index1 < lower1 OrElse index1 > upper1 OrElse
               index2 < lower2 OrElse index2 > upper2 Then
                        Return Nothing
                    End If
                    value = arr.GetValue(index1, index2)
                Else
                    ' Arrays of rank 3 or more are never read.
                    Return Nothing
                End If

                ' 错误值转为字符串返回，其他值正常返回
                If value IsNot Nothing AndAlso IsError(value) Then
                    Return CStr(value)  ' 将错误转换为“#DIV/0!”等可读字符串
                Else
                    Return value
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Function



        Public Function Create1Based2DArray(rowCount As Integer, colCount As Integer, Optional Example As Boolean = False) As Object(,) Implements IArrayCOM.Create1Based2DArray
            ' Fixes both lower bounds at 1 with no header row; Distinct2D relies on this for its
            ' 1-based output.
            Return CreateVba2DArray(rowCount, colCount, Example, 1, Nothing)
        End Function

        ''' <summary>
        ''' Always zero-based and headerless, unlike CreateVba2DArray, which accepts a custom base
        ''' and headers.
        ''' </summary>
        Public Function CreateNet2DArray(rowCount As Integer, colCount As Integer, Optional example As Boolean = False) As Object(,) Implements IArrayCOM.CreateNet2DArray
            ' 1. 处理负数输入，保证创建的数组至少为 0x0
            If rowCount < 0 Then rowCount = 0
            ' After clamping, a zero count makes the upper bound -1, which declares an empty
            ' dimension instead of raising.
            If colCount < 0 Then colCount = 0

            ' 2. 创建一个从0开始的.NET二维数组实例
            '    语法: objectToReturn = New dataType(Upper0, Upper1) {}
            Dim arrNET(rowCount - 1, colCount - 1) As Object

            ' 3. 如果设置了示例，则填充数据
            If example AndAlso rowCount > 0 AndAlso colCount > 0 Then
                ' With 2 rows and 2 columns this writes "r1c1" at (0,0) through "r2c2" at (1,1):
                ' the labels count from 1 while the indices count from 0.
                For r As Integer = 0 To rowCount - 1
                    For c As Integer = 0 To colCount - 1
                        ' 在0基数组中也用1基编号填充，方便VBA端识别
                        arrNET(r, c) = $"r{r + 1}c{c + 1}"
                    Next
                Next
            End If

            ' 4. 返回结果
            Return arrNET
        End Function

        ''' <summary>
        ''' Array.CreateInstance with a lower-bounds argument is what allows a base other than 0,
        ''' which ordinary VB array declarations cannot express.
        ''' </summary>
        Public Function CreateVba2DArray(rowCount As Integer, colCount As Integer, Optional example As Boolean = False, Optional baseIndex As Integer = 1, Optional headers As Object = Nothing) As Object(,) Implements IArrayCOM.CreateVba2DArray
            ' 1. 处理负数输入
            If rowCount < 0 Then rowCount = 0
            If colCount < 0 Then colCount = 0

            ' 2. 解析表头（如果提供），并动态调整行列数
            Dim headerArray As Object() = Nothing
            ' ParseHeaders yields Nothing for unsupported input, and then no header row is added.
            If headers IsNot Nothing Then
                headerArray = ParseHeaders(headers)
            End If

            ' 确定实际行数：数据行数 + (有表头则+1)
            Dim actualRowCount As Integer = rowCount
            If headerArray IsNot Nothing Then
                ' rowCount counts data rows only; the header row is added on top of it.
                actualRowCount += 1
                ' 如果表头提供了列数，用它覆盖colCount
                If headerArray.Length > 0 AndAlso headerArray.Length <> colCount Then
                    colCount = headerArray.Length
                End If
            End If

            ' 3. 处理空数组特殊情况
            If actualRowCount = 0 OrElse colCount = 0 Then
                ' 返回一个 0x0 的空数组（下界为 baseIndex）
                Return CType(System.Array.CreateInstance(GetType(Object), {0, 0}, {baseIndex, baseIndex}), Object(,))
            End If

            ' 4. 创建指定基数的二维数组
            Dim vbaArray As Object(,) = CType(System.Array.CreateInstance(GetType(Object), {actualRowCount, colCount}, {baseIndex, baseIndex}), Object(,))

            ' 5. 填充表头（如果有）
            If headerArray IsNot Nothing Then
                ' Whenever the header is non-empty, colCount equals its length, so every header
                ' cell is written; the guard only matters for an empty header, where nothing is
                ' written.
                For c As Integer = 0 To colCount - 1
                    If c < headerArray.Length Then
                        vbaArray(baseIndex, baseIndex + c) = headerArray(c)
                    End If
                Next
            End If

            ' 6. 填充示例数据（如果需要）
            If example Then
                ' 数据行的起始索引
                Dim dataStartRow As Integer = baseIndex
                ' Sample data starts below the header when there is one.
                If headerArray IsNot Nothing Then
                    dataStartRow += 1
                End If
                Dim rowCounter As Integer = 1
                ' Example: baseIndex 0, a header and 2 data rows give actualRowCount 3, so r runs
                ' 1..2 and column 0 is labelled c1. Labels restart at r1 under the header,
                ' numbering data rows, not array rows.
                For r As Integer = dataStartRow To baseIndex + actualRowCount - 1
                    For c As Integer = baseIndex To baseIndex + colCount - 1
                        vbaArray(r, c) = $"r{rowCounter}c{c - baseIndex + 1}"
                    Next
                    rowCounter += 1
                Next
            End If

            ' 7. 返回结果
            Return vbaArray
        End Function


        ''' <summary>
        ''' 从可能是 ListCOM、Array 或字符串的输入中解析表头数组
        ''' </summary>
        Private Function ParseHeaders(headers As Object) As Object()
            ' 处理 ListCOM
            If TypeOf headers Is ListCOM.ListCOM Then
                ' Items are copied in list order into a new zero-based array; an empty list gives
                ' a zero-length array, which still adds a blank header row in CreateVba2DArray.
                Dim list As ListCOM.ListCOM = CType(headers, ListCOM.ListCOM)
                Dim result(list.Count - 1) As Object
                For i As Integer = 0 To list.Count - 1
                    result(i) = list(i)   ' ListCOM 默认索引器
                Next
                Return result

            Else
                Dim arr As Array = TryCast(headers, Array)
                ' A string, a number or any other value that is not an array ends here as Nothing,
                ' so the caller adds no header row.
                If arr Is Nothing Then Return Nothing

                If arr.Rank = 1 Then
                    ' 一维数组
                    Dim result(arr.Length - 1) As Object
                    For i As Integer = 0 To arr.Length - 1
                        ' Offsetting by the lower bound lets 0-based and 1-based input both land
                        ' at result(0).
                        result(i) = arr.GetValue(arr.GetLowerBound(0) + i)
                    Next
                    Return result

                ElseIf arr.Rank = 2 Then
                    ' 二维数组：取第一行或第一列
                    Dim lowerRow As Integer = arr.GetLowerBound(0)
                    Dim upperRow As Integer = arr.GetUpperBound(0)
                    Dim lowerCol As Integer = arr.GetLowerBound(1)
                    Dim upperCol As Integer = arr.GetUpperBound(1)
                    Dim rows As Integer = upperRow - lowerRow + 1
                    Dim cols As Integer = upperCol - lowerCol + 1

                    ' A 1x1 input takes this branch and yields a single header.
                    If rows = 1 Then
                        ' 单行
                        Dim result(cols - 1) As Object
                        For i As Integer = 0 To cols - 1
                            result(i) = arr.GetValue(lowerRow, lowerCol + i)
                        Next
                        Return result
                    ElseIf cols = 1 Then
                        ' 单列
                        Dim result(rows - 1) As Object
                        For i As Integer = 0 To rows - 1
                            result(i) = arr.GetValue(lowerRow + i, lowerCol)
                        Next
                        Return result
                    Else
                        ' 多行多列：取第一行
                        Dim result(cols - 1) As Object
                        ' A block with several rows and columns contributes only its first row;
                        ' the other rows are ignored.
                        For i As Integer = 0 To cols - 1
                            result(i) = arr.GetValue(lowerRow, lowerCol + i)
                        Next
                        Return result
                    End If

                Else
                    ' Rank 3 or higher gives no headers.
                    Return Nothing
                End If
            End If
        End Function

        Public Function Distinct1D(data As Object, Optional returnIndex As Boolean = False) As Object Implements IArrayCOM.Distinct1D
            Try
                ' 1. 验证并获取一维数组
                Dim arr As Array = TryCast(data, Array)
                ' A non-array or Nothing raises here, and the Catch below rewraps it.
                If arr Is Nothing OrElse arr.Rank <> 1 Then
                    Throw New ArgumentException("Input must be a 1D array.")
                End If

                Dim lower As Integer = arr.GetLowerBound(0)
                Dim upper As Integer = arr.GetUpperBound(0)

                ' 2. 收集唯一字符串键值（通过HashSet的Add方法）
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim uniqueList As New List(Of Object) ' 唯一的原始值
                Dim uniqueIndex As New List(Of Integer) ' 对应的原始索引 (1-based)

                For i As Integer = lower To upper
                    Dim cellValue As Object = GetArrayValueSafely(arr, i)

                    ' 跳过空值和错误值
                    If cellValue Is Nothing OrElse IsDBNull(cellValue) OrElse IsError(cellValue) Then
                        ' Skipped cells never enter the set and never appear in either result.
                        Continue For
                    End If

                    ' 将值转换为标准字符串键以判定唯一性
                    Dim keyStr As String = If(cellValue Is Nothing, "", CType(cellValue, String).Trim())

                    ' 3. 判定唯一性
                    ' 如果HashSet.Add返回True，表示该值之前不存在（是唯一的）
                    If Not String.IsNullOrEmpty(keyStr) AndAlso seen.Add(keyStr) Then
                        ' The first occurrence keeps its original, untrimmed value and type.
                        uniqueList.Add(cellValue) ' 存储原始值（而非字符串键）
                        ' Positions are 1-based relative to the lower bound: a 0-based
                        ' {"a","A","b"} gives values {"a","b"} and indices {1,3}.
                        uniqueIndex.Add((i - lower) + 1)
                    End If
                    ' 如果Add返回False，表示该值已存在，则跳过
                Next

                ' 4. 按返回值类型返回结果
                If returnIndex Then
                    ' 如果 returnIndex 为 True，返回唯一的索引数组
                    Return uniqueIndex.ToArray()
                Else
                    ' 如果 returnIndex 为 False，返回唯一的原始值数组
                    Return uniqueList.ToArray()
                End If

            Catch ex As Exception
                ' Every failure, including the ArgumentException above, is rethrown as a plain
                ' Exception with a prefixed message; the original exception type and stack are not
                ' kept.
                Throw New Exception($"Distinct1D error: {ex.Message}")
            End Try
        End Function


        Public Function Distinct2D(data As Object, keyColumns As Object, Optional returnIndex As Boolean = False) As Object Implements IArrayCOM.Distinct2D
            Try
                ' 1. 验证并获取二维数组
                Dim excelArr As Array = TryCast(data, Array)
                If excelArr Is Nothing OrElse excelArr.Rank <> 2 Then
                    Throw New ArgumentException("Input must be a 2D array (e.g., from Excel Range.Value).")
                End If

                ' 获取原始数组的边界和列数
                Dim originalRowLower As Integer = excelArr.GetLowerBound(0)
                Dim originalRowUpper As Integer = excelArr.GetUpperBound(0)
                Dim originalColLower As Integer = excelArr.GetLowerBound(1)
                Dim originalColUpper As Integer = excelArr.GetUpperBound(1)
                ' The full column count is kept so whole rows, not just key columns, are copied
                ' into the result.
                Dim originalColCount As Integer = originalColUpper - originalColLower + 1

                ' ---------------------------------------------------------
                ' 核心处理：解析所有去重列参数（字母、索引、标题）
                ' ---------------------------------------------------------
                ' 使用一个新方法，将各种类型的列参数解析为从1开始的列索引列表
                Dim colList As List(Of Integer) = ResolveColumnsForArray(excelArr, keyColumns)

                ' If no selector resolves, the call fails instead of treating every column as the
                ' key.
                If colList.Count = 0 Then
                    Throw New ArgumentException("无法解析去重列参数，请检查列号/字母/标题名是否正确。")
                End If

                ' 3. 动态分隔符设置
                Dim keyDelimiter As Char = ControlChars.NullChar  ' 使用空字符作为分隔符
                ' --------------------------------------------------------------------------------

                ' 4. 收集唯一的关键字组合（使用HashSet和List）
                Dim seenCompositeKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim uniqueDataList As New List(Of Object()) ' 存储所有唯一行数据 (1D Array)
                Dim uniqueIndex As New List(Of Integer)   ' 存储对应的原始行号 (1-Based)

                ' The key set is ordinal and case-insensitive, so keys differing only in letter
                ' case count as the same row.
                For r As Integer = originalRowLower To originalRowUpper
                    ' 5. 构建组合键 (Composite Key)
                    Dim sbKey As New StringBuilder()

                    For i As Integer = 0 To colList.Count - 1
                        ' The NUL separator keeps key parts apart: cells "ab","c" give ab+NUL+c
                        ' while "a","bc" give a+NUL+bc, so those rows stay distinct.
                        If i > 0 Then sbKey.Append(keyDelimiter)

                        ' 将 1-based 的逻辑列索引 colList(i) 转换为原始数组中的索引
                        Dim originalColIndex As Integer = originalColLower + (colList(i) - 1)
                        Dim cellValue As Object = GetArrayValueSafely(excelArr, r, originalColIndex)

                        ' 空值/错误值处理
                        If cellValue IsNot Nothing AndAlso Not IsDBNull(cellValue) AndAlso Not IsError(cellValue) Then
                            ' Cells are trimmed; Nothing, DBNull and error-flagged cells add
                            ' nothing, so a blank cell and a whitespace-only cell give the same
                            ' key part.
                            sbKey.Append(cellValue.ToString().Trim())
                        End If
                    Next

                    ' 最终键
                    Dim compositeKey As String = sbKey.ToString()

                    ' 如果行键为空，跳过
                    If String.IsNullOrEmpty(compositeKey.Trim(keyDelimiter)) Then
                        ' A row whose key cells are all empty reduces to separators only and is
                        ' dropped rather than kept as one blank group.
                        Continue For
                    End If

                    ' 6. 判定唯一性
                    If Not seenCompositeKeys.Add(compositeKey) Then
                        ' Later duplicates are dropped, so the first occurrence in row order wins.
                        Continue For
                    End If

                    ' --- 目标行是唯一的，收集数据或索引 ---

                    ' 收集原始行号 (1-based)
                    uniqueIndex.Add(r - originalRowLower + 1)

                    ' 收集完整的唯一行数据 (用于 returnIndex = False)
                    Dim currentRowData(originalColCount - 1) As Object
                    ' Each cell goes through the safe reader, so error values in non-key columns
                    ' arrive as text.
                    For c As Integer = 0 To originalColCount - 1
                        currentRowData(c) = GetArrayValueSafely(excelArr, r, originalColLower + c)
                    Next
                    uniqueDataList.Add(currentRowData)

                Next

                ' 8. 按返回值类型返回结果
                If returnIndex Then
                    ' Row numbers count from 1 relative to the input's lower bound, whatever that
                    ' bound is.
                    Return uniqueIndex.ToArray() ' 返回一维数组，包含行号
                End If

                ' 9. 重建输出数组（Create1Based2DArray返回的二维数组）

                Dim uniqueRowCount As Integer = uniqueDataList.Count

                ' 返回VBA风格的二维数组 (Base-1)
                If uniqueRowCount = 0 Then
                    ' No surviving rows gives a 0x0 array with lower bounds 1, not Nothing.
                    Return Create1Based2DArray(0, 0, False)
                End If

                Dim dedupedArr As Array = Create1Based2DArray(uniqueRowCount, originalColCount, False)

                ' uniqueDataList and its row arrays are 0-based while the output is 1-based, hence
                ' the -1 offsets.
                For r As Integer = 1 To uniqueRowCount
                    For c As Integer = 1 To originalColCount
                        dedupedArr.SetValue(uniqueDataList(r - 1)(c - 1), r, c)
                    Next
                Next
                Return dedupedArr

            Catch ex As Exception
                ' As in Distinct1D, the original exception type is replaced by a plain Exception
                ' carrying a prefixed message.
                Throw New Exception($"Distinct2D error: {ex.Message}")
            End Try
        End Function


        ''' <summary>
        ''' 将各种形式的列参数解析为从1开始的列索引列表(对1D/2D数组通用)
        ''' </summary>
        ''' <param name="arr">要解析的原始数组(用于处理标题名称)</param>
        ''' <param name="columns">列参数：字母、数字、标题名、数组、ListCOM、范围字符串</param>
        ''' <returns>从1开始的列索引列表</returns>
        Private Function ResolveColumnsForArray(arr As Array, columns As Object) As List(Of Integer)
            Dim colList As New List(Of Integer)
            ' Every failure path returns an empty list, which Distinct2D turns into an error.
            If columns Is Nothing OrElse arr Is Nothing Then Return colList

            ' 只处理2D数组的列
            If arr.Rank <> 2 Then Return colList

            ' The column count is only used for negative positions and open-ended ranges; positive
            ' positions above it are not capped here.
            Dim colCount As Integer = arr.GetLength(1)
            If colCount <= 0 Then Return colList

            ' ── 1. 单个值（整数）──
            If TypeOf columns Is Integer OrElse TypeOf columns Is Long OrElse TypeOf columns Is Short Then
                Dim resolved As Integer = ResolveSingleColumnEx(arr, columns, colCount)
                If resolved > 0 Then colList.Add(resolved)
                Return colList
            End If

            ' ── 2. 数组 ──
            If TypeOf columns Is Array Then
                Dim arrParam As Array = CType(columns, Array)
                ' Each element is resolved on its own; unresolvable ones are dropped silently and
                ' duplicates are kept, so {1,1} gives [1,1].
                For Each paramItem As Object In arrParam
                    Dim resolved As Integer = ResolveSingleColumnEx(arr, paramItem, colCount)
                    If resolved > 0 Then colList.Add(resolved)
                Next
                Return colList
            End If

            ' ── 3. ListCOM ──
            If TypeOf columns Is ListCOM.ListCOM Then
                Dim listParam As ListCOM.ListCOM = CType(columns, ListCOM.ListCOM)
                Dim listCount As Integer = listParam.Count
                For i As Integer = 0 To listCount - 1
                    Dim paramItem As Object = listParam(i)
                    Dim resolved As Integer = ResolveSingleColumnEx(arr, paramItem, colCount)
                    If resolved > 0 Then colList.Add(resolved)
                Next
                Return colList
            End If

            ' ── 4. 其他一切类型转为字符串处理 ──
            Dim colStr As String = ""
            Try
                ' Doubles, such as whole numbers passed as 2.0, reach this path and become "2",
                ' which the numeric parse then accepts.
                colStr = columns.ToString().Trim()
            Catch
                Return colList
            End Try

            If String.IsNullOrEmpty(colStr) Then Return colList

            ' 4a. 尝试整体解析
            Dim singleResolved As Integer = ResolveSingleColumnEx(arr, colStr, colCount)
            ' The whole string is tried first; it is split into comma and colon parts only when
            ' that attempt returns 0 or less.
            If singleResolved > 0 Then
                colList.Add(singleResolved)
                Return colList
            End If

            ' 4b. 逗号分隔多个列
            Dim colParams() As String = colStr.Split(New Char() {","c, ChrW(&HFF0C)}, StringSplitOptions.RemoveEmptyEntries)
            For Each token As String In colParams
                Dim trimmed As String = token.Trim()
                If String.IsNullOrEmpty(trimmed) Then Continue For

                If trimmed.Contains(":") OrElse trimmed.Contains("：") Then
                    Dim rangeParts() As String = trimmed.Split(New Char() {":"c, ChrW(&HFF1A)})
                    ' Only a token with exactly one colon forms a range; "A:B:C" adds nothing.
                    If rangeParts.Length = 2 Then
                        Dim startCol As Integer = 1
                        ' An empty side defaults to the first or last column: ":C" covers 1..3 and
                        ' "B:" covers 2 through colCount.
                        Dim endCol As Integer = colCount
                        If rangeParts(0).Trim() <> "" Then startCol = ResolveSingleColumnEx(arr, rangeParts(0).Trim(), colCount)
                        If rangeParts(1).Trim() <> "" Then endCol = ResolveSingleColumnEx(arr, rangeParts(1).Trim(), colCount)
                        ' If either end fails to resolve, the whole range adds nothing.
                        If startCol > 0 AndAlso endCol > 0 Then
                            ' Reversed ranges are normalised, so "C:A" adds 1, 2, 3 in ascending
                            ' order.
                            For i As Integer = Math.Min(startCol, endCol) To Math.Max(startCol, endCol)
                                colList.Add(i)
                            Next
                        End If
                    End If
                Else
                    Dim resolved As Integer = ResolveSingleColumnEx(arr, trimmed, colCount)
                    If resolved > 0 Then colList.Add(resolved)
                End If
            Next

            Return colList
        End Function


        ''' <summary>
        ''' 将单个列参数（字母/数字/标题名等）解析为从1开始的列索引
        ''' </summary>
        ''' <param name="arr">原始数组(用于标题名称解析)</param>
        ''' <param name="colRef">列参数（Integer/String/其他）</param>
        ''' <param name="totalCols">总列数</param>
        ''' <returns>列索引（从1开始），失败返回0</returns>
        Private Function ResolveSingleColumnEx(arr As Array, colRef As Object, totalCols As Integer) As Integer
            If colRef Is Nothing Then Return 0

            ' ── 1. 数字类型：直接处理，支持负数转换 ──
            If TypeOf colRef Is Integer OrElse TypeOf colRef Is Long OrElse TypeOf colRef Is Short Then
                Dim numCol As Integer = CInt(colRef)
                If numCol > 0 Then Return numCol
                ' Negative positions count back from the end: with 5 columns, -1 gives 5 and -5
                ' gives 1, while -6 gives 0 and lower values go below 0, which callers drop.
                If numCol < 0 Then Return totalCols + numCol + 1
                ' Zero is never a valid position and reports failure.
                Return 0
            End If

            ' ── 2. 字符串处理 ──
            Dim colStr As String = ""
            Try
                colStr = colRef.ToString().Trim()
            Catch
                Return 0
            End Try

            If String.IsNullOrEmpty(colStr) Then Return 0

            ' 2a. 尝试数字
            Dim numVal As Integer
            ' Numeric strings follow the same rules as numbers, so "-1" resolves like -1.
            If Integer.TryParse(colStr, numVal) Then
                If numVal > 0 Then Return numVal
                If numVal < 0 Then Return totalCols + numVal + 1
                Return 0
            End If

            ' 2b. 纯字母（Excel列名）
            If Regex.IsMatch(colStr, "^[A-Za-z]{1,3}$") Then
                Return ColumnLetterToIndexInternal(colStr.ToUpper())
            End If

            ' 2c. 其他（标题名等）→ 交给 ResolveColumnRef
            Return ResolveColumnRef(arr, colStr)
        End Function

    End Class
End Namespace
