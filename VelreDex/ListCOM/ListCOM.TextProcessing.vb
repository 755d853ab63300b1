' Adds text-oriented list operations to the partial ListCOM class, along with static helpers that
' coerce loosely typed COM arguments into filter lists and integer arrays and that decide whether
' a row passes a set of column matchers. The match, slice, split, group, count, join and expand
' methods read the current elements and build a fresh ListCOM, DictionaryCOM or String.
' TextReplace, TextToUpper, TextToLower and TextTrimAll rewrite String elements of the shared
' _list in place and return Me so calls can be chained. Most operations hold the _sync lock for
' the whole pass over _list, so other code that also locks _sync cannot interleave with them.
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace ListCOM
Partial Public Class ListCOM
    Implements IListCOM, IEnumerable

#Region "SQL操作相关"

    ''' <summary>
    ''' 规范化filterValuesList为ListCOM（套ListCOM格式）
    ''' 支持两种输入：ListCOM（1维自动包装/2维直接用）或一维数组（自动包装）
    ''' </summary>
    Private Shared Function NormalizeFilterValuesList(filterValuesList As Object) As ListCOM
        ' A Nothing argument yields an empty outer list, so callers get a ListCOM with zero filter
        ' rows instead of an exception.
        If filterValuesList Is Nothing Then Return New ListCOM()

        ' The result always has two levels, an outer list whose elements are lists of values; a
        ' ListCOM already in that shape is returned as the same instance, not a copy.
        If TypeOf filterValuesList Is ListCOM Then
            Dim lc = CType(filterValuesList, ListCOM)
            ' 若首元素已是ListCOM，则为2维格式，直接返回
            If lc.Count > 0 AndAlso TypeOf lc(0) Is ListCOM Then Return lc

            ' 否则为1维格式，内容包装为2维：[[内容元素...]]
            Dim outer As New ListCOM()
            ' An empty ListCOM also ends up here because the two-level test needs a first element,
            ' so it becomes one empty inner list: [[]].
            outer.Add(lc)
            Return outer
        End If

        If TypeOf filterValuesList Is System.Array Then
            Dim arr As System.Array = CType(filterValuesList, System.Array)
            ' Only one-dimensional arrays are accepted; a two-dimensional array fails this test
            ' and falls through to the exception below.
            If arr.Rank = 1 Then
                ' 一维数组：转换为ListCOM内容，再包装为2维
                Dim temp As ListCOM = ArrayToListCOM(arr)
                Dim outer As New ListCOM()
                outer.Add(temp)
                Return outer
            End If
        End If

        ' Any other input type reaches this line, including strings and arrays of rank two or
        ' more.
        Throw New ArgumentException("filterValuesList 必须是 ListCOM（套ListCOM）或一维数组")
    End Function

    ''' <summary>
    ''' 判断一行是否匹配给定的列匹配条件列表
    ''' 输入：
    '''   getValue - Function(ColumnInd) → 该行该列的值
    '''   matchers — 列匹配条件列表
    '''   logic    — 逻辑关系（MatchAll/MatchAny）
    ''' 输出：Boolean
    ''' 逻辑：所有列的匹配条件组合为单行判断
    ''' </summary>
    Private Shared Function EvaluateRowLogic(getValue As Func(Of Integer, Object),
                                              matchers As List(Of ColumnMatcher),
                                              logic As ColumnLogic) As Boolean
        ' MatchAll returns False at the first matcher that fails, and True when every usable
        ' matcher passes; with no usable matchers it returns True.
        If logic = ColumnLogic.MatchAll Then
            For Each matcher As ColumnMatcher In matchers
                ' A negative ColumnInd marks a matcher as unused, so getValue is never called for
                ' it and it neither passes nor fails the row.
                If matcher.ColumnInd < 0 Then Continue For
                Dim cellValue As Object = getValue(matcher.ColumnInd)
                If Not matcher.IsMatch(cellValue) Then Return False
            Next
            Return True
        Else
            ' MatchAny：任意一列匹配即通过
            For Each matcher As ColumnMatcher In matchers
                ' Any logic value other than MatchAll takes this branch, so it behaves as
                ' MatchAny.
                If matcher.ColumnInd < 0 Then Continue For
                Dim cellValue As Object = getValue(matcher.ColumnInd)
                If matcher.IsMatch(cellValue) Then Return True
            Next
            ' No usable matcher succeeded; an empty or fully skipped matcher list therefore
            ' rejects the row in MatchAny mode.
            Return False
        End If
    End Function

    ''' <summary>
    ''' 将一维数组转换为一维ListCOM
    ''' </summary>
    Private Shared Function ArrayToListCOM(arr As System.Array) As ListCOM
        Dim result As New ListCOM()
        ' The loop runs from the array's own lower bound, so arrays based at 1, such as those
        ' coming from VBA, are copied without dropping or shifting elements.
        For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
            result.Add(arr.GetValue(i))
        Next
        Return result
    End Function

    ''' <summary>
    ''' 将输入转换为Integer数组
    ''' </summary>
    Private Shared Function ConvertToIntArray(obj As Object) As Integer()
        If obj Is Nothing Then Return Nothing

        If TypeOf obj Is System.Array Then
            Dim arr As System.Array = CType(obj, System.Array)
            ' The result is always zero-based with the source length; an empty array or ListCOM
            ' gives a zero-length Integer array.
            Dim result(arr.Length - 1) As Integer
            For i As Integer = 0 To arr.Length - 1
                ' The lower bound is added to the zero-based loop index, so a VBA array declared 1
                ' To 3 fills result(0) through result(2).
                result(i) = CInt(arr.GetValue(arr.GetLowerBound(0) + i))
            Next
            Return result
        ElseIf TypeOf obj Is ListCOM Then
            Dim lc As ListCOM = CType(obj, ListCOM)
            Dim result(lc.Count - 1) As Integer
            For i As Integer = 0 To lc.Count - 1
                ' CInt converts each element and throws if an element cannot be turned into an
                ' Integer, so a non-numeric value stops the whole conversion.
                result(i) = CInt(lc(i))
            Next
            Return result
        Else
            Throw New ArgumentException("columnInds必须是整数数组或ListCOM")
        End If
    End Function


#End Region


#Region "文本处理相关"

#Region "文本匹配（返回BoolList）"
    ''' <summary>
    ''' 1. 检查字符串是否包含指定子字符串
    ''' </summary>
    ''' <param name="value">要查找的子字符串</param>
    ''' <param name="returnOriginal">是否返回原值（True=原值，False=布尔值）</param>
    ''' <param name="emptyValue">空白值（当returnOriginal=True且不匹配时使用）</param>
    ''' <param name="comparisonType">比较类型（0=CurrentCulture,1=CurrentCultureIgnoreCase,2=InvariantCulture,3=InvariantCultureIgnoreCase,4=Ordinal,5=OrdinalIgnoreCase）</param>
    ''' <returns>ListCOM（包含布尔值或原值）</returns>
    Public Function BoolContains(value As String,
                             Optional returnOriginal As Boolean = False,
                             Optional emptyValue As Object = Nothing,
                             Optional comparisonType As Integer = 1) As ListCOM Implements IListCOM.BoolContains  ' 默认忽略大小写
        ' Because value becomes "" when it is Nothing and IndexOf("") is 0, an empty search text
        ' marks every element as a match; StartsWith and EndsWith behave the same way.
        Return ExecuteFilter(Function(txt, val, comp) txt.IndexOf(val, comp) >= 0,
                         value, returnOriginal, emptyValue, comparisonType)
    End Function

    ''' <summary>
    ''' 2. 检查字符串是否以指定前缀开头
    ''' </summary>
    Public Function BoolStartsWith(value As String,
                               Optional returnOriginal As Boolean = False,
                               Optional emptyValue As Object = Nothing,
                               Optional comparisonType As Integer = 1) As ListCOM Implements IListCOM.BoolStartsWith
        Return ExecuteFilter(Function(txt, val, comp) txt.StartsWith(val, comp),
                         value, returnOriginal, emptyValue, comparisonType)
    End Function

    ''' <summary>
    ''' 3. 检查字符串是否以指定后缀结尾
    ''' </summary>
    Public Function BoolEndsWith(value As String,
                             Optional returnOriginal As Boolean = False,
                             Optional emptyValue As Object = Nothing,
                             Optional comparisonType As Integer = 1) As ListCOM Implements IListCOM.BoolEndsWith
        Return ExecuteFilter(Function(txt, val, comp) txt.EndsWith(val, comp),
                         value, returnOriginal, emptyValue, comparisonType)
    End Function

    ''' <summary>
    ''' 统一的过滤操作执行方法
    ''' </summary>
    Private Function ExecuteFilter(predicate As Func(Of String, String, StringComparison, Boolean),
                               value As String,
                               returnOriginal As Boolean,
                               emptyValue As Object,
                               comparisonType As Integer) As ListCOM

        ' 处理参数默认值（VBScript兼容）
        If TypeOf emptyValue Is System.Reflection.Missing Then emptyValue = Nothing
        If value Is Nothing Then value = ""

        Dim result As New ListCOM()
        ' The integer is cast directly to the StringComparison enum, so 0 through 5 map onto the
        ' values listed in the doc comment above BoolContains.
        Dim comp As StringComparison = CType(comparisonType, StringComparison)

        For i As Integer = 0 To Count - 1
            ' 转换为字符串（Nothing返回空字符串）
            Dim cellStr As String = If(Me(i) IsNot Nothing, Me(i).ToString(), "")

            Dim isMatch As Boolean = predicate(cellStr, value, comp)

            ' The result always has one entry per source element, in order, so it lines up index
            ' for index with the original list.
            If returnOriginal Then
                result.Add(If(isMatch, Me(i), emptyValue))
            Else
                result.Add(isMatch)
            End If
        Next

        Return result
    End Function

#End Region


#Region "文本行过滤、分裂与分组"

    Public Function Slice(startIndex As Integer,
                      Optional endIndex As Integer = -1,
                      Optional step_ As Integer = 1,
                      Optional takeNot As Boolean = False) As ListCOM Implements IListCOM.Slice

        Dim result As New ListCOM()
        Dim itemCount As Integer = Me.Count

        ' A zero step would never move the loop forward, so it returns an empty list, just as an
        ' empty source does.
        If itemCount = 0 OrElse step_ = 0 Then Return result

        Dim actualStart As Integer = startIndex
        Dim actualEnd As Integer = endIndex

        ' Negative indexes count back from the end: with 5 items, startIndex -2 gives 3 and
        ' endIndex -1 gives 5 + (-1) + 1 = 5, so the last item is included.
        If actualStart < 0 Then actualStart = itemCount + startIndex
        If actualEnd < 0 Then actualEnd = itemCount + endIndex + 1

        ' The default endIndex of -1 with a non-negative start means "to the end"; a positive
        ' endIndex is exclusive, so Slice(1, 3) on five items returns items 1 and 2.
        If endIndex = -1 AndAlso startIndex >= 0 Then
            actualEnd = itemCount
        End If

        ' Both bounds are clamped into 0..itemCount, so an out-of-range request shrinks to what
        ' exists instead of throwing.
        actualStart = Math.Max(0, Math.Min(actualStart, itemCount))
        actualEnd = Math.Max(0, Math.Min(actualEnd, itemCount))


        ' takeNot returns every item outside [actualStart, actualEnd) in original order, and step_
        ' is ignored in this mode.
        If takeNot Then
            For i As Integer = 0 To itemCount - 1
                If i < actualStart OrElse i >= actualEnd Then
                    result.Add(Me(i))
                End If
            Next
            Return result
        End If


        If step_ > 0 Then
            For i As Integer = actualStart To actualEnd - 1 Step step_
                result.Add(Me(i))
            Next
        Else
            ' A negative step walks backward from the last index in the range: Slice(0, 5, -2) on
            ' five items yields indexes 4, 2, 0.
            For i As Integer = actualEnd - 1 To actualStart Step step_
                result.Add(Me(i))
            Next
        End If

        Return result
    End Function


    Public Function SliceFlex(sliceExpr As String,
                          Optional takeNot As Boolean = False) As ListCOM Implements IListCOM.SliceFlex

        Dim result As New ListCOM()
        Dim itemCount As Integer = Me.Count

        ' An empty list returns an empty result before the expression is parsed, so an invalid
        ' expression raises nothing here.
        If itemCount = 0 Then Return result

        ' 空表达式或只有冒号
        If String.IsNullOrWhiteSpace(sliceExpr) OrElse sliceExpr.Trim() = ":" Then
            ' A blank expression or a lone ":" selects the whole list, so its complement is empty.
            If takeNot Then
                Return result  ' 空表达式取反 = 空
            Else
                For i As Integer = 0 To itemCount - 1
                    result.Add(Me(i))
                Next
                Return result
            End If
        End If

        ' ========== 1-based 解析逻辑 ==========
        Dim indicesToTake As New HashSet(Of Integer)

        Dim expr As String = sliceExpr.Trim()
        ' The expression is a comma list of 1-based indexes and ranges, for example "1,3:4" on
        ' five items, which selects items 1, 3 and 4.
        Dim parts As String() = expr.Split(","c)

        For Each partRaw As String In parts
            Dim part As String = partRaw.Trim()
            If String.IsNullOrEmpty(part) Then Continue For

            If part.Contains(":"c) Then
                ' 区间解析
                Dim rangeParts As String() = part.Split(":"c)
                ' An omitted start or end in a range defaults to the first or last item, so ":3"
                ' means 1 to 3 and "2:" means 2 to itemCount.
                Dim startIdx As Integer = 1
                Dim endIdx As Integer = itemCount

                If rangeParts.Length >= 1 AndAlso rangeParts(0).Trim() <> "" Then
                    startIdx = ResolveSliceIndexLC(rangeParts(0).Trim(), itemCount)
                End If

                If rangeParts.Length >= 2 AndAlso rangeParts(1).Trim() <> "" Then
                    Dim endStr As String = rangeParts(1).Trim()
                    Dim rawEnd As Integer = ResolveSliceIndexLC(endStr, itemCount)
                    ' A negative range end is exclusive: with 5 items, "2:-1" resolves -1 to 5,
                    ' subtracts one, and takes items 2 to 4, while a positive end such as "2:4" is
                    ' inclusive.
                    If endStr.StartsWith("-"c) Then
                        endIdx = rawEnd - 1
                    Else
                        endIdx = rawEnd
                    End If
                End If

                ' Bounds are clamped to 1..itemCount, and a range whose end falls before its start
                ' adds nothing instead of counting backward.
                If startIdx < 1 Then startIdx = 1
                If endIdx > itemCount Then endIdx = itemCount
                If endIdx < startIdx Then Continue For

                For i As Integer = startIdx To endIdx
                    indicesToTake.Add(i)
                Next
            Else
                ' 单个索引
                Dim idx As Integer = ResolveSliceIndexLC(part, itemCount)
                ' A single index outside 1..itemCount after resolution is dropped silently.
                If idx >= 1 AndAlso idx <= itemCount Then
                    indicesToTake.Add(idx)
                End If
            End If
        Next

        If takeNot Then
            ' The complement is walked in ascending order, and indexes are converted from 1-based
            ' to 0-based when items are read.
            For i As Integer = 1 To itemCount
                If Not indicesToTake.Contains(i) Then
                    result.Add(Me(i - 1))
                End If
            Next
        Else
            ' The HashSet removes duplicate indexes and sorting fixes the output order, so "3,1,1"
            ' and "1:3" on three items both yield items 1, 2 and 3 in list order.
            Dim sorted As New List(Of Integer)(indicesToTake)
            sorted.Sort()
            For Each idx As Integer In sorted
                result.Add(Me(idx - 1))
            Next
        End If

        Return result
    End Function

    Private Function ResolveSliceIndexLC(s As String, maxIndex As Integer) As Integer
        Dim idx As Integer
        ' Text that does not parse as an integer resolves to index 1, so a part such as "x"
        ' selects the first item.
        If Not Integer.TryParse(s, idx) Then Return 1
        ' A negative index counts from the end in 1-based form: with 5 items, -1 becomes 5 and -2
        ' becomes 4.
        If idx < 0 Then idx = maxIndex + idx + 1
        Return idx
    End Function

    Public Function SplitList(param As Object, Optional mode As Object = Nothing) As ListCOM Implements IListCOM.SplitList
        '处理mode参数
        Dim modeStr As String = ConvertToString(mode, "").Trim().ToUpperInvariant()

        ' 自动推断模式
        Dim targetCount As Integer = 0
        Dim targetText As String = ""

        ' With no mode given, a numeric param greater than zero means grouping by count; anything
        ' else, including 0 or text, means grouping by exact text match on param's string form.
        If String.IsNullOrEmpty(modeStr) Then
            ' 自动模式判断
            If IsNumeric(param) Then
                Try
                    targetCount = Convert.ToInt32(param)
                    ' Numeric strings such as "3" also pass IsNumeric, so SplitList("3") groups by
                    ' counts of three instead of matching the text "3".
                    If targetCount > 0 Then
                        modeStr = "COUNT"
                    End If
                Catch ex As Exception
                    targetCount = 0
                End Try
            End If

            If String.IsNullOrEmpty(modeStr) Then
                modeStr = "EXACT"
                targetText = ConvertToString(param, "")
            End If

        Else
            ' 指定模式
            If modeStr = "COUNT" OrElse modeStr = "C" Then
                ' In an explicit count mode, a non-numeric param falls back to groups of one.
                If IsNumeric(param) Then
                    targetCount = Convert.ToInt32(param)
                Else
                    targetCount = 1
                End If
            Else
                targetText = ConvertToString(param, "")
            End If
        End If

        ' 创建结果ListCOM
        Dim result As New ListCOM()

        ' The lock is held while _list is read, so the grouping works on a list that other code
        ' locking _sync cannot change partway through.
        SyncLock (_sync)

            ' 开始分组
            If modeStr = "COUNT" OrElse modeStr = "C" Then
                ' === Count模式 ===
                If targetCount <= 0 Then targetCount = 1

                Dim currentGroup As New ListCOM()  ' 临时收集当前组
                For i As Integer = 0 To _list.Count - 1
                    currentGroup.Add(_list(i))

                    ' 到达目标数量，保存当前组并创建新组
                    If currentGroup.Count >= targetCount Then
                        ' Full groups are closed as soon as they reach targetCount: seven items
                        ' with count 3 give groups of 3, 3 and the remaining 1.
                        result.Add(currentGroup)
                        currentGroup = New ListCOM()
                    End If
                Next

                ' 处理最后不完整的组
                If currentGroup.Count > 0 Then
                    result.Add(currentGroup)
                End If

            Else
                ' === Text模式（对齐VBA逻辑）===
                Dim currentGroup As New ListCOM()  ' 临时收集当前组
                ' In text mode each matching element opens a new group and stays in it as the
                ' first member, so ["A","x","A","y"] split on "A" gives [["A","x"],["A","y"]].
                For i As Integer = 0 To _list.Count - 1
                    Dim itemValue As Object = _list(i)
                    Dim isMatch As Boolean = False

                    ' A Nothing element can never match and is always appended to the current
                    ' group.
                    If itemValue IsNot Nothing Then
                        Dim itemText As String = itemValue.ToString()

                        ' The text comparisons here are case-sensitive; an unrecognised mode name
                        ' falls back to exact matching.
                        Select Case modeStr
                            Case "EXACT", "E"
                                isMatch = (itemText = targetText)
                            Case "CONTAINS", "CON", "LIKE"
                                isMatch = itemText.Contains(targetText)
                            Case "STARTSWITH", "START", "LEFT", "L"
                                isMatch = itemText.StartsWith(targetText)
                            Case "ENDSWITH", "END", "RIGHT", "R"
                                isMatch = itemText.EndsWith(targetText)
                            Case Else
                                isMatch = (itemText = targetText)
                        End Select
                    End If

                    ' 匹配到分隔符，保存当前组并创建新组
                    If isMatch Then
                        ' Items before the first match form their own leading group, and no empty
                        ' group is emitted when the list starts with a match: ["x","A","y"] gives
                        ' [["x"],["A","y"]].
                        If currentGroup.Count > 0 Then
                            result.Add(currentGroup)
                        End If
                        currentGroup = New ListCOM()
                        currentGroup.Add(itemValue)  ' 分隔符成为新组的首个元素
                    Else
                        currentGroup.Add(itemValue)
                    End If
                Next

                ' 处理最后一个组
                If currentGroup.Count > 0 Then
                    result.Add(currentGroup)
                End If

            End If

        End SyncLock

        Return result
    End Function

#End Region

#Region "文本计数"
    ''' <summary>
    ''' 按文本计数
    ''' </summary>
    Public Function CountByText(searchText As String,
                      Optional ignoreCase As Boolean = True,
                      Optional exactMatch As Boolean = False) As Integer Implements IListCOM.CountByText
        Dim matchCount As Integer = 0

        ' An empty or Nothing search text counts nothing and returns 0 instead of matching every
        ' element.
        If String.IsNullOrEmpty(searchText) Then
            Return 0
        End If

        Dim compareType As StringComparison = If(ignoreCase,
                                             StringComparison.OrdinalIgnoreCase,
                                             StringComparison.Ordinal)

        SyncLock (_sync)
            For Each obj As Object In _list
                ' Only elements that are actually String are counted; numbers and other objects
                ' are skipped even if their text would match.
                If TypeOf obj Is String Then
                    Dim text As String = DirectCast(obj, String)

                    Dim isMatch As Boolean
                    If exactMatch Then
                        ' 完全匹配
                        isMatch = String.Equals(text, searchText, compareType)
                    Else
                        ' 包含匹配
                        isMatch = text.IndexOf(searchText, compareType) >= 0
                    End If

                    If isMatch Then matchCount += 1
                End If
            Next
        End SyncLock

        Return matchCount
    End Function
#End Region

#Region "元素分组"
    ''' <summary>
    ''' 按元素值分组（键为值文本，值为元素或索引组成的ListCOM）
    ''' </summary>
    Public Function GroupByValue(Optional returnIndex As Boolean = False,
                             Optional ignoreCase As Boolean = True,
                             Optional strictType As Boolean = False) As DictionaryCOM.DictionaryCOM Implements IListCOM.GroupByValue
        Dim result As New DictionaryCOM.DictionaryCOM()

        SyncLock (_sync)
            For i As Integer = 0 To _list.Count - 1
                Dim item As Object = _list(i)
                Dim key As String

                ' Nothing and DBNull share one group key, so both land in the same "[Nothing]"
                ' group.
                If item Is Nothing OrElse item Is DBNull.Value Then
                    key = "[Nothing]"
                ElseIf TypeOf item Is String Then
                    key = DirectCast(item, String)
                    ' Case folding applies only to String elements; with ignoreCase, "Abc" and
                    ' "ABC" share the key "abc".
                    If ignoreCase Then key = key.ToLower()
                    If strictType Then key = "[String:" & key & "]"
                Else
                    key = item.ToString()
                    ' strictType puts the type name into the key so that the number 5
                    ' ("[Int32:5]") and the string "5" ("[String:5]") form separate groups.
                    If strictType Then key = "[" & item.GetType().Name & ":" & key & "]"
                End If

                ' Each group list is created the first time its key appears, so the dictionary
                ' holds groups in the order their keys first occur in the list.
                If Not result.ContainsKey(key) Then result.Add(key, New ListCOM(), False)

                Dim group As ListCOM = CType(result(key), ListCOM)
                If returnIndex Then
                    ' returnIndex stores zero-based positions, so the caller can find members in
                    ' the original list.
                    group.Add(i)
                Else
                    group.Add(item)
                End If
            Next
        End SyncLock

        Return result
    End Function

    ''' <summary>
    ''' 按固定数量分批（键为批次序号）
    ''' </summary>
    Public Function GroupByBatch(batchSize As Integer) As DictionaryCOM.DictionaryCOM Implements IListCOM.GroupByBatch
        If batchSize <= 0 Then Throw New ArgumentException("batchSize必须大于0", "batchSize")

        Dim result As New DictionaryCOM.DictionaryCOM()

        SyncLock (_sync)
            Dim total As Integer = _list.Count
            If total = 0 Then Return result

            ' This is ceiling division: 7 items with batchSize 3 give (7 + 2) \ 3 = 3 batches.
            Dim batchCount As Integer = (total + batchSize - 1) \ batchSize

            For batchIndex As Integer = 0 To batchCount - 1
                Dim startIdx As Integer = batchIndex * batchSize
                ' The last batch is cut short at the list end, so in the 7-item example batch 2
                ' covers index 6 only.
                Dim endIdx As Integer = Math.Min(startIdx + batchSize, total) - 1

                Dim batch As New ListCOM()
                For j As Integer = startIdx To endIdx
                    batch.Add(_list(j))
                Next

                ' Keys are zero-based batch numbers as text, "0", "1", "2", and so on.
                result.Add(batchIndex.ToString(), batch, False)
            Next
        End SyncLock

        Return result
    End Function

    ''' <summary>
    ''' 按索引奇偶分组（Even/Odd）
    ''' </summary>
    Public Function GroupByIndexParity() As DictionaryCOM.DictionaryCOM Implements IListCOM.GroupByIndexParity
        Dim result As New DictionaryCOM.DictionaryCOM()
        ' Both keys are created before the loop, so an empty list still returns Even and Odd with
        ' empty lists.
        result.Add("Even", New ListCOM(), False)
        result.Add("Odd", New ListCOM(), False)

        SyncLock (_sync)
            For i As Integer = 0 To _list.Count - 1
                ' Parity is based on the zero-based index, so the first element goes to Even and
                ' the second to Odd.
                Dim group As ListCOM = CType(If(i Mod 2 = 0, result("Even"), result("Odd")), ListCOM)
                group.Add(_list(i))
            Next
        End SyncLock

        Return result
    End Function
#End Region

#Region "文本替换"
    ''' <summary>
    ''' 批量文本替换
    ''' </summary>
    ''' <returns></returns>
    Public Shadows Function TextReplace(oldValue As String,
                              newValue As String,
                              Optional ignoreCase As Boolean = False) As ListCOM Implements IListCOM.TextReplace

        ' An empty search string would have nothing to replace, so the list is returned unchanged.
        If String.IsNullOrEmpty(oldValue) Then Return Me

        SyncLock (_sync)
            For i As Integer = 0 To _list.Count - 1
                Dim obj As Object = _list(i)

                ' Only String elements are rewritten; other element types keep their current
                ' values.
                If TypeOf obj Is String Then
                    Dim text As String = DirectCast(obj, String)

                    If text IsNot Nothing Then
                        ' With ignoreCase, Regex.Escape makes oldValue match literally, and
                        ' newValue is inserted as-is, the same as in the case-sensitive branch.
                        If ignoreCase Then
                            'Regex进行不区分大小写的替换
                            _list(i) = Regex.Replace(text,
                                              Regex.Escape(oldValue),
                                              Function(m As Match) newValue,
                                              RegexOptions.IgnoreCase)
                        Else
                            ' String.Replace with two strings compares ordinally and is
                            ' case-sensitive, which is why the ignoreCase path above goes through
                            ' Regex instead.
                            _list(i) = text.Replace(oldValue, newValue)
                        End If
                    End If
                End If
            Next
        End SyncLock

        Return Me
    End Function
#End Region

#Region "文本转大小写and去除两端空格"
    ''' <summary>
    ''' 批量转大写
    ''' </summary>
    ''' <returns></returns>
    Public Function TextToUpper() As ListCOM Implements IListCOM.TextToUpper
        SyncLock (_sync)
            For i As Integer = 0 To _list.Count - 1
                If TypeOf _list(i) Is String Then
                    Dim text As String = CType(_list(i), String)
                    If text IsNot Nothing Then
                        ' The element is replaced in place in _list, and the same instance is
                        ' returned so further calls can be chained.
                        _list(i) = text.ToUpper()
                    End If
                End If
            Next
        End SyncLock
        Return Me
    End Function

    ''' <summary>
    ''' 批量转小写
    ''' </summary>
    ''' <returns></returns>
    Public Function TextToLower() As ListCOM Implements IListCOM.TextToLower
        SyncLock (_sync)
            For i As Integer = 0 To _list.Count - 1
                If TypeOf _list(i) Is String Then
                    Dim text As String = CType(_list(i), String)
                    If text IsNot Nothing Then
                        ' As with TextToUpper, elements that are not String keep their current
                        ' values.
                        _list(i) = text.ToLower()
                    End If
                End If
            Next
        End SyncLock
        Return Me
    End Function

    ''' <summary>
    ''' 批量去除两端空格
    ''' </summary>
    ''' <returns></returns>
    Public Function TextTrimAll() As ListCOM Implements IListCOM.TextTrimAll
        SyncLock (_sync)
            For i As Integer = 0 To _list.Count - 1
                If TypeOf _list(i) Is String Then
                    Dim text As String = CType(_list(i), String)
                    If text IsNot Nothing Then
                        ' Trim removes white space from both ends of each String element in place;
                        ' the list length does not change.
                        _list(i) = text.Trim()
                    End If
                End If
            Next
        End SyncLock
        Return Me
    End Function

#End Region

#Region "文本分割与展开"
    ''' <summary>
    ''' 将当前列表中的字符串按分隔符分割并展开为一维列表（不改变原列表）
    ''' 例：["Apple,Banana,Cherry", "Desk,Chair,Book"] 
    '''    → 分割后：["Apple","Banana","Cherry","Desk","Chair","Book"]
    ''' </summary>
    Public Function SplitAndExpand(Optional separator As String = ",",
                              Optional removeEmptyEntries As Boolean = True) As ListCOM Implements IListCOM.SplitAndExpand

        Dim result As New ListCOM()

        ' 处理separator为空或Nothing的情况
        If String.IsNullOrEmpty(separator) Then
            ' A blank separator falls back to a comma, so the call always splits on something.
            separator = ","   ' 默认使用逗号
        End If

        ' The separator is matched as a whole string rather than as a set of characters; with
        ' removeEmptyEntries, "a,,b" gives a and b, and without it gives a, an empty string and b.
        Dim splitOptions As StringSplitOptions = If(removeEmptyEntries,
                                                StringSplitOptions.RemoveEmptyEntries,
                                                StringSplitOptions.None)

        SyncLock (_sync)
            ' Each string element is flattened into its parts in list order, and elements that are
            ' not strings are copied through unchanged at their position.
            For Each obj As Object In _list
                ' 检查是否是String类型
                If TypeOf obj Is String Then
                    Dim str As String = CType(obj, String)

                    If str IsNot Nothing Then
                        ' 字符串分割
                        Dim parts As String() = str.Split({separator}, splitOptions)

                        ' 将每个部分添加到结果中（不创建子ListCOM）
                        For Each part As String In parts
                            result.Add(part)
                        Next
                    Else
                        ' 原始字符串为Nothing时，根据removeEmptyEntries决定是否添加Nothing
                        If Not removeEmptyEntries Then
                            result.Add(Nothing)
                        End If
                    End If
                Else
                    ' 非字符串元素保持不变
                    result.Add(obj)
                End If
            Next
        End SyncLock

        Return result
    End Function

#End Region

#Region "文本拼接"

    Public Function JoinText(Optional separator As String = ",",
                         Optional nullAsEmpty As Boolean = True,
                         Optional prefix As String = "",
                         Optional suffix As String = "") As String Implements IListCOM.JoinText

        ' An empty list gives an empty string with no prefix or suffix.
        If _list.Count = 0 Then Return ""

        Dim sb As New StringBuilder()

        SyncLock (_sync)
            For i As Integer = 0 To _list.Count - 1
                If i > 0 Then
                    sb.Append(separator)
                End If

                Dim item As Object = _list(i)
                Dim itemStr As String = ""

                ' nullAsEmpty decides whether a Nothing element contributes nothing or the literal
                ' text "Nothing" between its prefix and suffix.
                If item Is Nothing Then
                    If Not nullAsEmpty Then
                        itemStr = "Nothing"
                    End If
                ElseIf TypeOf item Is String Then
                    itemStr = CType(item, String)

                Else
                    itemStr = item.ToString()
                End If

                ' 处理前缀和后缀
                sb.Append(prefix)
                ' Prefix and suffix wrap each item, not the whole result: ["a", Nothing] with
                ' separator ",", prefix "<" and suffix ">" gives "<a>,<>".
                sb.Append(itemStr)
                sb.Append(suffix)
            Next
        End SyncLock

        Return sb.ToString()
    End Function

#End Region

#Region "List元素级JSON序列化"

    ''' <summary>
    ''' 将当前list中的所有元素合并为String型JSON（2种格式：toArray或toMap）
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks>
    ''' toArray：元素直接作为数组成员
    ''' toMap：每个元素包装为"idx":"元素JSON"的键值对
    ''' </remarks>
    Public Function JoinJsonAll(Optional mode As String = "toArray") As String Implements IListCOM.JoinJsonAll
        ' An empty list returns an empty string rather than an empty JSON array or object.
        If _list.Count = 0 Then Return ""
        Dim jc As New JsonCOM.JsonCOM()
        ' The elements are passed to JsonCOM as an array, together with the caller's mode.
        Return jc.MergeJsonAll(_list.ToArray(), mode)
    End Function
#End Region


#End Region

    ''' <summary>
    ''' 复制当前列表为新的ListCOM
    ''' </summary>
    Private Function Clone_() As ListCOM
        Dim result As New ListCOM()
        ' The new list is filled through AddRange from the first entry of Values, cast to an
        ' Object array, so the copy gets its own ListCOM while the elements themselves are shared.
        Dim items As Object() = CType(Values(0), Object())
        result.AddRange(items, False, False, False, 0, "")
        Return result
    End Function

End Class

End Namespace
