' Offers higher-level extraction entry points built on the instance regex or on per-call regexes.
' ExtractMatches compiles a keyword or plain pattern and its tail filter into the instance, picks
' the first, last or every match, filters the captured values with PassFilter and joins them into
' one string. ExtractBatch flattens an array or ListCOM into single texts and runs ExtractMatches
' on each. RegexOp instead takes an operation name and a short options string, builds a Regex from
' them and hands each text to ExecuteRegexOpOnText; it stores that Regex in the instance but never
' consults _pendingFilter.
Imports System.Text.RegularExpressions
Namespace RegexCOM
Partial Public Class RegexCOM


    ' ==================== 第一步：完美匹配 ExtractMatches ====================

    '============================== ExtractMatches ==============================
    ''' <summary>
    ''' 从独立文本中提取正则匹配结果
    ''' - 关键词模式：交给 GetPatt 转换，同时拆出尾部大于/小于/包含/不含 过滤语法
    ''' - 正则模式：同样先拆出尾部过滤语法，剩余部分直接当正则
    ''' </summary>
    ''' <returns>返回匹配成功的结果</returns>
    Public Function ExtractMatches(input As String,
                    pattern As String,
                    Optional ignoreCase As Boolean = True,
                    Optional separator As String = "|^|",
                    Optional extractMode As Integer = 2,
                    Optional useKeywords As Boolean = False,
                    Optional strReplace As String = "",
                    Optional strTarget As String = "",
                    Optional returnOriginalIfEmpty As Boolean = False,
                    Optional firstIndexOffset As Integer = 0) As String Implements IRegexCOM.ExtractMatches

        ' The caller's filter is saved and put back on every exit, including the catch. The
        ' _ignoreCase, _pattern and _regex set below are not restored and stay in effect
        ' afterwards.
        Dim oldFilter = _pendingFilter
        Try
            If input Is Nothing Then input = ""
            If String.IsNullOrEmpty(pattern) Then
                Return If(returnOriginalIfEmpty, input, "")
            End If

            ' 把 pattern 拷贝出来处理，不改变入参以免影响调用方
            Dim workPattern As String = pattern

            ' 1. 保存当前 pendingFilter，临时处理本次提取的过滤
            Dim tempFilter As PattFilter = Nothing

            ' GetPatt with False converts the keywords and leaves the extracted filter in
            ' _pendingFilter, which is read back as this call's filter.
            If useKeywords Then
                ' 关键词模式：GetPatt 会自动帮你拆掉 "数字 大于10" 这种尾部过滤
                workPattern = GetPatt(pattern, False)
                tempFilter = _pendingFilter
            Else
                ' 普通正则模式：拆出尾部过滤语法，剩余部分当正则
                tempFilter = ExtractTailFilter(workPattern)
            End If

            ' 把过滤语法临时挂在实例上，供 Matches/IsMatch 的 PassFilter 使用
            _pendingFilter = tempFilter
            ' Only IgnoreCase comes from the argument; the other flags keep whatever the instance
            ' held. A pattern left empty once the filter is removed, or an invalid one, makes
            ' CompileRegex throw and ends in the catch below.
            _ignoreCase = ignoreCase
            _pattern = workPattern
            CompileRegex()

            If _regex Is Nothing Then
                _pendingFilter = oldFilter
                Return If(returnOriginalIfEmpty, input, "")
            End If

            ' 特殊处理：替换模式（mode=4）
            If extractMode = 4 Then
                ' Mode 4 deletes every match, ignores the filter and skips the join, then applies
                ' the optional text substitution.
                Dim replaced As String = _regex.Replace(input, "")
                _pendingFilter = oldFilter
                If Not String.IsNullOrEmpty(strReplace) Then
                    replaced = replaced.Replace(strReplace, strTarget)
                End If
                Return replaced
            End If

            ' 普通提取模式（mode 1/2/3/5）：先拿到所有匹配
            Dim allMatches As MatchCollection = _regex.Matches(input)

            If allMatches.Count = 0 Then
                _pendingFilter = oldFilter
                Return If(returnOriginalIfEmpty, input, "")
            End If

            ' 根据 extractMode 选取要处理的 Match 列表
            Dim targetMatches As New List(Of Match)
            ' Mode 2 and any unrecognised mode take the first match, mode 3 the last, and modes 1
            ' and 5 all of them.
            Select Case extractMode
                Case 2
                    ' 只取第一个匹配
                    targetMatches.Add(allMatches(0))
                Case 3
                    ' 只取最后一个匹配
                    targetMatches.Add(allMatches(allMatches.Count - 1))
                Case 1, 5
                    ' 1 = 所有匹配；5 = 所有匹配（含索引/长度）
                    For i As Integer = 0 To allMatches.Count - 1
                        targetMatches.Add(allMatches(i))
                    Next
                Case Else
                    targetMatches.Add(allMatches(0))
            End Select

            ' 在循环外创建集合，避免每次循环重新创建
            Dim result As New List(Of String)

            ' 收集结果
            For Each m As Match In targetMatches

                ' 有捕获组时优先取捕获组
                If m.Groups.Count > 1 Then
                    For g As Integer = 1 To m.Groups.Count - 1
                        Dim groupText As String = m.Groups(g).Value

                        If PassFilter(groupText) Then
                            ' Mode 5 records the whole match's start plus firstIndexOffset, and
                            ' its length, once for every passing group of that match.
                            If extractMode = 5 Then
                                ' 模式5：记录 起始索引+偏移,长度
                                result.Add((m.Index + firstIndexOffset).ToString & "," & m.Length.ToString)
                            Else
                                result.Add(groupText)
                            End If
                        End If
                    Next
                Else
                    ' 无捕获组时直接取整个匹配
                    Dim matchValue As String = m.Value

                    If PassFilter(matchValue) Then
                        If extractMode = 5 Then
                            result.Add((m.Index + firstIndexOffset).ToString & "," & m.Length.ToString)
                        Else
                            result.Add(matchValue)
                        End If

                    End If
                End If

            Next
            ' 恢复原始 pendingFilter
            _pendingFilter = oldFilter

            ' String.Join puts separator only between items, so the result can start or end with
            ' it only when the first or last item is empty.
            Dim finalResult As String = String.Join(separator, result.ToArray())

            ' 先裁掉首尾分隔符
            If Not String.IsNullOrEmpty(separator) AndAlso finalResult.Length >= separator.Length Then
                ' Only one leading and one trailing separator are removed: items "" and "a" join
                ' to "|^|a" and become "a".
                If finalResult.StartsWith(separator, StringComparison.Ordinal) Then
                    finalResult = finalResult.Substring(separator.Length)
                End If
                If finalResult.EndsWith(separator, StringComparison.Ordinal) Then
                    finalResult = finalResult.Substring(0, finalResult.Length - separator.Length)
                End If
            End If

            ' 统一做文本替换
            If Not String.IsNullOrEmpty(strReplace) Then
                ' The substitution runs on the joined text, so it can also change characters
                ' inside the separators.
                finalResult = finalResult.Replace(strReplace, strTarget)
            End If

            ' 空结果处理
            If String.IsNullOrEmpty(finalResult) AndAlso returnOriginalIfEmpty Then
                Return input
            End If

            Return finalResult

        Catch ex As Exception
            ' Any failure, including a bad pattern, gives the same empty-or-original result as
            ' finding no match.
            _pendingFilter = oldFilter
            Return If(returnOriginalIfEmpty, input, "")
        End Try

    End Function


    ' ==================== 补充函数-批量数组起热身作用第二步：ExtractBatch 批量数组提取 ====================

    ''' <summary>
    ''' 从数组数据中批量提取指定索引位置的内容
    ''' 支持 ddd[1]["url"] 或 ddd[1][] 引用 Excel 数组（一维/二维）和 ListCOM
    ''' - 数字索引、字符串索引、数组/集合都能自动转成字符串
    ''' - 默认所有入参处理逻辑走旧的 ExtractMatches（GetPatt/过滤语法等）
    ''' </summary>
    Public Function ExtractBatch(data As Object, pattern As String, Optional ignoreCase As Boolean = True, Optional separator As String = "|^|", Optional extractMode As Integer = 2, Optional returnMode As Integer = 1, Optional useKeywords As Boolean = False, Optional strReplace As String = "", Optional strTarget As String = "", Optional returnOriginalIfEmpty As Boolean = False) As Object() Implements IRegexCOM.ExtractBatch
        Try
            If data Is Nothing Then
                Return New Object(-1) {}
            End If

            ' 把传入的 data 统一成一个一维 Object 数组，方便后面循环
            Dim dataArray As Object() = Nothing
            ' Everything is first flattened to a zero-based one-dimensional array. Source lower
            ' bounds are honoured, so one-based arrays from COM callers are read in full.
            If TypeOf data Is Array Then
                Dim oneArr As Array = DirectCast(data, Array)

                If oneArr.Rank = 1 Then
                    ' ✅ 一维数组（Excel 的 ddd[j] 通常是这个，包括单列数组）
                    ReDim dataArray(oneArr.Length - 1)
                    For i As Integer = 0 To oneArr.Length - 1
                        dataArray(i) = oneArr.GetValue(oneArr.GetLowerBound(0) + i)
                    Next

                ElseIf oneArr.Rank = 2 Then
                    ' ✅ 二维数组：单行或单列情况
                    Dim rows As Integer = oneArr.GetLength(0)
                    Dim cols As Integer = oneArr.GetLength(1)
                    Dim lb0 = oneArr.GetLowerBound(0)
                    Dim lb1 = oneArr.GetLowerBound(1)

                    ' A 2-D block must be a single row or a single column, and a 1-by-1 block
                    ' takes the row branch. Any other shape, rank or data type returns an empty
                    ' array.
                    If rows = 1 Then
                        ' ddd[j][]：单行多列
                        ReDim dataArray(cols - 1)
                        For j As Integer = 0 To cols - 1
                            dataArray(j) = oneArr.GetValue(lb0, lb1 + j)
                        Next
                    ElseIf cols = 1 Then
                        ' 单列多行：转成一维
                        ReDim dataArray(rows - 1)
                        For i As Integer = 0 To rows - 1
                            dataArray(i) = oneArr.GetValue(lb0 + i, lb1)
                        Next
                    Else
                        ' 真·二维大区域：明确拒绝
                        Return New Object(-1) {}
                    End If

                Else
                    ' 三维及以上：直接拒绝
                    Return New Object(-1) {}
                End If

            ElseIf TypeOf data Is ListCOM.ListCOM Then
                ' ✅ ListCOM 集合：ddd[j]["url"]
                Dim list As ListCOM.ListCOM = DirectCast(data, ListCOM.ListCOM)
                ' list(i) is read for i from 0 to Count - 1. An empty list gives a zero-length
                ' dataArray, which the check below turns into an empty result.
                ReDim dataArray(list.Count - 1)

                For i As Integer = 0 To dataArray.Length - 1
                    dataArray(i) = list(i)   ' 这里不强转字符串，让后面的逻辑统一处理
                Next

            Else
                ' 其他类型：拒绝
                Return New Object(-1) {}
            End If

            If dataArray.Length = 0 Then
                Return New Object(-1) {}
            End If

            ' 准备与输入等长的结果数组
            Dim totalItems As Integer = dataArray.Length
            Dim result(totalItems - 1) As Object

            ' 逐项提取，按返回模式输出
            For i As Integer = 0 To dataArray.Length - 1
                ' A Nothing item becomes an empty string; other items use their ToString text.
                Dim itemStr As String = If(dataArray(i), "").ToString()
                ' Each item is a full ExtractMatches call, so the pattern is recompiled per item,
                ' with keyword conversions served from the cache, and firstIndexOffset stays 0.
                Dim extractRes As String = ExtractMatches(itemStr, pattern, ignoreCase, separator, extractMode, useKeywords, strReplace, strTarget, returnOriginalIfEmpty)

                Select Case returnMode
                    Case 2
                        ' 模式2：按分隔符拆成数组
                        If String.IsNullOrEmpty(extractRes) Then
                            result(i) = New String() {}
                        Else
                            ' returnMode 2 splits on the same separator used for joining, so each
                            ' slot holds a string array; an empty result becomes an empty array,
                            ' not one empty string.
                            result(i) = extractRes.Split(New String() {separator}, StringSplitOptions.None)
                        End If
                    Case Else
                        ' 其他模式：返回单个结果
                        result(i) = extractRes
                End Select
            Next

            Return result

        Catch ex As Exception
            ' An exception anywhere discards all per-item results and returns an empty array.
            Return New Object(-1) {}
        End Try

    End Function




    ' ==================== RegexOp：统一入口（单个+批量）====================

    Public Function RegexOp(text As Object,
                            pattern As String,
                            Optional op_ As String = "match",
                            Optional replacement As String = "",
                            Optional group_ As String = "",
                            Optional options_ As String = "i",
                            Optional count_ As Integer = 0) As Object Implements IRegexCOM.RegexOp


        ' ✅ 多个文本（ListCOM 或 数组）：对每个 item 做相同操作，返回结果集合
        Dim singleText As String = ""
        ' TryExtractTextBatch returns Nothing for a single value and puts its text in singleText.
        ' A list means batch mode, where each item gets the same operation and the results come
        ' back as a ListCOM in input order.
        Dim textList As List(Of String) = TryExtractTextBatch(text, singleText)

        ' 不是批量输入：保持老行为（单个字符串处理）
        If textList Is Nothing Then
            Return RegexOpCore(singleText, pattern, op_, replacement, group_, options_, count_)
        End If

        ' 批量输入：对每个元素做相同的 RegexOpCore
        If textList.Count = 0 Then
            Return New ListCOM.ListCOM
        End If

        Dim opMode As String = NormalizeRegexOp(op_)

        ' 非法 op_：对所有元素返回空字符串的列表
        If opMode = "" Then
            Dim outIllegal As New ListCOM.ListCOM
            For i As Integer = 0 To textList.Count - 1
                outIllegal.Add("")
            Next
            Return outIllegal
        End If

        ' pattern 为空：对所有元素返回“默认值”的列表
        If String.IsNullOrEmpty(pattern) Then
            Dim outEmptyPattern As New ListCOM.ListCOM
            For Each item As String In textList
                ' GetOpDefaultValue gives the per-operation default: the item itself for replace,
                ' an empty ListCOM for all, and so on.
                outEmptyPattern.Add(GetOpDefaultValue(opMode, item))
            Next
            Return outEmptyPattern
        End If

        ' 正则选项 & 实例
        Dim rxOptions As RegexOptions = NormalizeRegexOptions(options_)
        Dim rx As Regex
        Try
            ' The regex is built once for the whole batch and stored as the instance's _regex,
            ' _pattern and _options, so later calls that pass no pattern use it. The flag fields
            ' and _pendingFilter keep their values, and the next CompileRegex rebuilds _options
            ' from those flags.
            rx = New Regex(pattern, rxOptions)

            ' ⭐ 缓存到实例（批量性能优化）
            _regex = rx
            _pattern = pattern
            _options = rxOptions

        Catch ex As ArgumentException
            ' 正则编译失败：对所有元素返回默认值的集合
            Dim out As New ListCOM.ListCOM
            For Each item As String In textList
                out.Add(GetOpDefaultValue(opMode, item))
            Next
            Return out
        End Try

        ' 正常编译：逐个文本执行，收集到 ListCOM 里返回
        Dim result2 As New ListCOM.ListCOM
        For Each item As String In textList
            result2.Add(ExecuteRegexOpOnText(rx, item, opMode, replacement, group_, count_))
        Next
        Return result2
    End Function

    ' ==================== 单文本核心实现 ====================
    Private Function RegexOpCore(text As String, pattern As String, op_ As String, replacement As String, group_ As String, options_ As String, count_ As Integer) As Object
        If text Is Nothing Then text = ""

        ' 把 op_ 映射到内部统一的操作名：
        '   test / match / all / replace / split / groups / count
        Dim opMode As String = NormalizeRegexOp(op_)

        ' 1. op_ 非法：统一返回 ""，不报错
        If opMode = "" Then
            ' The single-text path returns one empty string for an unknown operation, where the
            ' batch path returns one per item.
            Return ""
        End If

        ' 2. pattern 为空：仅对 replace 返回原文本；其他操作仅返回默认值
        If String.IsNullOrEmpty(pattern) Then
            ' An empty pattern skips compiling and gives the operation's default, which is the
            ' text itself for replace.
            Return GetOpDefaultValue(opMode, text)
        End If

        ' 3. 正则 options
        Dim rxOptions As RegexOptions = NormalizeRegexOptions(options_)

        ' 4. 创建 Regex，失败时统一返回“默认值”策略
        Dim rx As Regex
        Try
            ' This caches into the instance the same way as the batch path: the new regex replaces
            ' _regex, _pattern and _options.
            rx = New Regex(pattern, rxOptions)
            ' ⭐ 同步缓存到实例（统一入口式 RegexOp 的性能优化）
            _regex = rx
            _pattern = pattern
            _options = rxOptions
        Catch ex As ArgumentException
            ' 正则构造失败，不再抛异常，而是返回默认值并吃掉错误
            Return GetOpDefaultValue(opMode, text)
        End Try

        ' 5. 按 opMode 分发
        Dim result As Object
        result = ExecuteRegexOpOnText(rx, text, opMode, replacement, group_, count_)
        Return result

    End Function

    ' 根据文本执行正则核心逻辑（支持批量调用，不再校验文本）
    Private Function ExecuteRegexOpOnText(rx As Regex,
                                          text As String,
                                          normalizedOp As String,
                                          replacement As String,
                                          group_ As String,
                                          count_ As Integer) As Object
        Select Case normalizedOp

            Case "test"
                ' test：是否匹配（是否能匹配到任意位置）
                Return rx.IsMatch(text)

            Case "match"
                ' match：逻辑性取第一个匹配
                Dim m As Match = rx.Match(text)
                If Not m.Success Then
                    Return ""
                End If
                ' group_ selects which text each match returns; see GetGroupValue.
                Return GetGroupValue(m, group_)

            Case "all"
                ' all：取所有匹配，并支持 count_（最多取几个）
                Dim result As New ListCOM.ListCOM
                ' A count_ of 0 or less means no limit. The check before Add stops once limit
                ' items are collected, so count_ 2 over five matches returns two.
                Dim limit As Integer = If(count_ > 0, count_, Integer.MaxValue)
                For Each m As Match In rx.Matches(text)
                    If result.Count >= limit Then
                        Exit For
                    End If
                    result.Add(GetGroupValue(m, group_))
                Next
                Return result

            Case "replace"
                ' replace：支持 count_ 限制替换次数
                If count_ > 0 Then
                    ' A count_ above 0 caps the number of replacements counted from the start of
                    ' the text; 0 or less replaces all.
                    Return rx.Replace(text, replacement, count_)
                Else
                    Return rx.Replace(text, replacement)
                End If

            Case "split"
                ' split：支持 count_ 控制最大拆分份数
                Dim parts() As String
                If count_ > 0 Then
                    ' count_ counts splits, while Regex.Split takes the number of pieces, hence
                    ' the +1: count_ 1 on "a,b,c" split at commas gives "a" and "b,c".
                    parts = rx.Split(text, count_ + 1)
                Else
                    parts = rx.Split(text)
                End If
                Dim result As New ListCOM.ListCOM
                For Each part As String In parts
                    result.Add(part)
                Next
                Return result

            Case "groups"
                ' groups：取“第一个匹配”的所有捕获组的值
                ' 规则：
                '  - 有匹配：依次是各个捕获组（按组号顺序）；没有捕获组时返回整体值
                '  - 无匹配：返回空集合
                Dim m As Match = rx.Match(text)
                Dim groupList As New ListCOM.ListCOM
                If m.Success Then
                    ' Unlike Groups, group 0 is skipped. A pattern with no capture groups falls
                    ' back to the whole match, so any successful match yields at least one item.
                    For i As Integer = 1 To m.Groups.Count - 1
                        groupList.Add(m.Groups(i).Value)
                    Next
                    If groupList.Count = 0 Then
                        groupList.Add(m.Value)
                    End If
                End If
                Return groupList

            Case "count"
                ' count：统计匹配次数
                Return rx.Matches(text).Count

            Case Else
                Return ""
        End Select
    End Function

    ' 按“逻辑操作”决定默认值（保持和原版风格一致）
    Private Function GetOpDefaultValue(normalizedOp As String, text As String) As Object
        ' Each default keeps the operation's return type, so callers get False, 0, "" or an empty
        ' ListCOM instead of an error; replace returns the text unchanged.
        Select Case normalizedOp
            Case "test"
                Return False
            Case "match"
                Return ""
            Case "all", "split", "groups"
                Return New ListCOM.ListCOM()
            Case "count"
                Return 0
            Case "replace"
                Return text
            Case Else
                Return ""
        End Select
    End Function

    ' 尝试把 text 解析为“文本列表”（支持 ListCOM / 数组）
    ' 返回 Nothing 表示传入的是单个字符串或不可识别的类型，按单文本逻辑处理
    Private Function TryExtractTextBatch(text As Object, ByRef singleText As String) As List(Of String)
        ' 没填数据
        If text Is Nothing Then
            ' A missing value is treated as a single empty text, not as an empty batch.
            singleText = ""
            Return Nothing
        End If

        ' 单个字符串：不启用批量逻辑
        If TypeOf text Is String Then
            singleText = DirectCast(text, String)
            Return Nothing
        End If

        ' ListCOM 集合：每个元素转成字符串
        If TypeOf text Is ListCOM.ListCOM Then
            Dim list As ListCOM.ListCOM = DirectCast(text, ListCOM.ListCOM)
            Dim resultList As New List(Of String)(list.Count)
            For i As Integer = 0 To list.Count - 1
                Dim item As Object = list(i)
                If item Is Nothing Then
                    resultList.Add("")
                Else
                    resultList.Add(item.ToString())
                End If
            Next
            Return resultList
        End If

        ' 数组：1 维和 2 维都支持（单列/单行）
        If TypeOf text Is Array Then
            Dim arr As Array = DirectCast(text, Array)
            If arr.Rank = 1 Then
                Dim resultList As New List(Of String)(arr.Length)
                Dim lb As Integer = arr.GetLowerBound(0)
                Dim ub As Integer = arr.GetUpperBound(0)
                ' Iteration starts at the real lower bound, so one-based arrays are read in full.
                For i As Integer = lb To ub
                    Dim item As Object = arr.GetValue(i)
                    If item Is Nothing Then
                        resultList.Add("")
                    Else
                        resultList.Add(item.ToString())
                    End If
                Next
                Return resultList
            ElseIf arr.Rank = 2 Then
                Dim d0 As Integer = arr.GetLength(0)
                Dim d1 As Integer = arr.GetLength(1)
                ' A 1-by-1 array is read as a single row. Other 2-D shapes and higher ranks fall
                ' through to the ToString call below, which yields the array's type name as the
                ' text.
                If d0 = 1 Then
                    Dim resultList As New List(Of String)(d1)
                    For j As Integer = 0 To d1 - 1
                        Dim item As Object = arr.GetValue(arr.GetLowerBound(0), arr.GetLowerBound(1) + j)
                        If item Is Nothing Then
                            resultList.Add("")
                        Else
                            resultList.Add(item.ToString())
                        End If
                    Next
                    Return resultList
                ElseIf d1 = 1 Then
                    Dim resultList As New List(Of String)(d0)
                    For i As Integer = 0 To d0 - 1
                        Dim item As Object = arr.GetValue(arr.GetLowerBound(0) + i, arr.GetLowerBound(1))
                        If item Is Nothing Then
                            resultList.Add("")
                        Else
                            resultList.Add(item.ToString())
                        End If
                    Next
                    Return resultList
                End If
            End If
        End If

        ' 其他类型：按单个值处理（数字、日期等）
        singleText = text.ToString()
        Return Nothing
    End Function


    ' 兼容老接口用的工具函数：根据 group_ 取组值（默认用 0）
    Private Function GetGroupValue(m As Match, group_ As String) As String
        ' An empty group_ or "0" selects the whole match.
        If String.IsNullOrEmpty(group_) OrElse group_ = "0" Then Return m.Value
        Dim idx As Integer
        ' A numeric group_ within range selects by number; an out-of-range number falls through to
        ' the name lookup.
        If Integer.TryParse(group_, idx) AndAlso idx >= 0 AndAlso idx < m.Groups.Count Then
            Return m.Groups(idx).Value
        End If
        Try
            ' An unknown name gives an unsuccessful group whose Value is an empty string, so
            ' unknown names return "" rather than the whole match.
            Dim grp As Group = m.Groups(group_)
            If grp IsNot Nothing Then Return grp.Value
        Catch
        End Try
        Return m.Value
    End Function

    ' 把用户传的 op_ 规范化成内部统一的逻辑操作名
    Private Function NormalizeRegexOp(op_ As String) As String
        ' An empty op_ defaults to match. Otherwise the trimmed, lowercased text is checked
        ' against English and Chinese aliases, and anything else maps to "", which callers treat
        ' as an unknown operation.
        If String.IsNullOrEmpty(op_) Then Return "match"  ' 默认 match
        Dim op As String = op_.Trim().ToLowerInvariant()

        Select Case op
            Case "test", "匹配", "ismatch", "测试"
                Return "test"
            Case "match", "取", "提取", "extract", "get", "首个"
                Return "match"
            Case "all", "全部", "extractall", "values", "所有"
                Return "all"
            Case "replace", "替换", "sub"
                Return "replace"
            Case "split", "分割", "拆分"
                Return "split"
            Case "groups", "分组", "捕获组"
                Return "groups"
            Case "count", "计数", "数量"
                Return "count"
            Case Else
                ' 不在映射表里的 op_，一律返回空串，等价"非预期"
                Return ""
        End Select
    End Function

    ' 把 options_ 映射成 .NET RegexOptions，支持简写
    Private Function NormalizeRegexOptions(options_ As String) As RegexOptions
        ' An empty options_ gives no options; the caller-side default "i" turns on IgnoreCase.
        If String.IsNullOrEmpty(options_) Then Return RegexOptions.None

        Dim result As RegexOptions = RegexOptions.None
        Dim opt As String = options_.Trim().ToLowerInvariant()

        ' 单字符简写
        If opt.Contains("i") Then result = result Or RegexOptions.IgnoreCase
        If opt.Contains("m") Then result = result Or RegexOptions.Multiline
        If opt.Contains("s") Then result = result Or RegexOptions.Singleline

        ' 中文长名
        If opt.Contains("忽略大小写") Then result = result Or RegexOptions.IgnoreCase
        If opt.Contains("多行") Then result = result Or RegexOptions.Multiline
        If opt.Contains("单行") Then result = result Or RegexOptions.Singleline

        Return result
    End Function
End Class
End Namespace
