' Adds text editing, arithmetic, search and filtering operations to ListCOM. The Text* methods and
' Calc rewrite elements of _list in place and return Me so calls can be chained, and
' FilterNotEmpty removes elements in place the same way. The Find* methods scan _list under the
' _sync lock and return the first hit. FilterByText, FilterNotByText and FilterByPattern build a
' new ListCOM from a condition tree of OR groups of AND terms, parsed by ParseCriteria or compiled
' into Regex objects, while FilterByMask pairs a source list with an equal-length Boolean mask.
' The column filters send a 2-D array or a list of rows through the shared FilterAdvanced, which
' pairs each filter list with a column index; IsScalarValue returns False for Nothing and for
' collection or enumerable objects, testing strings and value types first so they count as
' scalars.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace ListCOM
Partial Public Class ListCOM

    ''' <summary>
    ''' 判断一个对象是否为"标量"(或自 ListCOM/Array/Dictionary 等以外的非集合对象)
    ''' null 视为非标量
    ''' </summary>
    Public Function IsScalarValue(ByVal obj As Object) As Boolean Implements IListCOM.IsScalarValue

        ' null/Nothing 被认为是非标量
        If obj Is Nothing Then Return False

        ' 检查是否为字符串(字符串实现了IEnumerable，需要排除)
        If TypeOf obj Is String Then Return True

        ' 检查是否为值类型(如Integer, Double等基元类型)
        ' DBNull在某些情况下可以自动转换为默认值，视为标量

        If TypeOf obj Is ValueType Then Return Not TypeOf obj Is DBNull

        ' 检查是否为非值类型集合(如Array, List, Collection等)
        ' 这些类型实现了ICollection或IDictionary接口
        If TypeOf obj Is Collections.ICollection OrElse TypeOf obj Is Collections.IDictionary Then Return False

        ' 检查是否实现IEnumerable接口(未涵盖但实现了该接口的类型)
        If TypeOf obj Is Collections.IEnumerable Then Return False

        ' 对象类型但非集合，视为标量(如自定义类、结构体等)
        Return True

    End Function

    ''' <summary>
    ''' Every non-null element is replaced by its string form with the prefix in front, so numbers
    ''' become strings: 5 with prefix "No." becomes "No.5". Nothing elements stay Nothing.
    ''' ValidateAllScalar runs before the loop, so whatever it checks is checked before the first
    ''' element is rewritten.
    ''' </summary>
    Public Function TextPadLeft(prefix As String) As ListCOM Implements IListCOM.TextPadLeft
        ' An empty or Nothing prefix returns before ValidateAllScalar is called, so nothing is
        ' validated or changed.
        If String.IsNullOrEmpty(prefix) Then Return Me
        ValidateAllScalar()
        Dim cnt As Integer = _list.Count - 1
        For i As Integer = 0 To cnt
            If _list(i) Is Nothing Then Continue For
            ' Convert.ToString formats numbers with the current culture, so a Double can come out
            ' with a comma as its decimal separator.
            _list(i) = prefix & Convert.ToString(_list(i))
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Mirror of TextPadLeft that appends the suffix instead: "ab" with "_x" becomes "ab_x".
    ''' Non-null elements are converted to strings and Nothing is skipped.
    ''' </summary>
    Public Function TextPadRight(suffix As String) As ListCOM Implements IListCOM.TextPadRight
        If String.IsNullOrEmpty(suffix) Then Return Me
        ValidateAllScalar()
        Dim cnt As Integer = _list.Count - 1
        For i As Integer = 0 To cnt
            If _list(i) Is Nothing Then Continue For
            _list(i) = Convert.ToString(_list(i)) & suffix
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Removes the target from the start at most once: "xxabc" with "x" gives "xabc". Elements that
    ''' do not start with the target keep their original value and type, while matched ones become
    ''' strings, so 123 with "1" becomes the string "23".
    ''' </summary>
    Public Function TextRemoveLeft(target As String, Optional ignoreCase As Boolean = False) As ListCOM Implements IListCOM.TextRemoveLeft
        If String.IsNullOrEmpty(target) Then Return Me
        ValidateAllScalar()
        ' Ordinal comparison ignores culture rules; with ignoreCase only the letter case is
        ' folded, so "ABc" starts with "ab".
        Dim comp As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim tLen As Integer = target.Length
        Dim cnt As Integer = _list.Count - 1
        For i As Integer = 0 To cnt
            If _list(i) Is Nothing Then Continue For
            Dim s As String = Convert.ToString(_list(i))
            If s.Length >= tLen AndAlso s.StartsWith(target, comp) Then
                _list(i) = s.Substring(tLen)
            End If
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Removes the target from the end at most once, with the same rules as TextRemoveLeft for
    ''' Nothing and unmatched elements.
    ''' </summary>
    Public Function TextRemoveRight(target As String, Optional ignoreCase As Boolean = False) As ListCOM Implements IListCOM.TextRemoveRight
        If String.IsNullOrEmpty(target) Then Return Me
        ValidateAllScalar()
        Dim comp As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim tLen As Integer = target.Length
        Dim cnt As Integer = _list.Count - 1
        For i As Integer = 0 To cnt
            If _list(i) Is Nothing Then Continue For
            Dim s As String = Convert.ToString(_list(i))
            If s.Length >= tLen AndAlso s.EndsWith(target, comp) Then
                ' Cuts the last tLen characters: "report.txt" with ".TXT" and ignoreCase gives
                ' "report".
                _list(i) = s.Substring(0, s.Length - tLen)
            End If
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Strips one leading and then one trailing occurrence of the target: "aba" with "a" gives "b".
    ''' Unlike TextRemoveLeft and TextRemoveRight, every non-null element is written back as a
    ''' string even when nothing was removed.
    ''' </summary>
    Public Function TextRemoveTrim(target As String, Optional ignoreCase As Boolean = False) As ListCOM Implements IListCOM.TextRemoveTrim
        If String.IsNullOrEmpty(target) Then Return Me
        ValidateAllScalar()
        Dim comp As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim tLen As Integer = target.Length
        Dim cnt As Integer = _list.Count - 1
        For i As Integer = 0 To cnt
            If _list(i) Is Nothing Then Continue For
            Dim s As String = Convert.ToString(_list(i))
            Dim hadPrefix As Boolean = s.Length >= tLen AndAlso s.StartsWith(target, comp)
            If hadPrefix Then s = s.Substring(tLen)
            ' The suffix test runs on the already shortened string, so a value that is just the
            ' target is removed once: "a" with "a" becomes "" and the suffix test then fails on
            ' length.
            If s.Length >= tLen AndAlso s.EndsWith(target, comp) Then
                s = s.Substring(0, s.Length - tLen)
            End If
            _list(i) = s
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Removes count characters from the start, or from the end when fromStart is False: "abcdef"
    ''' with 3 gives "def" or "abc". A count at or beyond the length yields "". Zero or negative
    ''' counts return before validation.
    ''' </summary>
    Public Function TextTrimLength(count As Integer, Optional fromStart As Boolean = True) As ListCOM Implements IListCOM.TextTrimLength
        If count <= 0 Then Return Me
        ValidateAllScalar()
        Dim cnt As Integer = _list.Count - 1
        For i As Integer = 0 To cnt
            If _list(i) Is Nothing Then Continue For
            Dim s As String = Convert.ToString(_list(i))
            Dim sLen As Integer = s.Length
            ' Empty strings are left as they are; any other non-null element is converted to a
            ' string before trimming.
            If sLen = 0 Then Continue For
            ' take is capped at the string length so Substring never gets an index past the end.
            Dim take As Integer = If(count > sLen, sLen, count)
            If fromStart Then
                _list(i) = If(take = sLen, "", s.Substring(take))
            Else
                _list(i) = If(take = sLen, "", s.Substring(0, sLen - take))
            End If
        Next
        Return Me
    End Function

    ''' <summary>
    ''' 原地数学运算
    ''' </summary>
    ''' <param name="op">运算符，支持两种写法：Int(运算类型标志) ,string(+-*/%)</param>
    ''' <param name="operand">参与运算的数值，字符串操作符时去除开头的char，再解析数字，支持科学计数法</param>
    ''' <returns>本列并返回</returns>
    Public Function Calc(op As Object, Optional operand As Double = 0, Optional decimals As Integer = -1) As ListCOM Implements IListCOM.Calc
        ' An empty list returns before op is looked at, so an unusable op is not noticed then.
        If Me._list.Count = 0 Then Return Me

        ' op is reduced to one operator character; a string op may also carry the operand after
        ' that character.
        Dim rawOp As Char
        If TypeOf op Is String Then
            Dim ops As String = CStr(op).Trim() ' 统一为字符串处理
            If ops.Length = 0 Then Return Me ' 空字符串/仅空格，直接返回
            ' 单字符是操作符，不需要操作数，2个以上长度才解析操作数
            If ops.Length > 1 AndAlso "+-*/%".IndexOf(ops(0)) >= 0 Then
                Dim tmpNum As Double
                ' Double.TryParse uses the current culture and accepts exponent notation: "*2.5"
                ' gives '*' with 2.5 and "/1e3" gives '/' with 1000, replacing the operand
                ' argument. "+abc" keeps '+' with the passed operand.
                If Double.TryParse(ops.Substring(1), tmpNum) Then
                    rawOp = ops(0) ' 拆出第一位作为操作符
                    operand = tmpNum ' 覆盖传入的operand，以Char+Num格式优先
                Else
                    rawOp = ops(0)  'operand保留传入值
                End If
            Else
                ' A lone character such as "-" uses the passed operand; a string whose first
                ' character is not an operator, such as "x5", keeps 'x' and is turned away by the
                ' operator check below.
                rawOp = ops(0) ' 取第一个字符作为操作符
            End If

        ElseIf TypeOf op Is Int16 OrElse TypeOf op Is Int32 OrElse TypeOf op Is Int64 Then
            ' Codes 0 to 4 stand for + - * / %; any other number returns the list unchanged.
            Select Case CInt(op)
                Case 0 : rawOp = "+"c
                Case 1 : rawOp = "-"c
                Case 2 : rawOp = "*"c
                Case 3 : rawOp = "/"c
                Case 4 : rawOp = "%"c
                Case Else
                    Return Me
            End Select
        Else
            ' Any other op type, including Char, Double or Nothing, leaves the list unchanged.
            Return Me
        End If

        ' 操作符校验
        If "+-*/%".IndexOf(rawOp) < 0 Then Return Me

        ' Each non-null element is converted to Double, computed and written back; an element that
        ' cannot be read as a number is skipped and left as it was.
        Dim count As Integer = Me._list.Count - 1
        For i As Integer = 0 To count
            Dim lvalue As Object = Me._list(i)
            If lvalue Is Nothing Then Continue For

            Dim a As Double
            ' Double, Single, Decimal, Integer, Long and Short are read directly; every other type
            ' goes through its string form, so Byte 5 reads as 5 while True fails to parse and is
            ' skipped.
            If TypeOf lvalue Is Double Then
                a = CType(lvalue, Double)
            ElseIf TypeOf lvalue Is Single Then
                a = CType(lvalue, Single)
            ElseIf TypeOf lvalue Is Decimal Then
                a = CType(lvalue, Decimal)
            ElseIf TypeOf lvalue Is Integer OrElse TypeOf lvalue Is Long OrElse TypeOf lvalue Is Short Then
                a = Convert.ToDouble(lvalue)
            Else
                If Not Double.TryParse(Convert.ToString(lvalue), a) Then
                    Continue For
                End If
            End If

            Dim result As Double
            Select Case rawOp
                Case "+"c : result = a + operand
                Case "-"c : result = a - operand
                Case "*"c : result = a * operand
                Case "/"c
                    ' Division by zero skips the element, leaving it unchanged instead of storing
                    ' Infinity or NaN.
                    If operand = 0 Then Continue For
                    result = a / operand
                Case "%"c
                    ' Mod by zero is skipped the same way. VB Mod on Double keeps the sign of the
                    ' dividend: -7 Mod 3 gives -1 and 7.5 Mod 2 gives 1.5.
                    If operand = 0 Then Continue For
                    result = a Mod operand
            End Select

            ' A negative decimals value, the default, means no rounding. Midpoints round away from
            ' zero, so 7 / 2 with decimals 0 gives 4 rather than 3.5.
            If decimals >= 0 Then
                result = Math.Round(result, decimals, MidpointRounding.AwayFromZero)
            End If

            ' 结果按原值的类型进行转换
            If (TypeOf lvalue Is Integer OrElse TypeOf lvalue Is Short) _
                   AndAlso result = Math.Truncate(result) AndAlso Math.Abs(result) <= Integer.MaxValue Then
                ' Integer and Short originals are stored as Integer only when the result is whole
                ' and fits: 7 * 2 gives Integer 14, while 7 / 2 gives Double 3.5. A Short result
                ' also becomes Integer.
                Me._list(i) = CInt(result)
            ElseIf TypeOf lvalue Is Long _
                   AndAlso result = Math.Truncate(result) AndAlso Math.Abs(result) <= Long.MaxValue Then
                ' Long originals stay Long under the same whole-number test.
                Me._list(i) = CLng(result)
            Else
                ' All other results are stored as Double, including Decimal, Single and parsed
                ' strings: "12" + 1 becomes Double 13.
                Me._list(i) = result
            End If
        Next

        Return Me
    End Function

    ''' <summary>
    ''' 按文本内容查找第一个匹配项
    ''' </summary>
    Public Function FindByText(ByVal searchText As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal exactMatch As Boolean = False) As Object Implements IListCOM.FindByText
        ' Only String elements are compared; numbers and other types are never matched. The
        ' default is a case-insensitive substring test, and exactMatch switches to whole-string
        ' equality. The element itself is returned.
        If String.IsNullOrEmpty(searchText) Then Return Nothing

        Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)

        ' Leaving through Return inside SyncLock still releases the lock.
        SyncLock _sync
            For Each item As Object In _list
                If TypeOf item Is String Then
                    Dim textItem As String = DirectCast(item, String)
                    Dim match As Boolean = If(exactMatch, String.Equals(textItem, searchText, comparison), textItem.IndexOf(searchText, comparison) >= 0)
                    If match Then Return item
                End If
            Next
        End SyncLock

        Return Nothing
    End Function

    ''' <summary>
    ''' 按文本内容查找第一个匹配项的索引
    ''' </summary>
    Public Function FindIndexByText(ByVal searchText As String, Optional ByVal ignoreCase As Boolean = True, Optional ByVal exactMatch As Boolean = False) As Integer Implements IListCOM.FindIndexByText
        ' Same matching rules as FindByText, but returns the position in _list counted from 0, or
        ' -1 when nothing matches or searchText is empty.
        If String.IsNullOrEmpty(searchText) Then Return -1

        Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)

        SyncLock _sync
            For i As Integer = 0 To _list.Count - 1
                Dim item As Object = _list(i)
                If TypeOf item Is String Then
                    Dim textItem As String = DirectCast(item, String)
                    Dim match As Boolean = If(exactMatch, String.Equals(textItem, searchText, comparison), textItem.IndexOf(searchText, comparison) >= 0)
                    If match Then Return i
                End If
            Next
        End SyncLock

        Return -1
    End Function

    ''' <summary>
    ''' 按正则表达式查找第一个匹配项
    ''' </summary>
    Public Function FindByPattern(ByVal pattern As String, Optional ByVal options As Object = Nothing) As Object Implements IListCOM.FindByPattern
        ' options arrives as Object and is cast to RegexOptions, so a plain number works, such as
        ' 1 for IgnoreCase. The Regex constructor throws ArgumentException for an invalid pattern,
        ' and nothing here catches it, unlike FilterByPattern.
        If String.IsNullOrEmpty(pattern) Then Return Nothing

        ' 处理正则选项，通过Object类型传递，避免COM零长枚举限制
        Dim regexOpts As RegexOptions = If(options Is Nothing, RegexOptions.None, CType(options, RegexOptions))
        Dim rx As New Regex(pattern, regexOpts)

        SyncLock _sync
            For Each item As Object In _list
                ' 将所有类型转换为字符串进行匹配
                Dim textItem As String = If(TypeOf item Is String, DirectCast(item, String), If(item Is Nothing, "", item.ToString()))
                If rx.IsMatch(textItem) Then Return item
            Next
        End SyncLock

        Return Nothing
    End Function

    ''' <summary>
    ''' 按多条件筛选（词点匹配，支持逻辑运算）
    ''' </summary>
    ''' <param name="searchCriteria">筛选条件，支持AND/OR逻辑</param>
    ''' <param name="ignoreCase">忽略大小写，默认True</param>
    ''' <param name="andDelimiter">与条件分隔符，默认分号，用于同时满足多个条件</param>
    ''' <param name="orDelimiter">或条件分隔符，默认逗号，满足任一条件组即匹配</param>
    ''' <returns>返回新的ListCOM实例，保留原数据，支持链式调用</returns>
    ''' <example>
    ''' ' AND示例：'苹果;水果' 筛选同时包含这两个词的条目
    ''' ' OR示例：'苹果,香蕉' 筛选包含苹果或香蕉的条目
    ''' ' 混合示例：'苹果;水果,香蕉' 筛选 (C包含苹果C并且包含水果) 或者(C包含香蕉) 的条目
    ''' Dim resFilter&#61; f.FilterByText("苹果;水果,香蕉")
    ''' </example>
    Public Function FilterByText(searchCriteria As String, Optional ignoreCase As Boolean = True, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",") As ListCOM Implements IListCOM.FilterByText
        ' The result is always a new ListCOM holding the same element objects; _list is not
        ' changed. Empty criteria give an empty result.
        Dim resultList As New ListCOM()
        If String.IsNullOrEmpty(searchCriteria) Then Return resultList

        Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)

        ' 解析筛选条件为二维List(完全避免List.Exists/Contains等语法糖)
        Dim conditionTree As List(Of List(Of String)) = ParseCriteria(searchCriteria, andDelimiter, orDelimiter)
        ' Criteria made only of delimiters or spaces, such as ";,", parse to no groups and give an
        ' empty result.
        If conditionTree.Count = 0 Then Return resultList

        SyncLock _sync
            For Each item As Object In Me._list
                ' 跳过非字符串条目，非字符串类型无法做文本匹配
                If Not TypeOf item Is String Then Continue For
                Dim textItem As String = DirectCast(item, String)

                ' 跳过空字符串的字符串条目（无文本可匹配）
                If String.IsNullOrEmpty(textItem) Then Continue For

                ' 符合任一条件组即匹配
                If MatchesConditionTree(textItem, conditionTree, comparison) Then
                    resultList.Add(item)
                End If
            Next
        End SyncLock

        Return resultList
    End Function

    ''' <summary>
    ''' 排除模式筛选，保留不匹配的条目
    ''' </summary>
    ''' <param name="searchCriteria">筛选条件，支持AND/OR逻辑</param>
    ''' <param name="ignoreCase">忽略大小写，默认True</param>
    ''' <param name="andDelimiter">与条件分隔符，默认分号，用于同时排除多个条件</param>
    ''' <param name="orDelimiter">或条件分隔符，默认逗号，只要匹配任一条件组即排除</param>
    ''' <returns>返回新的ListCOM实例，排除匹配的条目，支持链式调用</returns>
    ''' <example>
    ''' ' 排除AND示例：'苹果;水果' 排除同时包含这两个词的条目
    ''' ' 排除OR示例：'苹果,香蕉' 排除包含苹果或香蕉的条目
    ''' ' 排除混合示例：'苹果;水果,香蕉' 排除 (C包含苹果C并且包含水果) 或者(C包含香蕉) 的条目
    ''' Dim resFilter2&#61; f.FilterNotByText("不要的内容")
    ''' </example>
    Public Function FilterNotByText(searchCriteria As String, Optional ignoreCase As Boolean = True, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",") As ListCOM Implements IListCOM.FilterNotByText
        ' Returns a new ListCOM holding the string elements that do not satisfy the criteria, plus
        ' every non-string element, including Nothing.
        Dim resultList As New ListCOM()

        If String.IsNullOrEmpty(searchCriteria) Then
            resultList.AddRange(Values(0), False, False, False, 0, "")
            Return resultList
        End If

        Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        ' Unlike FilterByText, an empty condition tree is not returned early here; it goes on to
        ' MatchesConditionTree.
        Dim conditionTree As List(Of List(Of String)) = ParseCriteria(searchCriteria, andDelimiter, orDelimiter)

        SyncLock _sync
            For Each item As Object In Me._list
                ' 非字符串条目全部保留
                If Not TypeOf item Is String Then
                    resultList.Add(item)
                    Continue For
                End If

                Dim textItem As String = DirectCast(item, String)

                ' 只保留不匹配的项
                If Not MatchesConditionTree(textItem, conditionTree, comparison) Then
                    resultList.Add(item)
                End If
            Next
        End SyncLock

        Return resultList
    End Function

    ''' <summary>
    ''' 按正则表达式多条件筛选
    ''' 支持正则表达式的多条件逻辑筛选，性能远高于逐条匹配
    ''' </summary>
    ''' <param name="patternCriteria">正则表达式筛选条件，支持AND/OR逻辑，使用分隔符分割</param>
    ''' <param name="keepMatch">保留匹配条目(True)或排除匹配条目(False)，默认True</param>
    ''' <param name="options">正则表达式选项，默认None(区分大小写)</param>
    ''' <param name="andDelimiter">与条件分隔符，默认分号，用于同时匹配多个正则表达式</param>
    ''' <param name="orDelimiter">或条件分隔符，默认逗号，匹配任一正则表达式组即生效</param>
    ''' <returns>返回新的ListCOM实例，支持链式调用，保留原数据不变</returns>
    ''' <example>
    ''' ' 保留同时匹配数字(两位)和英文C和中文"冬"的条目，区分大小写
    ''' Dim filterPat&#61; f.FilterByPattern("^\d&#123;2&#125;;[a-zA-Z];冬")
    ''' ' 排除同时匹配数字(两位)和英文C和中文"冬"的条目，区分大小写
    ''' Dim filterPat&#61; f.FilterByPattern("^\d&#123;2&#125;;[a-zA-Z];冬", False)
    ''' ' 保留逗号分割的任一正则表达式组符合的条目，且区分大小写
    ''' Dim filterPat&#61; f.FilterByPattern("^\d&#123;2&#125;,[a-zA-Z]", True, RegexOptions.None)
    ''' </example>
    Public Function FilterByPattern(patternCriteria As String, Optional keepMatch As Boolean = True, Optional options As Object = Nothing, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",") As ListCOM Implements IListCOM.FilterByPattern
        ' Unlike FilterByText, every element is tested through its string form, so numbers can
        ' match; keepMatch False inverts the result. _list is not changed.
        Dim resultList As New ListCOM()
        If String.IsNullOrEmpty(patternCriteria) Then
            If keepMatch Then
                Return resultList
            Else
                ' With no criteria and exclude mode nothing would be removed, so Clone_() of this
                ' list is returned.
                Return Clone_()
            End If
        End If

        ' 处理正则选项，支持RegexOptions类型，通过Object传递避免COM零长枚举
        Dim regexOpts As RegexOptions = If(options Is Nothing, RegexOptions.None, CType(options, RegexOptions))

        ' 二维List存储正则表达式条件树
        Dim regexConditionTree As New List(Of List(Of Regex))

        ' 一次性解析正则条件，预编译所有正则，提升后续匹配性能
        ' 先按or条件分割，再按and条件分割，逻辑和词点筛选一致，try-catch避免非法正则，跳过无效表达式
        Dim orExpressions As String() = patternCriteria.Split(New String() {orDelimiter}, StringSplitOptions.None)
        ' Split by the OR delimiter first, then by the AND delimiter, with no escaping: a pattern
        ' containing a delimiter, such as \d{2,3} under the default comma, is cut into "\d{2" and
        ' "3}".
        For Each exprGroup As String In orExpressions
            Dim andRegexList As New List(Of Regex)
            Dim conditions As String() = exprGroup.Split(New String() {andDelimiter}, StringSplitOptions.None)
            For Each cond As String In conditions
                ' Trim removes leading and trailing spaces from each pattern, so spaces meant to
                ' be part of the pattern at either end are lost.
                Dim regexExpr As String = cond.Trim()
                If String.IsNullOrEmpty(regexExpr) Then Continue For
                ' An invalid pattern is dropped and its group goes on with the remaining patterns;
                ' a group whose patterns are all invalid is not added at all.
                Try
                    ' 尝试解析正则，非法直接跳过
                    andRegexList.Add(New Regex(regexExpr, regexOpts))
                Catch ex As Exception
                End Try
            Next
            If andRegexList.Count > 0 Then
                regexConditionTree.Add(andRegexList)
            End If
        Next

        ' 无有效正则条件，按筛选模式返回容器或全量克隆
        If regexConditionTree.Count = 0 Then
            ' When no pattern compiled, keep mode returns an empty list and exclude mode returns
            ' Clone_(), as for empty criteria.
            If keepMatch Then
                Return resultList
            Else
                Return Clone_()
            End If
        End If

        ' 线程安全遍历原数据，直接使用预编译的正则表达式进行二维条件筛选
        SyncLock _sync
            For Each item As Object In Me._list
                ' Nothing is tested as "", so a group such as "^$" counts it as a match.
                Dim textItem As String = If(TypeOf item Is String, DirectCast(item, String), If(item Is Nothing, "", item.ToString()))

                ' 任一组内所有正则都匹配即视为匹配
                Dim matchedAnyGroup As Boolean = False
                ' Groups are ORed and patterns inside a group ANDed, each loop stopping at the
                ' first decision: "^\d{2};冬,[a-z]" matches "12冬" through the first group and "abc"
                ' through the second.
                For Each andGroup As List(Of Regex) In regexConditionTree
                    Dim allMatch As Boolean = True
                    For Each rx As Regex In andGroup
                        If Not rx.IsMatch(textItem) Then
                            allMatch = False
                            Exit For
                        End If
                    Next
                    If allMatch Then
                        matchedAnyGroup = True
                        Exit For
                    End If
                Next

                ' 按保留/排除模式添加条目
                If (keepMatch AndAlso matchedAnyGroup) OrElse (Not keepMatch AndAlso Not matchedAnyGroup) Then
                    ' In exclude mode only elements that matched no group at all are kept.
                    resultList.Add(item)
                End If
            Next
        End SyncLock

        Return resultList
    End Function

    ' 辅助方法：解析搜索条件为二维List，完全避免语法糖
    Private Function ParseCriteria(criteria As String, andDelim As String, orDelim As String) As List(Of List(Of String))
        ' Parses "a;b,c" into [[a, b], [c]], trimming each term and dropping empty terms and empty
        ' groups, so "a;;b, ,c" also gives [[a, b], [c]].
        Dim result As New List(Of List(Of String))
        If String.IsNullOrEmpty(criteria) Then Return result

        ' 按or条件分割
        Dim orExpressions() As String = criteria.Split(New String() {orDelim}, StringSplitOptions.None)
        For Each exprGroup As String In orExpressions
            ' 按and条件分割
            Dim andList As New List(Of String)
            Dim conditions() As String = exprGroup.Split(New String() {andDelim}, StringSplitOptions.None)
            For Each cond As String In conditions
                Dim trimmedCond As String = cond.Trim()
                If Not String.IsNullOrEmpty(trimmedCond) Then
                    andList.Add(trimmedCond)
                End If
            Next
            ' 只添加非空的条件组
            If andList.Count > 0 Then
                result.Add(andList)
            End If
        Next

        Return result
    End Function

    ' 辅助方法：匹配条件树，所有条件AND匹配，组间OR，完全避免语法糖
    Private Function MatchesConditionTree(input As String, conditionTree As List(Of List(Of String)), comparison As StringComparison) As Boolean
        ' An empty input never matches, and a missing or empty tree always matches any non-empty
        ' input.
        If String.IsNullOrEmpty(input) Then Return False
        If conditionTree Is Nothing OrElse conditionTree.Count = 0 Then Return True ' 空条件默认匹配

        ' "红苹果水果" against [[苹果, 水果], [香蕉]] passes on the first group because both words occur;
        ' "香蕉汁" fails the first group and passes the second.
        For Each andConditions As List(Of String) In conditionTree
            Dim allMatch As Boolean = True
            For Each cond As String In andConditions
                ' ParseCriteria never puts empty terms in a group, but any that get here are
                ' skipped rather than failing the group.
                If String.IsNullOrEmpty(cond) Then Continue For
                If input.IndexOf(cond, comparison) < 0 Then
                    allMatch = False
                    Exit For
                End If
            Next
            If allMatch Then Return True ' 任一组全匹配即通过
        Next

        Return False ' 所有组均不匹配则不通过
    End Function

    ''' <summary>
    ''' 返回一个新的ListCOM，其值类型与泛型List相同，过滤条件取自另一个等长的ListCOM(其值必须为Boolean，与过滤规则一致)
    ''' 支持链式调用
    ''' </summary>
    ''' <param name="listcom1">要过滤的列表</param>
    ''' <param name="listcom2">过滤条件列表，必须是Boolean类型的ListCOM</param>
    ''' <param name="emptyValue">条件不匹配时放入的空值，默认Nothing</param>
    ''' <returns>过滤后的新ListCOM</returns>
    ''' <example>
    ''' ' 用法示例。
    ''' Dim mask &#61; f.FilterNotEmpty(False).ToList(, 3, ListCOM.MatchMode.Equals)
    ''' Dim result &#61; f.FilterByMask(mask, "")
    ''' ' 等价于不使用ToList的。
    ''' Dim mask &#61; f.FilterNotEmpty(False)
    ''' '都是数字的就保留。
    ''' Dim result &#61; f.FilterByMark(mask, 3, ListCOM.MatchMode.Contains).FilterByMask(mask, "", "")
    ''' </example>
    Public Function FilterByMask(listcom1 As ListCOM, listcom2 As Object, Optional emptyValue As Object = Nothing) As ListCOM
        ' An optional argument left out by a COM or late-bound caller can arrive as a
        ' Reflection.Missing object; it is turned into Nothing so unmatched slots receive Nothing.
        If TypeOf emptyValue Is Missing Then emptyValue = Nothing
        ' 空值校验
        If listcom1 Is Nothing Then
            Throw New ArgumentNullException("listcom1", "源列表不能为Nothing")
        End If
        If listcom2 Is Nothing Then
            Throw New ArgumentNullException("listcom2", "条件列表不能为Nothing")
        End If

        ' 严格允许两种类型：ListCOM 或 原生Boolean数组
        Dim result As New ListCOM()
        ' The result always has as many elements as the source: matched positions keep the source
        ' value and unmatched ones get emptyValue.
        Dim sourceCount As Integer = listcom1.Count
        Dim filterCount As Integer = 0

        ' 1. 自动识别并校验条件列表类型
        Dim isListComs As Boolean = False
        Dim isArray As Boolean = False

        ' Only a ListCOM or an Array is accepted as the mask. For arrays only the first element's
        ' type is checked; later elements go through CBool in the loop, so an Object array {True,
        ' "False"} is accepted.
        If TypeOf listcom2 Is ListCOM Then
            isListComs = True
            filterCount = DirectCast(listcom2, ListCOM).Count
        ElseIf TypeOf listcom2 Is Array Then          ' 支持变长数组
            isArray = True
            Dim arr As Array = CType(listcom2, Array)
            If arr.Length > 0 AndAlso Not TypeOf arr.GetValue(0) Is Boolean Then
                Throw New ArgumentException("数组必须是Boolean类型", "listcom2")
            End If
            filterCount = arr.Length
        Else
            Throw New ArgumentException("listcom2必须是listcom对象或Boolean数组", "listcom2")
        End If

        ' 2. 长度强校验
        If sourceCount <> filterCount Then
            ' The length check throws before any mask value is read, so nothing is added to the
            ' result on mismatch.
            Throw New ArgumentException($"listcom1({sourceCount})与listcom2({filterCount})长度不匹配")
        End If

        ' 索引从1开始（同步原过滤规则）
        For i As Integer = 1 To sourceCount
            ' i runs from 1 to the count; the ListCOM mask and the source are both read with that
            ' same i, while an array mask is read at i - 1 as a zero-based position.
            Dim isMatch As Boolean = False

            ' 3. 读取条件值
            Try
                If isListComs Then
                    ' CBool accepts Booleans, numbers (nonzero is True) and strings such as
                    ' "True"; any value it cannot convert is rethrown at 584 as
                    ' InvalidOperationException carrying the position i.
                    isMatch = CBool(DirectCast(listcom2, ListCOM)(i))
                Else
                    isMatch = CBool(CType(listcom2, Array).GetValue(i - 1))      ' 0-based
                End If
            Catch ex As Exception
                Throw New InvalidOperationException($"位置{i}的布尔值读取失败", ex)
            End Try

            ' 4. 过滤放入
            If isMatch Then
                ' Source {a, b, c} with mask {True, False, True} and emptyValue "" gives {a, "",
                ' c}.
                result.Add(listcom1(i))
            Else
                result.Add(emptyValue)
            End If
        Next

        ' 支持链式调用
        Return result
    End Function

    ''' <summary>同列表的语法糖，支持链式调用</summary>
    Public Function FilterByMask(mask As Object, Optional emptyValue As Object = Nothing) As ListCOM
        ' Uses this list as the source; this overload has no Implements clause, so it is not part
        ' of IListCOM.
        Return FilterByMask(Me, mask, emptyValue)
    End Function


    ''' <summary>
    ''' Removes, in place, Nothing elements and empty strings, plus whitespace-only strings when
    ''' whitespaceAsEmpty is True. Other values such as 0 or DBNull stay.
    ''' </summary>
    Public Function FilterNotEmpty(Optional whitespaceAsEmpty As Boolean = True) As ListCOM Implements IListCOM.FilterNotEmpty
        SyncLock _sync
            ' Walking backwards means RemoveAt only shifts elements that were already visited, so
            ' no index is skipped.
            For i As Integer = _list.Count - 1 To 0 Step -1
                Dim normalItem As Boolean = True
                Dim itm As Object = _list(i)

                ' 检查null
                If itm Is Nothing Then
                    normalItem = False
                ElseIf TypeOf itm Is String Then
                    ' 检查空字符串
                    Dim s As String = DirectCast(itm, String)
                    If whitespaceAsEmpty Then
                        If String.IsNullOrWhiteSpace(s) Then normalItem = False
                    Else
                        If String.IsNullOrEmpty(s) Then normalItem = False
                    End If
                End If

                If Not normalItem Then _list.RemoveAt(i)
            Next
        End SyncLock
        Return Me
    End Function

    ' 按单列过滤，traditional语法糖，返回新ListCOM
    Public Function FilterByColumnList(data As Object, filterValues As Object,
                                       columnInd As Integer,
                                       Optional excludeMode As Boolean = False) As ListCOM Implements IListCOM.FilterByColumnList
        ' 规范化filterValues为ListCOM(支持ListCOM/一维数组)
        Dim filterValuesList As ListCOM = NormalizeToListCOM(filterValues)

        ' 构建filterValues给FilterAdvanced，处理Object类型转换(匹配ListCOM类型定义)
        ' The single filter list becomes a one-entry matrix. With one column, MatchAny and
        ' MatchAll behave the same.
        Dim filterMatrix As New ListCOM()
        ' NormalizeToListCOM hands back the caller's own ListCOM when one is passed, so the matrix
        ' refers to that instance, and a Nothing filterValues becomes an empty filter list.
        filterMatrix.Add(filterValuesList)

        ' 调用单条件筛选，单列+精确匹配
        Return FilterAdvanced(data, filterMatrix, New Integer() {columnInd},
                            ColumnLogic.MatchAny, MatchMode.Exact, excludeMode)
    End Function

    ' 按单列模糊过滤语法糖，返回新ListCOM
    Public Function FilterByColumnFuzzy(data As Object, filterValues As Object, columnInd As Integer,
                                 Optional matchMode As MatchMode = MatchMode.Contains,
                                 Optional excludeMode As Boolean = False) As ListCOM Implements IListCOM.FilterByColumnFuzzy
        ' Same as FilterByColumnList, except the caller picks matchMode, which defaults to
        ' Contains instead of Exact.
        Dim filterValuesList As ListCOM = NormalizeToListCOM(filterValues)
        Dim filterMatrix As New ListCOM()
        filterMatrix.Add(filterValuesList)

        ' The single column index is wrapped in a one-element array to pair with the one-entry
        ' matrix.
        Return FilterAdvanced(data, filterMatrix, {columnInd},
                                  ColumnLogic.MatchAny, matchMode, excludeMode)
    End Function

    ' 按多列过滤，traditional语法糖，返回新ListCOM
    Public Function FilterByColumns(data As Object, filterValuesList As Object,
                                        columnInds As Object,
                                        Optional logic As ColumnLogic = ColumnLogic.MatchAll,
                                        Optional matchMode As MatchMode = MatchMode.Exact,
                                        Optional excludeMode As Boolean = False) As ListCOM Implements IListCOM.FilterByColumns
        ' 规范化filterValuesList为ListCOM
        Dim filterMatrix As ListCOM = NormalizeFilterValuesList(filterValuesList)

        ' 调用高级多列筛选，返回新ListCOM
        Return FilterAdvanced(data, filterMatrix, ConvertToIntArray(columnInds),
                                  logic, matchMode, excludeMode)
    End Function

    ' 核心高级筛选方法，返回新ListCOM
    Private Shared Function FilterAdvanced(data As Object, filterValuesList As Object,
                                           columnInds As Integer(),
                                           logic As ColumnLogic, matchMode As MatchMode,
                                           excludeMode As Boolean) As ListCOM
        ' Shared, so it reads only the data argument and never this instance's _list. A Nothing
        ' data or filter list gives an empty result.
        Dim resultList As New ListCOM()
        ' 空入参直接返回空容器
        If data Is Nothing OrElse filterValuesList Is Nothing Then Return resultList

        ' 条件矩阵规范化，仅支持ListCOM嵌套结构
        Dim filterMatrix As ListCOM = NormalizeFilterValuesList(filterValuesList)
        ' An empty matrix returns before columnInds is checked, so a wrong columnInds length is
        ' not reported in that case.
        If filterMatrix.Count = 0 Then Return resultList

        ' 构建列匹配器二维列表
        If columnInds Is Nothing OrElse columnInds.Length <> filterMatrix.Count Then
            ' Filter lists and column indexes are paired by position, so both must have the same
            ' count.
            Throw New ArgumentException("columnInds数组长度必须与filterValuesList的元素个数一致")
        End If
        Dim matchers As New List(Of ColumnMatcher)()
        For i As Integer = 0 To filterMatrix.Count - 1
            Dim columnFilters As ListCOM = TryCast(filterMatrix(i), ListCOM)
            ' An entry that is not a ListCOM is skipped, but later entries keep their own
            ' positions: with filters {{"a"}, 5, {"x"}} and columns {0, 1, 2}, matchers are built
            ' for columns 0 and 2 only.
            If columnFilters Is Nothing Then Continue For

            ' 创建列匹配器，直接使用遍历到的原生Integer索引，100%避免类型转换问题
            Dim matcher As New ColumnMatcher(columnInds(i), columnFilters, matchMode)
            matchers.Add(matcher)
        Next

        ' 所有列条件都无效则返回空容器
        If matchers.Count = 0 Then Return resultList

        ' 处理不同数据源，内部直接add到输出表
        If TypeOf data Is Array Then
            ' A jagged array is also an Array, so it goes here and is rejected by the rank check;
            ' other data types throw.
            FilterArrayInternal(CType(data, Array), matchers, logic, excludeMode, resultList)
        ElseIf TypeOf data Is ListCOM Then
            FilterListComInternal(CType(data, ListCOM), matchers, logic, excludeMode, resultList)
        Else
            Throw New ArgumentException("data参数必须是二维数组或ListCOM套ListCOM结构")
        End If

        Return resultList
    End Function

    ' 二维数组筛选，内部直接add到结果列表
    Private Shared Sub FilterArrayInternal(arr As Array, matchers As List(Of ColumnMatcher),
                                           logic As ColumnLogic, exclude As Boolean,
                                           result As ListCOM)
        If arr.Rank <> 2 Then Throw New ArgumentException("数组必须是二维数组")

        ' Rows run between the array's own bounds, so 1-based arrays such as Excel range values
        ' work without shifting.
        Dim totalRows As Integer = arr.GetLowerBound(0), totalRowCount As Integer = arr.GetUpperBound(0)
        Dim startCol As Integer = arr.GetLowerBound(1), endCol As Integer = arr.GetUpperBound(1)
        Dim totalCols As Integer = endCol - startCol + 1

        For rowIdx As Integer = totalRows To totalRowCount
            ' 遍历所有列，构建行数据获取函数，和ListCOM版完全统一
            Dim rowGetter As Func(Of Integer, Object) = Function(i As Integer) arr.GetValue(rowIdx, startCol + i)
            Dim isMatch = EvaluateRowLogic(rowGetter, matchers, logic)
            Dim keepRow As Boolean = If(exclude, Not isMatch, isMatch)

            ' 符合保留条件则直接add行数据
            If keepRow Then
                ' A kept row is copied into a new zero-based Object() holding every column, not
                ' only the filtered ones.
                Dim rowData(totalCols - 1) As Object
                For colIdx As Integer = 0 To totalCols - 1
                    rowData(colIdx) = arr.GetValue(rowIdx, startCol + colIdx)
                Next
                result.Add(rowData)
            End If
        Next
    End Sub

    ' ListCOM套ListCOM结构筛选，内部直接add到结果列表
    Private Shared Sub FilterListComInternal(list As ListCOM, matchers As List(Of ColumnMatcher),
                                             logic As ColumnLogic, exclude As Boolean,
                                             result As ListCOM)
        For rowIdx As Integer = 0 To list.Count - 1
            Dim rowObj As Object = list(rowIdx)
            ' Nothing rows are skipped in both keep and exclude mode, so they never reach the
            ' result.
            If rowObj Is Nothing Then Continue For

            ' 创建行数据获取函数，处理无效行数据类型
            Dim rowGetter As Func(Of Integer, Object) = CreateRowGetter(rowObj)
            If rowGetter Is Nothing Then Continue For

            ' 多列逻辑匹配，保留条件处理
            Dim isMatch = EvaluateRowLogic(rowGetter, matchers, logic)
            Dim keepRow As Boolean = If(exclude, Not isMatch, isMatch)

            ' 符合保留条件则直接add行数据，兼容ListCOM/一维数组/单值行
            If keepRow Then
                ' An array row is passed to Add as it is, a ListCOM row is first copied into a new
                ' zero-based Object(), and any other value is wrapped in a one-element array.
                If TypeOf rowObj Is Array Then
                    result.Add(rowObj)
                ElseIf TypeOf rowObj Is ListCOM Then
                    Dim lcRow As ListCOM = DirectCast(rowObj, ListCOM)
                    ' The copy reads lcRow(0) through lcRow(Count - 1), the same indexes the row
                    ' getter uses for column lookups.
                    Dim copyRow(lcRow.Count - 1) As Object
                    For i As Integer = 0 To lcRow.Count - 1
                        copyRow(i) = lcRow(i)
                    Next
                    result.Add(copyRow)
                Else
                    result.Add(New Object() {rowObj})
                End If
            End If
        Next
    End Sub

    ' 创建lambda行数据获取函数，统一不同行数据类型，简化筛选处理
    Private Shared Function CreateRowGetter(rowObj As Object) As Func(Of Integer, Object)
        ' A ListCOM row passes the column index straight to its indexer, and a one-dimensional
        ' array adds its lower bound.
        If TypeOf rowObj Is ListCOM Then
            Dim list As ListCOM = DirectCast(rowObj, ListCOM)
            Return Function(colIdx As Integer) list(colIdx)
        ElseIf TypeOf rowObj Is Array Then
            Dim arr As Array = DirectCast(rowObj, Array)
            If arr.Rank = 1 Then
                ' 支持非0下限数组
                Dim low = arr.GetLowerBound(0)
                ' With lower bound 1, column index 0 reads arr(1).
                Return Function(colIdx As Integer) arr.GetValue(low + colIdx)
            End If
        End If
        ' 无效行数据返回空函数
        Return Function(ind As Integer) Nothing
    End Function

    ' 条件矩阵规范化，仅接受ListCOM或一维Object数组，保证单个列表匹配条件时正常进入筛选
    Private Shared Function NormalizeToListCOM(filterValues As Object) As ListCOM
        ' Nothing becomes a new empty ListCOM, a ListCOM comes back as the same instance, and a
        ' one-dimensional array goes through ArrayToListCOM; any other value, including a
        ' multi-dimensional array, throws ArgumentException.
        If filterValues Is Nothing Then
            ' 返回空ListCOM，保证后续处理不会报错
            Return New ListCOM()
        ElseIf TypeOf filterValues Is ListCOM Then
            Return DirectCast(filterValues, ListCOM)
        ElseIf TypeOf filterValues Is Array Then
            Dim arr As Array = DirectCast(filterValues, Array)
            ' 支持一维数组转换为ListCOM，非一维直接抛异常
            If arr.Rank = 1 Then Return ArrayToListCOM(arr)
        End If
        Throw New ArgumentException("filterValues 必须是 ListCOM 或一维数组（Object()）")
    End Function
End Class

End Namespace
