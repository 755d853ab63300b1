' Reshapes loosely typed input (a ListCOM, an array of any rank, a scalar, or a null-like value)
' into a chosen layout, and joins two such inputs along a direction. Cast first sorts its input
' into a logical 1D vector or a 2D grid. For a grid it may narrow the data with a spec through
' Pick, and then it dispatches on the target keyword. Merge sorts each input with
' Merge_ClassifyInput and routes the 1D/2D combination to a helper, and with no second input it
' concatenates a ListCOM batch, flattens, or returns the data. The Cast_ and CastCol helpers parse
' 1-based row and column specs, where negative values count from the end, and turn column numbers
' into letters. Both public methods rethrow any failure as a plain Exception whose message carries
' a "Cast error:" or "Merge error:" prefix.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Linq
Imports VelreDex.ListCOM

Namespace ArrayCOM
    Partial Public Class ArrayCOM
        Implements IArrayCOM

        ''' <summary>
        ''' Step 0 sets exactly one of orig1D and is2D on every path, and Step 1 can move a grid
        ''' from is2D to orig1D. Each target case then branches on these flags, so a new input kind
        ''' must set one of them, or its case returns nothing useful.
        ''' </summary>
        Public Function Cast(data As Object, Optional to_ As String = "1d", Optional spec_ As String = "", Optional base_ As Int32 = 0, Optional arg As Object = Nothing) As Object Implements IArrayCOM.Cast
            Try
                ' Null, DBNull and a COM Missing argument all become an empty 1D array, so an
                ' omitted argument produces an empty result instead of an error.
                If data Is Nothing OrElse
                   IsDBNull(data) OrElse
                   TypeOf data Is System.Reflection.Missing Then
                    data = New Object(-1) {}
                End If
                ' The keyword is compared against the Select Case labels only after
                ' NormalizeKeyword, and a null to_ is treated as empty before that.
                Dim t As String = NormalizeKeyword(If(to_, ""))
                If t = "" Then t = "1d" ' 默认转为 1D
                ' 规范化 spec_: trim 空白；不做 NormalizeKeyword（pick 含标点/范围，NormalizeKeyword 会剥离）
                Dim s As String = If(spec_, "").Trim()

                ' arr always mirrors data as a System.Array. Every branch that replaces data also
                ' replaces arr, because Step 3 reads bounds from arr but passes data to the
                ' helpers.
                Dim arr As System.Array = Nothing
                Dim orig1D As Boolean = False ' 原始数据按"逻辑 1D"判定
                Dim is2D As Boolean = False
                ' ====== Step 0: 输入分类（ListCOM / 数组 / 标量） ======
                Dim lcStep0 = TryCast(data, ListCOM.ListCOM)
                ' For a ListCOM, only the first element decides the shape. If element 0 is a
                ' scalar, later nested lists are kept as plain elements of a flat 1D array.
                If lcStep0 IsNot Nothing Then
                    ' 检查 lc[0] 是否是 ListCOM / Array
                    ' 是 → 走 ConvertListComToArray2D 转 2D
                    ' 否 → 逐元素转为 1D 数组
                    Dim firstIsList = False
                    If lcStep0.Count > 0 Then
                        Dim f0 = lcStep0(0)
                        If TypeOf f0 Is ListCOM.ListCOM Then
                            firstIsList = True
                        ElseIf TypeOf f0 Is System.Array Then
                            firstIsList = True
                        End If
                    End If
                    If firstIsList Then
                        Dim a2 = ConvertListComToArray2D(lcStep0)
                        If a2 Is Nothing Then
                            ' 无法转为 2D → 空 1D 数组
                            arr = DirectCast(New Object(-1) {}, System.Array)
                            data = arr
                            orig1D = True
                        Else
                            data = a2
                            arr = a2
                            is2D = True
                        End If
                    Else
                        ' 1D 数组（含 Nothing 等任何类型）；行/列向量语义由 to_ 决定
                        Dim n As Integer = lcStep0.Count
                        If n = 0 Then
                            data = New Object(-1) {}
                            arr = DirectCast(data, System.Array)
                            orig1D = True
                        Else
                            ' The copy is a zero-based Object array, so later bound arithmetic
                            ' treats it like any other 1D input. Nested values and Nothing are
                            ' stored as they are.
                            Dim tmp(n - 1) As Object
                            For i As Integer = 0 To n - 1
                                tmp(i) = lcStep0(i)
                            Next
                            data = tmp
                            arr = tmp
                            orig1D = True
                        End If
                    End If
                Else
                    arr = TryCast(data, System.Array)
                    If arr IsNot Nothing Then
                        If arr.Rank = 1 Then
                            If arr.Length > 0 Then
                                ' The first element is read at the real lower bound, so a 1-based
                                ' array taken from COM is inspected correctly. Only this element
                                ' is checked to detect a jagged array.
                                Dim firstVal = arr.GetValue(arr.GetLowerBound(0))
                                ' 首元素是 Array → 按 jagged 1D 展开为 2D（行=子数组）
                                If TypeOf firstVal Is System.Array Then
                                    data = ConvertJaggedArrayTo2D(data, True)
                                    arr = CType(data, System.Array)
                                    is2D = True
                                Else
                                    orig1D = True
                                End If
                            Else
                                ' An empty rank-1 array counts as 1D, so it can never reach the 2D
                                ' branches.
                                orig1D = True
                            End If
                        ElseIf arr.Rank = 2 Then
                            ' A rank-2 array keeps its original bounds. The later code adds the
                            ' lower bounds back, so 1-based grids work without copying.
                            is2D = True
                        Else
                            ' 3D+ → 按 1D 处理
                            Dim flatN As Object() = arr.Cast(Of Object)().ToArray()
                            data = flatN
                            arr = flatN
                            orig1D = True
                        End If
                    Else
                        ' 标量 → 包成 1D
                        Dim wrapped(0) As Object
                        wrapped(0) = data
                        data = wrapped
                        arr = wrapped
                        orig1D = True
                    End If
                End If

                ' ====== Step 1: 预处理 spec_ ======
                If is2D AndAlso s <> "" Then
                    Dim pickSpec As String = s
                    Dim pl As String = s.ToLowerInvariant()
                    ' With a leading "r", the remainder goes to Pick as written; for example,
                    ' "r2:3" becomes "2:3". A spec starting with any other letter than r or c is
                    ' passed whole.
                    If pl.StartsWith("r") Then
                        pickSpec = s.Substring(1).Trim()
                    ElseIf pl.StartsWith("c") Then
                        ' Column numbers are rewritten as letters. For example, "c2" becomes "B"
                        ' and is passed without a row part, while "cB" is unchanged and so
                        ' receives the all-rows prefix "1:-1,B".
                        Dim rawCol = s.Substring(1).Trim()
                        Dim lettered = CastConvertColNumToLetters(rawCol, arr.GetLength(1))
                        ' 如果转换后没变化，说明本身就是字母，补上 "1:-1," 前缀
                        If lettered = rawCol Then
                            pickSpec = "1:-1," & rawCol
                        Else
                            pickSpec = lettered
                        End If
                    End If

                    ' The result replaces data only when it is a rank-2 array. Any other result
                    ' leaves data as the full grid, with is2D still set.
                    Dim extracted As Object = Pick(data, pickSpec, arg, False, False, False, Nothing, "same", "")

                    ' 提取结果是否为 2D：单行或单列的 2D 视作向量，拍成 1D 参与下游处理
                    Dim extractedArr As System.Array = TryCast(extracted, System.Array)
                    If extractedArr IsNot Nothing AndAlso extractedArr.Rank = 2 Then
                        ' 检测退化：至少一维 length == 1 → 单行或单列
                        Dim r0Len As Integer = extractedArr.GetLength(0)
                        Dim c0Len As Integer = extractedArr.GetLength(1)
                        ' Here a 1x4 pick gives four values read across, a 3x1 pick gives three
                        ' values read down, and a 1x1 pick gives one value. The flat array is
                        ' zero-based.
                        If r0Len = 1 OrElse c0Len = 1 Then
                            ' 2D 退化为向量 → 拍成 1D
                            Dim flatCells As Integer = Math.Max(r0Len, c0Len)
                            Dim flat(flatCells - 1) As Object
                            Dim lb0 As Integer = extractedArr.GetLowerBound(0)
                            Dim lb1 As Integer = extractedArr.GetLowerBound(1)
                            ' A 1x1 result takes the row branch and reads its single cell.
                            If r0Len = 1 Then
                                ' 单行：横向展开
                                For ci1 As Integer = 0 To c0Len - 1
                                    flat(ci1) = extractedArr.GetValue(lb0, lb1 + ci1)
                                Next
                            Else
                                ' 单列：纵向展开
                                For ri1 As Integer = 0 To r0Len - 1
                                    flat(ri1) = extractedArr.GetValue(lb0 + ri1, lb1)
                                Next
                            End If
                            data = flat
                            arr = flat
                            is2D = False
                            ' Setting orig1D sends "row", "col" and "2d" through Array1DToRow or
                            ' Array1DToColumn, instead of the first-row or first-column extraction
                            ' used for grids.
                            orig1D = True ' 提取出的 1D 是逻辑 1D 数据
                        Else
                            ' 真正的矩形 2D（各维度均 >1）→ 提取成功
                            data = extracted
                            arr = extractedArr
                        End If
                    End If
                End If

                ' ====== Step 3: 根据目标 to_ 做转换 ======
                Select Case t
                    Case "1d"
                        ' Logical 1D data is only rebased to base_.
                        If orig1D Then Return ResetArrayBounds(data, base_)
                        ' 2D → 1D：单行或单列时拍平，否则取首列
                        If is2D Then
                            Dim lb0 = arr.GetLowerBound(0) : Dim ub0 = arr.GetUpperBound(0)
                            Dim lb1 = arr.GetLowerBound(1) : Dim ub1 = arr.GetUpperBound(1)
                            Dim rows = ub0 - lb0 + 1
                            Dim cols = ub1 - lb1 + 1
                            If rows = 1 OrElse cols = 1 Then
                                ' 单行或单列的 2D 拍成 1D
                                Dim len As Integer = Math.Max(rows, cols) - 1
                                Dim flat1(len) As Object
                                If rows = 1 Then
                                    For c As Integer = 0 To cols - 1
                                        flat1(c) = GetArrayValueSafely(arr, lb0, lb1 + c)
                                    Next
                                Else
                                    For r As Integer = 0 To rows - 1
                                        flat1(r) = GetArrayValueSafely(arr, lb0 + r, lb1)
                                    Next
                                End If
                                Dim tmpFlat As Object = flat1
                                Return ResetArrayBounds(tmpFlat, base_)
                            End If
                            ' 非单行/列的 2D → 取首列
                            Return GetColumn(data, 1, True, base_)
                        End If
                    Case "row"
                        ' For a grid, only the first row is kept, however many rows there are. A
                        ' grid with zero columns gives an empty array.
                        If orig1D Then Return Array1DToRow(data, base_)
                        If is2D Then
                            ' 取首行
                            Dim lb0 = arr.GetLowerBound(0)
                            Dim lb1 = arr.GetLowerBound(1) : Dim ub1 = arr.GetUpperBound(1)
                            Dim cols = ub1 - lb1 + 1
                            Dim flat(cols - 1) As Object
                            For c As Integer = 0 To cols - 1
                                flat(c) = GetArrayValueSafely(arr, lb0, lb1 + c)
                            Next
                            Dim tmpFlat As Object = flat
                            Return Array1DToRow(tmpFlat, base_)
                        End If
                    Case "col"
                        ' For a grid, only the first column is kept, and the row count comes from
                        ' the bounds, so 1-based grids work.
                        If orig1D Then Return Array1DToColumn(data, base_)
                        If is2D Then
                            ' 取首列
                            Dim lb0 = arr.GetLowerBound(0) : Dim ub0 = arr.GetUpperBound(0)
                            Dim lb1 = arr.GetLowerBound(1)
                            Dim rows = ub0 - lb0 + 1
                            Dim flat(rows - 1) As Object
                            For r As Integer = 0 To rows - 1
                                flat(r) = GetArrayValueSafely(arr, lb0 + r, lb1)
                            Next
                            Dim tmpFlat As Object = flat
                            Return Array1DToColumn(tmpFlat, base_)
                        End If
                    Case "2d"
                        ' "2d" turns 1D input into a single column, the same as "col". Grid input
                        ' is only rebased.
                        If orig1D Then Return Array1DToColumn(data, base_)
                        If is2D Then Return ResetArrayBounds(data, base_)
                    Case "list"
                        ' 1D input becomes a flat ListCOM of its elements, and empty input gives
                        ' an empty list. A grid becomes a ListCOM of row ListCOMs. Both loops run
                        ' over the real bounds, so non-zero-based arrays need no adjustment.
                        Dim lst As New ListCOM.ListCOM()
                        If orig1D Then
                            Dim lb = arr.GetLowerBound(0)
                            Dim ub = arr.GetUpperBound(0)
                            For i As Integer = lb To ub
                                lst.Add(arr.GetValue(i))
                            Next
                        ElseIf is2D Then
                            Dim lb0 = arr.GetLowerBound(0) : Dim ub0 = arr.GetUpperBound(0)
                            Dim lb1 = arr.GetLowerBound(1) : Dim ub1 = arr.GetUpperBound(1)
                            For r As Integer = lb0 To ub0
                                Dim row As New ListCOM.ListCOM()
                                For c As Integer = lb1 To ub1
                                    row.Add(GetArrayValueSafely(arr, r, c))
                                Next
                                lst.Add(row)
                            Next
                        End If
                        Return lst
                    Case "listarr"
                        ' 与 "list" 输出相同的 ListCOM 外层结构，但每行用 1D 数组元素，不用 ListCOM 元素
                        Dim lst As New ListCOM.ListCOM()
                        ' Unlike "list", 1D input becomes a single row: the list holds one array
                        ' with every element. Empty input still adds one empty array, so the list
                        ' is never empty here.
                        If orig1D Then
                            Dim lb = arr.GetLowerBound(0)
                            Dim ub = arr.GetUpperBound(0)
                            Dim len = ub - lb + 1
                            If len = 0 Then
                                lst.Add(New Object(-1) {})
                            Else
                                Dim outArr(len - 1) As Object
                                For i As Integer = 0 To len - 1
                                    outArr(i) = arr.GetValue(lb + i)
                                Next
                                lst.Add(outArr)
                            End If
                        ElseIf is2D Then
                            Dim lb0 = arr.GetLowerBound(0) : Dim ub0 = arr.GetUpperBound(0)
                            Dim lb1 = arr.GetLowerBound(1) : Dim ub1 = arr.GetUpperBound(1)
                            Dim colLen = ub1 - lb1 + 1
                            For r As Integer = lb0 To ub0
                                Dim rowArr(colLen - 1) As Object
                                For c As Integer = lb1 To ub1
                                    ' Subtracting lb1 shifts each cell to a zero-based slot, so a
                                    ' 1-based grid fills rowArr from index 0.
                                    rowArr(c - lb1) = GetArrayValueSafely(arr, r, c)
                                Next
                                lst.Add(rowArr)
                            Next
                        End If
                        Return lst
                    Case "jag"
                        ' 锯齿数组：外层 Object(ub)，1D 时每个元素是 Object(0) { value }
                        If orig1D Then
                            Dim lb = arr.GetLowerBound(0)
                            Dim ub = arr.GetUpperBound(0)
                            Dim len = ub - lb + 1
                            If len = 0 Then Return New Object(-1) {}
                            Dim outArr(len - 1) As Object
                            For i As Integer = 0 To len - 1
                                Dim inner(0) As Object
                                inner(0) = arr.GetValue(lb + i)
                                outArr(i) = inner
                            Next
                            Return outArr
                        ElseIf is2D Then
                            Return Convert2DToJaggedArray(data, False)
                        End If
                    Case "transpose"
                        ' For 1D input, a base_ of 0 is replaced by 1 before Transpose1D, while
                        ' any other base_, such as 2, passes through. The 2D path ignores base_.
                        If orig1D Then
                            ' 1D 转置；base_ 为 0 时默认 1
                            Dim tBase As Integer = If(base_ = 0, 1, base_)
                            Return Transpose1D(data, False, tBase)
                        ElseIf is2D Then
                            Return Transpose2D(data)
                        End If
                    Case Else
                        ' Because of the Catch below, callers see this keyword list only inside
                        ' the "Cast error:" message.
                        Throw New ArgumentException($"不支持的目标格式: {to_}。可选: 1d/row/col/2d/list/listarr/jag/transpose")
                End Select
                ' 未转换时原样返回 data
                Return data
            Catch ex As Exception
                ' The new Exception is built from the message text alone, so the original
                ' exception type is not passed on to the caller.
                Throw New Exception($"Cast error: {ex.Message}")
            End Try
        End Function

        ' Cast pick 提取：按 r(行) / c(列) 索引从 2D 数组提取
        Private Function Cast_ExtractByPick(arr2D As System.Array, pick As String, newBase As Integer) As Object
            ' An empty pick returns the grid unchanged, with its original bounds, and newBase is
            ' ignored. Otherwise the first character chooses rows or columns, and the rest lists
            ' 1-based indices.
            Dim p = pick.Trim().ToLowerInvariant()
            If p = "" Then Return arr2D

            Dim isRow As Boolean
            If p.StartsWith("r") Then
                isRow = True
            ElseIf p.StartsWith("c") Then
                isRow = False
            Else
                Throw New ArgumentException($"pick 必须以 r(行) 或 c(列) 开头: {pick}")
            End If

            ' For example, "r2" leaves "2", and "c1:3" leaves "1:3". The text is already
            ' lower-cased, so letter column names reach ResolveColumnRef in lower case.
            Dim indexPart = p.Substring(1).Trim()
            If String.IsNullOrEmpty(indexPart) Then Throw New ArgumentException("pick 的 r/c 后必须跟索引，如 r2、c3")

            ' 获取底层数组的边界
            Dim d0b = arr2D.GetLowerBound(0)
            Dim d0e = arr2D.GetUpperBound(0)
            Dim d1b = arr2D.GetLowerBound(1)
            Dim d1e = arr2D.GetUpperBound(1)
            Dim rowsCount = d0e - d0b + 1
            Dim colsCount = d1e - d1b + 1

            If isRow Then
                Dim rowsList = Cast_ParseNumericIndices(indexPart, rowsCount)
                If rowsList.Count = 0 Then Throw New ArgumentException($"无法解析行索引: {indexPart}")
                ' A single row comes back as a zero-based 1D array without newBase. For example,
                ' "r-1" on a 3x4 grid gives the four cells of row 3.
                If rowsList.Count = 1 Then
                    Dim srcR = d0b + (rowsList(0) - 1)
                    Dim rowArr(colsCount - 1) As Object
                    For tc As Integer = 0 To colsCount - 1
                        rowArr(tc) = GetArrayValueSafely(arr2D, srcR, d1b + tc)
                    Next
                    Return rowArr
                Else
                    ' Several rows give a 2D array in the order listed, and repeats are kept. For
                    ' example, "r3,1" on a 3x4 grid gives a 2x4 array with row 3 first.
                    Dim resultArr(rowsList.Count - 1, colsCount - 1) As Object
                    For i As Integer = 0 To rowsList.Count - 1
                        Dim srcR = d0b + (rowsList(i) - 1)
                        For tc As Integer = 0 To colsCount - 1
                            resultArr(i, tc) = GetArrayValueSafely(arr2D, srcR, d1b + tc)
                        Next
                    Next
                    If newBase = 0 Then
                        Return resultArr
                    Else
                        Dim tmp As Object = resultArr
                        Return ResetArrayBounds(tmp, newBase)
                    End If
                End If
            Else
                ' Column parts may be numbers or names. Each one is resolved by ResolveColumnRef
                ' and then checked against colsCount.
                Dim colsList = Cast_ParseColumnIndices(indexPart, arr2D, colsCount)
                If colsList.Count = 0 Then Throw New ArgumentException($"无法解析列索引: {indexPart}")
                ' A single column comes back as a zero-based 1D array of height rowsCount, and
                ' newBase is not applied to it.
                If colsList.Count = 1 Then
                    Dim srcC = d1b + (colsList(0) - 1)
                    Dim res1d(rowsCount - 1) As Object
                    For r As Integer = 0 To rowsCount - 1
                        res1d(r) = GetArrayValueSafely(arr2D, d0b + r, srcC)
                    Next
                    Return res1d
                Else
                    ' Columns are placed in the order listed. The result is rebased only when
                    ' newBase is not zero.
                    Dim resultArr(rowsCount - 1, colsList.Count - 1) As Object
                    For j As Integer = 0 To colsList.Count - 1
                        Dim srcC = d1b + (colsList(j) - 1)
                        For tr As Integer = 0 To rowsCount - 1
                            resultArr(tr, j) = GetArrayValueSafely(arr2D, d0b + tr, srcC)
                        Next
                    Next
                    If newBase = 0 Then
                        Return resultArr
                    Else
                        Dim tmp As Object = resultArr
                        Return ResetArrayBounds(tmp, newBase)
                    End If
                End If
            End If
        End Function

        ' 解析数字索引（支持区间 N:M、单值、逗号分隔；支持正数=正序、负数=倒数）
        Private Function Cast_ParseNumericIndices(spec As String, totalCount As Integer) As List(Of Integer)
            ' Comma parts are handled one at a time, and empty parts are skipped. Ranges are
            ' inclusive. For example, with five rows, "3:1" gives 1,2,3, "-2:-1" gives 4,5, and
            ' "1,1" gives 1,1, since duplicates are kept.
            Dim result As New List(Of Integer)()
            Dim parts = spec.Split(","c)
            For Each p In parts
                p = p.Trim()
                If String.IsNullOrEmpty(p) Then Continue For
                If p.Contains(":") Then
                    Dim rangeParts = p.Split(":"c)
                    ' A part with two colons, such as "1:2:3", is rejected instead of being partly
                    ' used.
                    If rangeParts.Length <> 2 Then Throw New ArgumentException($"区间格式错误: {p}（应为 N:M）")
                    Dim n1 = Cast_ParseSingleIndex(rangeParts(0).Trim(), totalCount)
                    Dim n2 = Cast_ParseSingleIndex(rangeParts(1).Trim(), totalCount)
                    ' Each end is validated and made positive before the swap, so mixed signs are
                    ' compared as real positions; for example, "-1:2" on five rows gives 2 to 5.
                    If n1 > n2 Then
                        Dim t = n1 : n1 = n2 : n2 = t
                    End If
                    For i = n1 To n2
                        result.Add(i)
                    Next
                Else
                    result.Add(Cast_ParseSingleIndex(p, totalCount))
                End If
            Next
            Return result
        End Function

        ' 将正数/负数索引转换为正数索引（1 基）；正数=正序，负数=倒数
        Private Function Cast_ParseSingleIndex(s As String, totalCount As Integer) As Integer
            ' The result always lies between 1 and totalCount, or an exception is thrown. Text
            ' that is not an integer and a value of zero are both rejected.
            Dim val As Integer
            If Not Integer.TryParse(s, val) Then
                Throw New ArgumentException($"无法解析行索引: {s}（必须为整数）")
            End If
            If val > 0 Then
                If val > totalCount Then Throw New ArgumentOutOfRangeException($"行索引 {val} 超出范围（共 {totalCount} 行）")
                Return val
            ElseIf val < 0 Then
                ' 负数索引：-1=最后一行，-2=倒数第二行
                Dim positive = totalCount + val + 1
                If positive < 1 Then Throw New ArgumentOutOfRangeException($"行索引 {val} 超出范围（共 {totalCount} 行）")
                Return positive
            Else
                Throw New ArgumentException("行索引不能为 0（正数=正序，负数=倒数）")
            End If
        End Function

        ' 解析列索引（数字索引含正负，或列名）
        Private Function Cast_ParseColumnIndices(spec As String, arr As Object, colCount As Integer) As List(Of Integer)
            ' The range check is applied after ResolveColumnRef resolves each reference. Reversed
            ' ranges are swapped, empty parts are skipped, and duplicates are kept.
            Dim result As New List(Of Integer)()
            Dim parts = spec.Split(","c)
            For Each p In parts
                p = p.Trim()
                If String.IsNullOrEmpty(p) Then Continue For
                If p.Contains(":") Then
                    Dim rangeParts = p.Split(":"c)
                    If rangeParts.Length <> 2 Then Throw New ArgumentException($"列区间格式错误: {p}（应为 N:M）")
                    Dim c1 = ResolveColumnRef(arr, rangeParts(0).Trim())
                    Dim c2 = ResolveColumnRef(arr, rangeParts(1).Trim())
                    If c1 < 1 OrElse c1 > colCount Then Throw New ArgumentOutOfRangeException($"列引用无效: {rangeParts(0).Trim()}（必须在 1 到 {colCount} 之间）")
                    If c2 < 1 OrElse c2 > colCount Then Throw New ArgumentOutOfRangeException($"列引用无效: {rangeParts(1).Trim()}（必须在 1 到 {colCount} 之间）")
                    If c1 > c2 Then
                        Dim t = c1 : c1 = c2 : c2 = t
                    End If
                    For i = c1 To c2
                        result.Add(i)
                    Next
                Else
                    Dim col = ResolveColumnRef(arr, p)
                    If col < 1 OrElse col > colCount Then Throw New ArgumentOutOfRangeException($"列引用无效: {p}（必须在 1 到 {colCount} 之间）")
                    result.Add(col)
                End If
            Next
            Return result
        End Function

        ' 将列号（数字）转为 Excel 式列字母，如 1->A, 2->B, 11->K
        Private Function CastConvertColNumToLetters(colPart As String, colCount As Integer) As String
            ' Each comma part is converted on its own, and empty parts are dropped, so "1,,2"
            ' gives "A,B". A range is converted only when both ends parse as integers; "2:C" is
            ' passed through as written. A negative number counts from the last of colCount
            ' columns, so -1 is the last column.
            Dim parts = colPart.Split(","c)
            Dim result As New List(Of String)
            ' With colCount 5, -1 maps to 5 ("E") and -5 maps to 1 ("A"). So "1:-1" over four
            ' columns becomes "A:D".
            Dim fromLast = Function(n As Integer) If(n < 0, colCount + 1 + n, n)
            For Each p In parts
                p = p.Trim()
                If String.IsNullOrEmpty(p) Then Continue For
                If p.Contains(":") Then
                    Dim rangePts = p.Split(":"c)
                    Dim s1, s2 As Integer
                    If Integer.TryParse(rangePts(0).Trim(), s1) AndAlso Integer.TryParse(rangePts(1).Trim(), s2) Then
                        result.Add(CastColNumToLetter(fromLast(s1)) & ":" & CastColNumToLetter(fromLast(s2)))
                    Else
                        result.Add(p)
                    End If
                Else
                    Dim tmp = p
                    Dim sVal As Integer = 0
                    If Integer.TryParse(tmp, sVal) Then
                        result.Add(CastColNumToLetter(fromLast(sVal)))
                    Else
                        result.Add(p)
                    End If
                End If
            Next
            ' Parts are joined with a bare comma, so "1, 3" comes back as "A,C".
            Return String.Join(",", result.ToArray())
        End Function

        ' 将正整数转为 Excel 列名（如 1->A, 27->AA, 11->K）
        Private Function CastColNumToLetter(n As Integer) As String
            ' Converts to bijective base 26 by subtracting 1 before each digit. For 27: 26 gives
            ' "A" and leaves 1, then 0 gives "A", so the result is "AA". For 26: 25 gives "Z" and
            ' leaves 0. Zero or negative input skips the loop and falls back to "A".
            Dim res As String = ""
            Do While n > 0
                n -= 1 ' 转换 0 基
                res = Chr(65 + (n Mod 26)) & res
                n \= 26
            Loop
            Return If(res = "", "A", res)
        End Function

        ' ========== Merge：合并数据 ==========
        ' Merge(data_, [with_], [dir_]) → 合并 data_ 和 with_
        '   with_ 为空(Nothing) 时：
        '     - 批量模式 (data_ 是 ListCOM) → 连接所有子元素
        '     - 普通 data_ + dir="c" → 拍平为 1D
        '     - 其他 → 直接返回 data_
        ''' <summary>
        ''' 按指定方向合并两个数组，支持纵向（"v"）、横向（"h"）、首尾相连（"c"）。
        ''' </summary>
        Public Function Merge(data As Object,
                              Optional with_ As Object = Nothing,
                              Optional dir_ As String = "v",
                              Optional base_ As Int32 = 0) As Object Implements IArrayCOM.Merge
            Try
                ' --- 默认参数处理 ---
                If data Is Nothing OrElse
                   IsDBNull(data) OrElse
                   TypeOf data Is System.Reflection.Missing Then
                    ' A missing first input becomes an empty 1D array. It is then classified or
                    ' flattened like any other input.
                    data = New Object(-1) {}
                End If
                ' An empty or null direction means "v". Any other value than v, h or c throws, and
                ' the Catch below rewraps the error.
                Dim d As String = NormalizeKeyword(If(dir_, "v"))
                If d = "" Then d = "v"
                If d <> "v" AndAlso d <> "h" AndAlso d <> "c" Then
                    Throw New ArgumentException($"dir_ 必须为 ""v""(纵向) / ""h""(横向) / ""c""(首尾相连)，当前: {dir_}")
                End If
                ' The ListCOM check only matters when with_ is absent. With two inputs,
                ' Merge_ClassifyInput inspects each one itself.
                Dim isListCOM = TypeOf data Is ListCOM.ListCOM

                ' ====== 无 with_ ======
                If with_ Is Nothing OrElse
                   IsDBNull(with_) OrElse
                   TypeOf with_ Is System.Reflection.Missing Then
                    ' 批量模式：ListCOM → 连接所有元素
                    If isListCOM Then
                        Return Merge_BatchMode(CType(data, ListCOM.ListCOM), d, base_)
                    End If
                    ' 普通模式 + dir="c" → 拍平为 1D
                    If d = "c" Then
                        ' Only "c" changes a single non-ListCOM input. With "v" or "h" the input
                        ' is returned untouched, and base_ is not applied.
                        Return Merge_FlattenSingle(data, base_)
                    End If
                    ' 普通模式 + 非 c → 直接返回 data_
                    Return data
                End If

                ' ====== 有 with_: Merge(arr1, arr2, dir) ======
                Dim data2 = with_

                ' 分类 arr1
                Dim arr1D As System.Array = Nothing
                Dim arr2D As System.Array = Nothing
                Dim is1D1 As Boolean = False
                Dim is2D1 As Boolean = False
                ' A ListCOM whose lc(0) is a ListCOM or an array is read as the rows of a 2D
                ' grid; if that conversion fails, the input is an empty 1D array.
                Merge_ClassifyInput(data, arr1D, arr2D, is1D1, is2D1)

                ' 分类 arr2
                Dim arr2_1D As System.Array = Nothing
                Dim arr2_2D As System.Array = Nothing
                Dim is1D2 As Boolean = False
                Dim is2D2 As Boolean = False
                ' Each input fills its own set of locals, so the two classifications cannot affect
                ' each other.
                Merge_ClassifyInput(data2, arr2_1D, arr2_2D, is1D2, is2D2)

                ' ====== 按类型分发 ======
                If is2D1 AndAlso is2D2 Then
                    ' 2D + 2D
                    Return Merge_Two2D(arr2D, arr2_2D, d, base_)
                ElseIf is1D1 AndAlso is1D2 Then
                    ' 1D + 1D
                    Return Merge_Two1D(arr1D, arr2_1D, d, base_)
                ElseIf is1D1 AndAlso is2D2 Then
                    ' 1D + 2D: 1D 在前
                    Return Merge_1DWith2D(arr1D, arr2_2D, d, base_, True)
                ElseIf is2D1 AndAlso is1D2 Then
                    ' 2D + 1D: 1D 在后
                    Return Merge_1DWith2D(arr2_1D, arr2D, d, base_, False)
                Else
                    ' This branch is reached when either input is an array of rank 3 or more,
                    ' because Merge_ClassifyInput sets no flag for such arrays.
                    Throw New ArgumentException("Merge 不支持的输入类型组合")
                End If
            Catch ex As Exception
                ' As in Cast, only the message text survives this rewrap.
                Throw New Exception($"Merge error: {ex.Message}")
            End Try
        End Function

        ' 拍平成 1D（2D 转 1D 用行优先，已是 1D 则不变）
        Private Function Merge_FlattenSingle(data As Object, base_ As Int32) As Object
            ' A scalar, including a string, becomes a one-element array before rebasing.
            Dim arr = TryCast(data, System.Array)
            If arr Is Nothing Then
                ' 标量 → 包成 1D
                Dim one(0) As Object
                one(0) = data
                Dim tmp As Object = one
                Return ResetArrayBounds(tmp, base_)
            End If
            If arr.Rank = 1 Then
                ' 已是 1D → 不变
                Return ResetArrayBounds(data, base_)
            ElseIf arr.Rank = 2 Then
                ' 2D → 行优先拍平为 1D
                Dim lb0 = arr.GetLowerBound(0)
                Dim ub0 = arr.GetUpperBound(0)
                Dim lb1 = arr.GetLowerBound(1)
                Dim ub1 = arr.GetUpperBound(1)
                Dim rows = ub0 - lb0 + 1
                Dim cols = ub1 - lb1 + 1
                ' The flattening is row-major. A 2x3 grid with rows a,b,c and d,e,f becomes
                ' a,b,c,d,e,f. A grid with zero rows gives an empty array.
                Dim flat(rows * cols - 1) As Object
                Dim idx As Integer = 0
                For r = 0 To rows - 1
                    For c = 0 To cols - 1
                        flat(idx) = GetArrayValueSafely(arr, lb0 + r, lb1 + c)
                        idx += 1
                    Next
                Next
                Dim tmp As Object = flat
                Return ResetArrayBounds(tmp, base_)
            End If
            ' 3D+ 暂不支持，原样返回
            Return data
        End Function

        ' 分类输入: ListCOM/Array/标量 → arr1D / arr2D
        Private Sub Merge_ClassifyInput(input As Object,
                                        ByRef arr1D As System.Array,
                                        ByRef arr2D As System.Array,
                                        ByRef is1D As Boolean,
                                        ByRef is2D As Boolean)
            ' This method sets at most one flag and fills the matching array, and it never sets
            ' anything back to False. Callers must pass locals initialized to False, as Merge
            ' does. A rank-3 or higher array leaves both flags unset.
            Dim lc = TryCast(input, ListCOM.ListCOM)
            If lc IsNot Nothing Then
                If lc.Count > 0 AndAlso (TypeOf lc(0) Is System.Array OrElse
                                         TypeOf lc(0) Is ListCOM.ListCOM) Then
                    Dim a = TryCast(ConvertListComToArray2D(lc), System.Array)
                    If a IsNot Nothing Then
                        arr2D = a : is2D = True
                    Else
                        arr1D = New Object(-1) {} : is1D = True
                    End If
                Else
                    Dim n = lc.Count
                    If n = 0 Then
                        arr1D = New Object(-1) {} : is1D = True
                    Else
                        ' ListCOM elements are copied into a zero-based array, and nested values
                        ' stay as single elements.
                        Dim tmp(n - 1) As Object
                        For i = 0 To n - 1
                            tmp(i) = lc(i)
                        Next
                        arr1D = tmp : is1D = True
                    End If
                End If
            Else
                Dim a = TryCast(input, System.Array)
                If a IsNot Nothing Then
                    ' A rank-1 array is used directly, keeping its lower bound, and a jagged array
                    ' stays 1D here. Cast, by contrast, expands a jagged array into a 2D grid.
                    If a.Rank = 1 Then
                        arr1D = a : is1D = True
                    ElseIf a.Rank = 2 Then
                        arr2D = a : is2D = True
                    End If
                Else
                    ' 标量
                    Dim one(0) As Object
                    one(0) = input
                    arr1D = one : is1D = True
                End If
            End If
        End Sub

    End Class

End Namespace
