' Reorders, reshapes and transforms arrays passed in as Object: flipping rows, sorting
' one-dimensional arrays, sorting the rows of two-dimensional arrays by one or more columns,
' applying per-element text operations, and converting between two-dimensional and jagged forms.
' Each public method checks the rank through TryCast to Array, reads the lower and upper bound of
' every dimension, and fills a newly created result rather than writing into the input. The
' two-dimensional results keep the input's lower bounds. The row sorts share one path:
' ParseSortType and ParseColumnSpec validate the arguments, one ColumnSortKey per chosen cell is
' gathered into a MultiColumnSortKey per row, and Array.Sort reorders a parallel array of row
' indices that then drives the copy. Map and Map2D share CalcArithmetic, RegexExtract and
' InsertAtIndex, and Map2D gets its per-cell function from GetProcessor.
Imports System.Text.RegularExpressions

Namespace ArrayCOM
Partial Public Class ArrayCOM
    Implements IArrayCOM

    ''' <summary>
    ''' 将二维数组沿行轴翻转（上下翻转，第一维索引反转）
    ''' 类型保留版：适用于可拆装箱类型，无类型擦除，零精度损失
    ''' 支持 String(,), Integer(,), Double(,), Object(,), Variant 包装的二维数组等
    ''' </summary>
    ''' <param name="arr">输入的二维数组（可含混合类型，但建议实际传入强类型数组）</param>
    ''' <returns>翻转后的同类型二维数组（边界相同）</returns>
    Public Function Reverse2D(ByRef arr As Object) As Object Implements IArrayCOM.Reverse2D
        Try
            If arr Is Nothing Then Throw New ArgumentNullException("arr")

            ' TryCast accepts an array of any element type, so String(,), Integer(,) and Object(,)
            ' all pass, while a one- or three-dimensional array fails the Rank check.
            Dim sourceArray As Array = TryCast(arr, Array)
            If sourceArray Is Nothing OrElse sourceArray.Rank <> 2 Then
                Throw New ArgumentException("输入必须是二维数组")
            End If

            ' 获取原数组边界和维度大小
            Dim rowLowerBound As Integer = sourceArray.GetLowerBound(0)
            Dim rowUpperBound As Integer = sourceArray.GetUpperBound(0)
            Dim colLowerBound As Integer = sourceArray.GetLowerBound(1)
            Dim colUpperBound As Integer = sourceArray.GetUpperBound(1)

            ' Counts come from the bounds rather than GetLength alone so the loops can work with
            ' zero-based offsets and add the lower bound back. For arr(1 To 3, 1 To 2) this gives
            ' rowCount 3 and colCount 2.
            Dim rowCount As Integer = rowUpperBound - rowLowerBound + 1
            Dim colCount As Integer = colUpperBound - colLowerBound + 1

            ' 创建结果数组：元素类型与原数组完全一致（保留多态类型）
            ' sourceArray.GetType().GetElementType() 可获取原数组元素类型（如 String, Integer）
            ' 若为 Object(,) 类型，则元素类型为 Object，内部实际值保留原始类型
            Dim resultArray As Array = Array.CreateInstance(
                sourceArray.GetType().GetElementType(),
                New Integer() {rowCount, colCount},
                New Integer() {rowLowerBound, colLowerBound}
            )

            ' 执行行翻转：逐行复制，原顺序 i → 翻转后 (rowUpperBound - i)
            For i As Integer = 0 To rowCount - 1
                ' Reads from the bottom and writes from the top. With rows 1 To 3, offset 0 copies
                ' row 3 into row 1, offset 1 copies row 2 into row 2, and offset 2 copies row 1
                ' into row 3. The column index is the same on both sides.
                Dim sourceRow As Integer = rowUpperBound - i
                Dim destRow As Integer = rowLowerBound + i

                For j As Integer = 0 To colCount - 1
                    Dim col As Integer = colLowerBound + j
                    ' 原样复制元素（不转换 Object，不装箱，不丢失类型）
                    resultArray.SetValue(GetArrayValueSafely(sourceArray, sourceRow, col), destRow, col)
                Next
            Next

            Return resultArray

        Catch ex As Exception
            ' Every failure, including the argument checks above, reaches the caller as a plain
            ' Exception, so callers can match only on the message prefix and not on the exception
            ' type.
            Throw New Exception($"Reverse2D error: {ex.Message}")
        End Try
    End Function
    ''' <summary>
    ''' 获取1D数组排序（支持多种键排序类型，类型保留）
    ''' </summary>
    ''' <param name="arr">输入一维数组，如 {"1","12","3","5","2"}</param>
    ''' <param name="sortType">
    ''' 排序类型（默认"ta"）:
    ''' "text_asc"/"ta": 文本升序（字典顺序，"1"&lt;"12"&lt;"2"&lt;"3"）
    ''' "text_desc"/"td": 文本降序
    ''' "num_asc"/"na": 数字升序（"1"&lt;"2"&lt;"3"&lt;"5"&lt;"12"）
    ''' "num_desc"/"nd": 数字降序
    ''' </param>
    ''' <returns>排序后的一维数组，边界继承原数组，保持元素类型</returns>
    Public Function Sort1D(ByRef arr As Object, Optional sortType As String = "ta") As Object Implements IArrayCOM.Sort1D
        Try
            ' 参数验证与解析
            If arr Is Nothing Then Throw New ArgumentNullException(NameOf(arr))
            Dim sourceArray As Array = TryCast(arr, Array)
            If sourceArray Is Nothing OrElse sourceArray.Rank <> 1 Then
                Throw New ArgumentException("输入必须是一维数组")
            End If

            ' Parsing the mode first makes an unknown sortType fail before any element is read.
            Dim parsedMode As SortMode = ParseSortType(sortType)

            ' 边界信息
            Dim lowerBound As Integer = sourceArray.GetLowerBound(0)
            Dim upperBound As Integer = sourceArray.GetUpperBound(0)
            Dim elementCount As Integer = upperBound - lowerBound + 1

            ' --- 核心：索引映射排序（类型保留）---
            ' 步骤 1：提取所有元素的文本表示（用于比较）+ 记录原始索引
            Dim originalTexts(elementCount - 1) As String
            ' The comparison uses each element's ToString text; Nothing and DBNull both become the
            ' empty string, so they compare as equal to a real empty string.
            Dim originalIndices(elementCount - 1) As Integer
            For i As Integer = 0 To elementCount - 1
                ' 从数组值获取元素（保留原始类型）
                Dim elem = GetArrayValueSafely(sourceArray, lowerBound + i, -1)
                ' 空值安全
                originalTexts(i) = If(elem IsNot Nothing AndAlso elem IsNot DBNull.Value, elem.ToString(), "")
                ' These are zero-based offsets, not actual indices. The lower bound is added back
                ' when the elements are read again after sorting.
                originalIndices(i) = i  ' 记录该元素在原引用数组中的索引
            Next

            ' 步骤 2：组装为 (原索引, 文本值) 对，用于排序
            Dim sortList(elementCount - 1) As KeyValuePair(Of Integer, String)
            For i As Integer = 0 To elementCount - 1
                ' Pairing each offset with its text lets Array.Sort move the offset along with its
                ' key, so the original element can still be found after the keys are reordered.
                sortList(i) = New KeyValuePair(Of Integer, String)(originalIndices(i), originalTexts(i))
            Next

            ' 步骤 3：排序（使用 KeyValueComparer）
            Array.Sort(sortList, New KeyValueComparer(parsedMode))

            ' 步骤 4：根据排序后的原索引，重建元素数组（保留原始引用，类型不丢失）
            ' 创建与原数组相同边界和维度的结果数组
            Dim resultArray As Array = Array.CreateInstance(GetType(Object), New Integer() {elementCount}, New Integer() {lowerBound})
            ' The result is always an Object array with the input's lower bound. The values keep
            ' their runtime types, but a String() input comes back as Object() rather than
            ' String().
            For i As Integer = 0 To elementCount - 1
                ' 从原数组中获取排序后的原索引元素（保留原值和类型）
                Dim originalIndex = sortList(i).Key
                ' Example: for {"1","12","3"} with lower bound 0 and text ascending order, the
                ' sorted offsets would be 0, 1, 2 ("1" < "12" < "3"), and each element is fetched
                ' by lowerBound + offset.
                Dim elem = GetArrayValueSafely(sourceArray, lowerBound + originalIndex, -1)
                resultArray.SetValue(elem, lowerBound + i)
            Next
            Return resultArray

        Catch ex As Exception
            ' Wraps argument and comparer errors alike into a plain Exception with the "Sort1D
            ' error:" prefix.
            Throw New Exception($"Sort1D error: {ex.Message}")
        End Try
    End Function
    ''' <summary>
    ''' 二维数组指定列排序，支持单列或多列组合排序，类型强保留
    ''' </summary>
    ''' <param name="arr">输入二维数组（行=外部数组，列=内部固定，如 arr(1 To 30, 1 To 3)）</param>
    ''' <param name="columnSpec">要排序的列号（1-based），支持逗号分隔多列，如 "3" 或 "2,4,1"</param>
    ''' <param name="sortType">
    ''' 排序类型（默认"ta"）:
    ''' "text_asc"/"ta": 文本升序（"1"&lt;"12"&lt;"2"）
    ''' "text_desc"/"td": 文本降序
    ''' "num_asc"/"na": 数字升序（1&lt;2&lt;12）
    ''' "num_desc"/"nd": 数字降序
    ''' </param>
    ''' <returns>排序后的二维数组（行数/列数与输入一致，保留原类型），静态边界继承输入边界</returns>
    Public Function Sort2D(ByRef arr As Object, columnSpec As String, Optional sortType As String = "ta") As Object Implements IArrayCOM.Sort2D
        Try
            ' 1. 参数验证
            If arr Is Nothing Then Throw New ArgumentNullException(NameOf(arr))
            Dim sourceArray As Array = TryCast(arr, Array)
            If sourceArray Is Nothing OrElse sourceArray.Rank <> 2 Then
                Throw New ArgumentException("输入必须是二维数组")
            End If

            ' 解析列规范
            Dim cols = ParseColumnSpec(columnSpec)
            ' The single mode parsed here is applied to every column named in columnSpec;
            ' Sort2DAdvanced is the variant that takes a mode per column.
            Dim parsedMode As SortMode = ParseSortType(sortType)

            ' 获取原数组边界和维度
            Dim rowLowerBound As Integer = sourceArray.GetLowerBound(0)
            Dim rowUpperBound As Integer = sourceArray.GetUpperBound(0)
            Dim colLowerBound As Integer = sourceArray.GetLowerBound(1)
            Dim colUpperBound As Integer = sourceArray.GetUpperBound(1)

            Dim rowCount As Integer = rowUpperBound - rowLowerBound + 1
            ' Column numbers from the caller are counted from 1 whatever the array's own lower
            ' bound is, so colCount is the valid upper limit for them.
            Dim colCount As Integer = colUpperBound - colLowerBound + 1

            ' 验证列号有效性
            Dim resolvedCols(cols.Length - 1) As Integer
            For i As Integer = 0 To cols.Length - 1
                Dim col As Integer = cols(i)
                ' Any listed column outside 1..colCount rejects the whole call, and the error
                ' reaches the caller wrapped with the Sort2D prefix.
                If col < 1 OrElse col > colCount Then
                    Throw New ArgumentOutOfRangeException(NameOf(columnSpec), $"列号 {col} 超出范围 (1-{colCount})")
                End If
                ' Example: for arr(1 To 30, 1 To 3), column 3 resolves to index 3; for a
                ' zero-based array with 3 columns, the same column 3 resolves to index 2.
                resolvedCols(i) = colLowerBound + col - 1  ' 1-based 转实际索引
            Next

            ' 2. 构建排序键（每行一个，包含所有指定列的值）
            ' 每行创建一个 MultiColumnSortKey，存储该行所有指定列的键值
            Dim sortKeys(rowCount - 1) As MultiColumnSortKey

            ' One key set per row, with keys stored in the same order as the columns in
            ' columnSpec. Duplicate columns are kept, so a listed column can appear twice in a key
            ' set.
            For r As Integer = 0 To rowCount - 1
                Dim actualRow As Integer = rowLowerBound + r
                ' 为每列创建单独的 SortKey
                Dim colKeys(cols.Length - 1) As ColumnSortKey

                For c As Integer = 0 To cols.Length - 1
                    Dim actualCol As Integer = resolvedCols(c)
                    Dim elem = GetArrayValueSafely(sourceArray, actualRow, actualCol)

                    Dim sortKey As New ColumnSortKey With {.SortMode = parsedMode}

                    ' 处理空值和 DBNull
                    If elem Is Nothing OrElse elem Is DBNull.Value Then
                        ' Empty cells get empty text and are marked non-numeric, so in numeric
                        ' modes they depend on how the comparer treats non-numeric keys.
                        sortKey.TextValue = ""
                        sortKey.IsNumeric = False
                    Else
                        Dim text As String = elem.ToString()
                        sortKey.TextValue = text

                        ' 尝试解析数字
                        Dim numericValue As Double
                        ' The number is parsed with InvariantCulture and NumberStyles.Any, so
                        ' "1,234.5" and "1e3" count as numbers but "1,5" does not become 1.5. NaN
                        ' is excluded explicitly so it cannot act as a numeric key. Each key keeps
                        ' both its text and its number so the comparer can use either one.
                        sortKey.IsNumeric = Double.TryParse(text, System.Globalization.NumberStyles.Any,
                                          System.Globalization.CultureInfo.InvariantCulture,
                                          numericValue) AndAlso Not Double.IsNaN(numericValue)
                        If sortKey.IsNumeric Then sortKey.NumericValue = numericValue
                    End If

                    colKeys(c) = sortKey
                Next

                ' 保存该行的多列排序键
                sortKeys(r) = New MultiColumnSortKey(colKeys)
            Next

            ' 3. 创建行索引数组用于间接排序
            Dim rowIndices(rowCount - 1) As Integer
            For i As Integer = 0 To rowCount - 1
                ' The indices hold actual row numbers, not offsets, so the copy loop below can
                ' pass them straight to GetArrayValueSafely.
                rowIndices(i) = rowLowerBound + i
            Next

            ' 4. 执行排序（使用 MultiColumnSortKeyComparer 支持多列排序）
            Dim comparer As New MultiColumnSortKeyComparer()
            ' The two-array overload of Array.Sort moves each row index together with its key.
            ' Array.Sort is not a stable sort, so rows with equal keys can come out in any
            ' relative order.
            Array.Sort(sortKeys, rowIndices, comparer)

            ' 5. 构造结果二维数组（按排序后的顺序重新排列行）
            Dim resultArray As Array = Array.CreateInstance(GetType(Object), {rowCount, colCount}, {rowLowerBound, colLowerBound})

            For r As Integer = 0 To rowCount - 1
                ' Output row rowLowerBound + r takes every column of the source row that sorted
                ' into position r, so whole rows move together, including the columns that were
                ' not sort keys.
                Dim sourceRow As Integer = rowIndices(r)  ' 排序后的行在原数组中的索引
                For c As Integer = 0 To colCount - 1
                    Dim elem = GetArrayValueSafely(sourceArray, sourceRow, colLowerBound + c)
                    resultArray.SetValue(elem, rowLowerBound + r, colLowerBound + c)
                Next
            Next

            Return resultArray

        Catch ex As Exception
            ' As in the other sorts, any failure surfaces as a plain Exception whose message
            ' carries the "Sort2DAdvanced error:" prefix.
            Throw New Exception($"Sort2D error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' 二维数组多列排序（高级版），支持单列或多列组合排序
    ''' </summary>
    ''' <param name="arr">输入二维数组（行=外部数组，列=内部固定）</param>
    ''' <param name="columnSpecs">
    ''' 排序列规范，格式为 "列号1:排序类型,列号2:排序类型,..."
    ''' 示例：
    ''' - "1:ta" → 按第一列文本升序
    ''' - "1:ta,2:nd" → 先按第一列文本升序，再按第二列数字降序
    ''' - "3:num_desc" → 按第三列数字降序
    ''' </param>
    ''' <returns>排序后的二维数组，边界继承输入</returns>
    Public Function Sort2DAdvanced(ByRef arr As Object, columnSpecs As String) As Object Implements IArrayCOM.Sort2DAdvanced
        Try
            ' 1. 参数验证
            If arr Is Nothing Then Throw New ArgumentNullException(NameOf(arr))
            Dim sourceArray As Array = TryCast(arr, Array)
            If sourceArray Is Nothing OrElse sourceArray.Rank <> 2 Then
                Throw New ArgumentException("输入必须是二维数组")
            End If

            ' A blank spec is rejected before parsing because a spec made only of commas or spaces
            ' would otherwise produce no rules.
            If String.IsNullOrWhiteSpace(columnSpecs) Then
                Throw New ArgumentException("排序列规范不能为空")
            End If

            ' 2. 解析列规范
            Dim sortRules As New List(Of Tuple(Of Integer, SortMode))
            ' Rules keep the order they are written in, and each rule becomes one key slot per row
            ' in that same order.
            Dim specs = columnSpecs.Split(","c)

            For Each spec In specs
                Dim trimmed = spec.Trim()
                ' Empty segments are skipped, so a trailing comma such as "1:ta," is accepted.
                If String.IsNullOrEmpty(trimmed) Then Continue For

                Dim parts = trimmed.Split(":"c)
                ' A segment must split into exactly one column part and one mode part. "2" and
                ' "1:ta:x" are both rejected.
                If parts.Length <> 2 Then
                    Throw New ArgumentException($"排序规范格式错误：{trimmed}，应为 列号:排序类型")
                End If

                Dim colStr = parts(0).Trim()
                Dim colNum As Integer
                If Not Integer.TryParse(colStr, colNum) Then
                    Throw New ArgumentException($"无效的列号：{parts(0)}")
                End If

                ' Each rule uses the same aliases as Sort1D and Sort2D, so "2:nd" and "2:4" mean
                ' the same rule.
                Dim ruleMode = ParseSortType(parts(1).Trim())

                sortRules.Add(New Tuple(Of Integer, SortMode)(colNum, ruleMode))
            Next

            ' This is reachable when columnSpecs has characters but only empty segments, for
            ' example ", ,".
            If sortRules.Count = 0 Then
                Throw New ArgumentException("至少需要指定一列排序规则")
            End If

            ' 获取原数组边界和维度
            Dim rowLowerBound As Integer = sourceArray.GetLowerBound(0)
            Dim rowUpperBound As Integer = sourceArray.GetUpperBound(0)
            Dim colLowerBound As Integer = sourceArray.GetLowerBound(1)
            Dim colUpperBound As Integer = sourceArray.GetUpperBound(1)

            Dim rowCount As Integer = rowUpperBound - rowLowerBound + 1
            Dim colCount As Integer = colUpperBound - colLowerBound + 1

            ' 3. 验证列号并转换为实际索引
            Dim resolvedCols(sortRules.Count - 1) As Integer
            For i As Integer = 0 To sortRules.Count - 1
                Dim col As Integer = sortRules(i).Item1
                ' The validation and the 1-based to actual-index conversion match Sort2D, using
                ' the rule's column number.
                If col < 1 OrElse col > colCount Then
                    Throw New ArgumentOutOfRangeException(NameOf(columnSpecs), $"列号 {col} 超出范围 (1-{colCount})")
                End If
                resolvedCols(i) = colLowerBound + col - 1
            Next

            ' 4. 构建多列排序键
            Dim sortKeys(rowCount - 1) As MultiColumnSortKey

            For r As Integer = 0 To rowCount - 1
                Dim actualRow As Integer = rowLowerBound + r
                Dim colKeys(sortRules.Count - 1) As ColumnSortKey

                For c As Integer = 0 To sortRules.Count - 1
                    Dim actualCol As Integer = resolvedCols(c)
                    Dim elem = GetArrayValueSafely(sourceArray, actualRow, actualCol)

                    ' Unlike Sort2D, the mode comes from each rule, so one row's key set can mix
                    ' text and numeric modes, for example with "1:ta,2:nd".
                    Dim sortKey As New ColumnSortKey With {.SortMode = sortRules(c).Item2}

                    ' 处理空值和 DBNull
                    If elem Is Nothing OrElse elem Is DBNull.Value Then
                        sortKey.TextValue = ""
                        sortKey.IsNumeric = False
                    Else
                        Dim text As String = elem.ToString()
                        sortKey.TextValue = text

                        ' 尝试解析数字
                        Dim numericValue As Double
                        sortKey.IsNumeric = Double.TryParse(text, System.Globalization.NumberStyles.Any,
                                          System.Globalization.CultureInfo.InvariantCulture,
                                          numericValue) AndAlso Not Double.IsNaN(numericValue)
                        If sortKey.IsNumeric Then sortKey.NumericValue = numericValue
                    End If

                    colKeys(c) = sortKey
                Next

                ' 保存该行的多列排序键
                sortKeys(r) = New MultiColumnSortKey(colKeys)
            Next

            ' 5. 创建行索引数组用于间接排序
            Dim rowIndices(rowCount - 1) As Integer
            For i As Integer = 0 To rowCount - 1
                rowIndices(i) = rowLowerBound + i
            Next

            ' 6. 执行排序
            Dim comparer As New MultiColumnSortKeyComparer()
            ' Same parallel sort as Sort2D: rowIndices follows sortKeys, and the order of equal
            ' rows is not guaranteed.
            Array.Sort(sortKeys, rowIndices, comparer)

            ' 7. 构造结果二维数组
            Dim resultArray As Array = Array.CreateInstance(GetType(Object), {rowCount, colCount}, {rowLowerBound, colLowerBound})

            For r As Integer = 0 To rowCount - 1
                ' rowIndices now holds actual source row numbers in sorted order.
                Dim sourceRow As Integer = rowIndices(r)
                For c As Integer = 0 To colCount - 1
                    Dim elem = GetArrayValueSafely(sourceArray, sourceRow, colLowerBound + c)
                    resultArray.SetValue(elem, rowLowerBound + r, colLowerBound + c)
                Next
            Next

            Return resultArray

        Catch ex As Exception
            ' Parse errors from the rule string are wrapped here too, so an invalid column number
            ' reaches the caller as a plain Exception.
            Throw New Exception($"Sort2DAdvanced error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' 全局化批量处理一维数组，返回处理后的新数组
    ''' </summary>
    ''' <param name="inputArray">-输入的一维数组 (string[] / object[])</param>
    ''' <param name="mode">-1=四则运算, 2=正则提取, 3=字符串插入</param>
    ''' <param name="param">-根据 mode 不同代表不同参数 (运算符, 正则, 插入文本)</param>
    ''' <param name="val">-根据 mode 不同代表不同参数 (数值, 无, 插入位置)</param>
    ''' <returns>返回处理后的一维数组</returns>
    Public Function Map(inputArray As Object, mode As Integer, param As Object, Optional val As Object = Nothing) As Object Implements IArrayCOM.Map
        Try
            ' 1. 验证输入是否为数组
            If Not inputArray.GetType().IsArray Then
                Throw New ArgumentException("传入的参数不是数组")
            End If

            ' Arrays of reference types such as String() pass this cast through array covariance,
            ' while value-type arrays such as Integer() or Double(), and any two-dimensional
            ' array, fail it and reach the error below.
            Dim arr() As Object = TryCast(inputArray, Object())
            ' 处理 string[] 等情况
            If arr Is Nothing AndAlso TypeOf inputArray Is String() Then
                arr = CType(inputArray, String()).Cast(Of Object).ToArray()
            End If

            If arr Is Nothing Then
                Throw New ArgumentException("无法解析数组类型")
            End If

            ' The query is lazy; ToArray at the end runs it inside the Try, so per-element
            ' exceptions are also wrapped. The result is a zero-based String array whatever the
            ' input's lower bound was.
            Dim resultQuery As IEnumerable(Of String)
            ' 2. 根据 mode 分发处理逻辑 (Select时各不相同)
            Select Case mode
                Case 1 ' 模式1: 四则运算
                    Dim opStr As String = param.ToString()
                    Dim numVal As Double
                    ' Double.TryParse here uses the current culture, unlike the InvariantCulture
                    ' parsing used for sort keys, so the accepted decimal separator depends on the
                    ' machine.
                    If Not Double.TryParse(val.ToString(), numVal) Then
                        Throw New ArgumentException("模式 1 需要有效的数值参数 val")
                    End If
                    ' Nothing elements are turned into "" first. CalcArithmetic returns ""
                    ' unchanged, so the element stays "" in the result.
                    resultQuery = arr.Select(Function(x) CalcArithmetic(If(x, "").ToString(), opStr, numVal))

                Case 2 ' 模式2: 正则提取
                    Dim regexPattern As String = param.ToString()
                    ' The Regex is built once and shared by every element, so an invalid pattern
                    ' fails before any element is processed.
                    Dim regex As New Regex(regexPattern)
                    resultQuery = arr.Select(Function(x) RegexExtract(If(x, "").ToString(), regex))

                Case 3 ' 模式3: 字符串插入
                    Dim insertText As String = param.ToString()
                    Dim insertIdx As Integer
                    ' When val cannot be parsed, Integer.TryParse leaves insertIdx at 0, which
                    ' inserts at the start. When val is Nothing, "-1" is parsed and the text is
                    ' appended.
                    Integer.TryParse((If(val, "-1")).ToString(), insertIdx)
                    resultQuery = arr.Select(Function(x) InsertAtIndex(If(x, "").ToString(), insertText, insertIdx))

                Case Else
                    Throw New ArgumentException("未知的模式: " & mode)
            End Select

            ' 3. 返回结果数组
            Return resultQuery.ToArray()

        Catch ex As Exception
            ' Errors from every mode, including unknown modes and bad patterns, come back under
            ' the "VB.NET Error:" prefix.
            Throw New Exception("VB.NET Error: " & ex.Message)
        End Try
    End Function

    ' ================= 内部逻辑方法 =================
    Private Function CalcArithmetic(input As String, op As String, num As Double) As String
        Dim val As Double
        ' Text that does not parse as a number, including "", passes through unchanged, so a mixed
        ' column keeps its text cells.
        If Double.TryParse(input, val) Then
            ' ToUpper does not change the operator symbols; it only affects letters, and no letter
            ' operator is handled. Example: input "12" with "+" and 3 returns "15". An unknown
            ' operator such as "%" returns the input.
            Select Case op.ToUpper()
                Case "+" : Return (val + num).ToString()
                Case "-" : Return (val - num).ToString()
                Case "*" : Return (val * num).ToString()
                ' Dividing by zero does not throw for Double; it yields infinity or NaN, and that
                ' value's ToString text is returned.
                Case "/" : Return (val / num).ToString()
                Case Else : Return input
            End Select
        End If
        Return input
    End Function

    Private Function RegexExtract(input As String, regex As Regex) As String
        ' If the pattern has a capture group, the first group's text is returned; otherwise the
        ' whole match is returned. Example: pattern "(\d+)kg" on "5kg" returns "5", and "\d+" on
        ' "5kg" returns "5" as the whole match.
        Dim match = regex.Match(input)
        If match.Success Then
            ' Groups.Count includes group 0, the whole match, so a count above 1 means at least
            ' one capture group exists. If group 1 did not take part in the match, its Value is
            ' "".
            If match.Groups.Count > 1 Then Return match.Groups(1).Value
            Return match.Value
        End If
        ' A failed match yields "", so cells with no match become empty in the result.
        Return ""
    End Function

    Private Function InsertAtIndex(input As String, textToInsert As String, index As Integer) As String
        ' An empty input returns just the inserted text whatever the index is.
        If String.IsNullOrEmpty(input) Then Return textToInsert
        ' -1 is checked before the general negative case because it is the append sentinel and the
        ' default when no val is given.
        If index = -1 Then Return input & textToInsert ' 末尾追加

        ' Any other negative index prepends, and any index at or beyond the length appends, so no
        ' index can make Substring throw.
        If index < 0 Then
            Return textToInsert & input ' 负数插头部
        ElseIf index >= input.Length Then
            Return input & textToInsert ' 太长插尾部
        End If

        ' Example: "abcd" with "X" at 2 gives "ab" & "X" & "cd" = "abXcd".
        Return input.Substring(0, index) & textToInsert & input.Substring(index)
    End Function
    ''' <summary>
    ''' 二维数组指定列批量处理，返回处理后的新二维数组
    ''' </summary>
    ''' <param name="inputArray">输入的二维数组 (用作读取)</param>
    ''' <param name="mode">1=四则运算, 2=正则提取, 3=字符串插入</param>
    ''' <param name="param">不同模式对应参数 (运算符 / 正则表达式 / 插入内容)</param>
    ''' <param name="keyColumn">指定处理的列索引 (从 1 开始计数)</param>
    ''' <param name="val">不同模式对应参数 (数值 / / 插入位置)</param>
    ''' <returns>处理后返回新数组，保留原数组边界信息 (object[,])</returns>
    Public Function Map2D(inputArray As Object, mode As Integer, param As Object, Optional keyColumn As Integer = 1, Optional val As Object = Nothing) As Object Implements IArrayCOM.Map2D
        Try
            ' 1. 安全检查
            If inputArray Is Nothing Then Throw New ArgumentException("输入数组不能为 Nothing")
            Dim sourceArray As Array = TryCast(inputArray, Array)

            If sourceArray Is Nothing Then
                Throw New ArgumentException("传入的参数必须是数组")
            End If

            ' 强制检查是否为二维数组
            If sourceArray.Rank <> 2 Then
                ' The rank is checked separately from the cast so the message can report the
                ' actual rank.
                Throw New ArgumentException($"Map2D 仅支持二维数组，当前维数为 {sourceArray.Rank}")
            End If

            ' --- 核心逻辑 ---

            ' 获取边界信息
            Dim rowLower As Integer = sourceArray.GetLowerBound(0)
            Dim rowUpper As Integer = sourceArray.GetUpperBound(0)
            Dim colLower As Integer = sourceArray.GetLowerBound(1)
            Dim colUpper As Integer = sourceArray.GetUpperBound(1)

            Dim totalCols As Integer = (colUpper - colLower) + 1

            ' 校验列索引 (用户视角 1 -> 实际索引)
            If keyColumn < 1 OrElse keyColumn > totalCols Then
                ' keyColumn is counted from 1 regardless of colLower; for arr(0 To 9, 0 To 2),
                ' keyColumn 2 resolves to index 1.
                Throw New ArgumentOutOfRangeException(NameOf(keyColumn), $"列索引必须在 1 到 {totalCols} 之间")
            End If

            ' 计算目标列的实际边界索引
            Dim targetColIndex As Integer = colLower + (keyColumn - 1)

            ' 2. 准备结果数组 (复制原数组以保留边界信息和类型)
            ' 创建一个同样大小、同样边界的数组
            ' 即使是 Map2D，返回 object[,] 是通用的，因为新值可能是字符串/数字等
            ' 如果确定原数组是数字数组且运算都是数字，理论上可以优化，但为了安全起见，保持通用
            ' 首先创建边界数组
            Dim arrayBounds(1) As Integer
            ' The result gets the same lengths and lower bounds as the source, so the Array.Copy
            ' below, which copies in row-major order, puts every cell at the same row and column.
            ' Copying into an Object array boxes value-type elements.
            arrayBounds(0) = sourceArray.GetLength(0) ' 行数
            arrayBounds(1) = sourceArray.GetLength(1) ' 列数

            Dim lowerBounds(1) As Integer
            lowerBounds(0) = rowLower    ' 行起始索引
            lowerBounds(1) = colLower    ' 列起始索引

            ' 创建新数组
            Dim resultArray As Array = Array.CreateInstance(GetType(Object), arrayBounds, lowerBounds)

            ' 拷贝原数组内容到新数组
            Array.Copy(sourceArray, resultArray, sourceArray.Length)

            ' 3. 构造处理器 (根据 Mode)
            Dim processor As Func(Of Object, String) = GetProcessor(mode, param, val)

            ' 4. 遍历指定列进行处理
            For r As Integer = rowLower To rowUpper
                ' 获取原单元格的值
                Dim originalValue As Object = sourceArray.GetValue(r, targetColIndex)

                ' 执行计算
                ' 注意：处理器通常接收字符串或对象，这里传入原对象
                Dim processedStr As String = processor(If(originalValue, ""))

                ' 尝试转回合适的数值类型，保持数据质量
                Dim finalVal As Object = TryPreserveType(originalValue, processedStr)

                ' 写入新数组
                resultArray.SetValue(finalVal, r, targetColIndex)
            Next

            ' Only the target column has been rewritten; every other cell still holds the value
            ' copied from the source.
            Return resultArray

        Catch ex As ArgumentException
            ' Argument errors, including ArgumentOutOfRangeException from the column check and the
            ' mode errors raised by GetProcessor, are rethrown with their original type and
            ' message. Any other exception is wrapped.
            Throw
        Catch ex As Exception
            Throw New Exception("Map2D 操作错误: " & ex.Message)
        End Try
    End Function

    ' --- 辅助函数 ---

    Private Function GetProcessor(mode As Integer, param As Object, val As Object) As Func(Of Object, String)
        Select Case mode
            Case 1 ' Arithmetic
                ' Defaults differ from Map: a missing operator becomes "+" and a missing val
                ' becomes 0, so mode 1 with no extra arguments leaves numeric cells unchanged in
                ' value.
                Dim op As String = (If(param, "+")).ToString()
                Dim num As Double
                ' Parsing happens once here and the result is captured by the returned closure, so
                ' bad arguments fail before any cell is processed.
                If Not Double.TryParse((If(val, "0")).ToString(), num) Then
                    Throw New ArgumentException("模式 1 需要有效的数值参数 val")
                End If
                ' Cells reach the processor with Nothing already replaced by "", so x.ToString()
                ' receives a non-Nothing value from Map2D.
                Return Function(x) CalcArithmetic(x.ToString(), op, num)

            Case 2 ' Regex
                Dim p As String = (If(param, "")).ToString()
                ' Mode 2 rejects an empty pattern here, unlike Map, which would build a Regex from
                ' whatever param gives.
                If String.IsNullOrEmpty(p) Then Throw New ArgumentException("模式 2 需要有效的正则表达式")
                Dim regex As New Regex(p)
                Return Function(x) RegexExtract(x.ToString(), regex)

            Case 3 ' InsertString
                Dim txt As String = (If(param, "")).ToString()
                Dim idx As Integer
                ' Same index rule as Map: missing val appends, and unparsable text becomes 0 and
                ' inserts at the start.
                Integer.TryParse((If(val, "-1")).ToString(), idx)
                Return Function(x) InsertAtIndex(x.ToString(), txt, idx)

            Case Else
                ' This exception is an ArgumentException, so Map2D rethrows it unwrapped.
                Throw New ArgumentException("未知的模式: " & mode & "，支持 1=四则运算, 2=正则提取, 3=字符串插入")
        End Select
    End Function

    ''' <summary>
    ''' Decides what Map2D writes back for one cell. Only originals of the six listed numeric types
    ''' can come back as numbers, and they always come back as Double rather than their own type.
    ''' Example: Integer 10 processed by "*" 2.5 gives "25" and is stored as Double 25. A String
    ''' original "10" gives the String "25". A numeric original whose processed text does not parse,
    ''' such as the regex result "", is stored as that text.
    ''' </summary>
    Private Function TryPreserveType(original As Object, processed As String) As Object
        ' 如果原始值是数字类型，且处理后的字符串能解析为数字，尝试保留为 Double
        ' 对于 Arithmetic 模式，通常结果是数字
        If TypeOf original Is Double OrElse TypeOf original Is Integer OrElse TypeOf original Is Decimal OrElse TypeOf original Is Single OrElse TypeOf original Is Long OrElse TypeOf original Is Short Then
            Dim dbl As Double
            ' Double.TryParse with the current culture, matching CalcArithmetic's ToString output
            ' on the same machine.
            If Double.TryParse(processed, dbl) Then
                ' 尽量保持原始精度，最简单就是返回 Double
                Return dbl
            End If
        End If

        ' 其他情况返回处理后的字符串
        Return processed
    End Function
    ' ========== 私有辅助函数 ==========
    ''' <summary>
    ''' 解析列规范字符串，返回列号数组
    ''' </summary>
    Private Shared Function ParseColumnSpec(spec As String) As Integer()
        ' Nothing, "" and whitespace are all rejected up front.
        If String.IsNullOrWhiteSpace(spec) Then
            Throw New ArgumentException("列规范不能为空")
        End If

        ' Segments are not filtered, so "1,,2" fails on its empty segment instead of being skipped
        ' as Sort2DAdvanced does.
        Dim parts() As String = spec.Split(","c)
        Dim result As New List(Of Integer)()
        For Each part In parts
            Dim trimmed = part.Trim()
            Dim v As Integer = 0
            Select Case True
                ' Select Case True runs the first Case whose expression is True, so this branch is
                ' taken exactly when the segment parses as an Integer. Example: "2, 4,1" gives {2,
                ' 4, 1}.
                Case Integer.TryParse(trimmed, v)
                    result.Add(CInt(trimmed))
                Case Else
                    Throw New ArgumentException($"无效的列号: '{trimmed}'")
            End Select
        Next

        ' Range checks happen in the caller, which knows the column count; here 0 or negative
        ' numbers are still accepted.
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' 解析排序类型字符串
    ''' </summary>
    Private Shared Function ParseSortType(sortType As String) As SortMode
        ' Trimming and lower-casing make " NA " equal to "na". A Nothing sortType stays Nothing,
        ' matches no Case, and reaches the error below.
        Dim st = sortType?.Trim().ToLowerInvariant()
        Select Case st
            ' Each mode has four spellings: short and long names, an abbreviation and a digit, so
            ' "1" through "4" select modes by number.
            Case "text_asc", "text_ascending", "ta", "1" : Return SortMode.TextAscending
            Case "text_desc", "text_descending", "td", "2" : Return SortMode.TextDescending
            Case "num_asc", "numeric_ascending", "na", "3" : Return SortMode.NumericAscending
            Case "num_desc", "numeric_descending", "nd", "4" : Return SortMode.NumericDescending
            ' The message quotes the original, untrimmed input so the caller sees exactly what was
            ' passed.
            Case Else
                Throw New ArgumentException($"未知排序类型: '{sortType}'. 支持: text_asc, text_desc, num_asc, num_desc")
        End Select

    End Function

    ' ===================== 二维数组互转一维数组功能实现 =====================
    ''' <summary>
    ''' 将二维数组转换为一维数组的二维数组（支持仅按行/仅按列转换，类型保留）
    ''' </summary>
    ''' <param name="sourceData">需要转换的二维数组（类型：Object -> Array）</param>
    ''' <param name="byColumns">
    ''' 转换方式：
    ''' False（默认）：按行转换（格式1，返回第一维=行数的一维数组组）
    ''' True：按列转换（格式4，返回第一维=列数的一维数组组）
    ''' </param>
    ''' <returns>
    ''' 按行：Object[]（第一维=行数，每个元素为 Object[]，包含该行的所有列元素）
    ''' 按列：Object[]（第一维=列数，每个元素为 Object[]，包含该列的所有行元素）
    ''' </returns>
    Public Function Convert2DToJaggedArray(sourceData As Object, Optional byColumns As Boolean = False) As Object() Implements IArrayCOM.Convert2DToJaggedArray
        ' 强制类型转换：确保输入为 Array 类型
        Dim sourceArray As Array = TryCast(sourceData, Array)
        ' This method has no Try block, so this ArgumentException reaches the caller with its type
        ' and parameter name unchanged.
        If sourceArray Is Nothing OrElse sourceArray.Rank <> 2 Then
            Throw New ArgumentException("输入必须是一个二维数组", "sourceData")
        End If

        ' 获取原二维数组的维度边界
        Dim rowLowerBound As Integer = sourceArray.GetLowerBound(0) ' 行起始索引
        Dim rowUpperBound As Integer = sourceArray.GetUpperBound(0) ' 行结束索引
        Dim colLowerBound As Integer = sourceArray.GetLowerBound(1) ' 列起始索引
        Dim colUpperBound As Integer = sourceArray.GetUpperBound(1) ' 列结束索引

        ' 计算原数组的实际行数（r）和列数（c）
        Dim rowCount As Integer = rowUpperBound - rowLowerBound + 1
        ' A zero-length dimension gives a count of 0, and the result is then an empty outer array
        ' or inner arrays with no elements.
        Dim colCount As Integer = colUpperBound - colLowerBound + 1

        ' byColumns False yields one inner array per row and True one per column. Example: a 2x3
        ' source gives 2 arrays of 3 by rows, or 3 arrays of 2 by columns.
        If Not byColumns Then
            ' ========== 格式1：按行转换（返回第一维=行数的二维数组）==========
            ' 创建结果数组：第一维长度=行数r，每个元素为 Object[]（该行的所有列）
            Dim rowJaggedArray(rowCount - 1) As Object

            ' 遍历所有行，每行创建一个 Object[] 存储该行的所有列元素
            For r As Integer = 0 To rowCount - 1
                ' Inner arrays are always zero-based whatever the source bounds are, so source
                ' cell (1,1) of a 1-based array ends up at result(0)(0).
                Dim actualRow As Integer = r + rowLowerBound
                Dim rowElements(colCount - 1) As Object

                ' 遍历当前行的所有列，提取元素
                For c As Integer = 0 To colCount - 1
                    Dim actualCol As Integer = c + colLowerBound
                    ' GetValue returns the stored object, boxing value-type elements, so values
                    ' keep their runtime types inside the Object arrays.
                    rowElements(c) = sourceArray.GetValue(actualRow, actualCol)
                Next

                rowJaggedArray(r) = rowElements
            Next

            Return rowJaggedArray
        Else
            ' ========== 格式4：按列转换（返回第一维=列数的二维数组）==========
            ' 创建结果数组：第一维长度=列数c，每个元素为 Object[]（该列的所有行）
            Dim colJaggedArray(colCount - 1) As Object

            ' 遍历所有列，每列创建一个 Object[] 存储该列的所有行元素
            For c As Integer = 0 To colCount - 1
                ' The column branch reads the same cells in transposed order: inner array c holds
                ' column colLowerBound + c from top to bottom.
                Dim actualCol As Integer = c + colLowerBound
                Dim colElements(rowCount - 1) As Object

                ' 遍历当前列的所有行，提取元素（转置核心逻辑）
                For r As Integer = 0 To rowCount - 1
                    Dim actualRow As Integer = r + rowLowerBound
                    colElements(r) = sourceArray.GetValue(actualRow, actualCol)
                Next

                colJaggedArray(c) = colElements
            Next

            Return colJaggedArray
        End If
    End Function

    ''' <summary>
    ''' 把二维数组拆成一维数组组：byRows=True 每行一个 Object()，False 每列一个（ConvertJaggedArrayTo2D 的逆操作）
    ''' </summary>
    Public Function Flatten2DToArrayOfArrays(ByRef arr2D As Object, byRows As Boolean) As Object Implements IArrayCOM.Flatten2DToArrayOfArrays
        ' Flips the flag because Convert2DToJaggedArray takes byColumns: byRows True calls it with
        ' False, giving one array per row.
        Return Convert2DToJaggedArray(arr2D, Not byRows)
    End Function

    ''' <summary>
    ''' 将一维数组的二维数组转换为新的二维数组（支持按行/按列解析，类型保留）
    ''' </summary>
    ''' <param name="arrayOfArrays">需要转换的一维数组的二维数组（第一维=行数/列数，第二维=元素数组）</param>
    ''' <param name="byRows">
    ''' 解析方式：
    ''' True：按行解析（第一维=行数r，第二维=该行列数c）
    ''' False：按列解析（第一维=列数c，第二维=该列行数r）
    ''' </param>
    ''' <returns>转换后的新二维数组（1-based 索引）</returns>
    Public Function ConvertJaggedArrayTo2D(ByRef arrayOfArrays As Object, byRows As Boolean) As Object Implements IArrayCOM.ConvertJaggedArrayTo2D
        Try
            ' 1. 基础类型与空值校验（支持 Array 或 ListCOM）
            If arrayOfArrays Is Nothing Then Throw New ArgumentNullException(NameOf(arrayOfArrays))

            ' Both accepted input kinds are copied into this list first, so the checks and the
            ' copy below only deal with a zero-based list.
            Dim jSources As New List(Of Object)()
            Dim jLen As Integer = 0

            ' 统一提取数据：若是 ListCOM 转 List(Of Object) 处理，兼容 Array
            If TypeOf arrayOfArrays Is Global.VelreDex.ListCOM.ListCOM Then
                Dim lcom As Global.VelreDex.ListCOM.ListCOM = CType(arrayOfArrays, Global.VelreDex.ListCOM.ListCOM)
                ' Items are read by zero-based position 0..Count-1.
                jLen = lcom.Count
                ' Empty input is rejected because the first element sets the expected length.
                If jLen = 0 Then Throw New ArgumentException("输入 ListCOM 不能为空")

                Dim i As Integer
                For i = 0 To jLen - 1
                    jSources.Add(lcom.Item(i))
                Next

            ElseIf TypeOf arrayOfArrays Is Array Then
                Dim arr As Array = CType(arrayOfArrays, Array)
                ' Only the outer array must be one-dimensional; its lower bound may be anything
                ' because the items are re-indexed from 0 in jSources.
                If arr.Rank <> 1 Then Throw New ArgumentException("外层必须是一维数组")
                Dim lb As Integer = arr.GetLowerBound(0)
                Dim ub As Integer = arr.GetUpperBound(0)
                jLen = ub - lb + 1
                If jLen = 0 Then Throw New ArgumentException("输入数组不能为空")
                For i As Integer = lb To ub
                    jSources.Add(arr.GetValue(i))
                Next
            Else
                ' Any other type, including a two-dimensional array, is rejected here and then
                ' wrapped by the catch below.
                Throw New ArgumentException("外层必须是一维数组或 ListCOM")
            End If

            ' 2. 校验每个子元素的完整性、长度
            Dim baseElement As Object = jSources(0)
            ' The first element sets the length that every other element must match.
            If baseElement Is Nothing Then
                Throw New ArgumentException("子元素不能为 Nothing")
            End If
            ' GetJaggedElementLength measures each element, whether it is a sub-array or a
            ' ListCOM, so a mix of the two is allowed as long as the lengths agree.
            Dim elementLength As Integer = GetJaggedElementLength(baseElement)
            If elementLength = 0 Then Throw New ArgumentException("子数组/子 ListCOM 不能为空")

            ' Starts at 1 because element 0 was checked above. Error messages report positions
            ' counted from 1, so jSources(1) is reported as index 2.
            For i As Integer = 1 To jLen - 1
                Dim currElement As Object = jSources(i)
                If currElement Is Nothing Then
                    Throw New ArgumentException($"索引 {i + 1} 处的子元素为 Nothing")
                End If
                Dim currLength As Integer = GetJaggedElementLength(currElement)
                If currLength = 0 Then
                    Throw New ArgumentException($"索引 {i + 1} 处的子数组/子 ListCOM 为空")
                End If
                ' Rows of different lengths cannot form a rectangular grid, so a single mismatch
                ' rejects the whole input.
                If currLength <> elementLength Then
                    Throw New ArgumentException($"子数组长度不一致：期望 {elementLength}，实际 {currLength}")
                End If
            Next

            ' 3. 确定新二维数组的最终维度（行数 x 列数）
            '    byRows=True：jLen=行数r，elementLength=列数c
            '    byRows=False：jLen=列数c，elementLength=行数r
            Dim rowCount As Integer, colCount As Integer
            ' The outer count becomes rows when byRows is True and columns otherwise. Example:
            ' three elements of length 2 give a 3x2 grid by rows or a 2x3 grid by columns.
            If byRows Then
                rowCount = jLen
                colCount = elementLength
            Else
                rowCount = elementLength
                colCount = jLen
            End If

            ' 4. 创建1-based索引的新二维数组
            Dim twoDArray As Array = Create1Based2DArray(rowCount, colCount, False)

            ' 5. 赋值：按解析方式映射一维数组的二维数组到新二维数组
            If byRows Then
                ' 按行解析：jIdx=行索引（1-based），eIdx=列索引（1-based）
                For jIdx As Integer = 1 To jLen
                    For eIdx As Integer = 1 To elementLength
                        ' Indices run from 1 to match the 1-based grid, and GetJaggedElementValue
                        ' is called with the zero-based position. Example: with byRows True, item
                        ' 1 of element 0 is written to cell (1, 2).
                        twoDArray.SetValue(GetJaggedElementValue(jSources(jIdx - 1), eIdx - 1), jIdx, eIdx)
                    Next
                Next
            Else
                ' 按列解析：jIdx=列索引（1-based），eIdx=行索引（1-based）
                For jIdx As Integer = 1 To jLen
                    For eIdx As Integer = 1 To elementLength
                        ' Row and column are swapped compared with the branch above, so each
                        ' element fills one column. Item 2 of element 1 is written to cell (3, 2).
                        twoDArray.SetValue(GetJaggedElementValue(jSources(jIdx - 1), eIdx - 1), eIdx, jIdx)
                    Next
                Next
            End If

            ' 6. 返回新二维数组
            Return twoDArray

        Catch ex As Exception
            ' Validation failures from the checks above reach the caller as a plain Exception with
            ' the "ConvertJaggedArrayTo2D error:" prefix.
            Throw New Exception($"ConvertJaggedArrayTo2D error: {ex.Message}")
        End Try
    End Function

End Class
End Namespace
