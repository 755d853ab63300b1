' Provides set-style operations on COM-facing arrays: element-wise equality, intersect, except and
' union over one-dimensional arrays, and a SetOp entry point that routes 1D and 2D inputs. Values
' become text keys through ValueToKey and are held in HashSets using an ordinal comparer, with or
' without case sensitivity. SetOp first normalizes the operation and return mode, then turns spec
' strings into arrays through SetOpResolveSpecArg. Distinct runs on its own. Binary operations go
' to the 1D functions or to SetOp2D, which builds composite row keys from the key columns that
' ParseKeyColsPair picks for each side.
Namespace ArrayCOM
    Partial Public Class ArrayCOM
        Implements IArrayCOM

        ''' <summary>
        ''' Returns True only when both inputs have the same rank, the same shape and pairwise-equal
        ''' elements under ValuesEqual. Elements are paired by their offset from each array's own
        ''' lower bound, so arrays with different base indexes can still be equal. Ranks above 2
        ''' always give False.
        ''' </summary>
        Public Function ArrayEquals(ByRef arr1 As Object, ByRef arr2 As Object, Optional ignoreCase As Boolean = False) As Boolean Implements IArrayCOM.ArrayEquals
            Try
                ' 两个数组都为 Nothing 视为相等
                If arr1 Is Nothing AndAlso arr2 Is Nothing Then Return True
                ' 只有一个为 Nothing 视为不等
                If arr1 Is Nothing OrElse arr2 Is Nothing Then Return False

                ' 将输入转换为 Array 类型以获取 Rank/Length
                Dim a1 As Array = TryCast(arr1, Array)
                Dim a2 As Array = TryCast(arr2, Array)

                ' 如果不是数组，则尝试直接比较值
                If a1 Is Nothing OrElse a2 Is Nothing Then
                    ' Reached when at least one input is not an Array. A scalar compared with an
                    ' array is therefore unequal unless Object.Equals says otherwise, and two
                    ' scalars compare by their own Equals.
                    Return Object.Equals(arr1, arr2)
                End If

                ' 检查维数
                If a1.Rank <> a2.Rank Then Return False
                ' 检查元素总数
                If a1.Length <> a2.Length Then Return False

                ' 支持 1D 与 2D 的比较（常见情形）
                If a1.Rank = 1 Then
                    ' Walking offsets 0..Length-1 from each lower bound pairs element lb1+i with
                    ' lb2+i. For example, a 0-based {1,2} matches a 1-based {1,2}.
                    Dim lb1 = a1.GetLowerBound(0)
                    Dim lb2 = a2.GetLowerBound(0)
                    For i As Integer = 0 To a1.Length - 1
                        Dim v1 = GetArrayValueSafely(a1, lb1 + i, -1)
                        ' The -1 column argument tells GetArrayValueSafely to read a
                        ' one-dimensional element.
                        Dim v2 = GetArrayValueSafely(a2, lb2 + i, -1)
                        If Not ValuesEqual(v1, v2, ignoreCase) Then Return False
                    Next
                    Return True
                ElseIf a1.Rank = 2 Then
                    Dim r1 = a1.GetLength(0)
                    Dim c1 = a1.GetLength(1)
                    Dim r2 = a2.GetLength(0)
                    Dim c2 = a2.GetLength(1)
                    ' Equal Length alone is not enough in 2D: a 2×3 and a 3×2 array both have 6
                    ' elements, and this check rejects the pair.
                    If r1 <> r2 OrElse c1 <> c2 Then Return False
                    Dim lbr1 = a1.GetLowerBound(0)
                    Dim lbc1 = a1.GetLowerBound(1)
                    Dim lbr2 = a2.GetLowerBound(0)
                    Dim lbc2 = a2.GetLowerBound(1)
                    For i As Integer = 0 To r1 - 1
                        For j As Integer = 0 To c1 - 1
                            Dim v1 = GetArrayValueSafely(a1, lbr1 + i, lbc1 + j)
                            Dim v2 = GetArrayValueSafely(a2, lbr2 + i, lbc2 + j)
                            If Not ValuesEqual(v1, v2, ignoreCase) Then Return False
                        Next
                    Next
                    Return True
                Else
                    ' 高维数组不支持，返回 False
                    Return False
                End If

            Catch ex As Exception
                ' Any exception while reading or comparing is reported as "not equal" rather than
                ' raised to the COM caller.
                Return False
            End Try
        End Function

        ' 比较单个值（深度处理 Nothing、数值/字符串/日期的等价比较）
        Private Function ValuesEqual(v1 As Object, v2 As Object, ignoreCase As Boolean) As Boolean
            ' 两个值都为空/DBNull 视为相等
            If v1 Is DBNull.Value AndAlso v2 Is DBNull.Value Then Return True
            ' DBNull is tested before Nothing, so DBNull and Nothing count as different values.
            If v1 Is DBNull.Value OrElse v2 Is DBNull.Value Then Return False
            ' 处理VB错误（如 #N/A），两个都是VB错误时视为相等
            If IsError(v1) AndAlso IsError(v2) Then
                ' When both values are IsError values, they match only if their ToString text is
                ' identical.
                Return String.Equals(v1.ToString(), v2.ToString())
            End If
            If IsError(v1) OrElse IsError(v2) Then Return False
            ' 处理 Nothing
            If v1 Is Nothing AndAlso v2 Is Nothing Then Return True
            ' Nothing only equals Nothing; the string branch below can then assume both values are
            ' non-null.
            If v1 Is Nothing OrElse v2 Is Nothing Then Return False

            ' 字符串比较，可处理忽略大小写
            If TypeOf v1 Is String AndAlso TypeOf v2 Is String Then
                Dim s1 As String = CType(v1, String)
                Dim s2 As String = CType(v2, String)
                If ignoreCase Then
                    Return String.Equals(s1, s2, StringComparison.OrdinalIgnoreCase)
                Else
                    ' Without ignoreCase this uses the VB = operator, whose case handling follows
                    ' the module's Option Compare setting.
                    Return s1 = s2
                End If
            End If

            ' 其他类型使用默认 Equals（数值会比较值，日期比较值等）
            Return Object.Equals(v1, v2)
        End Function

        ' 交集：返回 arr1 中存在于 arr2 的元素（保持 arr1 的顺序，不去重）
        Public Function Intersect1D(ByRef arr1 As Object, ByRef arr2 As Object, Optional ignoreCase As Boolean = False, Optional returnIndex As Boolean = False) As Object Implements IArrayCOM.Intersect1D
            ' The result keeps arr1's order and its duplicates. Matching is on ValueToKey text, so
            ' the number 1 and the string "1" produce the same key.
            Try
                Dim a1 As Array = TryCast(arr1, Array)
                Dim a2 As Array = TryCast(arr2, Array)
                If a1 Is Nothing OrElse a2 Is Nothing Then Throw New ArgumentException("输入必须是一维数组")

                ' The comparer decides case sensitivity for every key, not just string keys. An
                ' error value's key text, for example, also matches without regard to case.
                Dim comp As StringComparer = If(ignoreCase, StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal)
                Dim set2 As New HashSet(Of String)(comp)

                ' 构建 arr2 的键集合
                Dim lb2 As Integer = a2.GetLowerBound(0)
                For j As Integer = 0 To a2.Length - 1
                    Dim v2 = GetArrayValueSafely(a2, lb2 + j, -1)
                    ' Duplicate keys in arr2 collapse in the set. Only membership matters for the
                    ' lookup.
                    Dim key = ValueToKey(v2)
                    set2.Add(key)
                Next

                ' 遍历 arr1 保持顺序（不去重）。如果 returnIndex=True，则返回对应的索引
                Dim resultList As New List(Of Object)()
                Dim indexList As New List(Of Integer)()
                Dim lb1 As Integer = a1.GetLowerBound(0)
                For i As Integer = 0 To a1.Length - 1
                    Dim v1 = GetArrayValueSafely(a1, lb1 + i, -1)
                    Dim k1 = ValueToKey(v1)
                    If set2.Contains(k1) Then
                        resultList.Add(v1)
                        ' Indexes are 1-based positions counted from the lower bound, not the
                        ' array's own subscripts. Example: arr1={"a","B","a"}, arr2={"b"},
                        ' ignoreCase=True gives values {"B"} or indexes {2}.
                        If returnIndex Then indexList.Add(i + 1) ' 使用1基的索引
                    End If
                Next

                If returnIndex Then
                    Return indexList.ToArray()
                Else
                    Return resultList.ToArray()
                End If

            Catch ex As Exception
                ' The caught exception is rethrown as a plain Exception whose message carries this
                ' function's prefix; the original exception type is not kept.
                Throw New Exception(String.Format("Intersect1D error: {0}", ex.Message))
            End Try
        End Function

        ' 差集：返回 arr1 中不存在于 arr2 的元素（保持 arr1 的顺序，不去重）
        Public Function Except1D(ByRef arr1 As Object, ByRef arr2 As Object, Optional ignoreCase As Boolean = False, Optional returnIndex As Boolean = False) As Object Implements IArrayCOM.Except1D
            ' Mirrors Intersect1D, keeping arr1 items whose key is absent from arr2. Duplicates in
            ' arr1 survive: arr1={"x","x","y"}, arr2={"y"} gives {"x","x"} or indexes {1,2}.
            Try
                Dim a1 As Array = TryCast(arr1, Array)
                Dim a2 As Array = TryCast(arr2, Array)
                If a1 Is Nothing OrElse a2 Is Nothing Then Throw New ArgumentException("输入必须是一维数组")

                Dim comp As StringComparer = If(ignoreCase, StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal)
                Dim set2 As New HashSet(Of String)(comp)

                ' 构建 arr2 的键集合
                Dim lb2 As Integer = a2.GetLowerBound(0)
                For j As Integer = 0 To a2.Length - 1
                    Dim v2 = GetArrayValueSafely(a2, lb2 + j, -1)
                    Dim key = ValueToKey(v2)
                    set2.Add(key)
                Next

                ' 遍历 arr1，选择不在 set2 中的项（不去重）。如果 returnIndex=True，则返回对应的索引
                Dim resultList As New List(Of Object)()
                Dim indexList As New List(Of Integer)()
                Dim lb1 As Integer = a1.GetLowerBound(0)
                For i As Integer = 0 To a1.Length - 1
                    Dim v1 = GetArrayValueSafely(a1, lb1 + i, -1)
                    Dim k1 = ValueToKey(v1)
                    ' Because keys are text, Nothing is kept only if arr2 holds no Nothing.
                    ' Nothing and DBNull have distinct keys.
                    If Not set2.Contains(k1) Then
                        resultList.Add(v1)
                        If returnIndex Then indexList.Add(i + 1) ' 使用1基的索引
                    End If
                Next

                If returnIndex Then
                    Return indexList.ToArray()
                Else
                    Return resultList.ToArray()
                End If

            Catch ex As Exception
                Throw New Exception(String.Format("Except1D error: {0}", ex.Message))
            End Try
        End Function

        ' 并集：返回 arr1 中的元素（去重）后接 arr2 中在 arr1 中不存在的元素（保持顺序，去重）
        ' 如果 returnIndex=True，则返回索引：正数为 arr1 的索引，负数为 arr2 的索引（-1 基）
        Public Function Union1D(ByRef arr1 As Object, ByRef arr2 As Object, Optional ignoreCase As Boolean = False, Optional returnIndex As Boolean = False) As Object Implements IArrayCOM.Union1D
            ' Unlike intersect and except, the result is de-duplicated across both inputs, using
            ' one shared "seen" set for arr1 and then arr2.
            Try
                Dim a1 As Array = TryCast(arr1, Array)
                Dim a2 As Array = TryCast(arr2, Array)
                If a1 Is Nothing OrElse a2 Is Nothing Then Throw New ArgumentException("输入必须是一维数组")

                Dim comp As StringComparer = If(ignoreCase, StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal)
                Dim seen As New HashSet(Of String)(comp)
                Dim resultList As New List(Of Object)()
                Dim indexList As New List(Of Integer)()

                ' 首先加入 arr1（去重），记录 arr1 的索引
                Dim lb1 As Integer = a1.GetLowerBound(0)
                For i As Integer = 0 To a1.Length - 1
                    Dim v = GetArrayValueSafely(a1, lb1 + i, -1)
                    Dim k = ValueToKey(v)
                    ' HashSet.Add returns False for a key already present, so only the first
                    ' occurrence in arr1 is kept.
                    If seen.Add(k) Then
                        resultList.Add(v)
                        If returnIndex Then indexList.Add(i + 1) ' 正数，表示 arr1 的索引
                    End If
                Next

                ' 然后加入 arr2 中未出现的元素，记录 arr2 的索引（负数）
                Dim lb2 As Integer = a2.GetLowerBound(0)
                For j As Integer = 0 To a2.Length - 1
                    Dim v = GetArrayValueSafely(a2, lb2 + j, -1)
                    Dim k = ValueToKey(v)
                    If seen.Add(k) Then
                        resultList.Add(v)
                        ' Indexes from arr2 are negated 1-based positions. Example:
                        ' arr1={"x","y","x"}, arr2={"y","z"} gives values {"x","y","z"} or indexes
                        ' {1,2,-2}.
                        If returnIndex Then indexList.Add(-(j + 1)) ' 负数，表示 arr2 的索引
                    End If
                Next

                If returnIndex Then
                    Return indexList.ToArray()
                Else
                    Return resultList.ToArray()
                End If

            Catch ex As Exception
                Throw New Exception(String.Format("Union1D error: {0}", ex.Message))
            End Try
        End Function

        ' 将值转换为用于 HashSet 的稳定 key（处理 Nothing、DBNull 和 VB 错误）
        Private Function ValueToKey(val As Object) As String
            ' Nothing, DBNull and error values get bracketed marker keys so they stay apart from
            ' each other. Error values include their text, so two different errors give different
            ' keys.
            If val Is Nothing Then Return "[Nothing]"
            If val Is DBNull.Value Then Return "[DBNull]"
            If IsError(val) Then Return "[Error:" & val.ToString() & "]"
            Return val.ToString()
        End Function

        ' 集合运算：统一入口，支持 spec 字符串（如 "A1:A5"、"Sheet1!B1:D10"）作为 data/with_ 参数
        Public Function SetOp(data As Object, op_ As String, Optional with_ As Object = Nothing, Optional keyCols As Object = Nothing, Optional returnMode As String = "values", Optional ignoreCase As Boolean = False) As Object _
        Implements IArrayCOM.SetOp
            ' Errors from any step, including the wrapped errors of the 1D helpers, come out as
            ' one Exception with a "SetOp error: " prefix added to the message.
            Try
                ' ====== 归一化 op_ 与 returnMode ======
                Dim normalizedOp As String = NormalizeSetOpKeyword(op_)
                ' An empty result from NormalizeSetOpKeyword means the keyword was not recognized.
                If normalizedOp = "" Then
                    Throw New ArgumentException(String.Format("未知的集合操作类型: ""{0}""，支持: intersect/except/union/distinct", op_))
                End If
                Dim normalizedReturnMode As String = NormalizeSetReturnMode(returnMode)

                ' ====== 统一解析 data / with_ 中的 spec 字符串 ======
                ' 若为字符串，调用 RangeCOM.Pick 按 spec 取数；
                ' keyCols 未指定且取到单行/单列的 2 维表时，投影为一维
                data = SetOpResolveSpecArg(data, "data", keyCols)

                ' The data argument is resolved before the distinct branch, so distinct also
                ' accepts spec strings.
                Dim dataArr As Array = TryCast(data, Array)
                If dataArr Is Nothing Then Throw New ArgumentException("data 必须是数组")
                Dim dataIs2D As Boolean = (dataArr.Rank = 2)

                ' ====== distinct：自包含，不要求 with_ ======
                If normalizedOp = "distinct" Then
                    ' Distinct needs no with_. The 2D path branches on the return mode, and the 1D
                    ' path only chooses between values and indexes.
                    If dataIs2D Then
                        If normalizedReturnMode = "index" Then
                            ' distinct + index：以索引数组为 index 结果
                            Return Distinct2D(data, keyCols, True)
                        Else
                            Dim distinctTable = Distinct2D(data, keyCols, False)
                            If normalizedReturnMode = "values" Then
                                ' In "values" mode the de-duplicated table is reduced to its
                                ' key-column values. Any other mode, such as "rows", returns the
                                ' table itself.
                                Return ExtractKeyColumnValues(distinctTable, keyCols)
                            Else
                                Return distinctTable
                            End If
                        End If
                    Else
                        If normalizedReturnMode = "index" Then
                            Return Distinct1D(data, True)
                        Else
                            Return Distinct1D(data, False)
                        End If
                    End If
                End If

                ' ====== 二元操作（intersect / except / union）要求 with_ ======
                If with_ Is Nothing Then
                    ' Checked before resolving with_, so a missing with_ fails with a clear
                    ' message instead of falling into spec parsing.
                    Throw New ArgumentException(String.Format("操作 ""{0}"" 需要 with_ 参数", normalizedOp))
                End If

                ' 解析 with_ 中的 spec 字符串
                with_ = SetOpResolveSpecArg(with_, "with_", keyCols)

                Dim withArr As Array = TryCast(with_, Array)
                If withArr Is Nothing Then Throw New ArgumentException("with_ 必须是数组")

                Dim withIs2D As Boolean = (withArr.Rank = 2)

                ' ====== 1D 模式 ======
                If Not dataIs2D AndAlso Not withIs2D Then
                    ' 1D intersect/except/union
                    Dim withReturnIndex As Boolean = (normalizedReturnMode = "index")

                    ' Here "rows" is treated as "values", because only "index" turns on index
                    ' output for the 1D functions.
                    Select Case normalizedOp
                        Case "intersect"
                            Return Intersect1D(data, with_, ignoreCase, withReturnIndex)
                        Case "except"
                            Return Except1D(data, with_, ignoreCase, withReturnIndex)
                        Case "union"
                            Return Union1D(data, with_, ignoreCase, withReturnIndex)
                    End Select
                Else
                    ' ====== 2D 模式 ======
                    If dataIs2D Then
                        ' Any 2D data goes to SetOp2D, whether with_ is 2D or 1D.
                        Return SetOp2D(dataArr, withArr, normalizedOp, keyCols, normalizedReturnMode, ignoreCase)
                    End If

                    ' data 为 1D、with_ 为 2D：取 with_ 的键列值作为一维 key
                    Dim dataKeyCols As Object = Nothing
                    Dim withKeyCols As Object = Nothing
                    ' Only the with_ side of the key-column pair is used here; the data key
                    ' columns are not needed for a 1D data array.
                    ParseKeyColsPair(keyCols, dataKeyCols, withKeyCols)

                    ' 1D 结果不支持 "rows"，退回 "values"
                    Dim with1DReturnMode As String = If(normalizedReturnMode = "rows", "values", normalizedReturnMode)

                    ' 提取 with_ 的键列值为一维数组
                    Dim keysArr As Object = ExtractKeyColumnValues(withArr, withKeyCols)

                    ' 调用 1D 函数
                    Dim with1DReturnIndex As Boolean = (with1DReturnMode = "index")

                    ' with_ is reduced to its key-column values, so 1D data is matched against
                    ' those values the same way as against a 1D with_.
                    Select Case normalizedOp
                        Case "intersect"
                            Return Intersect1D(data, keysArr, ignoreCase, with1DReturnIndex)
                        Case "except"
                            Return Except1D(data, keysArr, ignoreCase, with1DReturnIndex)
                        Case "union"
                            Return Union1D(data, keysArr, ignoreCase, with1DReturnIndex)
                    End Select
                End If
                ' Reached only if normalizedOp is not one of the three binary operations above.
                Return Nothing

            Catch ex As Exception
                Throw New Exception(String.Format("SetOp error: {0}", ex.Message))
            End Try
        End Function

        ' 解析 SetOp 参数中的 spec 字符串：
        '   Nothing / 非字符串 → 原样返回
        '   字符串（如 "A1:A5"、"Sheet1!B1:D10"） → 调用 RangeCOM.Pick 按 spec 取出数据
        '     · keyCols 未指定且取到单行/单列的 2 维表时，跳过首个元素投影为一维
        '     · 其余情况返回 RangeCOM.Pick 结果本身（保持数据原结构）
        Private Function SetOpResolveSpecArg(arg As Object, paramName As String, keyCols As Object) As Object
            ' Non-string arguments, arrays included, pass through unchanged; only strings are
            ' treated as specs.
            If arg Is Nothing OrElse Not TypeOf arg Is String Then Return arg

            Dim spec As String = CStr(arg).Trim()

            ' 按 spec 取出数据
            Dim pickArg As Object = Nothing
            Try
                Dim picker As New RangeCOM.RangeCOM()
                ' A new RangeCOM picker reads the range that the trimmed spec describes. Any
                ' failure is rethrown as an ArgumentException that names the parameter and the
                ' spec.
                pickArg = picker.Pick(spec, Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
            Catch ex As Exception
                Throw New ArgumentException(String.Format("SetOp 参数 {0}=""{1}"" 按 spec 取数失败: {2}", paramName, spec, ex.Message))
            End Try

            ' Both Nothing and DBNull count as "no data", so an empty range is an error rather
            ' than an empty set.
            If pickArg Is Nothing OrElse IsDBNull(pickArg) Then
                Throw New ArgumentException(String.Format("SetOp 参数 {0}=""{1}"" 未取到数据（区域为空或 spec 无法解析）", paramName, spec))
            End If

            ' 单元格型 spec（Pick 直接返回标量）补成 1×1 的 2 维数组
            Dim pickAs As Array = TryCast(pickArg, Array)
            ' A scalar result is wrapped in a 0-based 1×1 array so the checks below only need to
            ' handle arrays.
            If pickAs Is Nothing Then
                Dim cell(0, 0) As Object
                cell(0, 0) = pickArg
                pickAs = cell
            End If

            ' Non-2D arrays are returned as-is; neither projection nor element skipping applies to
            ' them.
            If pickAs.Rank <> 2 Then
                ' 非 2 维结果原样返回
                Return pickAs
            End If

            ' keyCols 未指定且为单行/单列时，投影为一维
            Dim keyColsIsEmpty As Boolean = (keyCols Is Nothing OrElse (TypeOf keyCols Is String AndAlso CStr(keyCols).Trim() = ""))
            ' A blank or all-space keyCols string counts as unspecified, as Nothing does. When key
            ' columns are given, the full 2D table is kept so columns can be picked.
            If keyColsIsEmpty Then
                Dim nr = pickAs.GetLength(0)
                Dim nc = pickAs.GetLength(1)
                If nr = 1 OrElse nc = 1 Then
                    Dim lb0 As Integer = pickAs.GetLowerBound(0)
                    Dim lb1 As Integer = pickAs.GetLowerBound(1)
                    Dim projDataList As New List(Of Object)()
                    If nr = 1 Then
                        ' 一行 → 从第二个元素起取，跳过第一个元素
                        Dim startCol As Integer = If(nc < 2, 0, 1)
                        ' The first element is dropped unless it is the only one. A 1×5 row gives
                        ' 4 values, and a 1×1 range keeps its single value.
                        For j As Integer = startCol To nc - 1
                            projDataList.Add(pickAs.GetValue(lb0, lb1 + j))
                        Next
                    Else
                        ' 一列 → 从第二个元素起取，跳过第一个元素
                        Dim startRow As Integer = If(nr < 2, 0, 1)
                        For i As Integer = startRow To nr - 1
                            projDataList.Add(pickAs.GetValue(lb0 + i, lb1))
                        Next
                    End If
                    ' The projection is a 0-based Object array, so the caller then takes the 1D
                    ' paths.
                    Return projDataList.ToArray()
                End If
            End If

            Return pickAs
        End Function

        ' 2D 集合运算的统一入口
        ' mode: "rows"（行整体）/ "values"（关键列值）/ "index"（索引）
        ' data 是 2D，with_ 可以是 2D 或 1D
        '   1D 时其元素值直接作为 key
        ' ignoreCase：键比较是否忽略大小写
        Private Function SetOp2D(dataArr As Array, withArr As Array, op As String, keyCols As Object, mode As String, ignoreCase As Boolean) As Object
            ' ====== 解析键列 ======
            ' keyCols 可能是 "a|b" 或单个
            Dim dataKeyCols As Object = Nothing
            ' One keyCols argument can name different key columns for data and with_; see
            ' ParseKeyColsPair.
            Dim withKeyCols As Object = Nothing
            ParseKeyColsPair(keyCols, dataKeyCols, withKeyCols)

            ' 解析 data 的键列索引
            Dim dataCols = ResolveColumnsForArray(dataArr, dataKeyCols)
            ' ResolveColumnsForArray returns 1-based column numbers, which is why reads below use
            ' lower bound + c - 1.
            If dataCols.Count = 0 Then Throw New ArgumentException("无法从 data 中解析键列，请检查 keyCols 参数")

            ' 提取 dataArr 每行的 key 及 1-based 行索引
            Dim dataLb0 As Integer = dataArr.GetLowerBound(0)
            Dim dataUb0 As Integer = dataArr.GetUpperBound(0)
            Dim dataLb1 As Integer = dataArr.GetLowerBound(1)
            Dim dataColCount As Integer = dataArr.GetLength(1)

            Dim dataKeys As New List(Of String)()       ' 每行的 key 字符串列表（与数据行同序）
            Dim dataIdxAll As New List(Of Integer)()    ' 每行的 1-based 索引
            Dim dataRowsVals As New List(Of Object())() ' 每行的完整数据

            For r As Integer = dataLb0 To dataUb0
                ' 构建组合 key
                Dim parts As New List(Of String)()
                For Each c In dataCols
                    ' Every key column of the row contributes one ValueToKey part, in the order
                    ' the columns were resolved.
                    Dim v = GetArrayValueSafely(dataArr, r, dataLb1 + c - 1)
                    parts.Add(ValueToKey(v))
                Next
                ' Parts are joined with a Chr(0) separator, so the row keys for columns ("ab","c")
                ' and ("a","bc") stay different. Key columns holding "x" and 5 give "x" & Chr(0) &
                ' "5".
                Dim key As String = String.Join(Chr(0), parts)
                dataKeys.Add(key)
                ' Row numbers are 1-based from the top of the array, whatever its lower bound:
                ' with lower bound 1, row 3 is recorded as 3; with lower bound 0, row 0 is
                ' recorded as 1.
                dataIdxAll.Add(r - dataLb0 + 1) ' 1-based 索引

                ' 构建整行值
                Dim rowVals(dataColCount - 1) As Object
                For c As Integer = 0 To dataColCount - 1
                    ' A full copy of every row is stored in a 0-based array, so "rows" and
                    ' "values" output can be built later without indexing dataArr again.
                    rowVals(c) = GetArrayValueSafely(dataArr, r, dataLb1 + c)
                Next
                dataRowsVals.Add(rowVals)
            Next

            ' ====== 处理 with_ ======
            Dim keySet As StringComparer = If(ignoreCase, StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal)
            ' The same comparer is used for the membership set and for union de-duplication, so
            ' ignoreCase affects every key comparison.
            Dim pureKeySet As New HashSet(Of String)(keySet)           ' 仅用 key 做集合运算
            ' pureKeySet collapses duplicates for lookups, while withKeysList keeps every with_
            ' row in order. Union relies on that order for its negative indexes.
            Dim withKeysList As New List(Of String)()                  ' with_ 的 key 有序列表（用于 union 补充）
            Dim withRowsVals As New List(Of Object())()                ' with_ 的完整行数据（用于 union 2D rows 补充）
            Dim withNumCols As Integer = 0                             ' 0 表示 with_ 是 1D

            If withArr.Rank = 2 Then
                ' ---- with_ 是 2D ----
                ' with_ 若有 keyCols，从中提取
                Dim withKeySpec = withKeyCols
                ' For a 2D with_, its key columns come from the right side of keyCols, or from the
                ' same keyCols when no "|" split is given.
                Dim withCols = ResolveColumnsForArray(withArr, withKeySpec)
                If withCols.Count = 0 Then Throw New ArgumentException("无法从 with_ 中解析键列")

                Dim wLb0 As Integer = withArr.GetLowerBound(0)
                Dim wUb0 As Integer = withArr.GetUpperBound(0)
                Dim wLb1 As Integer = withArr.GetLowerBound(1)
                withNumCols = withArr.GetLength(1)

                For r As Integer = wLb0 To wUb0
                    Dim parts As New List(Of String)()
                    For Each c In withCols
                        Dim v = GetArrayValueSafely(withArr, r, wLb1 + c - 1)
                        parts.Add(ValueToKey(v))
                    Next
                    Dim key As String = String.Join(Chr(0), parts)
                    pureKeySet.Add(key)
                    withKeysList.Add(key)

                    ' Each with_ row is copied to data's column count, padded with Nothing or cut
                    ' short, so union "rows" output has one width.
                    Dim rowVals(dataColCount - 1) As Object
                    For c As Integer = 0 To dataColCount - 1
                        If c < withNumCols Then
                            rowVals(c) = GetArrayValueSafely(withArr, r, wLb1 + c)
                        Else
                            rowVals(c) = Nothing
                        End If
                    Next
                    withRowsVals.Add(rowVals)
                Next
            Else
                ' ---- with_ 是 1D，将其值作为 key ----
                Dim wLb0 As Integer = withArr.GetLowerBound(0)
                ' A 1D with_ uses each element's own key, so it matches only a single-column data
                ' key or a composite key whose text equals the element's key.
                For i As Integer = 0 To withArr.Length - 1
                    Dim v = GetArrayValueSafely(withArr, wLb0 + i, -1)
                    Dim key As String = ValueToKey(v)
                    pureKeySet.Add(key)
                    withKeysList.Add(key)
                Next
            End If

            ' ====== 按 key 做集合运算 ======
            Dim selectedRows As New List(Of Object())()   ' 结果行
            Dim selectedIdx As New List(Of Integer)()     ' 结果索引（正数为 data 行号，负数为 with_ 行号）

            ' intersect and except keep data rows in order, with duplicates, and record only
            ' positive indexes.
            Select Case op
                Case "intersect"
                    ' Example: data keys A,B,A against with_ keys {A} give indexes {1,3} for
                    ' intersect and {2} for except.
                    For ri As Integer = 0 To dataKeys.Count - 1
                        If pureKeySet.Contains(dataKeys(ri)) Then
                            selectedRows.Add(dataRowsVals(ri))
                            selectedIdx.Add(dataIdxAll(ri))
                        End If
                    Next
                Case "except"
                    For ri As Integer = 0 To dataKeys.Count - 1
                        If Not pureKeySet.Contains(dataKeys(ri)) Then
                            selectedRows.Add(dataRowsVals(ri))
                            selectedIdx.Add(dataIdxAll(ri))
                        End If
                    Next
                Case "union"
                    ' union：先 data（去重，正 1-based 行号），再 with_ 中新增的（负数，指向 with_ 行号）
                    Dim seenUnion As New HashSet(Of String)(keySet)
                    ' Union keeps the first data row for each key, then adds with_ rows whose keys
                    ' are new. All positive indexes therefore come before all negative ones.
                    For ri As Integer = 0 To dataKeys.Count - 1
                        If seenUnion.Add(dataKeys(ri)) Then
                            selectedRows.Add(dataRowsVals(ri))
                            selectedIdx.Add(dataIdxAll(ri))
                        End If
                    Next
                    If withArr.Rank = 2 Then
                        For ri As Integer = 0 To withKeysList.Count - 1
                            ' The negative index -(ri+1) names the with_ row by its 1-based
                            ' position; -2 is with_'s second row.
                            If seenUnion.Add(withKeysList(ri)) Then
                                selectedRows.Add(withRowsVals(ri))
                                selectedIdx.Add(-(ri + 1)) ' 负数，指向 with_ 行号
                            End If
                        Next
                    Else
                        ' A 1D with_ has no row copies, so only indexes are recorded. This leaves
                        ' selectedRows shorter than selectedIdx, which the "rows" branch checks.
                        For ri As Integer = 0 To withKeysList.Count - 1
                            If seenUnion.Add(withKeysList(ri)) Then
                                selectedIdx.Add(-(ri + 1)) ' 负数，指向 with_ 行号
                            End If
                        Next
                    End If
            End Select

            ' ====== 根据 mode 返回 ======
            Select Case mode
                Case "index"
                    Return selectedIdx.ToArray()

                Case "rows"
                    ' union + 1D with_：with_ 没有完整行，返回一维值列表（data 取第一键列值，再接 with_ 新增的值）
                    If op = "union" AndAlso withArr.Rank <> 2 AndAlso selectedRows.Count < selectedIdx.Count Then
                        ' The union is rebuilt with a new seen set because the new with_ values
                        ' exist only in withArr and not in selectedRows. The result is a flat
                        ' list, not a table.
                        Dim unionValsList As New List(Of Object)()
                        Dim seen2 As New HashSet(Of String)(keySet)
                        ' data 行
                        For ri As Integer = 0 To dataKeys.Count - 1
                            If seen2.Add(dataKeys(ri)) Then
                                Dim firstKeyCol As Integer = dataCols(0)
                                ' dataLb0 + ri maps the list position back to the array row,
                                ' because dataKeys was filled in row order from dataLb0.
                                unionValsList.Add(GetArrayValueSafely(dataArr, dataLb0 + ri, dataLb1 + firstKeyCol - 1))
                            End If
                        Next
                        ' with_ 中新增的值
                        Dim withLb0 As Integer = withArr.GetLowerBound(0)
                        For ri As Integer = 0 To withKeysList.Count - 1
                            If seen2.Add(withKeysList(ri)) Then
                                ' withKeysList positions match element offsets from with_'s lower
                                ' bound, so withLb0 + ri reads the element that produced the key.
                                unionValsList.Add(GetArrayValueSafely(withArr, withLb0 + ri, -1))
                            End If
                        Next
                        Return unionValsList.ToArray()
                    End If

                    ' 构建 1-based 2D 输出
                    If selectedRows.Count = 0 Then Return Create1Based2DArray(0, dataColCount, False)
                    ' The output table is 1-based in both dimensions. An empty selection still
                    ' returns a zero-row table with data's column count.
                    Dim result As Array = Create1Based2DArray(selectedRows.Count, dataColCount, False)
                    For rr As Integer = 1 To selectedRows.Count
                        Dim rowVals = selectedRows(rr - 1)
                        For c As Integer = 1 To dataColCount
                            result.SetValue(rowVals(c - 1), rr, c)
                        Next
                    Next
                    Return result

                Case "values"
                    ' 提取第一键列的值
                    Dim firstDataCol0 As Integer = dataCols(0)
                    Dim resultList As New List(Of Object)()
                    For si As Integer = 0 To selectedIdx.Count - 1
                        Dim idx As Integer = selectedIdx(si)
                        ' Positive indexes can use selectedRows(si) directly, since data entries
                        ' fill the start of both lists in the same order.
                        If idx > 0 Then
                            ' Each data row is a 0-based copy, so key column c sits at c - 1.
                            resultList.Add(selectedRows(si)(firstDataCol0 - 1))
                        ElseIf withArr.Rank = 2 Then
                            Dim withColsV = ResolveColumnsForArray(withArr, withKeyCols)
                            Dim firstWithCol As Integer = withColsV(0)
                            ' Maps the negative index back to a with_ row: idx=-1 gives lower
                            ' bound + 1 - 1, the first row. The value comes from with_'s first key
                            ' column.
                            resultList.Add(GetArrayValueSafely(withArr, withArr.GetLowerBound(0) - idx - 1, withArr.GetLowerBound(1) + firstWithCol - 1))
                        Else
                            ' For a 1D with_, the same lower bound - idx - 1 step gives the
                            ' element's position.
                            resultList.Add(GetArrayValueSafely(withArr, withArr.GetLowerBound(0) - idx - 1, -1))
                        End If
                    Next
                    Return resultList.ToArray()
            End Select

            ' Reached only when mode matches none of the three cases above.
            Return Nothing
        End Function

        ' 辅助：解析 keyCols 为 data 的键列和 with_ 的键列
        ' keyCols 格式：
        '   "" 或 Nothing → data 和 with_ 使用相同的 keyCols
        '   "age" → data 和 with_ 都取 age
        '   "age|score" → data（左）取 age，with_（右）取 score
        Private Sub ParseKeyColsPair(keyCols As Object, ByRef dataKeyCols As Object, ByRef withKeyCols As Object)
            ' Both sides start as the whole keyCols value, so non-strings such as arrays, and
            ' strings without "|", apply to data and with_ alike.
            dataKeyCols = keyCols
            withKeyCols = keyCols
            If TypeOf keyCols Is String Then
                Dim s = CStr(keyCols)
                Dim pos = s.IndexOf("|"c)
                ' Only the first "|" splits the string: "a|b|c" gives "a" for data and "b|c" for
                ' with_.
                If pos >= 0 Then
                    Dim left = s.Substring(0, pos).Trim()
                    Dim right = s.Substring(pos + 1).Trim()
                    ' A blank side is not overwritten, so it keeps the unsplit keyCols value set
                    ' above.
                    If left.Length > 0 Then dataKeyCols = left
                    If right.Length > 0 Then withKeyCols = right
                End If
            End If
        End Sub
    End Class
End Namespace
