' Runs column operations over tabular data and copies or fills cell ranges given in
' spreadsheet-style addresses. ArrayColumnOperation works out the input's shape once and turns it
' into three flags: two-dimensional array, jagged array, or ListCOM table of ListCOM rows. It
' passes those flags to CreateEmptyContainer, GetValue and SetValue, which build a new container
' and copy the input into it cell by cell; the input itself is only read. Range2D runs an address
' such as "B2:D4" through ParseRangeAddress and ParseCellToken, which turn 1-based spreadsheet row
' and column numbers into the array's own indices. It then reads the range with ExtractRange or
' hands it to FillRange.
Namespace ArrayCOM
Partial Public Class ArrayCOM
    Implements IArrayCOM

    ''' <summary>
    ''' Reads one cell using the same three shape flags as GetValue, but without a Try block. For a
    ''' two-dimensional array, an out-of-range index throws from Array.GetValue. The jagged and list
    ''' branches check bounds first and return Nothing instead.
    ''' </summary>
    Private Function UnifiedGetVal(data As Object, r As Integer, c As Integer,
                               is2D As Boolean, isJagged As Boolean, isList As Boolean) As Object
        If is2D Then
            Return DirectCast(data, Array).GetValue(r, c)
        ElseIf isJagged Then
            Dim arr As Array = DirectCast(data, Array)
            If r < arr.GetLowerBound(0) OrElse r > arr.GetUpperBound(0) Then Return Nothing
            ' TryCast means a row that is not itself an array yields Nothing rather than an
            ' exception.
            Dim rowArr As Array = TryCast(arr.GetValue(r), Array)
            If rowArr IsNot Nothing AndAlso c >= rowArr.GetLowerBound(0) AndAlso c <= rowArr.GetUpperBound(0) Then
                Return rowArr.GetValue(c)
            End If
            Return Nothing
        ElseIf isList Then
            ' List rows and columns are always 0-based, so bounds are checked against Count rather
            ' than lower bounds.
            Dim list As ListCOM.ListCOM = TryCast(data, ListCOM.ListCOM)
            If list IsNot Nothing AndAlso r >= 0 AndAlso r < list.Count Then
                Dim rowList As ListCOM.ListCOM = TryCast(list(r), ListCOM.ListCOM)
                If rowList IsNot Nothing AndAlso c >= 0 AndAlso c < rowList.Count Then
                    Return rowList(c)
                End If
            End If
            Return Nothing
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes one cell. A two-dimensional target throws when the index is out of range. A jagged
    ''' target silently ignores an out-of-range row or column. A list target grows to fit the write.
    ''' </summary>
    Private Sub UnifiedSetVal(target As Object, r As Integer, c As Integer, value As Object,
                          is2D As Boolean, isJagged As Boolean, isList As Boolean)
        If is2D Then
            DirectCast(target, Array).SetValue(value, r, c)
        ElseIf isJagged Then
            Dim arr As Array = DirectCast(target, Array)
            If r < arr.GetLowerBound(0) OrElse r > arr.GetUpperBound(0) Then Return
            Dim rowArr As Array = TryCast(arr.GetValue(r), Array)
            If rowArr IsNot Nothing AndAlso c >= rowArr.GetLowerBound(0) AndAlso c <= rowArr.GetUpperBound(0) Then
                rowArr.SetValue(value, c)
            End If
        ElseIf isList Then
            Dim lst As ListCOM.ListCOM = TryCast(target, ListCOM.ListCOM)
            If lst Is Nothing Then Return
            ' Appends empty row lists until index r exists, so writing row 3 into a two-row list
            ' first adds rows 2 and 3.
            While lst.Count <= r
                lst.Add(New ListCOM.ListCOM())
            End While
            Dim rowList As ListCOM.ListCOM = TryCast(lst(r), ListCOM.ListCOM)
            ' A row slot holding something other than a ListCOM is replaced by a new empty row
            ' before the write.
            If rowList Is Nothing Then
                rowList = New ListCOM.ListCOM()
                lst(r) = rowList
            End If
            ' Pads the row with Nothing up to column c, so writing column 4 into a two-item row
            ' leaves columns 2 and 3 as Nothing.
            While rowList.Count <= c
                rowList.Add(Nothing)
            End While
            rowList(c) = value
        End If
    End Sub
    ''' <summary>
    ''' Builds an empty container sized by the inclusive bounds; for example, rows 1..3 and columns
    ''' 0..4 give 3 by 5. A two-dimensional result keeps the given lower bounds. A list result is
    ''' always 0-based and is pre-filled with Nothing, whatever rowLow and colLow are.
    ''' </summary>
    Private Function UnifiedCreateContainer(is2D As Boolean, isJagged As Boolean, isList As Boolean,
                                        rowLow As Integer, rowHigh As Integer,
                                        colLow As Integer, colHigh As Integer) As Object

        Dim rowCount As Integer = rowHigh - rowLow + 1
        Dim colCount As Integer = colHigh - colLow + 1

        If is2D Then
            Return Array.CreateInstance(GetType(Object),
                                    New Integer() {rowCount, colCount},
                                    New Integer() {rowLow, colLow})
        ElseIf isJagged Then
            Dim outer As Array = Array.CreateInstance(GetType(Array), rowCount, rowLow)
            For r As Integer = rowLow To rowHigh
                Dim inner As Array = Array.CreateInstance(GetType(Object), colCount, colLow)
                outer.SetValue(inner, r)
            Next
            Return outer
        ElseIf isList Then
            Dim output As New ListCOM.ListCOM()
            For r As Integer = 0 To rowCount - 1
                Dim rowList As New ListCOM.ListCOM()
                For c As Integer = 0 To colCount - 1
                    rowList.Add(Nothing)
                Next
                output.Add(rowList)
            Next
            Return output
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a new container in which one column has been set, numbered, summed, prefixed,
    ''' suffixed, inserted or removed. Column is 1-based relative to the data's first column, and -1
    ''' means one past the last column. Text supplies the value, the starting number or the stride,
    ''' depending on mode.
    ''' </summary>
    Public Function ArrayColumnOperation(
    dataRange As Object, ' 支持二维数组、ListCOM.ListCOM 表格、一维数组
    Optional Column_可负一 As Integer = 1,
    Optional text As String = "",
    Optional mode As Integer = 1,
    Optional 二维_列数负1表示尾列后插入 As String = "",
    Optional mode_1直接赋值二维11直接赋值一维_2数值累加21一维数值累加22一维二维求和_3插入列直接赋值_4插入列数值累加_5删除列_7字符串前缀71一维前缀_8字符串后缀81一维后缀 As String = ""
) As Object Implements IArrayCOM.ArrayColumnOperation

        ' ---------- 1. 判断输入类型并提取维度 ----------
        Dim is2D As Boolean = False
        Dim isJagged As Boolean = False   ' Object 数组内嵌套 Array
        Dim isList As Boolean = False     ' ListCOM 类型

        Dim rowLow As Integer = 0, rowHigh As Integer = 0, rowCount As Integer = 0
        Dim colLow As Integer = 0, colHigh As Integer = 0, colCount As Integer = 0
        Dim outerLow As Integer = 0, outerHigh As Integer = 0  ' 外层下标（Jagged 用）

        Dim dataObj As Object = dataRange
        ' Nothing in gives Nothing out, before any shape detection.
        If dataObj Is Nothing Then Return Nothing

        ' A plain one-dimensional array returns early from Process1DArray, so Column plays no part
        ' for it.
        If TypeOf dataObj Is Array Then
            Dim arr As Array = DirectCast(dataObj, Array)
            If arr.Rank = 2 Then
                is2D = True
                rowLow = arr.GetLowerBound(0) : rowHigh = arr.GetUpperBound(0) : rowCount = arr.GetLength(0)
                colLow = arr.GetLowerBound(1) : colHigh = arr.GetUpperBound(1) : colCount = arr.GetLength(1)
            ElseIf arr.Rank = 1 AndAlso arr.Length > 0 AndAlso TypeOf arr.GetValue(arr.GetLowerBound(0)) Is Array Then
                isJagged = True
                outerLow = arr.GetLowerBound(0) : outerHigh = arr.GetUpperBound(0)
                rowCount = arr.Length
                Dim firstInner As Array = DirectCast(arr.GetValue(outerLow), Array)
                ' Column bounds come only from the first inner array. Rows of other lengths are
                ' handled by the bounds checks in GetValue and SetValue.
                colLow = firstInner.GetLowerBound(0) : colHigh = firstInner.GetUpperBound(0)
                colCount = firstInner.Length
            ElseIf arr.Rank = 1 Then
                ' 纯一维数组：按一维逻辑处理并返回
                Return Process1DArray(arr, text, mode)
            End If
        ElseIf TypeOf dataObj Is ListCOM.ListCOM Then
            isList = True
            Dim lst As ListCOM.ListCOM = DirectCast(dataObj, ListCOM.ListCOM)
            rowLow = 0 : rowHigh = lst.Count - 1 : rowCount = lst.Count
            ' Column bounds come from the first row. If the list is empty or its first item is not
            ' a ListCOM, the column values stay at their initial zeros.
            If rowCount > 0 AndAlso TypeOf lst(0) Is ListCOM.ListCOM Then
                Dim firstRow As ListCOM.ListCOM = DirectCast(lst(0), ListCOM.ListCOM)
                colLow = 0 : colHigh = firstRow.Count - 1 : colCount = firstRow.Count
            End If
        Else
            ' Any input that is neither an array nor a ListCOM is rejected here.
            Throw New ArgumentException("不支持的数据类型")
        End If

        ' ---------- 2. 计算实际列号 ----------
        Dim colIdx As Integer
        ' Converts the 1-based Column into the data's index space. With colLow 0, Column 3 gives
        ' colIdx 2; with colLow 1 it gives 3. -1 gives colHigh + 1, one place past the end.
        If Column_可负一 = -1 Then
            colIdx = colHigh + 1
        Else
            colIdx = Column_可负一 - 1 + colLow
        End If
        ' Insert and delete modes skip this check: inserting may target colHigh + 1, and mode 5
        ' runs its own check.
        If (mode <> 3 AndAlso mode <> 4) AndAlso mode <> 5 Then
            If colIdx < colLow OrElse (Column_可负一 <> -1 AndAlso colIdx > colHigh) Then
                Throw New ArgumentOutOfRangeException("列号超出范围")
            End If
        End If

        ' ---------- 3. 累加起始值 ----------
        Dim baseValue As Integer = 0
        If mode = 2 OrElse mode = 4 OrElse mode = 21 OrElse mode = 22 OrElse mode = 23 Then
            ' If Text does not parse, Integer.TryParse leaves baseValue at 0.
            Integer.TryParse(text, baseValue)
        End If

        ' ---------- 4. 创建结果容器 ----------
        Dim result As Object = Nothing

        ' Each branch allocates a fresh result and walks every row and column in row-major order.
        ' The target column is replaced or shifted, and every other cell is copied unchanged.
        Select Case mode
            Case 1 ' 直接赋值
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, colLow, colHigh)
                For r As Integer = rowLow To rowHigh
                    For c As Integer = colLow To colHigh
                        Dim w As Object = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        If c = colIdx Then w = text
                        SetValue(result, r, c, w, is2D, isJagged, isList)
                    Next
                Next

            Case 2 ' 数值累加
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, colLow, colHigh)
                ' nc counts across rows, because the target column is hit once per row. With Text
                ' "10", rows get 10, 11, 12 in order.
                Dim nc As Integer = 0
                For r As Integer = rowLow To rowHigh
                    For c As Integer = colLow To colHigh
                        Dim w As Object = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        If c = colIdx Then
                            w = baseValue + nc
                            nc += 1
                        End If
                        SetValue(result, r, c, w, is2D, isJagged, isList)
                    Next
                Next

            Case 22 ' 二维累加
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, colLow, colHigh)
                For r As Integer = rowLow To rowHigh
                    For c As Integer = colLow To colHigh
                        Dim w As Object = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        If c = colIdx Then
                            Dim v As Integer = 0
                            ' A Nothing or non-numeric cell counts as 0. With base 5, a cell "7"
                            ' becomes 12 and a cell "x" becomes 5.
                            Integer.TryParse(If(w Is Nothing, "0", w.ToString()), v)
                            w = baseValue + v
                        End If
                        SetValue(result, r, c, w, is2D, isJagged, isList)
                    Next
                Next

            Case 23 ' 二维累加（同上，末尾加base）
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, colLow, colHigh)
                For r As Integer = rowLow To rowHigh
                    For c As Integer = colLow To colHigh
                        Dim w As Object = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        If c = colIdx Then
                            Dim v As Integer = 0
                            ' The cell value is parsed the same way as in mode 22, and the base is
                            ' then added.
                            Integer.TryParse(If(w Is Nothing, "0", w.ToString()), v)
                            w = v + baseValue
                        End If
                        SetValue(result, r, c, w, is2D, isJagged, isList)
                    Next
                Next

            Case 7 ' 前缀
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, colLow, colHigh)
                For r As Integer = rowLow To rowHigh
                    For c As Integer = colLow To colHigh
                        Dim w As Object = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        If c = colIdx Then
                            ' Nothing is treated as an empty string, so a Nothing cell becomes
                            ' just Text.
                            w = text & (If(w Is Nothing, "", w.ToString()))
                        End If
                        SetValue(result, r, c, w, is2D, isJagged, isList)
                    Next
                Next

            Case 8 ' 后缀
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, colLow, colHigh)
                For r As Integer = rowLow To rowHigh
                    For c As Integer = colLow To colHigh
                        Dim w As Object = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        If c = colIdx Then
                            ' Nothing is treated as an empty string, so a Nothing cell becomes
                            ' just Text.
                            w = (If(w Is Nothing, "", w.ToString())) & text
                        End If
                        SetValue(result, r, c, w, is2D, isJagged, isList)
                    Next
                Next

            Case 3 ' 插入列直接赋值
                ' The result is one column wider than the input. With columns 1..3 and Column 2,
                ' each row becomes original col 1, Text, original col 2, original col 3.
                Dim newColHigh As Integer = colHigh + 1
                Dim resultLow As Integer = colLow, resultHigh As Integer = newColHigh
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, resultLow, resultHigh)
                Dim actualIdx As Integer = If(Column_可负一 = -1, colHigh + 1, colIdx)
                For r As Integer = rowLow To rowHigh
                    ' 动态获取当前行的列范围（处理 Jagged 行）
                    Dim rowColLow As Integer = colLow, rowColHigh As Integer = colHigh
                    ' Jagged rows use their own bounds, so each row's loop follows that row's
                    ' length rather than the first row's.
                    If isJagged Then
                        Dim rowArr As Array = DirectCast(DirectCast(dataObj, Array).GetValue(r), Array)
                        rowColLow = rowArr.GetLowerBound(0) : rowColHigh = rowArr.GetUpperBound(0)
                    End If
                    Dim resultColIndex As Integer = resultLow
                    ' The loop runs one step past the row's last column to make room for the
                    ' inserted cell. Positions after actualIdx read from c - 1, which shifts the
                    ' original cells right by one.
                    For c As Integer = rowColLow To rowColHigh + 1
                        Dim w As Object
                        If c < actualIdx Then
                            w = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        ElseIf c = actualIdx Then
                            w = text
                        Else
                            ' When c - 1 falls outside a row, GetValue returns Nothing, so short
                            ' jagged rows end with an empty cell.
                            w = GetValue(dataObj, r, c - 1, is2D, isJagged, isList)
                        End If
                        SetValue(result, r, resultColIndex, w, is2D, isJagged, isList)
                        resultColIndex += 1
                    Next
                Next

            Case 4 ' 插入列数值累加
                Dim newColHigh As Integer = colHigh + 1
                Dim resultLow As Integer = colLow, resultHigh As Integer = newColHigh
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, resultLow, resultHigh)
                ' A Column of -1 puts the new column after the last one, so every original cell
                ' keeps its place.
                Dim actualIdx As Integer = If(Column_可负一 = -1, colHigh + 1, colIdx)
                Dim nc As Integer = 0
                For r As Integer = rowLow To rowHigh
                    Dim resultColIndex As Integer = resultLow
                    ' Unlike mode 3, every row here uses the shared first-row bounds, even for
                    ' jagged input.
                    For c As Integer = colLow To colHigh + 1
                        Dim w As Object
                        If c < actualIdx Then
                            w = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        ElseIf c = actualIdx Then
                            ' The inserted column is numbered row by row from the parsed Text.
                            ' With "1" over three rows, it holds 1, 2, 3.
                            w = baseValue + nc
                            nc += 1
                        Else
                            w = GetValue(dataObj, r, c - 1, is2D, isJagged, isList)
                        End If
                        SetValue(result, r, resultColIndex, w, is2D, isJagged, isList)
                        resultColIndex += 1
                    Next
                Next

            Case 5 ' 删除列
                ' A table must keep at least one column, so deleting from a one-column input
                ' throws.
                If colCount <= 1 Then Throw New InvalidOperationException("只剩一列，无法删除")
                ' This range check is needed here because mode 5 skipped the general check above.
                If colIdx < colLow OrElse colIdx > colHigh Then Throw New ArgumentOutOfRangeException("列号超出范围")
                Dim newColLow As Integer = colLow, newColHigh As Integer = colHigh - 1
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, newColLow, newColHigh)
                For r As Integer = rowLow To rowHigh
                    ' nc advances only for kept columns, which closes the gap. With columns 1..4
                    ' and colIdx 2, original columns 1, 3 and 4 land in 1, 2 and 3.
                    Dim nc As Integer = newColLow
                    For c As Integer = colLow To colHigh
                        If c <> colIdx Then
                            Dim w As Object = GetValue(dataObj, r, c, is2D, isJagged, isList)
                            SetValue(result, r, nc, w, is2D, isJagged, isList)
                            nc += 1
                        End If
                    Next
                Next

            Case 6 ' 按步长重设值
                result = CreateEmptyContainer(is2D, isJagged, isList, rowLow, rowHigh, colLow, colHigh)
                Dim stride As Integer = 1
                ' A failed parse sets stride to 0, and the next line raises any value below 1 to
                ' 1, so the default stride is 1.
                Integer.TryParse(text, stride)
                If stride < 1 Then stride = 1
                For r As Integer = rowLow To rowHigh
                    ' Integer division groups rows into blocks of size stride. With stride 2, rows
                    ' at offsets 0 and 1 get 1, and offsets 2 and 3 get 2.
                    Dim pos = (r - rowLow) \ stride + 1
                    For c As Integer = colLow To colHigh
                        Dim w As Object = GetValue(dataObj, r, c, is2D, isJagged, isList)
                        If c = colIdx Then w = pos
                        SetValue(result, r, c, w, is2D, isJagged, isList)
                    Next
                Next

            Case Else
                ' Any mode not listed above throws here, including the one-dimensional modes 11,
                ' 21, 71 and 81 when the input is two-dimensional.
                Throw New ArgumentException("不支持的操作模式: " & mode)
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Works on a plain one-dimensional array and returns a new Object array with the same lower
    ''' bound. Only modes 11, 21, 22, 71 and 81 are accepted; any other mode, including the default
    ''' 1, throws.
    ''' </summary>
    Private Function Process1DArray(arr As Array, text As String, mode As Integer) As Object
        ' 一维处理：mode 11 直接赋值、21 累加、22 求和、71 前缀、81 后缀
        Dim low As Integer = arr.GetLowerBound(0)
        Dim high As Integer = arr.GetUpperBound(0)
        Dim count As Integer = arr.Length
        ' The copy keeps the source's lower bound, so index i means the same element in both
        ' arrays.
        Dim outerArr As Array = Array.CreateInstance(GetType(Object), New Integer() {count}, New Integer() {low})
        For i As Integer = low To high
            outerArr.SetValue(arr.GetValue(i), i)
        Next
        Dim newVal As Integer = 0
        Dim baseValue As Integer = 0

        Select Case mode
            Case 11
                For i As Integer = low To high
                    outerArr.SetValue(text, i)
                Next
            Case 21
                ' Numbers the elements from the parsed Text. With "5" over three elements, the
                ' result is 5, 6, 7; unparsable Text starts at 0.
                Integer.TryParse(text, baseValue)
                For i As Integer = low To high
                    outerArr.SetValue(baseValue + newVal, i)
                    newVal += 1
                Next
            Case 22
                Integer.TryParse(text, baseValue)
                For i As Integer = low To high
                    Dim w As Integer = 0
                    ' A Nothing or non-numeric element counts as 0 before the base is added.
                    Integer.TryParse(If(arr.GetValue(i) IsNot Nothing, arr.GetValue(i).ToString(), "0"), w)
                    outerArr.SetValue(baseValue + w, i)
                Next
            Case 71
                For i As Integer = low To high
                    outerArr.SetValue(text & If(arr.GetValue(i) IsNot Nothing, arr.GetValue(i).ToString(), ""), i)
                Next
            Case 81
                For i As Integer = low To high
                    outerArr.SetValue(If(arr.GetValue(i) IsNot Nothing, arr.GetValue(i).ToString(), "") & text, i)
                Next
            Case Else
                Throw New ArgumentException("一维数组不支持模式: " & mode)
        End Select

        Return outerArr
    End Function
    ''' <summary>
    ''' Reads one cell according to the shape flags. Any exception, such as an out-of-range index or
    ''' a row that does not cast, is caught and returned as Nothing. That is how callers can safely
    ''' read past a row's end, for example at c - 1 when inserting a column.
    ''' </summary>
    Private Function GetValue(data As Object, row As Integer, col As Integer,
                          is2D As Boolean, isJagged As Boolean, isList As Boolean) As Object
        Try
            If is2D Then
                Return DirectCast(data, Array).GetValue(row, col)
            ElseIf isJagged Then
                Dim outer As Array = DirectCast(data, Array)
                Dim inner As Array = DirectCast(outer.GetValue(row), Array)
                If col >= inner.GetLowerBound(0) AndAlso col <= inner.GetUpperBound(0) Then
                    Return inner.GetValue(col)
                Else
                    Return Nothing
                End If
            ElseIf isList Then
                Dim outer As ListCOM.ListCOM = DirectCast(data, ListCOM.ListCOM)
                If row >= 0 AndAlso row < outer.Count Then
                    Dim inner As ListCOM.ListCOM = DirectCast(outer(row), ListCOM.ListCOM)
                    If col >= 0 AndAlso col < inner.Count Then
                        Return inner(col)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            ' 超出范围返回空
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one cell into a container made by CreateEmptyContainer. It does not catch exceptions,
    ''' so an out-of-range index into a two-dimensional target throws. A jagged target ignores
    ''' out-of-range columns, and a list target grows to fit.
    ''' </summary>
    Private Sub SetValue(target As Object, row As Integer, col As Integer, value As Object,
                     is2D As Boolean, isJagged As Boolean, isList As Boolean)
        If is2D Then
            DirectCast(target, Array).SetValue(value, row, col)
        ElseIf isJagged Then
            Dim outer As Array = DirectCast(target, Array)
            Dim inner As Array = DirectCast(outer.GetValue(row), Array)
            ' Cells that fall outside the target row, such as extra cells from a longer jagged
            ' source row, are dropped without error.
            If col >= inner.GetLowerBound(0) AndAlso col <= inner.GetUpperBound(0) Then
                inner.SetValue(value, col)
            End If
        ElseIf isList Then
            Dim outer As ListCOM.ListCOM = DirectCast(target, ListCOM.ListCOM)
            ' Missing rows are added as empty lists, and missing columns are padded with Nothing,
            ' before the assignment.
            While outer.Count <= row
                outer.Add(New ListCOM.ListCOM())
            End While
            Dim inner As ListCOM.ListCOM = DirectCast(outer(row), ListCOM.ListCOM)
            While inner.Count <= col
                inner.Add(Nothing)
            End While
            inner(col) = value
        End If
    End Sub

    ''' <summary>
    ''' Allocates the result for ArrayColumnOperation. Rows and columns span the inclusive bounds,
    ''' so columns 1..4 give a width of 4. Two-dimensional and jagged results keep the given lower
    ''' bounds.
    ''' </summary>
    Private Function CreateEmptyContainer(is2D As Boolean, isJagged As Boolean, isList As Boolean,
                                      rowLow As Integer, rowHigh As Integer,
                                      colLow As Integer, colHigh As Integer) As Object
        Dim rowCount As Integer = rowHigh - rowLow + 1
        Dim colCount As Integer = colHigh - colLow + 1

        If is2D Then
            Return Array.CreateInstance(GetType(Object),
                                    New Integer() {rowCount, colCount},
                                    New Integer() {rowLow, colLow})
        ElseIf isJagged Then
            ' The outer array keeps rowLow as its lower bound, so row r of the source maps to
            ' index r of the result.
            Dim outer As Array = Array.CreateInstance(GetType(Array), New Integer() {rowCount}, New Integer() {rowLow})
            For r As Integer = rowLow To rowHigh
                Dim inner As Array = Array.CreateInstance(GetType(Object), New Integer() {colCount}, New Integer() {colLow})
                outer.SetValue(inner, r)
            Next
            Return outer
        ElseIf isList Then
            ' List results are always 0-based and filled with Nothing. This matches list input,
            ' whose bounds always start at 0.
            Dim output As New ListCOM.ListCOM()
            For r As Integer = 0 To rowCount - 1
                Dim rowList As New ListCOM.ListCOM()
                For c As Integer = 0 To colCount - 1
                    rowList.Add(Nothing)
                Next
                output.Add(rowList)
            Next
            Return output
        End If
        Return Nothing
    End Function
    '================================================================================
    ' 函数名: Range2D
    ' 别名: 单元格区域
    ' 功能: 从二维数组中提取指定连续区域，或向指定区域写入数据
    ' 用法: dataArr.Range2D("A1:C3")           → 读取
    '       dataArr.Range2D("A1:B2", sourceArr) → 写入区域
    ' 参数:
    '   dataArr     - 目标二维数组（将被读取或写入）
    '   address     - Excel区域地址字符串 (如 "A1:C3", "B:B", "2:5", "D5")
    '   sourceArray - (Optional) 源数组 ByVal，若提供则写入区域
    '                 若不提供，则返回提取的子数组 [1..n, 1..m]
    ' 返回: 提取的子数组 (1-based) 或写入结果
    '================================================================================
    Public Function Range2D(ByRef dataArr As Object, address As String, Optional sourceArray As Object = Nothing) As Object Implements IArrayCOM.Range2D
        ' Every failure, including a bad argument, is rethrown as a plain Exception whose message
        ' starts with "Range2D error:".
        Try
            ' ---- param check ----
            If dataArr Is Nothing Then Throw New ArgumentNullException("dataArr")
            Dim target As Array = TryCast(dataArr, Array)
            If target Is Nothing OrElse target.Rank <> 2 Then
                Throw New ArgumentException("dataArr 必须是二维数组")
            End If
            If String.IsNullOrWhiteSpace(address) Then
                Throw New ArgumentException("address 不能为空")
            End If

            ' ---- parse address ----
            Dim rowStart As Integer, rowEnd As Integer, colStart As Integer, colEnd As Integer
            Dim hasRow As Boolean, hasCol As Boolean
            ' ParseRangeAddress returns indices already converted to the array's own bounds, plus
            ' flags saying whether the address named any rows or columns.
            ParseRangeAddress(address, target, rowStart, rowEnd, colStart, colEnd, hasRow, hasCol)

            ' ---- if row/col missing in address, use full bounds ----
            If Not hasRow Then
                ' An address with only columns, such as "B:B", selects every row of the array.
                rowStart = target.GetLowerBound(0)
                rowEnd = target.GetUpperBound(0)
            End If
            If Not hasCol Then
                ' An address with only rows, such as "2:5", selects every column of the array.
                colStart = target.GetLowerBound(1)
                colEnd = target.GetUpperBound(1)
            End If

            ' ---- Verify valid range ----
            If rowStart > rowEnd OrElse colStart > colEnd Then
                ' Clamping can cause this case; for example, a start row beyond the last row
                ' leaves rowStart greater than rowEnd.
                Throw New ArgumentException($"区域无效: 行{rowStart}-{rowEnd}, 列{colStart}-{colEnd}")
            End If

            ' ---- read mode ----
            If sourceArray Is Nothing Then
                ' Without a source array, the selected cells are copied into a new 1-based array
                ' and returned.
                Return ExtractRange(target, rowStart, rowEnd, colStart, colEnd)
            End If

            ' ---- write mode ----
            Return FillRange(target, rowStart, rowEnd, colStart, colEnd, sourceArray)

        Catch ex As Exception
            Throw New Exception($"Range2D error: {ex.Message}")
        End Try
    End Function

    '================================================================================
    ' 辅助函数: 解析地址字符串
    '================================================================================
    Private Sub ParseRangeAddress(address As String, target As Array,
                              ByRef rowStart As Integer, ByRef rowEnd As Integer,
                              ByRef colStart As Integer, ByRef colEnd As Integer,
                              ByRef hasRow As Boolean, ByRef hasCol As Boolean)
        ' All outputs are reset first, so a part that is absent from the address reads as not
        ' present rather than keeping a caller's value.
        hasRow = False
        hasCol = False
        rowStart = 0 : rowEnd = 0
        colStart = 0 : colEnd = 0

        ' One token names a single cell, row or column, and two tokens name a range. More than one
        ' colon is rejected.
        Dim parts() As String = address.Trim().Split(":"c)
        If parts.Length < 1 OrElse parts.Length > 2 Then
            Throw New ArgumentException($"地址格式无效: {address}")
        End If

        Dim startToken As String = parts(0).Trim()
        Dim endToken As String = If(parts.Length = 2, parts(1).Trim(), "")

        Dim c1, r1 As Integer
        Dim hasC1, hasR1 As Boolean

        ParseCellToken(startToken, c1, r1, hasC1, hasR1)

        Dim c2, r2 As Integer
        Dim hasC2, hasR2 As Boolean

        If parts.Length = 2 AndAlso endToken <> "" Then
            ParseCellToken(endToken, c2, r2, hasC2, hasR2)
        Else
            ' With no end token, the range collapses to the start, so "D5" selects that one cell.
            c2 = c1 : r2 = r1 : hasC2 = hasC1 : hasR2 = hasR1
        End If

        ' 列范围
        If hasC1 OrElse hasC2 Then
            hasCol = True
            ' If only one side names a column, that column serves as both ends; for example, "C:5"
            ' gives column 3 to 3 and row 5 to 5.
            colStart = If(hasC1, c1, c2)
            colEnd = If(hasC2, c2, c1)
        End If

        ' 行范围
        If hasR1 OrElse hasR2 Then
            hasRow = True
            rowStart = If(hasR1, r1, r2)
            rowEnd = If(hasR2, r2, r1)
        End If

        ' ---- 下标转换: Excel 行号(1-based) -> 数组索引 ----
        Dim rowLow As Integer = target.GetLowerBound(0)
        Dim rowHigh As Integer = target.GetUpperBound(0)
        Dim colLow As Integer = target.GetLowerBound(1)
        Dim colHigh As Integer = target.GetUpperBound(1)

        If hasCol Then
            ' Maps spreadsheet numbers onto the array's own indices. With column lower bound 0,
            ' "A:C" gives 0 to 2; with lower bound 1, it gives 1 to 3.
            colStart = colLow + (colStart - 1)
            colEnd = colLow + (colEnd - 1)
            ' Clamps the range to the array, so an end past the last index is cut back. A start
            ' past the end is left for Range2D to reject.
            colStart = Math.Max(colStart, colLow)
            colEnd = Math.Min(colEnd, colHigh)
        End If

        If hasRow Then
            rowStart = rowLow + (rowStart - 1)
            rowEnd = rowLow + (rowEnd - 1)
            rowStart = Math.Max(rowStart, rowLow)
            rowEnd = Math.Min(rowEnd, rowHigh)
        End If
    End Sub

    '================================================================================
    ' 辅助函数: 解析单元格标记（如 "A10" → 列、行）
    '================================================================================
    Private Sub ParseCellToken(token As String, ByRef colNum As Integer, ByRef rowNum As Integer,
                           ByRef hasCol As Boolean, ByRef hasRow As Boolean)
        ' Splits a token into a column from its letters and a row from its digits. Any other
        ' characters are ignored, and letters and digits are collected wherever they appear in the
        ' token.
        colNum = 0 : rowNum = 0 : hasCol = False : hasRow = False
        If String.IsNullOrEmpty(token) Then Return

        Dim letters As String = "", digits As String = ""
        For Each ch As Char In token
            If Char.IsLetter(ch) Then
                letters &= Char.ToUpper(ch)
            ElseIf Char.IsDigit(ch) Then
                digits &= ch
            End If
        Next

        If letters.Length > 0 Then
            colNum = 0
            For Each ch As Char In letters
                ' Reads the letters as a base-26 number in which A is 1, so "C" is 3, "AA" is 27
                ' and "AB" is 28.
                colNum = colNum * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            hasCol = True
        End If

        If digits.Length > 0 Then
            ' Digits that overflow an Integer leave rowNum at 0, but hasRow is still set.
            Integer.TryParse(digits, rowNum)
            hasRow = True
        End If
    End Sub

    '================================================================================
    ' 辅助函数: 提取子数组
    '================================================================================
    Private Function ExtractRange(target As Array, rowStart As Integer, rowEnd As Integer,
                              colStart As Integer, colEnd As Integer, Optional newBase As Integer = 1) As Object
        ' Copies the inclusive block rowStart..rowEnd by colStart..colEnd into a new array.
        Dim rowCount As Integer = rowEnd - rowStart + 1
        Dim colCount As Integer = colEnd - colStart + 1

        ' The result always has lower bounds newBase (1,1 unless given) whatever the source bounds.
        ' Rows 3..5 of the source become rows 1..3.
        Dim result As Array = Array.CreateInstance(GetType(Object),
                                               New Integer() {rowCount, colCount},
                                               New Integer() {newBase, newBase})
        For r As Integer = 0 To rowCount - 1
            For c As Integer = 0 To colCount - 1
                ' Offsets r and c are counted from the block's top-left corner. With rowStart 3
                ' and newBase 1, source row 4 (r = 1) lands in result row 2.
                result.SetValue(target.GetValue(rowStart + r, colStart + c), r + newBase, c + newBase)
            Next
        Next
        Return result
    End Function
End Class
End Namespace
