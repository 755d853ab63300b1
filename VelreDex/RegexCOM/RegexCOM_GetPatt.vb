' Translates keyword patterns into regular expressions and applies optional tail filters to match
' values. InitKeyMap builds four parallel shared arrays once: keywords with their regex
' replacements, and backslash-escaped keywords with placeholder characters. GetPatt splits off a
' tail filter with ExtractTailFilter, shields escaped keywords behind placeholders, replaces
' keywords in array order and restores the escapes. It then caches the result with its filter in
' _pattCache and stores the filter in _pendingFilter, where PassFilter applies it to each match
' value.
Imports System.Text.RegularExpressions
Namespace RegexCOM
Partial Public Class RegexCOM

    ' ==================== 快捷符号映射 ====================
    Private Shared _keyPatterns As String() = Nothing
    Private Shared _keyReplacements As String() = Nothing
    Private Shared _escapeKeys As String() = Nothing
    Private Shared _escapePlaceholders As String() = Nothing

    Private Shared Sub InitKeyMap()
        ' _escapePlaceholders is assigned last, so a non-Nothing value seen outside the lock means
        ' all four arrays are ready.
        If _escapePlaceholders IsNot Nothing Then Return
        ' The second check inside the lock stops a thread that waited for the lock from rebuilding
        ' arrays another thread has just filled.
        SyncLock _pattCache
            ' In the arrays below, each _keyPatterns entry maps to the _keyReplacements entry at
            ' the same index, and each _escapeKeys entry maps to the placeholder at the same
            ' index. Keys starting with ^ come before their plain forms and map to negated classes
            ' ("[0-9]" versus "[^0-9]"), and combined keys come before single ones. Replacement
            ' runs in array order, so a shorter key listed first would consume part of a longer
            ' one.
            If _keyPatterns IsNot Nothing Then Return

            ' 快捷符号键
            _keyPatterns = {"^带括号", "^汉字数字", "^汉字字母", "^数字汉字",
                        "^数字字母", "^字母数字", "^字母汉字",
                        "^数字", "^汉字", "^字母",
                        "带括号", "汉字数字", "汉字字母", "数字汉字",
                        "数字字母", "字母数字", "字母汉字",
                        "数字", "汉字", "字母",
                        "小数", "空", "任意", "点", "型号", "首", "尾"}

            ' 快捷符号值
            _keyReplacements = {"[^一-龥A-Za-z0-9（）()]", "[^一-龥0-9]",
                            "[^一-龥a-zA-Z]", "[^一-龥0-9]",
                            "[^a-zA-Z0-9]", "[^a-zA-Z0-9]",
                            "[^a-zA-Z一-龥]", "[^0-9]",
                            "[^一-龥]", "[^a-zA-Z]",
                            "[一-龥A-Za-z0-9（）()]", "[一-龥0-9]",
                            "[一-龥a-zA-Z]", "[一-龥0-9]",
                            "[a-zA-Z0-9]", "[a-zA-Z0-9]",
                            "[a-zA-Z一-龥]", "[0-9]",
                            "[一-龥]", "[a-zA-Z]",
                            "[,.0-9]+", "\s+?", ".+?", ".+?",
                            "[\-./_一-龥A-Za-z0-9（）()]{5,}", "\s*^", "\s*$"}

            ' 转义关键字列表（必须保留反斜杠）
            _escapeKeys = {"\带括号", "\汉字数字", "\汉字字母", "\数字汉字",
                       "\数字字母", "\字母数字", "\字母汉字", "\小数",
                       "\数字", "\汉字", "\字母", "\空", "\点",
                       "\任意", "\型号", "\首", "\尾", "\^"}

            ' 占位符
            _escapePlaceholders = {ChrW(&HE001), ChrW(&HE002), ChrW(&HE003), ChrW(&HE004),
                               ChrW(&HE005), ChrW(&HE006), ChrW(&HE007), ChrW(&HE008),
                               ChrW(&HE009), ChrW(&HE00A), ChrW(&HE00B), ChrW(&HE00C),
                               ChrW(&HE00D), ChrW(&HE00E), ChrW(&HE00F), ChrW(&HE010),
                               ChrW(&HE011), ChrW(&HE012)}
        End SyncLock
    End Sub

    ' ==================== GetPatt ====================
    ' 将关键词模式转换为标准正则表达式模式
    Public Function GetPatt(pattern As String, Optional applyToInstance As Boolean = True) As String Implements IRegexCOM.GetPatt
        ' Empty input returns an empty string without touching _pendingFilter or the cache.
        If String.IsNullOrEmpty(pattern) Then Return ""
        InitKeyMap()

        ' 🔍 先查缓存（带锁）
        Dim existing As PattContext = Nothing
        SyncLock _pattCache
            ' A cache hit reuses both the converted text and the filter, so a repeated keyword
            ' pattern skips conversion; its filter still replaces this instance's _pendingFilter.
            If _pattCache.TryGetValue(pattern, existing) Then
                Me._pendingFilter = existing.Filter
                ' With applyToInstance, the converted text is compiled with the current flags.
                ' Compile errors are swallowed, and the converted text is returned anyway.
                If applyToInstance AndAlso existing.Regex <> "" Then
                    Try
                        _pattern = existing.Regex
                        CompileRegex()
                    Catch
                    End Try
                End If
                Return existing.Regex
            End If
        End SyncLock

        ' 🔧 新模式：构建上下文
        Dim ctx As New PattContext()
        Dim workPattern As String = pattern
        ' ExtractTailFilter removes a trailing filter clause from workPattern in place, so only
        ' the remaining text is converted.
        ctx.Filter = ExtractTailFilter(workPattern)

        If ctx.Filter IsNot Nothing Then
        End If

        ' 🔍 检测转义需求
        Dim hasEscape As Boolean = False
        For i As Integer = 0 To _escapeKeys.Length - 1
            If workPattern.Contains(_escapeKeys(i)) Then
                hasEscape = True
                Exit For
            End If
        Next

        ' 第一步：处理转义关键字
        Dim finalPattern As String = workPattern
        If hasEscape Then
            For i As Integer = 0 To _escapeKeys.Length - 1
                If finalPattern.Contains(_escapeKeys(i)) Then
                    ' Each escaped key becomes one placeholder character so the keyword pass
                    ' cannot touch it. For "\^" followed by a plain key, the key is still
                    ' converted but the caret is protected, so the result is "^" then the key's
                    ' class, not its negated form.
                    finalPattern = finalPattern.Replace(_escapeKeys(i), _escapePlaceholders(i))
                End If
            Next
        End If

        ' 第二步：替换快捷符号
        Dim hasKeyword As Boolean = False
        For i As Integer = 0 To _keyPatterns.Length - 1
            If finalPattern.Contains(_keyPatterns(i)) Then
                ' String.Replace covers every occurrence of the key, and hasKeyword records that
                ' at least one was found.
                finalPattern = finalPattern.Replace(_keyPatterns(i), _keyReplacements(i))
                hasKeyword = True
            End If
        Next

        If hasKeyword Then
            ' 简化连续字符
            finalPattern = finalPattern.Replace("++", "+").Replace("**", "*").Replace("??", "?")
            ' A counted quantifier after such a class replaces its plus: "[,.0-9]+{2}" becomes
            ' "[,.0-9]{2}".
            finalPattern = finalPattern.Replace("]+{", "]{")
        End If

        ' 第三步：恢复转义关键字
        If hasEscape Then
            For i As Integer = 0 To _escapeKeys.Length - 1
                If finalPattern.Contains(_escapePlaceholders(i)) Then
                    ' Substring(1) drops the backslash, so an escaped key is restored as the bare
                    ' key text, and the escaped caret becomes a plain "^".
                    finalPattern = finalPattern.Replace(_escapePlaceholders(i), _escapeKeys(i).Substring(1))
                End If
            Next
        End If

        ' 🧩 填充上下文（仅原创结构）
        ctx.Regex = finalPattern

        ' 🔒 线程安全缓存写入
        SyncLock _pattCache
            ' Keyed by the raw pattern with its tail filter included, so the same keywords with
            ' different filter values get separate entries.
            _pattCache(pattern) = ctx
        End SyncLock

        ' 👇 设置臨时filter（不影响其他实例）
        _pendingFilter = ctx.Filter

        ' This is the same error-swallowing compile as on a cache hit.
        If applyToInstance AndAlso finalPattern <> "" Then
            Try
                _pattern = finalPattern
                CompileRegex()
            Catch
            End Try
        End If

        Return finalPattern
    End Function

    ' ==================== ExtractTailFilter ====================
    Private Shared Function ExtractTailFilter(ByRef workPattern As String) As PattFilter
        If String.IsNullOrEmpty(workPattern) Then Return Nothing
        ' Markers are searched in the right-trimmed text in a fixed order: greater than, less
        ' than, contains, not contains. The first one followed by non-empty text wins, and that
        ' text is the filter value; a key followed by the greater-than marker and "10" leaves only
        ' the key in workPattern, with a "gt" filter of "10".
        Dim t As String = workPattern.TrimEnd()
        Dim filter As PattFilter = Nothing

        ' 1. 提取 "大于xxx"
        Dim pos As Integer = t.LastIndexOf("大于")
        ' A marker at the very end has no value, so the search moves on to the next marker.
        If pos >= 0 AndAlso pos = t.Length - 2 Then
            ' “大于”在末尾且没有值：不提取
        ElseIf pos >= 0 AndAlso pos + 2 < t.Length Then
            Dim v As String = t.Substring(pos + 2).Trim()
            If v <> "" Then
                filter = New PattFilter() With {.FilterType = "gt", .FilterValue = v}
                ' workPattern changes only when a filter is extracted; otherwise the caller's text
                ' stays as it was, untrimmed.
                workPattern = t.Substring(0, pos)
                Return filter
            End If
        End If

        ' 2. 提取 "小于xxx"
        pos = t.LastIndexOf("小于")
        If pos >= 0 AndAlso pos + 2 < t.Length Then
            Dim v As String = t.Substring(pos + 2).Trim()
            If v <> "" Then
                filter = New PattFilter() With {.FilterType = "lt", .FilterValue = v}
                workPattern = t.Substring(0, pos)
                Return filter
            End If
        End If

        ' 3. 提取 "包含xxx"
        pos = t.LastIndexOf("包含")
        If pos >= 0 AndAlso pos + 2 < t.Length Then
            Dim v As String = t.Substring(pos + 2).Trim()
            If v <> "" Then
                filter = New PattFilter() With {.FilterType = "contains", .FilterValue = v}
                workPattern = t.Substring(0, pos)
                Return filter
            End If
        End If

        ' 4. 提取 "不含xxx"
        pos = t.LastIndexOf("不含")
        If pos >= 0 AndAlso pos + 2 < t.Length Then
            Dim v As String = t.Substring(pos + 2).Trim()
            If v <> "" Then
                filter = New PattFilter() With {.FilterType = "notcontains", .FilterValue = v}
                workPattern = t.Substring(0, pos)
                Return filter
            End If
        End If
        Return Nothing
    End Function

    ' ==================== PassFilter ====================
    Private Function PassFilter(matchValue As String) As Boolean
        If Me._pendingFilter Is Nothing Then Return True ' 没 filter 全放行
        If matchValue Is Nothing Then matchValue = ""
        Select Case Me._pendingFilter.FilterType
            Case "gt"
                Dim mv As Double
                ' Numeric filters compare Double values parsed with the current culture. A match
                ' value or filter value that is not a number fails the filter instead of throwing:
                ' "12" passes a "gt" of "10", while "abc" never does.
                If Not Double.TryParse(matchValue.Trim(), mv) Then Return False
                Dim fv As Double
                If Not Double.TryParse(Me._pendingFilter.FilterValue.Trim(), fv) Then Return False
                Return mv > fv
            Case "lt"
                Dim mv As Double
                If Not Double.TryParse(matchValue.Trim(), mv) Then Return False
                Dim fv As Double
                If Not Double.TryParse(Me._pendingFilter.FilterValue.Trim(), fv) Then Return False
                Return mv < fv
            Case "contains"
                ' Contains tests are ordinal and case-sensitive, whatever the regex's IgnoreCase
                ' flag says.
                Return matchValue.IndexOf(Me._pendingFilter.FilterValue, StringComparison.Ordinal) >= 0
            Case "notcontains"
                Return matchValue.IndexOf(Me._pendingFilter.FilterValue, StringComparison.Ordinal) < 0
            Case Else
                Return True
        End Select
    End Function
End Class
End Namespace
