' Filters, classifies and reverses arrays handed in from COM callers, reading them through their
' own lower bounds so that 0-based and 1-based arrays both work. CrossCheck2D groups rows by one
' column and keeps the groups whose relationship to a second column matches a requested kind.
' Filter1D and Filter2D keep elements or rows that match a VB Like pattern. Filter2DByRegex
' returns a same-shaped copy with one column rewritten by a regex result. Filter2DAdvanced turns
' its arguments into condition objects through AdvParseFilterConditions, AdvResolveColToIndex and
' AdvLoadHeaderCache, then ANDs them over the rows and can rank the survivors by max or min. Most
' methods wrap failures in an Exception prefixed with the method name, while Filter2DAdvanced
' returns Nothing instead.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Namespace ArrayCOM
    Partial Public Class ArrayCOM
        Implements IArrayCOM

        ''' <summary>
        ''' 交叉检查 2D 数组：按分组列分组，检查列值重复情况
        ''' 1 = 一对一（组内只有一行）
        ''' 2 = 一对多（组内多行且检查列值全相同）
        ''' 3 = 多对多（组内多行且检查列值不止一种）
        ''' </summary>
        ''' <param name="data">输入的 2D 数组</param>
        ''' <param name="groupColumn">分组列名（如 "B" 或 "B,C"）</param>
        ''' <param name="checkColumn">检查列名（如 "C"）</param>
        ''' <param name="returnType">返回数据类型：1=一对一, 2=一对多, 3=多对多（默认=3）</param>
        ''' <returns>筛选出的 2D 数组（所有行一次性输出）</returns>
        Public Function CrossCheck2D(ByVal data As Object, ByVal groupColumn As Object,
                                    ByVal checkColumn As Object,
                                    Optional ByVal returnType As Integer = 3) As Object Implements IArrayCOM.CrossCheck2D
            ' Works in two passes: the first buckets row indices by group key, and the second
            ' classifies each bucket and copies the rows of matching buckets into one result
            ' array.
            Try
                ' 验证输入
                Dim arr As Array = TryCast(data, Array)
                ' Only the rank is checked. Any lower bounds are accepted, because every index
                ' below is an offset from GetLowerBound.
                If arr Is Nothing OrElse arr.Rank <> 2 Then
                    Throw New ArgumentException("Input must be a 2D array.")
                End If

                ' returnType 验证
                If returnType < 1 OrElse returnType > 3 Then returnType = 3

                ' 获取数组边界
                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                ' GetLength gives the column count whatever the lower bound is. It is used only to
                ' size the output and copy whole rows.
                Dim colCount As Integer = arr.GetLength(1)

                ' 解析分组列和检查列
                Dim groupColIndices As List(Of Integer) = ResolveColumnsForArray(arr, groupColumn)
                ' An empty list from ResolveColumnsForArray means the spec mapped to no column, so
                ' the call is rejected instead of grouping on a guessed column.
                If groupColIndices.Count = 0 Then
                    Throw New ArgumentException("无法解析分组列参数")
                End If

                Dim checkColIndices As List(Of Integer) = ResolveColumnsForArray(arr, checkColumn)
                If checkColIndices.Count = 0 Then
                    Throw New ArgumentException("无法解析检查列参数")
                End If

                ' 只使用第一个分组列和第一个检查列
                Dim groupColIdx As Integer = groupColIndices(0)
                ' Only the first resolved index of each spec is used, so a group spec such as
                ' "B,C" groups on B alone.
                Dim checkColIdx As Integer = checkColIndices(0)

                ' 数组列索引（绝对索引）
                Dim groupColAbs As Integer = colLower + (groupColIdx - 1)
                ' Resolved indices are treated as 1-based positions. With colLower = 1,
                ' checkColIdx = 3 gives absolute column 3; with a 0-based array the same spec
                ' gives column 2.
                Dim checkColAbs As Integer = colLower + (checkColIdx - 1)

                ' 第一遍：构建分组
                ' 结构：Dictionary(Of groupKey, List(Of 行索引))  和  Dictionary(Of groupKey, HashSet(Of checkValue))
                Dim groupRowMap As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
                ' Both maps and the value sets compare case-insensitively, so keys "abc" and "ABC"
                ' share one group, and check values "x" and "X" count as a single distinct value.
                Dim groupCheckVals As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
                ' Records keys in first-seen order, so output groups appear in the order their key
                ' first occurs in the input.
                Dim groupKeyOrder As New List(Of String)

                For r As Integer = rowLower To rowUpper
                    ' 获取分组列的值
                    Dim keyVal As Object = GetArrayValueSafely(arr, r, groupColAbs)
                    ' Rows whose group cell is Nothing, DBNull or an error value join no group, so
                    ' they never appear in any returnType's output.
                    If keyVal Is Nothing OrElse IsDBNull(keyVal) OrElse IsError(keyVal) Then Continue For

                    Dim keyStr As String = keyVal.ToString().Trim()
                    ' A key that is only whitespace trims to empty and is skipped in the same way
                    ' as a missing key.
                    If String.IsNullOrEmpty(keyStr) Then Continue For

                    ' 获取检查列的值
                    Dim checkVal As Object = GetArrayValueSafely(arr, r, checkColAbs)
                    ' A missing, DBNull or error check cell becomes "" and still counts as a
                    ' distinct value. A group holding "x" and one blank check cell is therefore
                    ' classed as 3, not 2.
                    Dim checkStr As String = ""
                    If checkVal IsNot Nothing AndAlso Not IsDBNull(checkVal) AndAlso Not IsError(checkVal) Then
                        checkStr = checkVal.ToString().Trim()
                    End If

                    ' 按分组键分组
                    If Not groupRowMap.ContainsKey(keyStr) Then
                        groupRowMap(keyStr) = New List(Of Integer)()
                        groupCheckVals(keyStr) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        groupKeyOrder.Add(keyStr)
                    End If
                    ' Row indices are appended in ascending source order, so rows inside a group
                    ' keep their original order.
                    groupRowMap(keyStr).Add(r)
                    groupCheckVals(keyStr).Add(checkStr)
                Next

                ' 第二遍：判定关系类型并筛选
                ' 1=一对一, 2=一对多, 3=多对多
                Dim matchedIndices As New List(Of Integer)

                For Each keyStr As String In groupKeyOrder
                    Dim rowCount As Integer = groupRowMap(keyStr).Count
                    ' Counts distinct trimmed, case-insensitive check values in the group;
                    ' rowCount counts every row, including repeats.
                    Dim uniqueCheck As Integer = groupCheckVals(keyStr).Count

                    Dim queryType As Integer
                    ' A single-row group is type 1 whatever its check value. For example, key A
                    ' with check values "x","x" has 2 rows and 1 distinct value, so it is type 2;
                    ' key B with "x","y" is type 3.
                    If rowCount = 1 Then
                        queryType = 1  ' 一对一
                    ElseIf uniqueCheck = 1 Then
                        queryType = 2  ' 一对多
                    Else
                        queryType = 3  ' 多对多
                    End If

                    ' Whole groups are appended one after another, so the output is ordered by
                    ' group rather than by source row. Rows keyed A, B, A that are all type 3 come
                    ' out as A, A, B.
                    If queryType = returnType Then
                        matchedIndices.AddRange(groupRowMap(keyStr))
                    End If
                Next

                ' 如果没有匹配行，返回空数组
                If matchedIndices.Count = 0 Then
                    ' When nothing matches, the result comes from Create1Based2DArray with zero
                    ' sizes rather than Nothing.
                    Return Create1Based2DArray(0, 0, False)
                End If

                ' 一次性构建返回数组
                Dim resultArr As Array = Create1Based2DArray(matchedIndices.Count, colCount, False)
                For i As Integer = 1 To matchedIndices.Count
                    For j As Integer = 1 To colCount
                        ' colLower + j - 1 maps output column j back to the source column,
                        ' whatever the source lower bound is.
                        resultArr.SetValue(GetArrayValueSafely(arr, matchedIndices(i - 1), colLower + j - 1), i, j)
                    Next
                Next
                Return resultArr

            Catch ex As Exception
                ' Every failure, including the argument checks above, reaches the caller as a
                ' plain Exception whose message is the original text after the method prefix.
                Throw New Exception($"CrossCheck2D error: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' 过滤 1D 数组：使用 VB Like 和通配符筛选元素
        ''' 空元素自动跳过，不产生空值
        ''' </summary>
        ''' <param name="data">输入的 1D 数组</param>
        ''' <param name="pattern">筛选模式（支持 *, ?, #, [...]）</param>
        ''' <returns>筛选出的 1D 数组（从 0 开始）</returns>
        Public Function Filter1D(ByVal data As Object, ByVal pattern As String) As Object Implements IArrayCOM.Filter1D
            ' Accepts any lower bound, but always returns a 0-based Object array holding only the
            ' kept elements.
            Try
                ' 验证输入
                If String.IsNullOrEmpty(pattern) Then
                    Throw New ArgumentException("Pattern cannot be null or empty.")
                End If

                Dim arr1D As Array
                ' Non-arrays and multi-dimensional arrays are both rejected with the same message.
                If TypeOf data Is Array Then
                    arr1D = CType(data, Array)
                    If arr1D.Rank <> 1 Then Throw New ArgumentException("Input must be a 1D array.")
                Else
                    Throw New ArgumentException("Input must be a 1D array.")
                End If

                ' 获取数组边界
                Dim lowerBound As Integer = arr1D.GetLowerBound(0)
                Dim upperBound As Integer = arr1D.GetUpperBound(0)

                ' 收集匹配的元素（跳过空元素）
                Dim filteredList As New List(Of Object)
                For i As Integer = lowerBound To upperBound
                    ' The value is read through the shared helper with -1 as the column argument,
                    ' the same form Reverse1D uses for its 1D reads.
                    Dim value As Object = GetArrayValueSafely(arr1D, i, -1)
                    ' 跳过空元素
                    If value Is Nothing OrElse IsDBNull(value) OrElse IsError(value) Then Continue For
                    ' CStr turns non-string values into text for matching; numeric 12 becomes
                    ' "12", so the pattern "1#" keeps it. The original value, not its text, is
                    ' what is stored in the result.
                    Dim valueStr As String = If(value Is Nothing, "", CStr(value))
                    ' Like must match the whole string: "A*" keeps "Apple" but not "pApple", "?"
                    ' matches exactly one character and "#" matches one digit.
                    If valueStr Like pattern Then filteredList.Add(value)
                Next

                ' When nothing matches, ToArray gives a zero-length array, not Nothing.
                Return filteredList.ToArray()

            Catch ex As Exception
                Throw New Exception($"Filter1D error: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' 过滤 2D 数组：使用指定列的值进行 Like 筛选
        ''' KeyColumn 作为 Filter1D 的条件列，符合 pattern 的行被收集返回
        ''' 空元素自动跳过
        ''' </summary>
        ''' <param name="data">输入 2D 数组</param>
        ''' <param name="keyColumn">条件列索引（从 1 开始）</param>
        ''' <param name="pattern">筛选模式（支持 VB Like 语法）</param>
        ''' <returns>筛选出的 2D 数组（从 1 开始索引，保留全部列）</returns>
        Public Function Filter2D(ByVal data As Object, ByVal keyColumn As Integer, ByVal pattern As String) As Object Implements IArrayCOM.Filter2D
            ' keyColumn is 1-based relative to the array's first column, whatever the actual
            ' column lower bound is.
            Try
                ' 验证输入
                If String.IsNullOrEmpty(pattern) Then
                    Throw New ArgumentException("Pattern cannot be null or empty.")
                End If

                Dim arr As Array = TryCast(data, Array)
                If arr Is Nothing OrElse arr.Rank <> 2 Then Throw New ArgumentException("Input must be a 2D array.")

                ' 获取数组边界
                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                Dim colUpper As Integer = arr.GetUpperBound(1)
                Dim colCount As Integer = colUpper - colLower + 1

                ' 验证 keyColumn
                If keyColumn < 1 OrElse keyColumn > colCount Then
                    Throw New ArgumentOutOfRangeException("keyColumn", $"Key column must be between 1 and {colCount}.")
                End If

                ' For example, keyColumn 2 on a 0-based array reads column index 1, and on a
                ' 1-based array it reads column index 2.
                Dim keyColIndex As Integer = colLower + (keyColumn - 1)

                ' 收集匹配行的数据
                Dim matchedIndices As New List(Of Object())
                For i As Integer = rowLower To rowUpper
                    ' 跳过空值和错误值
                    Dim keyValue As Object = GetArrayValueSafely(arr, i, keyColIndex)
                    ' An empty string is not skipped here; it goes to Like, where "" Like "*" is
                    ' True.
                    If keyValue Is Nothing OrElse IsDBNull(keyValue) OrElse IsError(keyValue) Then Continue For

                    ' Like 比较
                    Dim keyStr As String = If(keyValue Is Nothing, "", CStr(keyValue))
                    If keyStr Like pattern Then
                        ' 匹配的行，收集所有列的数据（保留全部列）
                        Dim rowData(colCount - 1) As Object
                        For c As Integer = 0 To colCount - 1
                            rowData(c) = GetArrayValueSafely(arr, i, colLower + c)
                        Next
                        matchedIndices.Add(rowData)
                    End If
                Next

                ' 如果没有匹配行，返回空数组
                If matchedIndices.Count = 0 Then
                    ' As in CrossCheck2D, no match yields a zero-sized Create1Based2DArray result
                    ' instead of Nothing.
                    Return Create1Based2DArray(0, 0, False)
                End If

                ' 构建返回数组
                Dim result As Array = Create1Based2DArray(matchedIndices.Count, colCount, False)
                For i As Integer = 1 To matchedIndices.Count
                    For j As Integer = 1 To colCount
                        ' Output is 1-based and keeps every column; j - 1 indexes the 0-based row
                        ' buffer filled above.
                        result.SetValue(matchedIndices(i - 1)(j - 1), i, j)
                    Next
                Next

                Return result

            Catch ex As Exception
                Throw New Exception($"Filter2D error: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' 按正则表达式过滤 2D 数组行
        ''' 指定列的内容用正则模式匹配，匹配结果写回该列，其余列保持原值
        ''' </summary>
        ''' <param name="data">输入的 2D 数组</param>
        ''' <param name="pattern">正则表达式模式</param>
        ''' <param name="keyColumn">目标列（第 N 出现的列，从 1 开始，默认 1）</param>
        ''' <param name="returnOriginal">True=返回匹配内容（有分组时取第一个分组），未匹配时填 emptyValue；False=返回是否匹配（Boolean）</param>
        ''' <param name="emptyValue">不符合过滤条件时填充的空值（默认为 null）</param>
        ''' <returns>与原数据相同形状的 2D 数组，所有列保留并按需置空</returns>
        Public Function Filter2DByRegex(ByVal data As Object, ByVal pattern As String,
                                  Optional ByVal keyColumn As Integer = 1,
                                  Optional ByVal returnOriginal As Boolean = False,
                                  Optional ByVal emptyValue As Object = Nothing) As Object Implements IArrayCOM.Filter2DByRegex
            ' Removes no rows: every row and column is copied, and only the key column's cell in
            ' each row is replaced by a match result.
            Try
                ' 处理 COM 端 ByRef 传入的 Missing 值
                If TypeOf emptyValue Is System.Reflection.Missing Then emptyValue = Nothing
                ' 验证输入
                If String.IsNullOrEmpty(pattern) Then
                    Throw New ArgumentException("Pattern cannot be null or empty.")
                End If

                Dim arr As Array
                If TypeOf data Is Array Then
                    arr = CType(data, Array)
                    If arr.Rank <> 2 Then Throw New ArgumentException("Input must be a 2D array.")
                Else
                    Throw New ArgumentException("Input must be a 2D array.")
                End If

                ' 获取数组边界
                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                Dim colUpper As Integer = arr.GetUpperBound(1)
                Dim colCount As Integer = colUpper - colLower + 1

                ' 验证 keyColumn
                If keyColumn < 1 OrElse keyColumn > colCount Then
                    Throw New ArgumentOutOfRangeException("keyColumn", $"Key column must be between 1 and {colCount}.")
                End If

                Dim keyColIndex As Integer = colLower + (keyColumn - 1)

                ' 编译正则表达式
                Dim regex As New Regex(pattern, RegexOptions.Compiled)

                ' 创建结果数组（保持原形状）
                Dim lengths(1) As Integer
                lengths(0) = arr.GetLength(0)
                lengths(1) = arr.GetLength(1)
                Dim lowerBounds(1) As Integer
                lowerBounds(0) = rowLower
                lowerBounds(1) = colLower
                ' Unlike the other 2D filters, the result keeps the input's lengths and lower
                ' bounds, so the caller can address it with the same indices as the source.
                Dim result As Array = Array.CreateInstance(GetType(Object), lengths, lowerBounds)

                ' 遍历每一行
                For i As Integer = rowLower To rowUpper
                    ' 获取指定列的值
                    Dim keyValue As Object = GetArrayValueSafely(arr, i, keyColIndex)
                    ' Nothing and DBNull become "", so a pattern that accepts the empty string,
                    ' such as "^$" or "x*", reports a match for blank cells.
                    Dim keyStr As String = If(keyValue Is Nothing OrElse IsDBNull(keyValue), "", CStr(keyValue))

                    ' 用正则匹配
                    Dim match As Match = regex.Match(keyStr)
                    Dim isMatch As Boolean = match.Success

                    ' 先保留所有列的原始数据
                    For j As Integer = colLower To colUpper
                        ' Copies raw values with GetValue before the key column is overwritten, so
                        ' every non-key column stays exactly as it was in the source.
                        result.SetValue(arr.GetValue(i, j), i, j)
                    Next

                    ' 根据是否匹配处理指定列
                    If returnOriginal Then
                        If isMatch Then
                            Dim originalValue As String
                            ' Groups.Count is greater than 1 only when the pattern has a capture
                            ' group, and then group 1 is returned. For "12kg", "(\d+)kg" yields
                            ' "12" while "\d+kg" yields "12kg".
                            If match.Groups.Count > 1 Then
                                originalValue = match.Groups(1).Value
                            Else
                                originalValue = match.Value
                            End If
                            result.SetValue(originalValue, i, keyColIndex)
                        Else
                            ' Only in returnOriginal mode does a failed match write emptyValue; in
                            ' Boolean mode it writes False.
                            result.SetValue(emptyValue, i, keyColIndex)
                        End If
                    Else
                        ' In Boolean mode the key column becomes True or False for every row,
                        ' matched or not.
                        result.SetValue(isMatch, i, keyColIndex)
                    End If
                Next

                Return result

            Catch ex As ArgumentException
                ' Argument errors, including regex parse errors, keep their type and message; any
                ' other failure is wrapped with the method prefix.
                Throw
            Catch ex As Exception
                Throw New Exception($"Filter2DByRegex error: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' 高性能 2D 数组过滤
        ''' </summary>
        Public Function Filter2DAdvanced(ByVal data As Object, ByVal colSpec As Object,
                                         Optional ByVal op As String = "=",
                                         Optional ByVal value As Object = Nothing,
                                         Optional ByVal takeNot As Boolean = False,
                                         Optional ByVal includeHeader As Boolean = False,
                                         Optional ByVal addRowIndex As Boolean = False,
                                         Optional ByVal useCachedStartRow As Boolean = False) As Object Implements IArrayCOM.Filter2DAdvanced

            ' Never throws: bad input, an unresolvable column, no surviving rows and any exception
            ' all return Nothing.
            Try
                Dim arr As Array = TryCast(data, Array)
                If arr Is Nothing OrElse arr.Rank <> 2 Then Return Nothing

                Dim rowLower As Integer = arr.GetLowerBound(0)
                Dim rowUpper As Integer = arr.GetUpperBound(0)
                Dim colLower As Integer = arr.GetLowerBound(1)
                Dim colCount As Integer = arr.GetLength(1)

                ' With includeHeader, the first row is kept out of filtering and later copied to
                ' output row 1.
                Dim dataStartRow As Integer = rowLower + If(includeHeader, 1, 0)
                ' For example, an array holding only its header row with includeHeader True
                ' returns Nothing.
                If dataStartRow > rowUpper Then Return Nothing

                ' 1. 预解析条件
                Dim conds As List(Of AdvFilterCondition) = AdvParseFilterConditions(colSpec, op, value, takeNot,
                                                                                   arr, rowLower, colLower, colCount)
                ' Nothing here means the single-spec column could not be resolved. The list form
                ' returns an empty list instead and does not stop here.
                If conds Is Nothing Then Return Nothing

                ' 2. 提取 max/min 特殊条件
                Dim topColIdx As Integer = -1
                Dim topOp As String = Nothing
                Dim topN As Integer = 0
                Dim coreConds As New List(Of AdvFilterCondition)

                For Each cond As AdvFilterCondition In conds
                    Dim condOp As String = Global.VelreDex.DataFrameCOM.DataFrameCOM.NormalizeOp(cond.Op)
                    ' Only the first max or min condition becomes the ranking selector. Any later
                    ' one fails the topColIdx test and goes into coreConds like an ordinary
                    ' comparison.
                    If (condOp = "max" OrElse condOp = "min") AndAlso topColIdx < 0 Then
                        topColIdx = cond.ColIndex
                        topOp = condOp
                        ' The value is read as the row count to keep; if it does not parse as an
                        ' integer, topN stays 0 and the ranking step is skipped.
                        If cond.Value IsNot Nothing Then Integer.TryParse(cond.Value.ToString(), topN)
                    Else
                        coreConds.Add(cond)
                    End If
                Next

                ' 3. 预计算 in/notin 的 HashSet
                For Each cond As AdvFilterCondition In coreConds
                    ' "notin" and "not in" are both recognised after lower-casing, so "IN" also
                    ' gets a set here even though the parser checks case exactly.
                    Dim condOp As String = cond.Op.Trim().ToLower()
                    If condOp = "in" OrElse condOp = "notin" OrElse condOp = "not in" Then
                        ' The set is built once per condition, so the row loop does only a lookup
                        ' per cell.
                        cond.InSet = Global.VelreDex.DataFrameCOM.DataFrameCOM.ParseValueSetPublic(cond.Value)
                    End If
                Next

                ' 4. 遍历行过滤
                Dim filteredIndices As New List(Of Integer)
                ' With no core conditions, every data row survives, so a request that is only max
                ' or min ranks all rows.
                If coreConds.Count > 0 Then
                    For r As Integer = dataStartRow To rowUpper
                        Dim allMatch As Boolean = True
                        For Each cond As AdvFilterCondition In coreConds
                            ' ColIndex is a 0-based offset, because AdvResolveColToIndex subtracts
                            ' 1, so adding colLower gives the absolute column.
                            Dim cellValue As Object = arr.GetValue(r, colLower + cond.ColIndex)
                            Dim isMatch As Boolean

                            If cond.InSet IsNot Nothing Then
                                Dim cellText As String = Global.VelreDex.DataFrameCOM.DataFrameCOM.CellToTextShared(cellValue)
                                isMatch = cond.InSet.Contains(cellText)
                                ' Both negated forms start with "not", so membership is inverted
                                ' here; takeNot then inverts it again, making "notin" with takeNot
                                ' act like "in".
                                If cond.Op.Trim().ToLower().StartsWith("not") Then isMatch = Not isMatch
                            Else
                                isMatch = Global.VelreDex.DataFrameCOM.DataFrameCOM.CompareValuesShared(cellValue, cond.Op, cond.Value)
                            End If

                            If cond.TakeNot Then isMatch = Not isMatch
                            ' Conditions are ANDed: the first one that fails rejects the row and
                            ' the remaining ones are not evaluated.
                            If Not isMatch Then
                                allMatch = False
                                Exit For
                            End If
                        Next

                        If allMatch Then filteredIndices.Add(r)
                    Next
                Else
                    For r As Integer = dataStartRow To rowUpper
                        filteredIndices.Add(r)
                    Next
                End If

                ' 5. 处理 max/min
                If topColIdx >= 0 AndAlso topN > 0 Then
                    Dim topsOut As New List(Of Tuple(Of Double, Integer))
                    For Each r As Integer In filteredIndices
                        Dim topVal As Object = arr.GetValue(r, colLower + topColIdx)
                        ' Blank cells and text that does not parse as a Double are left out of the
                        ' ranking, so fewer than topN rows can come back.
                        If topVal Is Nothing OrElse IsDBNull(topVal) Then Continue For
                        Dim nVal As Double
                        If Double.TryParse(Global.VelreDex.DataFrameCOM.DataFrameCOM.CellToTextShared(topVal), nVal) Then
                            topsOut.Add(New Tuple(Of Double, Integer)(nVal, r))
                        End If
                    Next

                    If topOp = "max" Then
                        ' Sorted descending for max and ascending for min. For values 5, 9, 7 with
                        ' max and topN 2 the kept rows are those holding 9 then 7; List.Sort is
                        ' not stable, so ties may come out in either order.
                        topsOut.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))
                    Else
                        topsOut.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
                    End If

                    filteredIndices.Clear()
                    ' Math.Min caps the count, so topN 10 with 3 numeric rows keeps 3. The output
                    ' follows ranking order, not source order.
                    For i As Integer = 0 To Math.Min(topN, topsOut.Count) - 1
                        filteredIndices.Add(topsOut(i).Item2)
                    Next
                End If

                ' 6. 输出
                If filteredIndices.Count = 0 Then Return Nothing

                Dim outHeaderOffset As Integer = If(includeHeader, 1, 0)
                Dim outRowCount As Integer = filteredIndices.Count + outHeaderOffset
                ' The row-number column, when requested, is appended after all source columns.
                Dim outColCount As Integer = If(addRowIndex, colCount + 1, colCount)

                Dim result As Array = Array.CreateInstance(GetType(Object),
                    New Integer() {outRowCount, outColCount},
                    New Integer() {1, 1})

                If outHeaderOffset = 1 Then
                    For c As Integer = 0 To colCount - 1
                        ' The header row is copied from the first source row into output row 1.
                        result(1, c + 1) = arr.GetValue(rowLower, colLower + c)
                    Next
                    If addRowIndex Then result(1, outColCount) = "行号"
                End If

                For i As Integer = 0 To filteredIndices.Count - 1
                    Dim srcRow As Integer = filteredIndices(i)
                    For c As Integer = 0 To colCount - 1
                        result(i + 1 + outHeaderOffset, c + 1) = arr.GetValue(srcRow, colLower + c)
                    Next
                    If addRowIndex Then
                        ' The shared _lastSourceStartRow is used only when it is positive. With a
                        ' value of 5, dataStartRow 2 and srcRow 4 the written number is 5 + 4 - 2
                        ' = 7.
                        If useCachedStartRow AndAlso Global.VelreDex.ExcelHelper.ExcelHelper._lastSourceStartRow > 0 Then
                            ' 转成真实行号
                            result(i + 1 + outHeaderOffset, outColCount) = Global.VelreDex.ExcelHelper.ExcelHelper._lastSourceStartRow + srcRow - dataStartRow
                        Else
                            ' Otherwise the number is the 1-based position in the input counting
                            ' the header row, so with rowLower 1 and a header, source row 2 gives
                            ' 2.
                            result(i + 1 + outHeaderOffset, outColCount) = srcRow - rowLower + 1
                        End If
                    End If
                Next

                Return result

            Catch
                ' Any exception, including failures inside the DataFrameCOM comparison helpers, is
                ' swallowed and reported as Nothing.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Accepts either a ListCOM of DictionaryCOM items with the keys "column", "op", "value"
        ''' and "takeNot", or a single column spec with op and value. It returns Nothing only when
        ''' the single spec's column cannot be resolved.
        ''' </summary>
        Private Function AdvParseFilterConditions(ByVal colSpec As Object, ByVal op As String, ByVal value As Object,
                                                  ByVal takeNot As Boolean, ByVal data As Array, ByVal headerRow As Integer,
                                                  ByVal colLower As Integer, ByVal colCount As Integer) As List(Of AdvFilterCondition)
            Dim conditions As New List(Of AdvFilterCondition)

            If TypeOf colSpec Is Global.VelreDex.ListCOM.ListCOM Then
                Dim listSpec As Global.VelreDex.ListCOM.ListCOM = CType(colSpec, Global.VelreDex.ListCOM.ListCOM)
                For i As Integer = 0 To listSpec.Count - 1
                    Dim item As Object = listSpec(i)
                    ' List items that are not dictionaries are ignored without error.
                    If TypeOf item Is Global.VelreDex.DictionaryCOM.DictionaryCOM Then
                        Dim dictItem As Global.VelreDex.DictionaryCOM.DictionaryCOM = CType(item, Global.VelreDex.DictionaryCOM.DictionaryCOM)
                        Dim condColIdx As Integer = -1
                        Dim condOp As String = "="
                        Dim condValue As Object = Nothing
                        Dim condTakeNot As Boolean = False

                        ' A failure while reading an item, such as a missing "column" key or a
                        ' takeNot that CBool cannot convert, skips only that item.
                        Try
                            condColIdx = AdvResolveColToIndex(dictItem.Item("column"), data, headerRow, colLower, colCount)
                            condOp = If(dictItem.ContainsKey("op"), CStr(dictItem.Item("op")), "=")
                            condValue = If(dictItem.ContainsKey("value"), dictItem.Item("value"), Nothing)
                            condTakeNot = If(dictItem.ContainsKey("takeNot"), CBool(dictItem.Item("takeNot")), False)
                        Catch
                            Continue For
                        End Try

                        If condColIdx < 0 Then Continue For

                        If TypeOf condValue Is String AndAlso ContainsNewline(CStr(condValue)) Then
                            ' "in"/"notin" 跳过拆行，将整个多行字符串作为单一 InSet 值
                            If condOp = "in" OrElse condOp = "notin" OrElse condOp = "not in" Then
                                Dim cond As New AdvFilterCondition
                                cond.ColIndex = condColIdx
                                cond.Op = condOp
                                cond.Value = CStr(condValue)
                                cond.TakeNot = condTakeNot
                                cond.InSet = Nothing
                                conditions.Add(cond)
                                Continue For
                            End If
                            ' Only the text before the first comma of op is used for every line,
                            ' so op "=,>" applies "=" to each line.
                            Dim splitOps() As String = condOp.Split(","c)
                            ' vbCrLf is tried first so a CRLF ending splits once. Blank and
                            ' whitespace-only lines are dropped below.
                            Dim splitVals() As String = CStr(condValue).Split(New String() {vbCrLf, vbLf, vbLf, vbCr}, StringSplitOptions.None)
                            ' Each line becomes its own condition on the same column, and the row
                            ' loop ANDs them, so a row must satisfy all of them together.
                            For Each v As String In splitVals
                                v = v.Trim()
                                If v = "" Then Continue For
                                Dim cond As New AdvFilterCondition
                                cond.ColIndex = condColIdx
                                cond.Op = If(splitOps.Length > 0, splitOps(0), condOp)
                                cond.Value = v
                                cond.TakeNot = condTakeNot
                                conditions.Add(cond)
                            Next
                        Else
                            ' An item whose value is Nothing or blank adds no condition in list
                            ' form, unlike the single-spec form below.
                            If condValue Is Nothing OrElse (TypeOf condValue Is String AndAlso CStr(condValue).Trim() = "") Then Continue For
                            Dim cond As New AdvFilterCondition
                            cond.ColIndex = condColIdx
                            cond.Op = condOp
                            cond.Value = condValue
                            cond.TakeNot = condTakeNot
                            conditions.Add(cond)
                        End If
                    End If
                Next
                Return conditions
            End If

            Dim c As Integer = AdvResolveColToIndex(colSpec, data, headerRow, colLower, colCount)
            If c < 0 Then Return Nothing

            ' A comma in op pairs operators with value lines by position. For example, op ">=,<="
            ' with value "10" and "20" on two lines gives ">=" 10 and "<=" 20, a range check.
            ' Lines in this branch are not trimmed, and blank lines are kept.
            Dim ops() As String = op.Split(","c)
            If ops.Length > 1 Then
                Dim values As New List(Of Object)
                If value IsNot Nothing Then
                    If TypeOf value Is String Then
                        Dim valStrings() As String = CStr(value).Split(New String() {vbCrLf, vbLf, vbLf, vbCr}, StringSplitOptions.None)
                        For Each vs As String In valStrings
                            values.Add(vs)
                        Next
                    Else
                        values.Add(value)
                    End If
                Else
                    values.Add(Nothing)
                End If

                ' With more operators than values, the extra operators get Nothing; with more
                ' values than operators, the extra values use the first operator.
                Dim maxCount As Integer = Math.Max(ops.Length, values.Count)
                For i As Integer = 0 To maxCount - 1
                    Dim cond As New AdvFilterCondition
                    cond.ColIndex = c
                    cond.Op = If(i < ops.Length, ops(i).Trim(), ops(0).Trim())
                    cond.Value = If(i < values.Count, values(i), Nothing)
                    cond.TakeNot = takeNot
                    conditions.Add(cond)
                Next
            ElseIf TypeOf value Is String AndAlso ContainsNewline(CStr(value)) Then
                ' "in"/"notin" 跳过拆行，将整个多行字符串作为单一 InSet 值
                If ops(0) = "in" OrElse ops(0) = "notin" OrElse ops(0) = "not in" Then
                    Dim cond As New AdvFilterCondition
                    cond.ColIndex = c
                    cond.Op = ops(0)
                    cond.Value = CStr(value)
                    cond.TakeNot = takeNot
                    cond.InSet = Nothing
                    conditions.Add(cond)
                    Return conditions
                End If
                ' Each non-blank trimmed line becomes its own condition with the same operator,
                ' ANDed in the row loop.
                Dim strings() As String = CStr(value).Split(New String() {vbCrLf, vbLf, vbLf, vbCr}, StringSplitOptions.None)
                For Each v As String In strings
                    v = v.Trim()
                    If v = "" Then Continue For
                    Dim cond As New AdvFilterCondition
                    cond.ColIndex = c
                    cond.Op = ops(0)
                    cond.Value = v
                    cond.TakeNot = takeNot
                    conditions.Add(cond)
                Next
            Else
                ' The single-spec form keeps the condition even when value is Nothing.
                Dim cond As New AdvFilterCondition
                cond.ColIndex = c
                cond.Op = ops(0)
                cond.Value = value
                cond.TakeNot = takeNot
                conditions.Add(cond)
            End If

            Return conditions
        End Function

        ''' <summary>
        ''' Header names are loaded only when NeedsHeaderLookup asks for them. The first index from
        ''' ResolveColumnsCore is taken as 1-based and returned 0-based, and -1 means no column was
        ''' resolved.
        ''' </summary>
        Private Function AdvResolveColToIndex(ByVal colSpec As Object, ByVal data As Array, ByVal headerRow As Integer,
                                              ByVal colLower As Integer, ByVal colCount As Integer) As Integer
            Dim headerCache As Dictionary(Of String, Integer) = Nothing
            If Global.VelreDex.RangeCOM.RangeCOM.NeedsHeaderLookup(colSpec) Then
                ' The cache is rebuilt on each call, so every condition that uses a header name
                ' rescans the header row.
                headerCache = AdvLoadHeaderCache(data, headerRow, colLower, colCount)
            End If
            Dim colIdxList As List(Of Integer) = Global.VelreDex.RangeCOM.RangeCOM.ResolveColumnsCore(colSpec, colCount, headerCache)
            If colIdxList.Count = 0 Then Return -1
            Return colIdxList(0) - 1
        End Function

        Private Function AdvLoadHeaderCache(ByVal data As Array, ByVal headerRow As Integer,
                                            ByVal colLower As Integer, ByVal colCount As Integer) As Dictionary(Of String, Integer)
            If data Is Nothing Then Return Nothing
            Dim cache As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For c As Integer = 0 To colCount - 1
                Dim val As Object = data.GetValue(headerRow, colLower + c)
                If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                    Dim key As String = val.ToString().Trim()
                    ' Keys are trimmed and compared case-insensitively, and the first occurrence
                    ' wins; headers "Name", "Qty", "name" map "name" to 1. Values are 1-based to
                    ' match ResolveColumnsCore.
                    If key <> "" AndAlso Not cache.ContainsKey(key) Then cache(key) = c + 1
                End If
            Next
            Return cache
        End Function

        Private Shared Function ContainsNewline(ByVal s As String) As Boolean
            ' Either a CR or an LF on its own counts, so old Mac-style line breaks also trigger
            ' splitting.
            Return (s.IndexOf(ControlChars.Lf) >= 0 OrElse s.IndexOf(ControlChars.Cr) >= 0)
        End Function

        ''' <summary>
        ''' 将一维数组倒序（首尾颠倒）
        ''' </summary>
        Public Function Reverse1D(ByRef arr As Object) As Object Implements IArrayCOM.Reverse1D
            ' The argument is ByRef but is never reassigned or written; the reversed copy is
            ' returned in a new array.
            Try
                If arr Is Nothing Then
                    Throw New ArgumentNullException("arr")
                End If

                Dim arr1D As Array = TryCast(arr, Array)
                If arr1D Is Nothing OrElse arr1D.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                Dim lowerBound As Integer = arr1D.GetLowerBound(0)
                Dim upperBound As Integer = arr1D.GetUpperBound(0)
                Dim length As Integer = upperBound - lowerBound + 1

                ' 创建与原数组同类型的结果数组
                Dim resultArr As Array = Array.CreateInstance(arr1D.GetType().GetElementType(), {length}, {lowerBound})

                ' 倒序填充
                For i As Integer = 0 To length - 1
                    ' With lowerBound 1 and upperBound 3, step 0 writes source index 3 to index 1
                    ' and step 2 writes source index 1 to index 3; the middle element maps to
                    ' itself.
                    Dim srcIdx As Integer = upperBound - i
                    Dim dstIdx As Integer = lowerBound + i
                    resultArr.SetValue(GetArrayValueSafely(arr1D, srcIdx, -1), dstIdx)
                Next

                Return resultArr
            Catch ex As Exception
                ' A null or non-1D argument also surfaces here as a plain Exception carrying the
                ' method prefix.
                Throw New Exception($"Reverse1D error: {ex.Message}")
            End Try
        End Function

    End Class
End Namespace
