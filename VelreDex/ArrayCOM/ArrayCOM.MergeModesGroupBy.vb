' Joins arrays and groups tabular data for the ArrayCOM class. Merge_BatchMode joins every element
' of a ListCOM, while Merge_Two2D, Merge_Two1D and Merge_1DWith2D join a pair of arrays. Each
' takes a direction string: "c" flattens to one dimension, "v" stacks rows, and any other value is
' handled as "h", placing parts side by side. Most results are built zero-based and passed to
' ResetArrayBounds with base_, but 2D results are returned as built when base_ is 0.
' GroupByAdvanced and GroupBySimple rebase input through EnsureZeroBased2D, resolve column
' selectors to 1-based numbers, shift them to 0-based and delegate to ArrayAggregator, turning any
' exception into a logged Nothing.
Namespace ArrayCOM

    Partial Public Class ArrayCOM
        Implements IArrayCOM


        '======================================================================
        '  Merge_BatchMode —— List 批量拼接
        '
        '  将一个 ListCOM 中的 N 个数组元素按方向拼接，每个元素对应输出中的一个
        '  "批次"。
        '
        '  参数:
        '    lc      : ListCOM, 元素为 2D 数组(批次结果) 或单个值
        '    dirStr  : "c"=拼1D数组, "h"=横向合并成2D, "v"=纵向叠成2D
        '    base_   : 输出基(0/1)
        '
        '  返回拼接后的数组
        '======================================================================
        Private Function Merge_BatchMode(lc As VelreDex.ListCOM.ListCOM, dirStr As String, base_ As Integer) As Object
            '--- 参数校验 ---
            If lc Is Nothing OrElse lc.Count = 0 Then Return New Object(-1) {}

            '--- 判定模式 ---
            '   list 中每个元素通常都是 2D 数组(每批 N 行 × M 列)
            '   但也可能有单值或 1D → 自动转换
            Dim isAllScalar As Boolean = True
            ' Classifies the list in one pass. A single rank-2 element switches the whole call to
            ' array mode. 1D arrays, ListCOM elements and plain values all keep scalar mode.
            Dim idx As Integer
            For idx = 0 To lc.Count - 1
                Dim elem As Object = lc(idx)
                Dim arr As Array = TryCast(elem, Array)
                If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                    isAllScalar = False
                End If
            Next

            '--- 标量模式: 每个元素当作一个值，直接放入一维后按方向整形 ---
            If isAllScalar Then
                '按 2D 方式处理: 每元素一行
                Dim maxCols As Integer = 0
                ' allParts holds each kept element as a one-dimensional sequence. maxCols tracks
                ' the longest one, which becomes the row width for "v" and the column height for
                ' "h".
                Dim allParts As New List(Of Array)()
                Dim i As Integer
                For i = 0 To lc.Count - 1
                    Dim elem As Object = lc(i)
                    ' Nothing and DBNull elements are dropped, so they take no row, column or
                    ' slot, and partCount can end up smaller than lc.Count.
                    If elem Is Nothing OrElse IsDBNull(elem) Then Continue For
                    Dim arr As Array = Nothing
                    ' A nested ListCOM is copied item by item into a zero-based Object array so it
                    ' can be read the same way as a real array.
                    If TypeOf elem Is VelreDex.ListCOM.ListCOM Then
                        Dim lcElem As VelreDex.ListCOM.ListCOM = CType(elem, VelreDex.ListCOM.ListCOM)
                        If lcElem.Count = 0 Then Continue For
                        Dim tempArr(lcElem.Count - 1) As Object
                        Dim j As Integer
                        For j = 0 To lcElem.Count - 1
                            tempArr(j) = lcElem(j)
                        Next
                        arr = tempArr
                    ElseIf TypeOf elem Is Array Then
                        arr = CType(elem, Array)
                        ' An empty array is skipped just like Nothing.
                        If arr.Length = 0 Then Continue For
                    Else
                        ' Any other value is wrapped in a one-element array, so it becomes a row
                        ' (or column) of width 1.
                        Dim singleArr(0) As Object
                        singleArr(0) = elem
                        arr = singleArr
                    End If
                    If arr.Length > maxCols Then maxCols = arr.Length
                    allParts.Add(arr)
                Next
                Dim partCount As Integer = allParts.Count
                If dirStr = "c" Then
                    '--- c: 所有值拼为一维1D ---
                    Dim totalLen As Integer = 0
                    ' Sizing pass. For example, parts {1,2,3}, {4} and {5,6} give totalLen 6, and
                    ' the second loop writes 1,2,3,4,5,6.
                    For Each arr As Array In allParts
                        totalLen += arr.Length
                    Next
                    Dim result As Object() = New Object(totalLen - 1) {}
                    Dim pos As Integer = 0
                    For Each arr As Array In allParts
                        ' Reads from each part's own lower bound, so 1-based arrays are copied
                        ' completely.
                        Dim lo As Integer = arr.GetLowerBound(0)
                        For idx = 0 To arr.Length - 1
                            result(pos + idx) = arr.GetValue(lo + idx)
                        Next
                        pos += arr.Length
                    Next
                    Return ResetArrayBounds(result, base_)
                End If

                If dirStr = "v" Then
                    '--- v: 全部元素纵向叠成1个2D ---
                    If maxCols = 0 Then Return New Object(-1) {}
                    ' Each part becomes one row and shorter parts leave trailing Nothing. With
                    ' parts {1,2,3} and {4}, the result is 2x3 and row 1 is 4, Nothing, Nothing.
                    Dim result2D(partCount - 1, maxCols - 1) As Object
                    For i = 0 To partCount - 1
                        Dim arr As Array = allParts(i)
                        Dim lo As Integer = arr.GetLowerBound(0)
                        For idx = 0 To arr.Length - 1
                            result2D(i, idx) = arr.GetValue(lo + idx)
                        Next
                    Next
                    If base_ = 0 Then Return result2D
                    Return ResetArrayBounds(result2D, base_)
                End If

                '--- h: 全部元素横向合并成1个2D ---
                If maxCols = 0 Then Return New Object(-1) {}
                ' Transposed layout: part i fills column i from the top. The same parts {1,2,3}
                ' and {4} give 3x2, and column 1 is 4, Nothing, Nothing.
                Dim resultH(maxCols - 1, partCount - 1) As Object
                For i = 0 To partCount - 1
                    Dim arr As Array = allParts(i)
                    Dim lo As Integer = arr.GetLowerBound(0)
                    For idx = 0 To arr.Length - 1
                        resultH(idx, i) = arr.GetValue(lo + idx)
                    Next
                Next
                If base_ = 0 Then Return resultH
                Return ResetArrayBounds(resultH, base_)
            End If

            '--- 数组模式: list 中含 2D 数组 ---
            '─── "c:" 拼 1D 数组 — 将所有元素按行优先展开拼成 1D ───
            '    例: 3批次各4行×2列 → 总 1D 长度 = 24 (4*2*3)
            If dirStr = "c" Then
                ' - c: 拼合为 1D（行优先：逐批将其每行从左到右依次展开）

                Dim totalCount As Integer = 0
                Dim i As Integer
                ' First pass sizes the output. Elements that are not arrays, such as scalars or
                ' ListCOMs, are neither counted here nor copied below, so they disappear from the
                ' result in this mode.
                For i = 0 To lc.Count - 1
                    Dim arr As Array = TryCast(lc(i), Array)
                    If arr IsNot Nothing Then totalCount += arr.Length
                Next
                Dim result(totalCount - 1) As Object
                Dim pos As Integer = 0
                For i = 0 To lc.Count - 1
                    Dim arr As Array = TryCast(lc(i), Array)
                    If arr Is Nothing Then Continue For
                    Dim j As Integer = 0
                    ' For Each over a rank-2 array visits it row by row, left to right, which
                    ' produces the row-major flattening. A 2x2 batch [[a,b],[c,d]] followed by a
                    ' 1x2 batch [[e,f]] gives a,b,c,d,e,f. 1D arrays in the list are appended in
                    ' their own order.
                    For Each item As Object In arr
                        result(pos + j) = item
                        j += 1
                    Next
                    pos += arr.Length
                Next
                ' Only this branch applies base_. The "v" and "h" branches below hand the whole
                ' list to ConcatList2DArrayVertical or ConcatList2DArrayHorizontal with an empty
                ' second argument.
                Return ResetArrayBounds(result, base_)
            ElseIf dirStr = "v" Then
                '--- v: 纵向叠成2D ---
                Return ConcatList2DArrayVertical(lc, "")
            Else
                '--- h: 横向合并成2D ---
                Return ConcatList2DArrayHorizontal(lc, "")
            End If

        End Function

        '----------------------------------------------------------------------
        ' 2D+2D 拼接: dirStr "c"=整体拼接为 1D, "h"=横向合并, "v"=纵向叠加
        '----------------------------------------------------------------------
        Private Function Merge_Two2D(arrA As Array, arrB As Array, dirStr As String, base_ As Integer) As Object
            ' Both inputs must be rank 2. Bounds are read so that arrays of any base, such as
            ' 1-based ones, are walked by offset from their lower bound.
            Dim rangeALow As Integer = arrA.GetLowerBound(0)
            Dim rangeAHigh As Integer = arrA.GetUpperBound(0)
            Dim colALow As Integer = arrA.GetLowerBound(1)
            Dim colAHigh As Integer = arrA.GetUpperBound(1)
            Dim rangeBLow As Integer = arrB.GetLowerBound(0)
            Dim rangeBHigh As Integer = arrB.GetUpperBound(0)
            Dim colBLow As Integer = arrB.GetLowerBound(1)
            Dim colBHigh As Integer = arrB.GetUpperBound(1)

            ' Element counts per dimension. For example, bounds 1..3 by 1..2 give rowsA 3 and
            ' colsA 2.
            Dim rowsA As Integer = rangeAHigh - rangeALow + 1
            Dim colsA As Integer = colAHigh - colALow + 1
            Dim rowsB As Integer = rangeBHigh - rangeBLow + 1
            Dim colsB As Integer = colBHigh - colBLow + 1

            ' No shape check is needed for "c". A 2x2 [[1,2],[3,4]] followed by a 1x3 [[5,6,7]]
            ' gives 1,2,3,4,5,6,7, which is 7 = 4 + 3 elements, A before B, each row-major.
            If dirStr = "c" Then
                ' 整体拼接为 1D（行优先：逐批将其每行从左到右依次展开）
                Dim totalLen As Integer = arrA.Length + arrB.Length
                Dim result(totalLen - 1) As Object
                Dim pos As Integer = 0
                For r As Integer = 0 To rowsA - 1
                    For c As Integer = 0 To colsA - 1
                        result(pos) = GetArrayValueSafely(arrA, rangeALow + r, colALow + c)
                        pos += 1
                    Next
                Next
                For r As Integer = 0 To rowsB - 1
                    For c As Integer = 0 To colsB - 1
                        result(pos) = GetArrayValueSafely(arrB, rangeBLow + r, colBLow + c)
                        pos += 1
                    Next
                Next
                Return ResetArrayBounds(result, base_)
            ElseIf dirStr = "v" Then
                ' 纵向叠加（列数必须一致）
                If colsA <> colsB Then
                    ' Thrown before anything is allocated. Row counts may differ, so a 2x3 stacked
                    ' over a 4x3 gives 6x3.
                    Throw New ArgumentException(String.Format("纵向拼接列数须一致: {0} vs {1}", colsA, colsB))
                End If
                Dim result(rowsA + rowsB - 1, colsA - 1) As Object
                For r As Integer = 0 To rowsA - 1
                    For c As Integer = 0 To colsA - 1
                        result(r, c) = GetArrayValueSafely(arrA, rangeALow + r, colALow + c)
                    Next
                Next
                For r As Integer = 0 To rowsB - 1
                    For c As Integer = 0 To colsB - 1
                        ' B's rows are written below A's by offsetting them with rowsA.
                        result(rowsA + r, c) = GetArrayValueSafely(arrB, rangeBLow + r, colBLow + c)
                    Next
                Next
                ' With base_ 0 the freshly built zero-based array is returned directly, without
                ' calling ResetArrayBounds.
                If base_ = 0 Then
                    Return result
                Else
                    Return ResetArrayBounds(result, base_)
                End If
            Else
                ' "h" 横向合并（行数必须一致）
                If rowsA <> rowsB Then
                    ' Column counts may differ, so a 3x2 beside a 3x4 gives 3x6.
                    Throw New ArgumentException(String.Format("横向拼接行数须一致: {0} vs {1}", rowsA, rowsB))
                End If
                Dim result(rowsA - 1, colsA + colsB - 1) As Object
                For r As Integer = 0 To rowsA - 1
                    For c As Integer = 0 To colsA - 1
                        result(r, c) = GetArrayValueSafely(arrA, rangeALow + r, colALow + c)
                    Next
                Next
                For r As Integer = 0 To rowsA - 1
                    For c As Integer = 0 To colsB - 1
                        ' B's columns are placed to the right of A's by offsetting them with
                        ' colsA.
                        result(r, colsA + c) = GetArrayValueSafely(arrB, rangeBLow + r, colBLow + c)
                    Next
                Next
                If base_ = 0 Then
                    Return result
                Else
                    Return ResetArrayBounds(result, base_)
                End If
            End If
        End Function

        '----------------------------------------------------------------------
        ' 1D+1D 拼接
        '----------------------------------------------------------------------
        Private Function Merge_Two1D(arrA As Array, arrB As Array, dirStr As String, base_ As Integer) As Object
            ' Empty inputs are settled first, so the shape logic below only ever sees two
            ' non-empty arrays.
            Dim emptyA As Boolean = (arrA.Length = 0)
            Dim emptyB As Boolean = (arrB.Length = 0)
            ' Both empty gives an empty 1D array whatever the direction.
            If emptyA AndAlso emptyB Then Return New Object(-1) {}

            If emptyA OrElse emptyB Then
                ' 一方为空，返回另一方
                Dim src As Array = If(emptyA, arrB, arrA)
                Dim lo As Integer = src.GetLowerBound(0)
                Dim n As Integer = src.GetLength(0)
                If dirStr = "c" Then
                    ' For "c" the surviving input itself is handed to ResetArrayBounds, with no
                    ' copy made here.
                    Return ResetArrayBounds(src, base_)
                ElseIf dirStr = "v" Then
                    ' 变成1行N列
                    Dim tmp(0, n - 1) As Object
                    ' With one side empty, "v" gives a single row of n columns, not the two-row
                    ' layout used below. {7,8,9} with an empty partner gives 1x3.
                    For i As Integer = 0 To n - 1
                        tmp(0, i) = src.GetValue(lo + i)
                    Next
                    Return ResetArrayBounds(tmp, base_)
                Else
                    ' "h": N行1列
                    Dim tmp(n - 1, 0) As Object
                    ' With one side empty, "h" gives n rows by one column. {7,8,9} gives 3x1.
                    For i As Integer = 0 To n - 1
                        tmp(i, 0) = src.GetValue(lo + i)
                    Next
                    Return ResetArrayBounds(tmp, base_)
                End If
            End If

            ' Lengths come from the bounds, so inputs with any lower bound work.
            Dim indexAStart As Integer = arrA.GetLowerBound(0)
            Dim indexAEnd As Integer = arrA.GetUpperBound(0)
            Dim indexBStart As Integer = arrB.GetLowerBound(0)
            Dim indexBEnd As Integer = arrB.GetUpperBound(0)
            Dim lenA As Integer = indexAEnd - indexAStart + 1
            Dim lenB As Integer = indexBEnd - indexBStart + 1
            ' maxLen sizes the 2D layouts. The shorter input leaves its trailing cells as Nothing.
            Dim maxLen As Integer = Math.Max(lenA, lenB)

            If dirStr = "c" Then
                ' 全部拼成1个一维
                Dim result(lenA + lenB - 1) As Object
                ' A's items come first, then B's. {1,2} with {3,4,5} gives 1,2,3,4,5.
                Dim pos As Integer = 0
                For i As Integer = 0 To lenA - 1
                    result(pos) = arrA.GetValue(indexAStart + i)
                    pos += 1
                Next
                For i As Integer = 0 To lenB - 1
                    result(pos) = arrB.GetValue(indexBStart + i)
                    pos += 1
                Next
                Return ResetArrayBounds(result, base_)
            ElseIf dirStr = "v" Then
                ' 2行=两元素, 长度不同补Nothing
                If maxLen = 0 Then Return New Object(-1) {}
                ' A fills row 0 and B fills row 1. {1,2} with {3,4,5} gives 2x3 with cell (0,2)
                ' left Nothing.
                Dim result(1, maxLen - 1) As Object
                For i As Integer = 0 To lenA - 1
                    result(0, i) = arrA.GetValue(indexAStart + i)
                Next
                For i As Integer = 0 To lenB - 1
                    result(1, i) = arrB.GetValue(indexBStart + i)
                Next
                If base_ = 0 Then
                    Return result
                Else
                    Return ResetArrayBounds(result, base_)
                End If
            Else
                ' h: 2列=两元素, 行数不同补Nothing
                If maxLen = 0 Then Return New Object(-1) {}
                ' A fills column 0 and B fills column 1. {1,2} with {3,4,5} gives 3x2 with cell
                ' (2,0) left Nothing.
                Dim result(maxLen - 1, 1) As Object
                For i As Integer = 0 To lenA - 1
                    result(i, 0) = arrA.GetValue(indexAStart + i)
                Next
                For i As Integer = 0 To lenB - 1
                    result(i, 1) = arrB.GetValue(indexBStart + i)
                Next
                If base_ = 0 Then
                    Return result
                Else
                    Return ResetArrayBounds(result, base_)
                End If
            End If
        End Function

        '----------------------------------------------------------------------
        ' 1D + 2D 混合拼接
        '----------------------------------------------------------------------
        Private Function Merge_1DWith2D(arr1D As Array, arr2D As Array, dirStr As String, base_ As Integer, oneDTofirst As Boolean) As Object
            ' oneDTofirst decides whether the 1D data goes before the 2D data (first elements,
            ' first row or first column) or after it.
            Dim data1DLowerBound As Integer = arr1D.GetLowerBound(0)
            Dim data1DUpperBound As Integer = arr1D.GetUpperBound(0)
            Dim len1D As Integer = data1DUpperBound - data1DLowerBound + 1

            Dim rangeLowerBound As Integer = arr2D.GetLowerBound(0)
            Dim rangeUpperBound As Integer = arr2D.GetUpperBound(0)
            Dim colLowerBound As Integer = arr2D.GetLowerBound(1)
            Dim colUpperBound As Integer = arr2D.GetUpperBound(1)
            Dim rows2D As Integer = rangeUpperBound - rangeLowerBound + 1
            Dim cols2D As Integer = colUpperBound - colLowerBound + 1

            If dirStr = "c" Then
                ' 全部拼 1D
                Dim totalLen As Integer = len1D + arr2D.Length
                ' "c" has no shape check. {9,9} with [[1,2],[3,4]] gives 9,9,1,2,3,4 when
                ' oneDTofirst is True, and 1,2,3,4,9,9 otherwise.
                Dim result(totalLen - 1) As Object
                Dim pos As Integer = 0
                If oneDTofirst Then
                    ' 1D 在前（行优先）
                    For i As Integer = 0 To len1D - 1
                        result(pos) = arr1D.GetValue(data1DLowerBound + i)
                        pos += 1
                    Next
                End If
                For r As Integer = 0 To rows2D - 1
                    For c As Integer = 0 To cols2D - 1
                        result(pos) = GetArrayValueSafely(arr2D, rangeLowerBound + r, colLowerBound + c)
                        pos += 1
                    Next
                Next
                If Not oneDTofirst Then
                    ' 1D 在后
                    For i As Integer = 0 To len1D - 1
                        result(pos) = arr1D.GetValue(data1DLowerBound + i)
                        pos += 1
                    Next
                End If
                Return ResetArrayBounds(result, base_)
            ElseIf dirStr = "v" Then
                ' 纵向: 1D 当额外一行
                If len1D <> cols2D Then
                    ' For "v" the 1D length must equal the 2D column count, because the 1D data
                    ' becomes one full row.
                    Throw New ArgumentException(String.Format("1D 长度({0}) ≠ 2D 列数({1})，纵向拼接须一致", len1D, cols2D))
                End If
                ' The row upper bound rows2D gives rows2D + 1 rows, one extra for the 1D data. For
                ' a 3x4 plus four items placed first, the 1D data is row 0 and the 2D rows move to
                ' 1..3. Placed last, it becomes row 3.
                Dim result(rows2D, cols2D - 1) As Object
                Dim rowInsert As Integer = If(oneDTofirst, 0, rows2D)
                Dim startRow As Integer = If(oneDTofirst, 1, 0)
                ' 插入 1D
                For c As Integer = 0 To cols2D - 1
                    result(rowInsert, c) = arr1D.GetValue(data1DLowerBound + c)
                Next
                ' 拷入 2D
                For r As Integer = 0 To rows2D - 1
                    For c As Integer = 0 To cols2D - 1
                        result(startRow + r, c) = GetArrayValueSafely(arr2D, rangeLowerBound + r, colLowerBound + c)
                    Next
                Next
                If base_ = 0 Then
                    Return result
                Else
                    Return ResetArrayBounds(result, base_)
                End If
            Else
                '"h" 横向: 1D作为新的列
                If len1D <> rows2D Then
                    ' For "h" the 1D length must equal the 2D row count, because the 1D data
                    ' becomes one full column.
                    Throw New ArgumentException(String.Format("1D 长度({0}) ≠ 2D 行数({1})，横向拼接须一致", len1D, rows2D))
                End If
                ' The column upper bound cols2D adds one extra column. A 2x3 plus {a,b} with
                ' oneDTofirst False puts a and b in column 3.
                Dim result(rows2D - 1, cols2D) As Object
                Dim colInsert As Integer = If(oneDTofirst, 0, cols2D)
                Dim startCol As Integer = If(oneDTofirst, 1, 0)
                ' 插入 1D
                For r As Integer = 0 To rows2D - 1
                    result(r, colInsert) = arr1D.GetValue(data1DLowerBound + r)
                Next
                ' 拷入 2D
                For r As Integer = 0 To rows2D - 1
                    For c As Integer = 0 To cols2D - 1
                        result(r, startCol + c) = GetArrayValueSafely(arr2D, rangeLowerBound + r, colLowerBound + c)
                    Next
                Next
                If base_ = 0 Then
                    Return result
                Else
                    Return ResetArrayBounds(result, base_)
                End If
            End If
        End Function

        ' ============================================================
        '  GroupBy 高级接口 (调用 ArrayAggregator 分组聚合)
        '
        '  返回 DictionaryCOM: 明细/汇总/总计/排序明细/分组明细/分组数/行数
        '  支持 aggCols 与 aggTypes 一一对应不同聚合方式
        ' ============================================================
        Public Function GroupByAdvanced(data As Object, groupCols As Object, aggCols As Object, aggTypes As Object,
                                        Optional addGrandTotal As Boolean = True) As VelreDex.DictionaryCOM.DictionaryCOM Implements IArrayCOM.GroupByAdvanced
            Try
                ' Anything that is not a rank-2 array gives Nothing. Otherwise the data arrives as
                ' a zero-based Object(,).
                Dim d2 As Object(,) = EnsureZeroBased2D(data)
                If d2 Is Nothing Then Return Nothing

                ' ResolveColumnsForArray yields 1-based column numbers, which are shifted below.
                ' An empty selection for either role ends the call with Nothing.
                Dim gCols As List(Of Integer) = ResolveColumnsForArray(d2, groupCols)
                Dim aCols As List(Of Integer) = ResolveColumnsForArray(d2, aggCols)
                ' Aggregation codes are normalised to an Integer array. Nothing or an empty result
                ' ends the call.
                Dim aTypes As Integer() = NormalizeAggTypeArray(aggTypes)
                If gCols.Count = 0 OrElse aCols.Count = 0 Then Return Nothing
                If aTypes Is Nothing OrElse aTypes.Length = 0 Then Return Nothing

                '--- aggCols 与 aggTypes 数量匹配 ---
                '  aggCols=["区域"], aggTypes=[2,3] → aggCols 扩展为 ["区域","区域"]
                '  aggCols=["金额","数量"], aggTypes=[0] → aggTypes 扩展为 [0,0]
                If aCols.Count = 1 AndAlso aTypes.Length > 1 Then
                    ' A single column with several types, or several columns with a single type,
                    ' is broadcast to matching lengths. Only counts that differ with both above
                    ' one are rejected.
                    Dim expandedCols As New List(Of Integer)()
                    For jCol As Integer = 0 To aTypes.Length - 1
                        expandedCols.Add(aCols(0))
                    Next
                    aCols = expandedCols
                ElseIf aCols.Count > 1 AndAlso aTypes.Length = 1 Then
                    Dim expandedTypes(aCols.Count - 1) As Integer
                    For jCol As Integer = 0 To aCols.Count - 1
                        expandedTypes(jCol) = aTypes(0)
                    Next
                    aTypes = expandedTypes
                ElseIf aCols.Count <> aTypes.Length Then
                    ' Two columns with three types, for example, are logged to the console and
                    ' give Nothing.
                    Console.WriteLine(String.Format("[ArrayCOM.GroupByAdvanced] aggCols({0}) 与 aggTypes({1}) 数量不匹配", aCols.Count, aTypes.Length))
                    Return Nothing
                End If

                '--- ArrayCOM 列号 1基 → ArrayAggregator 0基 ---
                Dim gCols0(gCols.Count - 1) As Integer
                ' Converts to ArrayAggregator's 0-based indexes, so column 1 becomes index 0.
                For jCol As Integer = 0 To gCols.Count - 1 : gCols0(jCol) = gCols(jCol) - 1 : Next
                Dim aCols0(aCols.Count - 1) As Integer
                For jCol As Integer = 0 To aCols.Count - 1 : aCols0(jCol) = aCols(jCol) - 1 : Next

                '--- 调用 ArrayAggregator 分组聚合 ---
                Dim agg As New VelreDex.ArrayAggregator.ArrayAggregator()
                ' addGrandTotal is passed straight through, so whether a grand total exists
                ' depends on ArrayAggregator.
                Dim gRes As VelreDex.ArrayAggregator.ArrayAggregator.GroupByResult = agg.GroupByAdvanced(d2, gCols0, aCols0, aTypes, addGrandTotal)

                '--- 包装为 DictionaryCOM {明细:, 汇总:, 总计:} ---
                Dim dicResult As New VelreDex.DictionaryCOM.DictionaryCOM()
                ' The seven keys map one-to-one onto GroupByResult members: detail with subtotals,
                ' group summaries, grand total, sorted details, group details, group count and
                ' detail row count. Callers must use these exact key strings.
                dicResult.Add("明细", gRes.FullDetailWithSubtotals, False)
                dicResult.Add("汇总", gRes.GroupSummaries, False)
                dicResult.Add("总计", gRes.GrandTotal, False)
                dicResult.Add("排序明细", gRes.SortedDetails, False)
                dicResult.Add("分组明细", gRes.GroupDetails, False)
                dicResult.Add("分组数", gRes.GroupCount, False)
                dicResult.Add("行数", gRes.TotalDetailRows, False)
                Return dicResult
            Catch ex As Exception
                ' Any exception, including one from ArrayAggregator, is logged by message only and
                ' turned into Nothing. Callers therefore get the same result as for invalid input.
                Console.WriteLine(String.Format("[ArrayCOM.GroupByAdvanced] 异常: {0}", ex.Message))
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Single-column form of GroupByAdvanced. Only the first resolved group column and the
        ''' first resolved aggregation column are used, even when the selectors resolve to several.
        ''' Both are shifted to 0-based before SimpleGroupBy is called.
        ''' </summary>
        Public Function GroupBySimple(data As Object, groupCol As Object, aggCol As Object, Optional aggType As Object = 0) As Object Implements IArrayCOM.GroupBySimple
            Try
                Dim d2 As Object(,) = EnsureZeroBased2D(data)
                If d2 Is Nothing Then Return Nothing
                Dim gCol As List(Of Integer) = ResolveColumnsForArray(d2, groupCol)
                Dim aCol As List(Of Integer) = ResolveColumnsForArray(d2, aggCol)
                If gCol.Count = 0 OrElse aCol.Count = 0 Then Return Nothing
                ' The optional aggType defaults to 0 and is normalised to one code before being
                ' passed on.
                Dim t As Integer = NormalizeAggType(aggType)
                Dim agg As New VelreDex.ArrayAggregator.ArrayAggregator()
                Return agg.SimpleGroupBy(d2, gCol(0) - 1, aCol(0) - 1, t)
            Catch ex As Exception
                Console.WriteLine(String.Format("[ArrayCOM.GroupBySimple] 异常: {0}", ex.Message))
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns a rank-2 Object array whose bounds both start at 0, or Nothing when the input is
        ''' not a rank-2 array.
        ''' </summary>
        Private Function EnsureZeroBased2D(data As Object) As Object(,)
            Dim a As Array = TryCast(data, Array)
            ' A Nothing input, a non-array input or an array of any other rank gives Nothing,
            ' which both GroupBy methods treat as bad input.
            If a Is Nothing OrElse a.Rank <> 2 Then Return Nothing
            Dim lb0 As Integer = a.GetLowerBound(0)
            Dim lb1 As Integer = a.GetLowerBound(1)
            ' A zero-based Object(,) input is returned as the same instance, not a copy.
            ' Other element types are copied below.
            Dim asObj As Object(,) = TryCast(data, Object(,))
            If lb0 = 0 AndAlso lb1 = 0 AndAlso asObj IsNot Nothing Then Return asObj
            ' Copy path. Bounds 1..3 by 1..2 become 0..2 by 0..1, so source cell (1,1) lands at
            ' (0,0). A value-type array such as Integer(,) always takes this path, because its
            ' TryCast to Object(,) fails.
            Dim d0 As Integer = a.GetLength(0)
            Dim d1 As Integer = a.GetLength(1)
            Dim res As Object(,) = New Object(d0 - 1, d1 - 1) {}
            For r As Integer = 0 To d0 - 1
                For c As Integer = 0 To d1 - 1
                    res(r, c) = a.GetValue(lb0 + r, lb1 + c)
                Next
            Next
            Return res
        End Function

        Private Function ToIntArray(arr As Object) As Integer()
            ' Nothing gives Nothing.
            If arr Is Nothing Then Return Nothing
            ' An Integer() is returned as the same instance without conversion.
            If TypeOf arr Is Integer() Then Return CType(arr, Integer())
            Dim a As Array = TryCast(arr, Array)
            ' A non-array input gives Nothing.
            If a Is Nothing Then Return Nothing
            Dim r(a.Length - 1) As Integer
            ' Each element is read from the lower bound upward and converted with CInt, which
            ' rounds halves to even (2.5 becomes 2, 3.5 becomes 4) and throws for text that is not
            ' numeric.
            For i As Integer = 0 To a.Length - 1 : r(i) = CInt(a.GetValue(a.GetLowerBound(0) + i)) : Next
            Return r
        End Function

    End Class

End Namespace
