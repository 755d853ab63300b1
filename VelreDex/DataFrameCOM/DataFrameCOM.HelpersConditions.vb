' Helpers for the DataFrameCOM partial class. They export columns to a ListCOM, look up columns
' and row labels through lazily built caches, and copy chosen rows into a new frame. They also
' turn loosely typed header input into string lists, match column names by wildcard, and test cell
' values against conditions for select, replace and filter operations. The _colIndexCache and
' _indexCache dictionaries are filled on first lookup, so InvalidateColumnCache or
' RebuildIndexCache must run after _columns or _index change. Condition checks go through
' NormalizeOp for codes and aliases, then CompareValuesSharedNormalized, which sends each single
' term to CompareSingleValue.
Imports System.Runtime.InteropServices
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM
Imports VelreDex.DataFrameCOM
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace DataFrameCOM
Partial Public Class DataFrameCOM
    Implements IDataFrameCOM
#Region "内部变量"
#End Region


#Region "私有辅助方法"
    ''' <summary>
    ''' 将DataFrame按列导出为ListCOM
    ''' </summary>
    ''' <param name="includeHeader">是否包含列名，默认为true</param>
    ''' <returns>按列存放数据的ListCOM对象</returns>
    Public Function ToListByColCOM(Optional includeHeader As Boolean = True) As Global.VelreDex.ListCOM.ListCOM Implements IDataFrameCOM.ToListByColCOM
        ' 创建结果ListCOM
        Dim resultList As New Global.VelreDex.ListCOM.ListCOM()

        ' 遍历所有列
        For colIdx As Integer = 0 To ColumnCount - 1
            ' 如果只要数据，则指定列的行数=RowCount，如果要包含列名行，则=RowCount+1
            Dim totalRows As Integer = RowCount + If(includeHeader, 1, 0)

            ' 创建新列，集合长度等于所有需要添加的行数
            If totalRows = 0 Then Continue For
            ' When totalRows is 0 (no rows and no header) the column is skipped, so the result can
            ' hold fewer entries than ColumnCount. With 3 rows and a header, each column becomes a
            ' 4-slot array.
            Dim colList(0 To totalRows - 1) As Object
            Dim rowSlot As Integer = 0

            ' 包含第1行，列名行，即在第0行添加列名
            If includeHeader Then
                ' The header takes slot 0, which shifts every data row down one slot, so rowSlot
                ' rather than rowIdx indexes colList.
                colList(rowSlot) = _columns(colIdx)
                rowSlot += 1
            End If

            ' 添加数据行
            For rowIdx As Integer = 0 To RowCount - 1
                ' _data is indexed row first, then column, so this walks down one column.
                colList(rowSlot) = _data(rowIdx, colIdx)
                rowSlot += 1
            Next

            ' 添加新列到结果列表
            resultList.Add(colList)
        Next

        ' 返回结果ListCOM
        Return resultList
    End Function

    ''' <summary>
    ''' 获取列名对应的列索引（延迟初始化，含缓存）。
    ''' </summary>
    ''' <param name="name">列名。</param>
    ''' <returns>列索引（从0开始），找不到返回-1。</returns>
    Private Function GetColumnIndex(name As String) As Integer
        ' 判断缓存是否为空，为空则进行初始化和添加
        If _colIndexCache Is Nothing Then
            ' The cache is built once from the current _columns, keyed by each name's ToString().
            ' It stays in use until InvalidateColumnCache sets it back to Nothing.
            _colIndexCache = New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            For i As Integer = 0 To _columns.Count - 1
                _colIndexCache.Add(_columns(i).ToString(), i, False)
            Next
        End If
        ' 列名不存在，返回-1
        Dim v = _colIndexCache(name)
        ' This relies on the cache's indexer giving Nothing for an absent name, which becomes the
        ' -1 sentinel callers test for.
        If v IsNot Nothing Then
            Return CInt(v)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' 内部按行标查找，返回行号，找不到返回-1。使用缓存避免重复遍历。
    ''' </summary>
    ''' <param name="label">行标。</param>
    ''' <returns>行号，找不到返回-1。</returns>
    Private Function IndexOfInternal(label As String) As Integer
        ' 判断行缓存是否为空，为空则进行初始化和添加
        If _indexCache Is Nothing Then
            ' The row-label cache is built lazily. Later edits to _index need an explicit
            ' RebuildIndexCache, or lookups return stale row numbers.
            RebuildIndexCache()
        End If
        Dim v = _indexCache(label)
        If v IsNot Nothing Then
            Return CInt(v)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' 重建行索引缓存（当 _index 被修改时调用）。
    ''' </summary>
    Private Sub RebuildIndexCache()
        ' 只存储第一个匹配的索引
        _indexCache = New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        ' Duplicate labels keep only their first position. For labels a, b, a, the key "a" maps to
        ' 0, so IndexOfInternal returns the lowest matching row.
        For i As Integer = 0 To _index.Count - 1
            Dim key As String = _index(i).ToString()
            If Not _indexCache.ContainsKey(key) Then
                _indexCache.Add(key, i, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' 使列名缓存失效，在修改 _columns 后调用。
    ''' </summary>
    Private Sub InvalidateColumnCache()
        ' Setting the field to Nothing makes the next GetColumnIndex call rebuild the cache from
        ' _columns.
        _colIndexCache = Nothing
    End Sub


    ''' <summary>
    ''' 根据行号列表创建子DataFrame（保留所有列）。
    ''' </summary>
    ''' <param name="rowIndices">行号列表。</param>
    ''' <returns>新的DataFrame。</returns>
    Private Function SubSetByRows(rowIndices As List(Of Integer)) As DataFrameCOM
        ' An empty selection returns a frame from the parameterless constructor, not one that
        ' carries this frame's columns.
        If rowIndices.Count = 0 Then Return New DataFrameCOM()
        ' Every entry in rowIndices must be a valid row of _data, or the copy below throws.
        ' Repeated entries are allowed and copy that row again.
        Dim newData(rowIndices.Count - 1, ColumnCount - 1) As Object
        Dim newIndex As New Global.VelreDex.ListCOM.ListCOM()
        Dim newOriginIndex As New List(Of Integer)()
        For newRow As Integer = 0 To rowIndices.Count - 1
            Dim origRow As Integer = rowIndices(newRow)
            newIndex.Add(_index(origRow))
            ' The new frame records each row's origin. If _originIndex has no entry for origRow,
            ' the current row number is used instead. For example, origRow 5 with only 3 origin
            ' entries records 5.
            newOriginIndex.Add(If(origRow < _originIndex.Count, _originIndex(origRow), origRow))
            For col As Integer = 0 To ColumnCount - 1
                newData(newRow, col) = _data(origRow, col)
            Next
        Next
        ' Cell objects are assigned into newData as-is, so reference-type values are shared
        ' between the two frames.
        Return New DataFrameCOM(newData, _columns.Clone(), newIndex, newOriginIndex)
    End Function
#End Region

#Region "数据提取、转换方法"
    ''' <summary>
    ''' 将表头格式的各种类型数据直接转换为ListCOM的字符串列表。
    ''' 支持多种表头数据形式：
    ''' - 转换ListCOM为字符串列表
    ''' - 转换一维数组为字符串列表
    ''' - 转换二维数组为字符串列表（按行依次展开）
    ''' - 转换以【,】或以【|】分隔的字符串为多个列名，否则为包含单个元素的列表
    ''' - 转换JSON数组字符串为列表
    ''' - 转换其他可迭代类型为字符串列表
    ''' - 转换标量值为包含单个元素的列表
    ''' </summary>
    ''' <param name="data">要转换的数据</param>
    ''' <returns>转换后的ListCOM对象</returns>
    Public Function ConvertToListCOM(data As Object) As Global.VelreDex.ListCOM.ListCOM Implements IDataFrameCOM.ConvertToListCOM
        ' Nothing gives an empty list. The type checks run in a set order: ListCOM, Array, String,
        ' other IEnumerable, then scalar.
        Dim resultList As New Global.VelreDex.ListCOM.ListCOM()
        If data Is Nothing Then Return resultList
        If TypeOf data Is Global.VelreDex.ListCOM.ListCOM Then
            Dim inputList As Global.VelreDex.ListCOM.ListCOM = CType(data, Global.VelreDex.ListCOM.ListCOM)
            For i As Integer = 0 To inputList.Count - 1
                Dim item = inputList(i)
                ' Nothing items become "" so every entry in the list is a string.
                resultList.Add(If(item Is Nothing, "", item.ToString()))
            Next
            Return resultList
        End If
        If TypeOf data Is Array Then
            Dim inputArray As Array = CType(data, Array)
            ' Arrays with a rank above 2 match neither branch and produce an empty list.
            If inputArray.Rank = 1 Then
                For Each item In inputArray
                    resultList.Add(If(item Is Nothing, "", item.ToString()))
                Next
            ElseIf inputArray.Rank = 2 Then
                ' The actual bounds are used, so 1-based arrays work too. A 2x2 array {a,b;c,d} is
                ' flattened row by row to a, b, c, d.
                For i As Integer = inputArray.GetLowerBound(0) To inputArray.GetUpperBound(0)
                    For j As Integer = inputArray.GetLowerBound(1) To inputArray.GetUpperBound(1)
                        Dim item = inputArray.GetValue(i, j)
                        resultList.Add(If(item Is Nothing, "", item.ToString()))
                    Next
                Next
            End If
            Return resultList
        End If
        If TypeOf data Is String Then
            Dim strData As String = CStr(data)
            If String.IsNullOrEmpty(strData) Then Return resultList
            ' JSON parsing is tried only for bracketed text. If parsing fails, the empty Catch
            ' lets the string fall through to separator splitting. For ["a","b"], each string
            ' token's ToString() gives a and b.
            If strData.StartsWith("[") AndAlso strData.EndsWith("]") Then
                Try
                    Dim jsonArray As JArray = JArray.Parse(strData)
                    For Each item In jsonArray
                        resultList.Add(If(item Is Nothing, "", item.ToString()))
                    Next
                    Return resultList
                Catch
                End Try
            End If
            ' The pipe takes priority over the comma, so "a,b|c" yields "a,b" and "c". Empty parts
            ' are kept after trimming: "a||b" yields "a", "", "b".
            If strData.Contains("|") Then
                Dim parts As String() = strData.Split("|"c)
                For Each part In parts
                    resultList.Add(part.Trim())
                Next
                Return resultList
            End If
            If strData.Contains(",") Then
                Dim parts As String() = strData.Split(","c)
                For Each part In parts
                    resultList.Add(part.Trim())
                Next
                Return resultList
            End If
            ' Text with no separator becomes a single column name, untrimmed.
            resultList.Add(strData)
            Return resultList
        End If
        ' This check has to come after the String branch, because a String is also IEnumerable and
        ' would otherwise split into single characters.
        If TypeOf data Is IEnumerable Then
            Dim enumerable As IEnumerable = CType(data, IEnumerable)
            For Each item In enumerable
                resultList.Add(If(item Is Nothing, "", item.ToString()))
            Next
            Return resultList
        End If

        ' Anything else, for example a number, becomes a one-element list of its ToString().
        resultList.Add(data.ToString())
        Return resultList
    End Function

    ''' <summary>
    ''' 解析列名输入（ConvertToListCOM方法别名）
    ''' </summary>
    ''' <param name="data">要转换的数据</param>
    ''' <returns>转换后的ListCOM对象</returns>
    Private Function ParseColumnNames(data As Object) As Global.VelreDex.ListCOM.ListCOM
        Return ConvertToListCOM(data)
    End Function

    ''' <summary>
    ''' 通配符列名转正则表达式
    ''' </summary>
    ''' <param name="pattern">通配符模式（* 和 ?）</param>
    ''' <returns>匹配的列名列表</returns>
    Private Function MatchColumnsByPattern(pattern As String) As Global.VelreDex.ListCOM.ListCOM
        Dim result As New Global.VelreDex.ListCOM.ListCOM()
        ' Only * and ? are translated. Other characters are matched literally. The match
        ' is anchored and ignores case, so "col*" matches "Column1" but not "MyColumn".
        Dim regexPattern As String = "^" & Text.RegularExpressions.Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") & "$"
        Dim regex As New Text.RegularExpressions.Regex(regexPattern, Text.RegularExpressions.RegexOptions.IgnoreCase)
        For i As Integer = 0 To _columns.Count - 1
            Dim columnName As String = _columns(i).ToString()
            If regex.IsMatch(columnName) Then
                ' Matches are added in column order, and the names are stored as strings.
                result.Add(columnName)
            End If
        Next
        Return result
    End Function
#End Region

#Region "数据条件匹配（供Select/Replace /Filter等查找/替换操作共用）"
    ''' <summary>
    ''' 按比较操作符判断单元格值是否匹配（实例方法，委托给静态 CompareValuesShared）。
    ''' </summary>
    ''' <param name="cellValue">单元格实际值。</param>
    ''' <param name="op">比较操作符。</param>
    ''' <param name="compareValue">比较值或起始值。</param>
    ''' <returns>是否匹配。</returns>
    Private Function CompareValues(cellValue As Object, op As String, compareValue As Object) As Boolean
        Return CompareValuesShared(cellValue, op, compareValue)
    End Function

    ''' <summary>
    ''' 将操作符（字符串或 Excel 枚举数值字符串）标准化为内部小写字符串。
    ''' </summary>
    ''' <param name="op">操作符，可能是字符串名称或数字字符串（如 Excel 传入的 "2"）。</param>
    ''' <returns>标准化后的操作符字符串。</returns>
    Public Shared Function NormalizeOp(op As String) As String
        ' A missing operator defaults to exact equality.
        If String.IsNullOrEmpty(op) Then Return "="
        Dim s As String = op.Trim()
        Dim intVal As Integer
        ' Numeric codes map through a fixed table, so "2" gives "contains" and "19" gives "!=".
        ' Any number not in the table falls back to "=" instead of passing through.
        If Integer.TryParse(s, intVal) Then
            Select Case intVal
                Case 1 : Return "="
                Case 2 : Return "contains"
                Case 3 : Return "regex"
                Case 4 : Return "len>"
                Case 5 : Return "len<"
                Case 6 : Return ">"
                Case 7 : Return "<"
                Case 8 : Return "startswith"
                Case 9 : Return "endswith"
                Case 10 : Return "date>"
                Case 11 : Return "date<"
                Case 12 : Return "expr"
                Case 13 : Return "max"
                Case 14 : Return "min"
                Case 15 : Return "like"
                Case 19 : Return "!="
                Case 29 : Return "notcontains"
                Case 39 : Return "notregex"
                Case 89 : Return "notstartswith"
                Case 99 : Return "notendswith"
                Case 129 : Return "notexpr"
                Case Else : Return "="
            End Select
        End If
        Select Case s
            Case "精确", "exact", "精确匹配" : Return "="
            Case "精确匹配_取反", "精确取反" : Return "!="
            Case "模糊匹配", "模糊" : Return "contains"
            Case "模糊匹配_取反", "模糊取反" : Return "notcontains"
            Case "正则匹配", "正则" : Return "regex"
            Case "正则匹配_取反", "正则取反" : Return "notregex"
            Case "大于字符数" : Return "len>"
            Case "小于字符数" : Return "len<"
            Case "大于text" : Return ">"
            Case "小于text" : Return "<"
            Case "首匹配text", "sw" : Return "startswith"
            Case "首匹配text_取反", "nsw" : Return "notstartswith"
            Case "尾匹配text", "ew" : Return "endswith"
            Case "尾匹配text_取反", "new" : Return "notendswith"
            Case "大于text日期比较" : Return "date>"
            Case "小于text日期比较" : Return "date<"
            Case "函数表达式", "表达式", "函数" : Return "expr"
            Case "函数表达式_取反", "表达式取反", "函数取反" : Return "notexpr"
            Case "最大text项" : Return "max"
            Case "最小text项" : Return "min"
            Case "like表达式" : Return "like"
            ' Unrecognized names are returned trimmed but in their original case.
            ' CompareValuesSharedNormalized lowercases them later, so aliases like "nct" or "in"
            ' still work there.
            Case Else : Return s
        End Select
    End Function

    ''' <summary>
    ''' 按比较操作符判断单元格值是否匹配（共享静态方法，供其他类直接调用）。
    ''' </summary>
    ''' <param name="cellValue">单元格实际值。</param>
    ''' <param name="op">比较操作符。</param>
    ''' <param name="compareValue">比较值或起始值。</param>
    ''' <returns>是否匹配。</returns>
    Public Shared Function CompareValuesShared(cellValue As Object, op As String, compareValue As Object) As Boolean
        Return CompareValuesShared(cellValue, op, compareValue, True)
    End Function

    ''' <summary>
    ''' 从条件项的值中解析开头的 \! 转义和 ! 取反前缀。
    ''' 用户输入 \! 表示字面感叹号（已转义），! 表示取反。
    ''' </summary>
    ''' <param name="term">条件项原始值。</param>
    ''' <param name="isNegated">出参，指示是否检测到取反前缀。</param>
    ''' <returns>去掉转义/取反前缀后的实际值。</returns>
    Public Shared Function ParseNegationPrefix(term As String, ByRef isNegated As Boolean) As String
        ' The out flag is reset on every call, so callers can reuse one variable across terms.
        isNegated = False
        If String.IsNullOrEmpty(term) Then Return term
        ' The escape is checked before the negation. "\!x" becomes the literal "!x" and is not
        ' negated, while "!x" becomes "x" with isNegated set.
        If term.StartsWith("\!") Then
            Return "!" + term.Substring(2)
        ElseIf term.StartsWith("!") Then
            isNegated = True
            Return term.Substring(1)
        Else
            Return term
        End If
    End Function

    ''' <summary>
    ''' 判断条件值是否为“空”，用于文本操作符取反时决定是否空匹配保留行。
    ''' </summary>
    ''' <param name="value">条件值。</param>
    ''' <returns>是否为空条件值。</returns>
    Public Shared Function IsEmptyConditionValue(value As Object) As Boolean
        If value Is Nothing Then Return True
        If TypeOf value Is DBNull Then Return True
        ' Missing.Value is what COM passes for an omitted optional argument, so it counts as an
        ' empty condition.
        If value Is System.Reflection.Missing.Value Then Return True
        ' Only null or zero-length strings count as empty. A whitespace-only string does not.
        If TypeOf value Is String Then Return String.IsNullOrEmpty(CStr(value))
        If TypeOf value Is Array Then Return CType(value, Array).Length = 0
        Return False
    End Function

    ''' <summary>
    ''' 共享核心比较逻辑。
    ''' </summary>
    ''' <param name="cellValue">单元格实际值。</param>
    ''' <param name="op">比较操作符。</param>
    ''' <param name="compareValue">比较值或起始值。</param>
    ''' <param name="ignoreCase">是否忽略大小写。</param>
    ''' <returns>是否匹配。</returns>
    Public Shared Function CompareValuesSharedNormalized(cellValue As Object, op As String, compareValue As Object, ignoreCase As Boolean) As Boolean
        ' The comparison is ordinal and ignores culture. Case-insensitivity comes only from
        ' ignoreCase.
        Dim strComp As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)

        ' A null or DBNull cell fails every positive test and passes every negated one. The Else
        ' branch compares the untrimmed op, so only an exact "=" with a null or empty compare
        ' value matches.
        If cellValue Is Nothing OrElse IsDBNull(cellValue) Then
            Select Case op.Trim().ToLower()
                Case "isempty" : Return True
                Case "isnotempty" : Return False
                Case "!=", "<>", "notcontains", "nct", "notstartswith", "nsw", "notendswith", "new", "notregex", "nreg", "nre"
                    Return True
                Case "notexpr"
                    Return True
                Case Else
                    Return op = "=" AndAlso (compareValue Is Nothing OrElse compareValue.ToString() = "")
            End Select
        End If

        Dim cellText As String = CellToTextShared(cellValue)
        Dim normalizedOp As String = op.Trim().ToLower()

        ' Expressions are handled before comma splitting, so commas inside an expression are never
        ' treated as value separators.
        If String.Equals(normalizedOp, "expr") Then
            Return EvaluateExprShared(cellValue, compareValue)
        End If
        If String.Equals(normalizedOp, "notexpr") Then
            Return Not EvaluateExprShared(cellValue, compareValue)
        End If
        If String.Equals(normalizedOp, "isempty") Then
            Return String.IsNullOrEmpty(cellText)
        End If
        If String.Equals(normalizedOp, "isnotempty") Then
            Return Not String.IsNullOrEmpty(cellText)
        End If

        ' Both the ASCII comma and the full-width comma separate values.
        Dim multiValueSeparators As Char() = {","c, "，"c}
        ' Multi-value handling applies only when compareValue is a String containing a separator.
        ' Ops outside both sets below, such as ">" or "len>", skip to the single-value path with
        ' the whole string.
        If TypeOf compareValue Is String AndAlso
           (CStr(compareValue).IndexOf(","c) >= 0 OrElse CStr(compareValue).IndexOf("，"c) >= 0) Then
            Dim compareStr As String = CStr(compareValue)
            Dim algorithmOps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "=", "==", "like", "*", "contains", "ct", "startswith", "sw", "endswith", "ew", "regex", "re"
            }
            Dim negOpMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"!=", "="}, {"<>", "="},
                {"notcontains", "contains"}, {"nct", "contains"},
                {"notstartswith", "startswith"}, {"nsw", "startswith"},
                {"notendswith", "endswith"}, {"new", "endswith"},
                {"notregex", "regex"}, {"nre", "regex"}, {"nreg", "regex"}
            }
            ' Positive ops are ORed across terms, and each term may carry its own ! prefix. For
            ' contains with "ab,!cd", a cell "xyz" matches through !cd, while "xcd" fails both
            ' terms.
            If algorithmOps.Contains(normalizedOp) Then
                Dim orSegs As String() = compareStr.Split(multiValueSeparators, StringSplitOptions.RemoveEmptyEntries)
                ' A value made only of separators, such as ",", leaves no terms and matches every
                ' cell.
                If orSegs.Length = 0 Then Return True
                For Each segment As String In orSegs
                    Dim term As String = segment.Trim()
                    Dim termIsNegated As Boolean = False
                    term = ParseNegationPrefix(term, termIsNegated)
                    Dim termMatched As Boolean = CompareSingleValue(cellText, normalizedOp, term, cellValue, term, strComp, ignoreCase)
                    If termIsNegated Then termMatched = Not termMatched
                    If termMatched Then Return True
                Next
                Return False
            ElseIf negOpMap.ContainsKey(normalizedOp) Then
                Dim baseOp As String = negOpMap(normalizedOp)
                Dim andSegs As String() = compareStr.Split(multiValueSeparators, StringSplitOptions.RemoveEmptyEntries)
                For Each segment As String In andSegs
                    Dim term As String = segment.Trim()
                    If term.StartsWith("\!") Then
                        term = "!" + term.Substring(2)
                    End If
                    If CompareSingleValue(cellText, baseOp, term, cellValue, term, strComp, ignoreCase) Then
                        Return False
                    End If
                Next
                ' Reached when no term matched, including when every segment was empty.
                Return True
            End If
        End If

        ' The inner space survives normalization, so "not in" is accepted alongside "notin".
        ' Membership is tested on the cell's text form.
        If normalizedOp = "in" OrElse normalizedOp = "notin" OrElse normalizedOp = "not in" Then
            Dim valueSet As HashSet(Of String) = ParseValueSet(compareValue)
            Dim isInSet As Boolean = valueSet.Contains(cellText)
            Return If(normalizedOp = "in", isInSet, Not isInSet)
        End If

        Dim compareStrSingle As String = If(compareValue Is Nothing, "", compareValue.ToString())
        Dim termNegatedSingle As Boolean = False
        ' A leading ! negates only for these positive ops. For any other op, "!x" is compared
        ' literally. The \! escape is unescaped for every op.
        Dim singleAlgorithmOps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "=", "==", "like", "*", "contains", "ct", "startswith", "sw", "endswith", "ew", "regex", "re"
        }
        If singleAlgorithmOps.Contains(normalizedOp) AndAlso compareStrSingle.StartsWith("!") AndAlso Not compareStrSingle.StartsWith("\!") Then
            termNegatedSingle = True
            compareStrSingle = compareStrSingle.Substring(1)
        ElseIf compareStrSingle.StartsWith("\!") Then
            compareStrSingle = "!" + compareStrSingle.Substring(2)
        End If

        ' The same prepared string is passed as both the text and the raw compare value, so a
        ' non-string compareValue reaches CompareSingleValue only as its ToString().
        Dim singleMatched As Boolean = CompareSingleValue(cellText, normalizedOp, compareStrSingle, cellValue, compareStrSingle, strComp, ignoreCase)
        If termNegatedSingle Then singleMatched = Not singleMatched
        Return singleMatched
    End Function
#End Region

End Class
End Namespace
