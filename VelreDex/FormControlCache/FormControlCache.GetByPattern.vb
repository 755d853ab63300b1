' Finds cached form controls by type, name, caption, value or tag, and returns either the control
' objects or one property of each. AddToIndices fills exact-key indices. The query methods use
' them only when matchMode is 0 and the pattern has no comma or semicolon. Every other query scans
' _flatList through MatchMultiPattern, which splits the pattern into OR groups of AND terms and
' passes each term to MatchString. Each public query except ExtractProperties first calls
' EnsureCache and returns an empty result when it reports False. Regexes built for Like and regex
' modes are kept in _regexCache by pattern text, so repeated queries reuse them.
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Text
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports System.Text.RegularExpressions

Namespace FormControlCache
    Partial Public Class FormControlCache
        Implements IFormControlCache

        ' ========== 二级索引结构 ==========
        ''' <summary>
        ''' 获取控件值（简化版，不依赖控件列表）
        ''' </summary>
        Private Function GetControlValue(ctrl As Object, typeName As String) As String
            ' Property access on ctrl is late bound, so a control lacking the property throws. The
            ' outer Catch turns any such failure into an empty string.
            Try
                Select Case typeName
                    Case "TextBox"
                        ' TextBox is read through Text rather than Value.
                        Return CStrSafe(ctrl.Text)
                    Case "ComboBox", "ListBox", "CheckBox", "OptionButton", "ToggleButton",
                         "ScrollBar", "SpinButton"
                        Return CStrSafe(ctrl.Value)
                    Case "Label", "CommandButton", "Frame", "MultiPage", "TabStrip",
                         "Page", "Tab", "Image"
                        ' These control types are treated as carrying no value, so they never
                        ' enter _valueIndex through this result.
                        Return ""
                    Case Else
                        ' For an unlisted type, Value is tried first and Text is used only when
                        ' Value is missing or reads as empty. Each read has its own Catch, so a
                        ' failing Value still lets Text be tried.
                        Dim val As Object = Nothing
                        Try : val = ctrl.Value : Catch : End Try
                        If val Is Nothing OrElse CStrSafe(val) = "" Then
                            Try : val = ctrl.Text : Catch : End Try
                        End If
                        Return CStrSafe(val)
                End Select
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 将一个 ControlInfo 加入所有索引
        ''' </summary>
        Private Sub AddToIndices(info As ControlInfo)
            ' Empty or Nothing keys are not indexed, so such controls can only be found by a full
            ' scan of _flatList.
            If Not String.IsNullOrEmpty(info.TypeName) Then
                Dim typeKey As String = info.TypeName
                ' Type, caption, value and tag indices map one key to a list, because many
                ' controls can share the same text; controls are appended in the order
                ' AddToIndices is called.
                If Not _typeIndex.ContainsKey(typeKey) Then
                    _typeIndex(typeKey) = New List(Of ControlInfo)()
                End If
                _typeIndex(typeKey).Add(info)
            End If
            If Not String.IsNullOrEmpty(info.Caption) Then
                Dim capKey As String = info.Caption
                If Not _captionIndex.ContainsKey(capKey) Then
                    _captionIndex(capKey) = New List(Of ControlInfo)()
                End If
                _captionIndex(capKey).Add(info)
            End If
            If Not String.IsNullOrEmpty(info.Value) Then
                Dim valKey As String = info.Value
                If Not _valueIndex.ContainsKey(valKey) Then
                    _valueIndex(valKey) = New List(Of ControlInfo)()
                End If
                _valueIndex(valKey).Add(info)
            End If
            If Not String.IsNullOrEmpty(info.Tag) Then
                Dim tagKey As String = info.Tag
                If Not _tagIndex.ContainsKey(tagKey) Then
                    _tagIndex(tagKey) = New List(Of ControlInfo)()
                End If
                _tagIndex(tagKey).Add(info)
            End If
            If Not String.IsNullOrEmpty(info.Name) Then
                ' Name and CtrlId indices hold one entry per key, so a later control with the same
                ' name or id replaces the earlier one here. Both controls stay in _flatList.
                _nameIndex(info.Name) = info
            End If
            ' A CtrlId of 0 is treated as "no id" here and in the de-duplication checks of the
            ' queries.
            If info.CtrlId <> 0 Then
                _ctrlIdIndex(info.CtrlId) = info
            End If
        End Sub

        ' ========== 正则缓存管理 ==========

        Private Function GetCachedRegex(pattern As String) As Regex
            Dim re As Regex = Nothing
            ' The cache key is the pattern text itself, so the same regex string always reuses one
            ' compiled Regex.
            If Not _regexCache.TryGetValue(pattern, re) Then
                ' If the pattern is not a valid regex, the constructor throws before anything is
                ' stored, and the caller's Catch handles it.
                re = New Regex(pattern, RegexOptions.IgnoreCase)
                _regexCache(pattern) = re
            End If
            Return re
        End Function

        ' ========== 核心匹配引擎 ==========

        ''' <summary>
        ''' 单字符串匹配（按 matchMode 方式）
        ''' </summary>
        Private Function MatchString(input As String, pattern As String, matchMode As Integer) As Boolean
            ' An empty pattern matches any input, even an empty one; otherwise an empty input
            ' never matches. Every mode compares without regard to case.
            If String.IsNullOrEmpty(pattern) Then Return True
            If String.IsNullOrEmpty(input) Then Return False

            Select Case matchMode
                Case 0 ' 精确匹配
                    Return input.Equals(pattern, StringComparison.OrdinalIgnoreCase)
                Case 1 ' 包含
                    Return input.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0
                Case 2 ' 开头为
                    Return input.StartsWith(pattern, StringComparison.OrdinalIgnoreCase)
                Case 3 ' 末尾为
                    Return input.EndsWith(pattern, StringComparison.OrdinalIgnoreCase)
                Case 4 ' Like（通配符，# 转数字）
                    Try
                        ' Each call rebuilds the regex text from the Like pattern. Only the Regex
                        ' object is cached, keyed by that converted text.
                        Dim regexPattern As String = LikeToRegex(pattern)
                        Return GetCachedRegex(regexPattern).IsMatch(input)
                    Catch
                        Return False
                    End Try
                Case 5 ' 正则
                    Try
                        ' If the pattern is not a valid regex, the mode falls back to a
                        ' case-insensitive substring test. For example, "Btn(" cannot compile, so
                        ' it matches any input containing "btn(".
                        Return GetCachedRegex(pattern).IsMatch(input)
                    Catch
                        Return input.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0
                    End Try
            End Select
            ' Any matchMode outside 0 to 5 matches nothing.
            Return False
        End Function

        ''' <summary>
        ''' 将 Access Like 通配符模式转换为正则表达式
        ''' </summary>
        Private Function LikeToRegex(likePattern As String) As String
            ' Translates wildcards one character at a time and anchors the result at both ends, so
            ' the whole input must match. For example, "A?#*" becomes "^A.\d.*$".
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            While i < likePattern.Length
                Dim c As Char = likePattern(i)
                Select Case c
                    Case "*"c : sb.Append(".*")
                    Case "?"c : sb.Append(".")
                    Case "#"c : sb.Append("\d")
                    Case "["c
                        ' A bracket group is copied into the regex unescaped, so ranges such as
                        ' "a-c" keep their meaning. A leading "!" becomes "^", so "[!0-9]x"
                        ' becomes "^[^0-9]x$".
                        Dim closeIdx As Integer = likePattern.IndexOf("]"c, i + 1)
                        ' When there is no closing bracket, or the brackets are empty ("[]"), the
                        ' "[" is emitted as a literal. The loop then carries on with the next
                        ' character.
                        If closeIdx > i + 1 Then
                            Dim bracketContent As String = likePattern.Substring(i + 1, closeIdx - i - 1)
                            If bracketContent.StartsWith("!") Then
                                sb.Append("[^")
                                sb.Append(bracketContent.Substring(1))
                            Else
                                sb.Append("[")
                                sb.Append(bracketContent)
                            End If
                            sb.Append("]")
                            ' Skips past the closing bracket; the i += 1 below then moves to the
                            ' character after it.
                            i = closeIdx
                        Else
                            sb.Append("\[")
                        End If
                    ' Every other character is escaped, so characters such as "." or "(" in a Like
                    ' pattern match literally.
                    Case Else : sb.Append(Regex.Escape(c.ToString()))
                End Select
                i += 1
            End While
            Return "^" & sb.ToString() & "$"
        End Function

        ''' <summary>
        ''' 多条件匹配：逗号分隔的各组之间为逻辑或（OR），
        ''' 组内用分号分隔的模式之间为逻辑与（AND）
        ''' </summary>
        Private Function MatchMultiPattern(input As String, pattern As String, matchMode As Integer) As Boolean
            If String.IsNullOrEmpty(pattern) Then Return True
            If String.IsNullOrEmpty(input) Then Return False

            ' A pattern with neither separator goes straight to MatchString. Splitting happens
            ' before matchMode is applied, so a comma or semicolon inside a regular expression
            ' such as "\d{1,3}" also acts as a separator.
            If pattern.IndexOf(","c) < 0 AndAlso pattern.IndexOf(";"c) < 0 Then
                Return MatchString(input, pattern, matchMode)
            End If

            ' Example: input "OK Button", pattern "ok;btn,button", mode 1. The group "ok;btn"
            ' fails on "btn". The group "button" succeeds, so the result is True.
            Dim commaParts() As String = pattern.Split(","c)
            For Each part As String In commaParts
                ' Empty groups from doubled commas are skipped. A part that is only spaces is not
                ' skipped here, though; after Trim its single empty term is skipped, leaving
                ' groupMatched True.
                If String.IsNullOrEmpty(part) Then Continue For
                part = part.Trim()

                Dim semiParts() As String = part.Split(";"c)
                Dim groupMatched As Boolean = True
                For Each sp As String In semiParts
                    If String.IsNullOrEmpty(sp) Then Continue For
                    sp = sp.Trim()
                    ' Any failing term ends the group early, since every term in a group must
                    ' match.
                    If Not MatchString(input, sp, matchMode) Then
                        groupMatched = False
                        Exit For
                    End If
                Next

                If groupMatched Then Return True
            Next
            Return False
        End Function


        ' ========== 一级查询 ==========

        ''' <summary>
        ''' 按控件类型名查询
        ''' </summary>
        Public Function GetByType(typeName As String, Optional matchMode As Integer = 0, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetByType
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(typeName) Then Return results
            If Not EnsureCache() Then Return results

            ' Fast path: an exact lookup in _typeIndex returns the indexed list in order. It does
            ' no CtrlId de-duplication, and its case handling depends on how _typeIndex compares
            ' keys.
            If matchMode = 0 AndAlso typeName.IndexOf(","c) < 0 AndAlso typeName.IndexOf(";"c) < 0 Then
                If _typeIndex.ContainsKey(typeName) Then
                    For Each info In _typeIndex(typeName)
                        results.Add(info.ControlObject)
                        If returnFirst Then Return results
                    Next
                End If
            Else
                ' HashSet.Add returns False for an id already seen, so a control id is returned
                ' once. Entries with CtrlId 0 are never de-duplicated.
                Dim processedIds As New HashSet(Of Integer)()
                For Each info In _flatList
                    ' TypeName is matched as the input text, so mode 5 (regex) or mode 4 (Like)
                    ' patterns apply to the type name here.
                    If MatchMultiPattern(info.TypeName, typeName, matchMode) Then
                        If info.CtrlId = 0 OrElse processedIds.Add(info.CtrlId) Then
                            results.Add(info.ControlObject)
                            If returnFirst Then Return results
                        End If
                    End If
                Next
            End If
            Return results
        End Function

        ''' <summary>
        ''' 通用多条件文本匹配（遍历 _flatList，使用预选择的字段提取函数）
        ''' </summary>
        Private Function GetByMultiPattern(pattern As String, matchMode As Integer,
                                           fieldIndex As Integer,
                                           exactIndex As Dictionary(Of String, List(Of ControlInfo)),
                                           Optional returnFirst As Boolean = False) As ListCOM.ListCOM
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(pattern) Then Return results

            ' Maps fieldIndex 0 to 3 to Name, Caption, Value and Tag. Any other index returns an
            ' empty list before any matching is done.
            Dim getter As Func(Of ControlInfo, String)
            Select Case fieldIndex
                Case 0 : getter = Function(info) info.Name
                Case 1 : getter = Function(info) info.Caption
                Case 2 : getter = Function(info) info.Value
                Case 3 : getter = Function(info) info.Tag
                Case Else
                    Return results
            End Select

            ' In the exact path only exactIndex is consulted. A Nothing index or a missing key
            ' gives an empty list without falling back to the scan.
            If matchMode = 0 AndAlso pattern.IndexOf(","c) < 0 AndAlso pattern.IndexOf(";"c) < 0 Then
                If exactIndex IsNot Nothing AndAlso exactIndex.ContainsKey(pattern) Then
                    For Each info In exactIndex(pattern)
                        results.Add(info.ControlObject)
                        If returnFirst Then Return results
                    Next
                End If
                Return results
            End If

            Dim processedIds As New HashSet(Of Integer)()
            ' Scan path, used for every other mode or a pattern with separators. It keeps
            ' _flatList order and returns one entry per non-zero CtrlId.
            For Each info In _flatList
                If MatchMultiPattern(getter(info), pattern, matchMode) Then
                    If info.CtrlId = 0 OrElse processedIds.Add(info.CtrlId) Then
                        results.Add(info.ControlObject)
                        If returnFirst Then Return results
                    End If
                End If
            Next
            Return results
        End Function

        ''' <summary>
        ''' 按控件名称查询（Name）
        ''' </summary>
        Public Function GetByName(name As String, Optional matchMode As Integer = 0, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetByName
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(name) OrElse Not EnsureCache() Then Return results

            ' Rewraps the one-to-one _nameIndex as single-item lists so GetByMultiPattern can take
            ' it. The new dictionary ignores case, so exact name lookups here are
            ' case-insensitive. It is rebuilt on every call.
            Dim nameIndex As New Dictionary(Of String, List(Of ControlInfo))(StringComparer.OrdinalIgnoreCase)
            For Each kvp As KeyValuePair(Of String, ControlInfo) In _nameIndex
                Dim lst As New List(Of ControlInfo)()
                lst.Add(kvp.Value)
                ' Names differing only in case collapse onto one key, and the one enumerated last
                ' wins.
                nameIndex(kvp.Key) = lst
            Next

            Return GetByMultiPattern(name, matchMode, 0, nameIndex, returnFirst)
        End Function

        ''' <summary>
        ''' 按控件标题查询（Caption / Text）
        ''' </summary>
        Public Function GetByCaption(pattern As String, Optional matchMode As Integer = 5, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetByCaption
            ' Caption, value and tag lookups default to matchMode 5, so a plain pattern is treated
            ' as a case-insensitive regex unless 0 is passed.
            If String.IsNullOrEmpty(pattern) OrElse Not EnsureCache() Then Return New ListCOM.ListCOM()
            Return GetByMultiPattern(pattern, matchMode, 1, _captionIndex, returnFirst)
        End Function

        ''' <summary>
        ''' 按控件值查询（Value）
        ''' </summary>
        Public Function GetByValue(valuePattern As String, Optional matchMode As Integer = 5, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetByValue
            If String.IsNullOrEmpty(valuePattern) OrElse Not EnsureCache() Then Return New ListCOM.ListCOM()
            Return GetByMultiPattern(valuePattern, matchMode, 2, _valueIndex, returnFirst)
        End Function

        ''' <summary>
        ''' 按控件Tag查询（Tag）
        ''' </summary>
        Public Function GetByTag(tagPattern As String, Optional matchMode As Integer = 5, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetByTag
            If String.IsNullOrEmpty(tagPattern) OrElse Not EnsureCache() Then Return New ListCOM.ListCOM()
            Return GetByMultiPattern(tagPattern, matchMode, 3, _tagIndex, returnFirst)
        End Function

        ''' <summary>
        ''' 组合多条件筛选控件，按类型分组返回
        ''' </summary>
        Public Function FilterControls(typeName As String, captionPattern As String, tagPattern As String, Optional matchMode As Integer = 5) As DictionaryCOM.DictionaryCOM Implements IFormControlCache.FilterControls
            ' Each non-empty criterion must match (AND across fields), and an empty one is
            ' skipped. Passing all three empty returns every cached control grouped by type.
            Dim results As New DictionaryCOM.DictionaryCOM()
            If Not EnsureCache() Then Return results

            Dim groups As New Dictionary(Of String, ListCOM.ListCOM)()

            ' No CtrlId de-duplication is done here, unlike GetByType and the GetBy* lookups.
            For Each info As ControlInfo In _flatList
                If Not String.IsNullOrEmpty(typeName) Then
                    If Not MatchMultiPattern(info.TypeName, typeName, matchMode) Then Continue For
                End If
                If Not String.IsNullOrEmpty(captionPattern) Then
                    If Not MatchMultiPattern(info.Caption, captionPattern, matchMode) Then Continue For
                End If
                If Not String.IsNullOrEmpty(tagPattern) Then
                    If Not MatchMultiPattern(info.Tag, tagPattern, matchMode) Then Continue For
                End If
                ' Groups are keyed by the exact TypeName text, with one ListCOM of control objects
                ' per type. These are then copied into the returned DictionaryCOM.
                If Not groups.ContainsKey(info.TypeName) Then
                    groups(info.TypeName) = New ListCOM.ListCOM()
                End If
                groups(info.TypeName).Add(info.ControlObject)
            Next

            For Each kvp As KeyValuePair(Of String, ListCOM.ListCOM) In groups
                results.Add(kvp.Key, kvp.Value, False)
            Next


            Return results
        End Function

        ''' <summary>
        ''' 从 GetByValue 等查询结果中批量提取指定属性
        ''' </summary>
        Public Function ExtractProperties(controls As ListCOM.ListCOM, propertyName As String) As ListCOM.ListCOM Implements IFormControlCache.ExtractProperties
            Dim results As New ListCOM.ListCOM()
            If controls Is Nothing OrElse String.IsNullOrEmpty(propertyName) Then Return results

            ' Maps each cached control object back to its ControlInfo, using the objects' default
            ' equality as keys. When two infos share one object, the later info wins.
            Dim objToInfo As New Dictionary(Of Object, ControlInfo)()
            For Each info As ControlInfo In _flatList
                If info.ControlObject IsNot Nothing Then
                    objToInfo(info.ControlObject) = info
                End If
            Next

            ' Output stays aligned index-for-index with the input. For example, three controls
            ' where reading the second throws give ["x", "", "z"].
            For i As Integer = 0 To controls.Count - 1
                Try
                    Dim ctrl As Object = controls(i)
                    If ctrl IsNot Nothing Then
                        Dim info As ControlInfo = Nothing
                        If objToInfo.TryGetValue(ctrl, info) Then
                            ' Controls found in the cache are read through GetPropertyFromInfo.
                            ' Controls not in the cache are read live by name through CallByName.
                            results.Add(GetPropertyFromInfo(info, propertyName))
                        Else
                            Dim value As Object = CallByName(ctrl, propertyName, CallType.Get)
                            results.Add(CStrSafe(value))
                        End If
                    Else
                        results.Add("")
                    End If
                Catch ex As Exception
                    results.Add("")
                End Try
            Next


            Return results
        End Function

        ' ========== 二级属性提取补充 ==========

        ''' <summary>
        ''' 按类型查询控件，并返回指定属性值
        ''' </summary>
        Public Function GetPropertiesByType(typeName As String, propertyName As String, Optional matchMode As Integer = 0, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetPropertiesByType
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(typeName) OrElse String.IsNullOrEmpty(propertyName) Then Return results
            If Not EnsureCache() Then Return results

            ' Always scans and never uses _typeIndex, even for mode 0. Results are not
            ' de-duplicated by CtrlId, so a control listed twice in _flatList yields two values.
            For Each info In _flatList
                If MatchMultiPattern(info.TypeName, typeName, matchMode) Then
                    results.Add(GetPropertyFromInfo(info, propertyName))
                    If returnFirst Then Return results
                End If
            Next

            Return results
        End Function

        ''' <summary>
        ''' 按标题查询控件，并返回指定属性值
        ''' </summary>
        Public Function GetPropertiesByCaption(captionPattern As String, propertyName As String, Optional matchMode As Integer = 5, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetPropertiesByCaption
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(propertyName) OrElse Not EnsureCache() Then Return results

            ' With an empty pattern and mode 0, returns the property of every cached control. Any
            ' other mode gets the same set through MatchMultiPattern, since an empty pattern
            ' matches everything.
            If String.IsNullOrEmpty(captionPattern) AndAlso matchMode = 0 Then
                For Each info As ControlInfo In _flatList
                    results.Add(GetPropertyFromInfo(info, propertyName))
                    If returnFirst Then Return results
                Next
                Return results
            End If

            For Each info In _flatList
                If MatchMultiPattern(info.Caption, captionPattern, matchMode) Then
                    results.Add(GetPropertyFromInfo(info, propertyName))
                    If returnFirst Then Return results
                End If
            Next

            Return results
        End Function

        ''' <summary>
        ''' 按名称查询控件，并返回指定属性值
        ''' </summary>
        Public Function GetPropertiesByName(namePattern As String, propertyName As String, Optional matchMode As Integer = 0, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetPropertiesByName
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(propertyName) OrElse Not EnsureCache() Then Return results

            ' The exact path looks up _nameIndex with that dictionary's own key comparison,
            ' whereas GetByName builds a case-insensitive copy. It yields at most one value, so
            ' returnFirst has no effect here.
            If matchMode = 0 AndAlso Not String.IsNullOrEmpty(namePattern) AndAlso namePattern.IndexOf(","c) < 0 AndAlso namePattern.IndexOf(";"c) < 0 Then
                If _nameIndex.ContainsKey(namePattern) Then
                    results.Add(GetPropertyFromInfo(_nameIndex(namePattern), propertyName))
                End If
                Return results
            End If

            ' Reached for other modes, for separators, and for an empty namePattern. An empty
            ' pattern matches every control in the scan.
            For Each info In _flatList
                If MatchMultiPattern(info.Name, namePattern, matchMode) Then
                    results.Add(GetPropertyFromInfo(info, propertyName))
                    If returnFirst Then Return results
                End If
            Next

            Return results
        End Function

        ''' <summary>
        ''' 按Tag查询控件，并返回指定属性值
        ''' </summary>
        Public Function GetPropertiesByTag(tagPattern As String, propertyName As String, Optional matchMode As Integer = 5, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetPropertiesByTag
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(propertyName) OrElse Not EnsureCache() Then Return results

            ' No shortcut for an empty tagPattern is needed: MatchMultiPattern matches everything
            ' on an empty pattern, so the property of every control is returned.
            For Each info In _flatList
                If MatchMultiPattern(info.Tag, tagPattern, matchMode) Then
                    results.Add(GetPropertyFromInfo(info, propertyName))
                    If returnFirst Then Return results
                End If
            Next

            Return results
        End Function

        ''' <summary>
        ''' 按控件值查询控件，并返回指定属性值
        ''' </summary>
        Public Function GetPropertiesByValue(valuePattern As String, propertyName As String, Optional matchMode As Integer = 5, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetPropertiesByValue
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(propertyName) OrElse Not EnsureCache() Then Return results

            ' Same shortcut as GetPropertiesByCaption. An empty pattern returns the property of
            ' every cached control whatever the mode.
            If String.IsNullOrEmpty(valuePattern) AndAlso matchMode = 0 Then
                For Each info As ControlInfo In _flatList
                    results.Add(GetPropertyFromInfo(info, propertyName))
                    If returnFirst Then Return results
                Next
                Return results
            End If

            For Each info In _flatList
                If MatchMultiPattern(info.Value, valuePattern, matchMode) Then
                    results.Add(GetPropertyFromInfo(info, propertyName))
                    If returnFirst Then Return results
                End If
            Next

            Return results
        End Function

        ''' <summary>
        ''' 按显示文本查询控件（Caption、Value、Tag 任一匹配即可）
        ''' </summary>
        Public Function GetByShow(showPattern As String, Optional matchMode As Integer = 5, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.GetByShow
            Dim results As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(showPattern) OrElse Not EnsureCache() Then Return results

            Dim processedIds As New HashSet(Of Integer)()
            ' Each control is tested against Caption, then Value, then Tag, stopping at the first
            ' match through OrElse. The same pattern and matchMode apply to all three fields.
            For Each info In _flatList
                If MatchMultiPattern(info.Caption, showPattern, matchMode) OrElse
                   MatchMultiPattern(info.Value, showPattern, matchMode) OrElse
                   MatchMultiPattern(info.Tag, showPattern, matchMode) Then

                    ' De-duplicates by non-zero CtrlId as the other object queries do. Entries
                    ' with id 0 are always added.
                    If info.CtrlId = 0 OrElse processedIds.Add(info.CtrlId) Then
                        results.Add(info.ControlObject)
                        If returnFirst Then Return results
                    End If
                End If
            Next

            Return results
        End Function

    End Class
End Namespace
