' Filters the rows of a one- or two-dimensional array by conditions on chosen columns, picks the
' top or bottom N rows by a numeric column, and extracts text from a string or from each element
' of an array, handing the matching and extracting to MethodCOM. FilterArray parses the column
' list, match modes and patterns, lines them up by repeating the first entry, then narrows a list
' of row indexes one column at a time, turning each MatchTexts result into flags through
' FlagsToBoolArray. RowColText and FilterArgToString supply cell text and argument text without
' throwing. A first mode of 13 or 14 hands the whole call to FilterTopN. Problems come back as
' message strings rather than exceptions, so callers must check the result type. The private sort
' key structures and comparers order rows by text or numeric keys, putting numbers before
' non-numbers in ascending order.
Imports System.Runtime.InteropServices
Imports VelreDex.MethodCOM

Namespace ArrayCOM

    Partial Public Class ArrayCOM

#Region "数组筛选 多条件筛选区域，绑定复杂算法"

        ''' <summary>
        ''' Returns the surviving rows: a 1-D input gives a zero-based Object array of values, a 2-D
        ''' input gives a new array that starts at 1 in both dimensions and holds every column, and
        ''' returnIndex gives each row's offset from the lower bound instead.
        ''' </summary>
        Public Function FilterArray(ByVal data As Object, ByVal colSpec As Object, ByVal args As Object,
                                    Optional ByVal noS As Object = 2,
                                    Optional ByVal invert As Boolean = False,
                                    Optional ByVal returnIndex As Boolean = False) As Object Implements IArrayCOM.FilterArray
            Try
                ' Missing is what a COM caller passes for an omitted argument, so it is treated
                ' the same as Nothing.
                If data Is Nothing OrElse TypeOf data Is System.Reflection.Missing Then
                    Return "数据为空"
                End If
                Dim arr As Array = TryCast(data, Array)
                If arr Is Nothing Then
                    Return "数据需为一维或二维数组"
                End If
                If arr.Rank <> 1 AndAlso arr.Rank <> 2 Then
                    Return "仅支持一维或二维数组"
                End If

                ' 解析列号
                Dim colText As String = FilterArgToString(colSpec)
                ' Column numbers are 1-based relative to the array's own column lower bound (see
                ' RowColText). For example "2, x, 0,3" gives columns {2,3}: text that does not
                ' parse and numbers below 1 are dropped, and repeated numbers are kept and applied
                ' again.
                If String.IsNullOrEmpty(colText) Then colText = "1"
                Dim cols As New List(Of Integer)()
                For Each part As String In colText.Split(","c)
                    Dim colNo As Integer
                    If Integer.TryParse(part.Trim(), colNo) AndAlso colNo >= 1 Then cols.Add(colNo)
                Next
                If cols.Count = 0 Then cols.Add(1)

                ' 解析匹配模式
                Dim modes As New List(Of Integer)()
                Dim flags As New List(Of Boolean)()
                ' A 1-D array gives one mode per element; any other value, including a 2-D array,
                ' is read through its text as a comma list.
                Dim modeArr As Array = TryCast(noS, Array)
                If modeArr IsNot Nothing AndAlso modeArr.Rank = 1 Then
                    For idx As Integer = modeArr.GetLowerBound(0) To modeArr.GetUpperBound(0)
                        Dim mode As Integer
                        If Not Integer.TryParse(FilterArgToString(modeArr.GetValue(idx)), mode) Then mode = 2
                        Dim suffix9 As Boolean = False
                        ' A mode above 15 that ends in 9 has the 9 removed and sets the flag
                        ' passed to MatchTexts, so 29 becomes mode 2 with the flag and 219 becomes
                        ' 21 with the flag. The line after it then turns 21 into 2. Mode 9 itself
                        ' stays 9.
                        If mode > 15 AndAlso mode Mod 10 = 9 Then
                            mode \= 10
                            suffix9 = True
                        End If
                        If mode = 21 Then mode = 2
                        modes.Add(mode)
                        flags.Add(suffix9)
                    Next
                Else
                    For Each part As String In FilterArgToString(noS).Split(","c)
                        Dim mode As Integer
                        If Not Integer.TryParse(part.Trim(), mode) Then mode = 2
                        Dim suffix9 As Boolean = False
                        If mode > 15 AndAlso mode Mod 10 = 9 Then
                            mode \= 10
                            suffix9 = True
                        End If
                        If mode = 21 Then mode = 2
                        modes.Add(mode)
                        flags.Add(suffix9)
                    Next
                End If
                If modes.Count = 0 Then
                    modes.Add(2)
                    flags.Add(False)
                End If
                ' Missing modes repeat the first one. With columns {1,3,4} and noS "5" the modes
                ' become {5,5,5}, and modes beyond the column count are ignored.
                While modes.Count < cols.Count
                    modes.Add(modes(0))
                    flags.Add(flags(0))
                End While

                ' 13/14：取最大/最小的前 N 行
                If modes(0) = 13 OrElse modes(0) = 14 Then
                    Return FilterTopN(arr, colSpec, args, modes(0) = 13, returnIndex)
                End If

                ' 解析条件
                Dim argText As String = FilterArgToString(args)
                Dim patterns As New List(Of String)()
                ' An array of conditions is read element by element in storage order. A scalar
                ' becomes one pattern.
                If TypeOf args Is Array Then
                    Dim argArr As Array = DirectCast(args, Array)
                    For Each argItem As Object In argArr
                        patterns.Add(FilterArgToString(argItem))
                    Next
                ElseIf Not String.IsNullOrEmpty(argText) Then
                    patterns.Add(argText)
                End If
                ' With no condition at all, one empty pattern is used, and any columns still
                ' uncovered repeat the first pattern. What an empty pattern matches is decided by
                ' MatchTexts.
                If patterns.Count = 0 Then patterns.Add("")
                While patterns.Count < cols.Count
                    patterns.Add(patterns(0))
                End While

                Dim lower As Integer = arr.GetLowerBound(0)
                Dim upper As Integer = arr.GetUpperBound(0)
                Dim rowCount As Integer = upper - lower + 1
                ' This test can only catch an empty first dimension; the top-N path above does its
                ' own check.
                If rowCount <= 0 Then
                    Return "数据为空数组"
                End If

                ' The list holds real indexes, lower bound included. Each column only tests the
                ' rows that passed the columns before it, so all conditions must hold (AND).
                Dim rows As New List(Of Integer)()
                For r As Integer = lower To upper
                    rows.Add(r)
                Next

                ' 逐列筛选
                Dim matcher As New Global.VelreDex.MethodCOM.MethodCOM()
                For ci As Integer = 0 To cols.Count - 1
                    ' The texts line up with rows by position, so the flags returned by the
                    ' matcher map back through rows(ri).
                    Dim texts(rows.Count - 1) As String
                    For ri As Integer = 0 To rows.Count - 1
                        texts(ri) = RowColText(arr, rows(ri), cols(ci))
                    Next
                    Dim result As Object = Nothing
                    Try
                        ' Any exception thrown by the matcher ends the whole call with a message
                        ' instead of skipping that column.
                        result = matcher.MatchTexts(texts, patterns(ci), CShort(modes(ci)), 3S, 2S, 1S, Nothing, ",", flags(ci))
                    Catch ex As Exception
                        Return "匹配失败: " & ex.Message
                    End Try
                    Dim matched As Boolean() = Nothing
                    ' This fails when the result is Nothing, an array of the wrong rank or length,
                    ' or holds text that is not True or False.
                    If Not FlagsToBoolArray(result, rows.Count, matched) Then
                        Return "匹配引擎返回异常类型"
                    End If
                    Dim kept As New List(Of Integer)()
                    For ri As Integer = 0 To rows.Count - 1
                        If matched(ri) Then kept.Add(rows(ri))
                    Next
                    rows = kept
                    If rows.Count = 0 Then
                        ' Once nothing is left, the remaining columns are skipped, but invert
                        ' below still applies.
                        Exit For
                    End If
                Next

                ' 反选
                If invert Then
                    ' Inverting takes the complement over all rows, so it keeps the rows that
                    ' failed at least one condition, in ascending index order.
                    Dim others As New List(Of Integer)()
                    For r As Integer = lower To upper
                        If Not rows.Contains(r) Then others.Add(r)
                    Next
                    rows = others
                End If

                If returnIndex Then
                    Dim idxs(rows.Count - 1) As Object
                    For ri As Integer = 0 To rows.Count - 1
                        ' The offset is relative to the first row: in an array whose rows start at
                        ' 1, row 5 is reported as 4.
                        idxs(ri) = rows(ri) - lower
                    Next
                    Return idxs
                End If

                If arr.Rank = 1 Then
                    Dim vals(rows.Count - 1) As Object
                    For ri As Integer = 0 To rows.Count - 1
                        vals(ri) = arr.GetValue(rows(ri))
                    Next
                    Return vals
                End If

                Dim colLo As Integer = arr.GetLowerBound(1)
                Dim colHi As Integer = arr.GetUpperBound(1)
                ' The output always starts at 1 in both dimensions, whatever the input bounds, and
                ' has zero rows when nothing matched.
                Dim outArr As Array = Array.CreateInstance(GetType(Object), New Integer() {rows.Count, colHi - colLo + 1}, New Integer() {1, 1})
                For ri As Integer = 0 To rows.Count - 1
                    For c As Integer = colLo To colHi
                        outArr(ri + 1, c - colLo + 1) = arr.GetValue(rows(ri), c)
                    Next
                Next
                Return outArr
            Catch ex As Exception
                Return "FilterArray 异常: " & ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Takes the largest (takeMax) or smallest N rows by one column. N comes from args and
        ''' becomes 1 when it is missing, not numeric or below 1.
        ''' </summary>
        Private Function FilterTopN(ByVal arr As Array, ByVal colSpec As Object, ByVal args As Object,
                                    ByVal takeMax As Boolean, ByVal returnIndex As Boolean) As Object
            Dim lower As Integer = arr.GetLowerBound(0)
            Dim upper As Integer = arr.GetUpperBound(0)
            If upper < lower Then
                Return "数据为空数组"
            Else
                Dim topN As Integer
                If Not Integer.TryParse(FilterArgToString(args), topN) OrElse topN < 1 Then topN = 1
                Dim colNo As Integer
                If Not Integer.TryParse(FilterArgToString(colSpec), colNo) OrElse colNo < 1 Then colNo = 1

                Dim rows As New List(Of Integer)()
                Dim keys As New List(Of Double)()
                For r As Integer = lower To upper
                    rows.Add(r)
                    Dim v As Double
                    ' A cell that is not numeric gets the key that sorts last in the chosen
                    ' direction. With keys 5, "x", 9, takeMax and N=2, the rows come out 9 then 5.
                    If Double.TryParse(RowColText(arr, r, colNo), v) Then
                        keys.Add(v)
                    Else
                        keys.Add(If(takeMax, Double.MinValue, Double.MaxValue))
                    End If
                Next

                ' The sort reorders positions into rows and keys, so both lists keep their
                ' original order. Array.Sort is not stable, so rows with equal keys may come out
                ' in any order.
                Dim order(rows.Count - 1) As Integer
                For i As Integer = 0 To rows.Count - 1
                    order(i) = i
                Next
                Array.Sort(order, Function(x As Integer, y As Integer)
                                      Dim cmp As Integer = keys(x).CompareTo(keys(y))
                                      Return If(takeMax, -cmp, cmp)
                                  End Function)

                ' When N is larger than the row count, every row is returned, sorted.
                Dim take As Integer = Math.Min(topN, rows.Count)
                If returnIndex Then
                    Dim idxs(take - 1) As Object
                    For i As Integer = 0 To take - 1
                        idxs(i) = rows(order(i)) - lower
                    Next
                    Return idxs
                Else
                    If arr.Rank = 1 Then
                        Dim vals(take - 1) As Object
                        For i As Integer = 0 To take - 1
                            vals(i) = arr.GetValue(rows(order(i)))
                        Next
                        Return vals
                    Else
                        Dim colLo As Integer = arr.GetLowerBound(1)
                        Dim colHi As Integer = arr.GetUpperBound(1)
                        Dim outArr As Array = Array.CreateInstance(GetType(Object), New Integer() {take, colHi - colLo + 1}, New Integer() {1, 1})
                        For i As Integer = 0 To take - 1
                            For c As Integer = colLo To colHi
                                outArr(i + 1, c - colLo + 1) = arr.GetValue(rows(order(i)), c)
                            Next
                        Next
                        Return outArr
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Turns a matcher result into exactly expected flags. A Boolean scalar applies to every
        ''' row, and a 1-D array must have exactly expected elements. Nothing inside the array
        ''' counts as False, Boolean values are used as they are, and anything else must parse as
        ''' "True" or "False" (case-insensitive), so a numeric 1 makes the whole conversion fail.
        ''' </summary>
        Private Shared Function FlagsToBoolArray(ByVal flags As Object, ByVal expected As Integer, ByRef bools As Boolean()) As Boolean
            bools = Nothing
            If flags Is Nothing Then
                Return False
            ElseIf expected <= 0 Then
                bools = New Boolean() {}
                Return True
            Else
                If TypeOf flags Is Boolean Then
                    bools = New Boolean(expected - 1) {}
                    Dim value As Boolean = CBool(flags)
                    For i As Integer = 0 To expected - 1
                        bools(i) = value
                    Next
                    Return True
                Else
                    Dim arr As Array = TryCast(flags, Array)
                    If arr Is Nothing OrElse arr.Rank <> 1 Then
                        Return False
                    ElseIf arr.Length <> expected Then
                        Return False
                    Else
                        bools = New Boolean(expected - 1) {}
                        Dim lower As Integer = arr.GetLowerBound(0)
                        For i As Integer = 0 To expected - 1
                            Dim item As Object = arr.GetValue(lower + i)
                            If item Is Nothing Then
                                bools(i) = False
                            ElseIf TypeOf item Is Boolean Then
                                bools(i) = CBool(item)
                            Else
                                If Not Boolean.TryParse(item.ToString(), bools(i)) Then Return False
                            End If
                        Next
                        Return True
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns a cell's text, or "" for Nothing or any error. For a 1-D array colNo is ignored.
        ''' </summary>
        Private Shared Function RowColText(ByVal arr As Array, ByVal r As Integer, ByVal colNo As Integer) As String
            Try
                If arr.Rank = 1 Then
                    Dim item As Object = arr.GetValue(r)
                    Return If(item Is Nothing, "", item.ToString())
                End If
                Dim c As Integer = arr.GetLowerBound(1) + colNo - 1
                ' Out-of-range column numbers are clamped, so column 10 on a three-column array
                ' reads the last column.
                If c > arr.GetUpperBound(1) Then c = arr.GetUpperBound(1)
                If c < arr.GetLowerBound(1) Then c = arr.GetLowerBound(1)
                Dim cell As Object = arr.GetValue(r, c)
                Return If(cell Is Nothing, "", cell.ToString())
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Turns an argument into text; Nothing, Missing, or a ToString that throws all give "".
        ''' </summary>
        Private Shared Function FilterArgToString(ByVal v As Object) As String
            If v Is Nothing Then
                Return ""
            ElseIf TypeOf v Is System.Reflection.Missing Then
                Return ""
            Else
                Try
                    Return v.ToString()
                Catch ex As Exception
                    Return ""
                End Try
            End If
        End Function

        ''' <summary>
        ''' A string input gives the single ExtractString result, and a 1-D array gives a zero-based
        ''' Object array with one result per element. Any other input gives a message. Blank mode
        ''' and count both default to "1".
        ''' </summary>
        Public Function ExtractText(ByVal data As Object, ByVal mark As String,
                                    Optional ByVal mode_ As Object = "1",
                                    Optional ByVal charCount As Object = "1",
                                    Optional ByVal emptyReturnOriginal As Boolean = False) As Object Implements IArrayCOM.ExtractText
            Try
                If data Is Nothing OrElse TypeOf data Is System.Reflection.Missing Then
                    Return ""
                End If
                Dim modeText As String = FilterArgToString(mode_)
                If String.IsNullOrEmpty(modeText) Then modeText = "1"
                Dim countText As String = FilterArgToString(charCount)
                If String.IsNullOrEmpty(countText) Then countText = "1"

                ' 5/51/6/7 模式以标记作为参数
                If modeText.IndexOf(","c) < 0 Then
                    Dim m As Integer
                    If Integer.TryParse(modeText.Trim(), m) AndAlso (m = 5 OrElse m = 51 OrElse m = 6 OrElse m = 7) Then
                        countText = mark
                    End If
                End If

                If TypeOf data Is String Then
                    Dim extractor As New Global.VelreDex.MethodCOM.MethodCOM()
                    Return extractor.ExtractString(CStr(data), mark, countText, modeText, emptyReturnOriginal)
                End If

                Dim arr As Array = TryCast(data, Array)
                If arr Is Nothing OrElse arr.Rank <> 1 Then
                    Return "仅支持字符串或一维数组"
                End If
                Dim lower As Integer = arr.GetLowerBound(0)
                Dim upper As Integer = arr.GetUpperBound(0)
                If upper < lower Then
                    ' An empty array gives an empty result array, not a message.
                    Return New Object() {}
                End If
                Dim results(upper - lower) As Object
                Dim ext As New Global.VelreDex.MethodCOM.MethodCOM()
                For i As Integer = lower To upper
                    Dim item As Object = arr.GetValue(i)
                    ' Nothing elements are extracted as empty text, so every element gets a
                    ' result.
                    Dim text As String = If(item Is Nothing, "", item.ToString())
                    results(i - lower) = ext.ExtractString(text, mark, countText, modeText, emptyReturnOriginal)
                Next
                Return results
            Catch ex As Exception
                Return "ExtractText 异常: " & ex.Message
            End Try
        End Function

        ' ====================================================
        '  内部结构体
        ' ====================================================

        Private Structure MultiColumnSortKey
            ''' <summary>
            ''' One ColumnSortKey per sort column, in priority order; the comparer walks them from
            ''' first to last.
            ''' </summary>
            Public ReadOnly Columns As ColumnSortKey()
            Public Sub New(ByVal columnKeys As ColumnSortKey())
                Me.Columns = columnKeys
            End Sub
        End Structure

        Private Structure ColumnSortKey
            ''' <summary>
            ''' Only the left-hand key's mode is read during comparison, so both keys must be built
            ''' with the same modes per column.
            ''' </summary>
            Public SortMode As SortMode
            Public TextValue As String
            Public NumericValue As Double
            Public IsNumeric As Boolean
        End Structure

        ' ====================================================
        '  多列排序比较器
        ' ====================================================
        ' 逐列比较：文本模式按文本比较，数值模式按数值比较（数值排在非数值之前），降序时取反。
        Private Class MultiColumnSortKeyComparer
            Implements IComparer(Of MultiColumnSortKey)

            ''' <summary>
            ''' The first column that differs decides. The number of columns is taken from x, so y
            ''' must have at least as many.
            ''' </summary>
            Public Function Compare(ByVal x As MultiColumnSortKey, ByVal y As MultiColumnSortKey) As Integer _
                Implements IComparer(Of MultiColumnSortKey).Compare

                Dim colCount As Integer = x.Columns.Length
                For i As Integer = 0 To colCount - 1
                    Dim kx As ColumnSortKey = x.Columns(i)
                    Dim ky As ColumnSortKey = y.Columns(i)

                    Dim cmp As Integer = 0
                    If kx.SortMode = SortMode.TextAscending OrElse
                       kx.SortMode = SortMode.TextDescending Then
                        cmp = String.Compare(kx.TextValue, ky.TextValue, StringComparison.OrdinalIgnoreCase)
                        If kx.SortMode = SortMode.TextDescending Then cmp = -cmp
                    Else
                        ' Numbers sort before non-numbers, and two non-numbers fall back to text
                        ' comparison that ignores case.
                        If kx.IsNumeric AndAlso ky.IsNumeric Then
                            If kx.NumericValue < ky.NumericValue Then
                                cmp = -1
                            ElseIf kx.NumericValue > ky.NumericValue Then
                                cmp = 1
                            Else
                                cmp = 0
                            End If
                        ElseIf kx.IsNumeric Then
                            cmp = -1
                        ElseIf ky.IsNumeric Then
                            cmp = 1
                        Else
                            cmp = String.Compare(kx.TextValue, ky.TextValue, StringComparison.OrdinalIgnoreCase)
                        End If

                        ' The negation also covers the mixed cases, so in NumericDescending
                        ' non-numbers come before numbers.
                        If kx.SortMode = SortMode.NumericDescending Then cmp = -cmp
                    End If

                    If cmp <> 0 Then Return cmp
                Next

                Return 0
            End Function
        End Class

        ' ====================================================
        '  多条件筛选 - 单条件结构
        ' ====================================================

        Private Class AdvFilterCondition
            Public ColIndex As Integer
            Public Op As String
            Public Value As Object
            Public TakeNot As Boolean
            Public InSet As HashSet(Of String)
        End Class

#End Region

#Region "末尾序列排序与去重 C#算法，绑定EXCEL单元格"

        ''' <summary>
        ''' Only TextAscending sorts ascending; every other mode, numeric ones included, gives
        ''' descending order.
        ''' </summary>
        Private Class TextKeyComparer
            Implements IComparer(Of TextSortKey)

            Private ReadOnly _ascending As Boolean

            Public Sub New(ByVal mode As SortMode)
                _ascending = (mode = SortMode.TextAscending)
            End Sub

            Public Function Compare(ByVal x As TextSortKey, ByVal y As TextSortKey) As Integer _
                Implements IComparer(Of TextSortKey).Compare

                Dim xCols As String() = x.Columns
                Dim yCols As String() = y.Columns
                ' The column count comes from x, and case-insensitive ordinal comparison makes
                ' "abc" and "ABC" equal.
                For i As Integer = 0 To xCols.Length - 1
                    Dim cmp As Integer = String.Compare(xCols(i), yCols(i), StringComparison.OrdinalIgnoreCase)
                    If cmp <> 0 Then Return If(_ascending, cmp, -cmp)
                Next

                Return 0
            End Function
        End Class

        ''' <summary>
        ''' Only NumericAscending sorts ascending; every other mode gives descending order.
        ''' </summary>
        Private Class NumericKeyComparer
            Implements IComparer(Of NumericSortKey)

            Private ReadOnly _ascending As Boolean

            Public Sub New(ByVal mode As SortMode)
                _ascending = (mode = SortMode.NumericAscending)
            End Sub

            Public Function Compare(ByVal x As NumericSortKey, ByVal y As NumericSortKey) As Integer _
                Implements IComparer(Of NumericSortKey).Compare

                ' IsValid, Values and Fallbacks are parallel per column, and y's arrays must be at
                ' least as long as x.IsValid.
                Dim cols As Integer = x.IsValid.Length
                For i As Integer = 0 To cols - 1
                    Dim xValid As Boolean = x.IsValid(i)
                    Dim yValid As Boolean = y.IsValid(i)

                    Dim cmp As Integer = 0
                    If xValid AndAlso yValid Then
                        If x.Values(i) < y.Values(i) Then
                            cmp = -1
                        ElseIf x.Values(i) > y.Values(i) Then
                            cmp = 1
                        Else
                            cmp = 0
                        End If
                    ElseIf xValid Then
                        cmp = -1
                    ElseIf yValid Then
                        cmp = 1
                    Else
                        ' When neither side is a valid number, the fallback texts are compared
                        ' instead.
                        cmp = String.Compare(x.Fallbacks(i), y.Fallbacks(i), StringComparison.OrdinalIgnoreCase)
                    End If

                    If cmp <> 0 Then Return If(_ascending, cmp, -cmp)
                Next

                Return 0
            End Function
        End Class

        Private Structure TextSortKey
            Public ReadOnly Columns As String()

            Public Sub New(ByVal columnTexts As String())
                Me.Columns = columnTexts
            End Sub
        End Structure

        Private Structure NumericSortKey
            ''' <summary>
            ''' Index i in all three arrays describes the same column; Values(i) only counts when
            ''' IsValid(i) is True.
            ''' </summary>
            Public ReadOnly IsValid As Boolean()
            Public ReadOnly Values As Double()
            Public ReadOnly Fallbacks As String()

            Public Sub New(ByVal validFlags As Boolean(), ByVal numbers As Double(), ByVal fallbackTexts As String())
                Me.IsValid = validFlags
                Me.Values = numbers
                Me.Fallbacks = fallbackTexts
            End Sub
        End Structure

        ' ===================================================================
        '  第三类排序：key=原始索引，value=返回文本
        '  按文本比较，sortMode 决定升序或降序
        ' ===================================================================
        Private Class KeyValueComparer
            Implements IComparer(Of KeyValuePair(Of Integer, String))

            Private ReadOnly _ascending As Boolean

            Public Sub New(ByVal mode As SortMode)
                ' Both ascending modes count as ascending; every other mode sorts descending.
                _ascending = (mode = SortMode.TextAscending OrElse
                              mode = SortMode.NumericAscending)
            End Sub

            Public Function Compare(ByVal x As KeyValuePair(Of Integer, String),
                                    ByVal y As KeyValuePair(Of Integer, String)) As Integer _
                                    Implements IComparer(Of KeyValuePair(Of Integer, String)).Compare

                ' Only the text is compared and the integer key is ignored, so equal texts compare
                ' as equal whatever their keys.
                Dim cmp As Integer = String.Compare(x.Value, y.Value, StringComparison.OrdinalIgnoreCase)
                Return If(_ascending, cmp, -cmp)
            End Function

        End Class

#End Region

    End Class
End Namespace
